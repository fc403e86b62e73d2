Imports Xunit

Public Class TrayTests
    <Fact>
    Public Sub Attention()
        Dim p = ProgramHost.Program()
        Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Request("GET /api/v3/attention HTTP/1.1" & vbCrLf & vbCrLf))
        p.SetRegistered(False)
    End Sub
End Class
