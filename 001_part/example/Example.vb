' Converts a Latin text with digraphs to Cyrillic Unicode and back, and prints both.
Module Example
    Sub Main()
        Dim latin As String = "ljubav, njiva i džep"
        Dim toCyrillic As New HillConversion()
        toCyrillic.Merge = True
        Dim cyrillic As String = toCyrillic.Convert(latin, HillConversion.CharType.ctpUNICODECYRILIC)
        Dim toLatin As New HillConversion()
        toLatin.Split = True
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Console.WriteLine(latin & " -> " & cyrillic)
        Console.WriteLine(cyrillic & " -> " & toLatin.Convert(cyrillic, HillConversion.CharType.ctpUNICODELATIN))
    End Sub
End Module
