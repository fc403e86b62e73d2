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

    ' YU-ASCII writes ž as ` and č as ~, as the table's own YU-ASCII codes do.
    <Fact>
    Public Sub YuAsciiEscapesReadAsTheirLetters()
        Dim conversion As New HillConversion()
        Assert.Equal("žč", conversion.Convert("`~", HillConversion.CharType.ctpUNICODELATIN))
        Assert.Equal("`~", conversion.Convert("žč", HillConversion.CharType.ctpYUASCI))
    End Sub

    ' DOS 855 gives every Cyrillic capital its own code, those that look Latin too.
    <Fact>
    Public Sub Dos855CapitalsAreCyrillic()
        Dim conversion As New HillConversion()
        Assert.Equal(Chr(&HA1) & Chr(&HA9) & Chr(&H8F) & Chr(&HC7) & Chr(&HD3) & Chr(&HD7) & Chr(&HA3),
                     conversion.Convert("АЕЈКМОБ", HillConversion.CharType.ctpMSDOS855))
    End Sub
End Class
