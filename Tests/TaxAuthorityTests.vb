Imports System.IO
Imports Xunit

''' <summary>The program against the tax authority's stand-in: token, commands and audit.</summary>
Public Class TaxAuthorityTests

    ' A3 and A2: a call that needs a token runs tk.exe; "Preuzmi komande" fetches the commands and
    ' carries them out, each acknowledged; an expired token is fetched again; the online-status
    ' notice runs the commands that PUT status returns.
    <Fact>
    Public Sub CommandsAreFetchedExecutedAndAcknowledged()
        ' The PIN has the program fetch the commands at once.
        Dim program As ProgramHost = ProgramHost.Ready()
        Dim token As String = program.Field("E_SDC_TaxCoreAuthenticationToken")

        Assert.True(CDate(token.Split("#"c)(1)) > Now)

        ProgramHost.Query("SE7A2K9Q.db", "DELETE FROM TaxRatesEng; DELETE FROM Predefinisano WHERE Key IN ('UpdateVerificationURL', 'EnvironmentParameters')")
        ProgramHost.TaxAuthority()
        program.Click("Preuzmi komande")
        Assert.True(ProgramHost.WaitFor(Function() ProgramHost.PendingCommands() = "[]", 20))
        Assert.Equal("Ђ|20|ECAL" & vbLf & "Е|10|ECAL" & vbLf & "А|0|N-TAX" & vbLf, ProgramHost.Query("SE7A2K9Q.db", "SELECT Eng, Pcnt, Name FROM TaxRatesEng ORDER BY Name, Pcnt DESC"))
        Assert.Equal("http://127.0.0.1:8885/v/?vl=", program.Field("UpdateVerificationURL"))
        Assert.Contains("Stand-in Tax Authority", ProgramHost.Request("GET /api/v3/environment-parameters HTTP/1.1" & vbCrLf & vbCrLf))
        Assert.Contains("""currentTaxRates""", ProgramHost.Request("GET /api/v3/status HTTP/1.1" & vbCrLf & vbCrLf))
        Assert.True(File.Exists(Path.Combine(ProgramHost.Folder, "SE7A2K9Q", "SE7A2K9Q.commands")))

        ' The token expires; the next fetch gets another. The timer's online-status notice, due
        ' 21 seconds after the PIN, runs what PUT status returns.
        ProgramHost.TaxAuthority()
        Threading.Thread.Sleep(16000)
        program.Click("Preuzmi komande")
        Assert.True(ProgramHost.WaitFor(Function() ProgramHost.PendingCommands() = "[]", 20))
        Assert.NotEqual(token, program.Field("E_SDC_TaxCoreAuthenticationToken"))
        ProgramHost.TaxAuthority()
        Assert.True(ProgramHost.WaitFor(Function() ProgramHost.PendingCommands() = "[]", 20))
        Assert.Contains("LPFR NotifyOnlineStatus", ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")))

        ' An end of audit that the card cannot take leaves the commands after it to be carried out.
        Dim commands As String = Path.GetTempFileName()
        File.WriteAllText(commands, "[{""commandId"":""end-1"",""type"":5,""uid"":""SE7A2K9Q"",""payload"":""!""},{""commandId"":""verification-url-2"",""type"":2,""uid"":""SE7A2K9Q"",""payload"":""http://127.0.0.1:8885/w/?vl=""}]")
        Servers.TaxCoreServer.Load(commands)
        File.Delete(commands)
        program.Click("Preuzmi komande")
        Assert.True(ProgramHost.WaitFor(Function() program.Field("UpdateVerificationURL") = "http://127.0.0.1:8885/w/?vl=", 20))
        ProgramHost.TaxAuthority()
        program.Click("Preuzmi komande")
        Assert.True(ProgramHost.WaitFor(Function() ProgramHost.PendingCommands() = "[]", 20))
    End Sub
End Class
