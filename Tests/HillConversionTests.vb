Imports Xunit

Public Class HillConversionTests

    ' L1: Latin with digraphs to Cyrillic (Merge) and back (Split), as the example does.
    <Fact>
    Public Sub ConvertsLatinDigraphsToCyrillicAndBack()
        Dim toCyrillic As New HillConversion()
        toCyrillic.Merge = True
        toCyrillic.CodePageTo = HillConversion.CharType.ctpUNICODECYRILIC
        Assert.Equal("љубав, њива и џеп", toCyrillic.Convert("ljubav, njiva i džep"))

        Dim toLatin As New HillConversion()
        toLatin.Split = True
        toLatin.CodePageTo = HillConversion.CharType.ctpUNICODELATIN
        Assert.Equal("ljubav, njiva i džep", toLatin.Convert("љубав, њива и џеп"))
    End Sub

    ' Without Merge each letter of a digraph maps on its own.
    <Fact>
    Public Sub WithoutMergeDigraphLettersStaySeparate()
        Dim conversion As New HillConversion()
        Assert.Equal("лј", conversion.Convert("lj", HillConversion.CharType.ctpUNICODECYRILIC))
    End Sub
End Class
