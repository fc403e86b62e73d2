Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class UpdaterTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ' U1: the server's date of the file stands in Label4 and PingPumps says there is a new version;
    ' an unreachable URL leaves the error in Label4.
    <Fact>
    Public Sub CheckReadsTheServersDateOrShowsTheError()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "RALVIDEXGear.exe"), "new version")
        File.SetLastWriteTime(Path.Combine(folder, "RALVIDEXGear.exe"), New DateTime(2026, 3, 4, 5, 6, 7))
        Dim port As Integer = FreePort()
        Dim server As New Threading.Thread(Sub() Servers.UpdateServer.Run(port, folder))
        server.IsBackground = True
        server.Start()
        Threading.Thread.Sleep(300)

        Dim f As New AlviNo.frmUpdateExe()
        f.EXEdate = Now.ToString()
        f.sWEBLocation = "Test#http://127.0.0.1:" & port & "/RALVIDEXGear.exe"
        Assert.True(f.PingPumps())
        Assert.StartsWith("Datum nove verzije(Test): 04.03.2026", f.Label4.Text)
        Assert.Equal(11, f.ProgressBar1.Maximum)

        f.sWEBLocation = "Test#http://127.0.0.1:" & FreePort() & "/RALVIDEXGear.exe"
        Assert.False(f.PingPumps())
        Assert.NotEqual("", f.Label4.Text)
        Assert.DoesNotContain("Datum nove verzije", f.Label4.Text)
    End Sub
End Class
