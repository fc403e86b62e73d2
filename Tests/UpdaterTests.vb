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

    ' U1: the server's date of the file stands in Label4 and PingUpdateServer says there is a new version;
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
        Assert.True(f.PingUpdateServer())
        Assert.StartsWith("Datum nove verzije(Test): 04.03.2026", f.Label4.Text)
        Assert.Equal(11, f.ProgressBar1.Maximum)

        f.sWEBLocation = "Test#http://127.0.0.1:" & FreePort() & "/RALVIDEXGear.exe"
        Assert.False(f.PingUpdateServer())
        Assert.NotEqual("", f.Label4.Text)
        Assert.DoesNotContain("Datum nove verzije", f.Label4.Text)
    End Sub

    ' Reaches into the updater's domain: clicks Button1 of its dialog on the dialog's thread.
    Public Class Dialog
        Inherits MarshalByRefObject

        ' Once the check has read the served file's length, as the user sees the new version. The
        ' dialog and its controls are found by name: Mono may bind this assembly's reference to the
        ' updater loaded from another program folder before.
        Public Function ClickDownload(ByVal length As Integer) As Boolean
            For i As Integer = 1 To 100
                Dim f As Windows.Forms.Form = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(d) d.GetType().FullName = "AlviNo.frmUpdateExe")
                If f IsNot Nothing AndAlso f.IsHandleCreated AndAlso CType(f.Controls.Find("ProgressBar1", True)(0), Windows.Forms.ProgressBar).Maximum = length Then
                    f.Invoke(Sub() CType(f.Controls.Find("Button1", True)(0), Windows.Forms.Button).PerformClick())
                    Return True
                End If
                Threading.Thread.Sleep(100)
            Next
            Return False
        End Function
    End Class

    ' U2: Button1 downloads the served file, stops RALVIDEXGear if it runs, keeps the old exe
    ' under its date and puts the download in its place.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DownloadReplacesTheRunningProgram(ByVal running As Boolean)
        Dim served As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim programFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(served)
        Directory.CreateDirectory(programFolder)
        For Each f As String In {"RalviDexUpdater.exe", "RalviDexGear", "StubServers.exe"}
            File.Copy(Path.Combine(ProgramHost.Folder, f), Path.Combine(programFolder, f))
        Next
        File.Copy(Path.Combine(ProgramHost.Folder, "StubServers.exe"), Path.Combine(programFolder, "RALVIDEXGear.exe"))
        ' The progress bar counts to the file's length in bytes, a real program's size.
        Dim newVersion As New String("x"c, 1000)
        File.WriteAllText(Path.Combine(served, "RALVIDEXGear.exe"), newVersion)
        File.SetLastWriteTime(Path.Combine(served, "RALVIDEXGear.exe"), New DateTime(2026, 3, 4, 5, 6, 7))
        Dim port As Integer = FreePort()
        Dim server As New Threading.Thread(Sub() Servers.UpdateServer.Run(port, served)) With {.IsBackground = True}
        server.Start()
        ' The running program: a process named RalviDexGear that runs until it is stopped, started
        ' apart from this process (through sh), as the updater finds it on a user's machine.
        Dim sh As New ProcessStartInfo("sh", "-c ""./RalviDexGear RALVIDEXGear.exe update " & FreePort() & " " & served & " >/dev/null 2>&1 & echo $!""") With {.WorkingDirectory = programFolder, .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim pid As String = If(running, Process.Start(sh).StandardOutput.ReadLine().Trim(), "0")
        Try
            ProgramHost.Request("GET /RALVIDEXGear.exe HTTP/1.1" & vbCrLf & vbCrLf, port)
            Dim updater As AppDomain = ProgramHost.Start(programFolder, "RalviDexUpdater.exe", "Test#http://127.0.0.1:" & port & "/RALVIDEXGear.exe")
            Assert.True(ProgramHost.Reach(Of Dialog)(updater).ClickDownload(newVersion.Length), "click")
            Assert.True(ProgramHost.WaitFor(Function() Not Directory.Exists("/proc/" & pid), 15), "stopped")
            ' The old exe is kept under the served file's date (its day and month in the culture's order).
            Dim kept As Func(Of String()) = Function() Directory.GetFiles(programFolder, "RALVIDEXGear.*").Where(Function(f) Text.RegularExpressions.Regex.IsMatch(Path.GetFileName(f), "^RALVIDEXGear\.(04|03)(03|04)2026_050607$")).ToArray()
            Assert.True(ProgramHost.WaitFor(Function() kept().Length = 1, 10), "kept")
            Threading.Thread.Sleep(500)
            Assert.Equal(newVersion, File.ReadAllText(Path.Combine(programFolder, "RALVIDEXGear.exe")))
        Finally
            If running Then Process.Start("kill", pid).WaitForExit()
        End Try
    End Sub
End Class
