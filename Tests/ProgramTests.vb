Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The programs as their users start them, from the program folder that the build fills.
''' </summary>
Public Class ProgramTests

    Private Shared ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "bin", "Debug"))

    ' Starts a program through the runtime copy named RalviDexGear, as the README says.
    Private Shared Function Start(ByVal exe As String, Optional ByVal args As String = "") As Process
        Dim info As New ProcessStartInfo(Path.Combine(Folder, "RalviDexGear"), exe & " " & args) With {.WorkingDirectory = Folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim started As Process = Process.Start(info)
        ' The tray program reads its settings, data and card before it answers as started.
        Threading.Thread.Sleep(10000)
        Return started
    End Function

    Private Shared Function Request(ByVal text As String) As String
        For i As Integer = 1 To 60
            Try
                Using client As New TcpClient("127.0.0.1", 8888)
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
                    client.GetStream().Write(bytes, 0, bytes.Length)
                    Return New StreamReader(client.GetStream(), Encoding.UTF8).ReadToEnd()
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Return ""
    End Function

    Private Shared Function Running() As Process()
        Return Process.GetProcessesByName("RalviDexGear")
    End Function

    ' T1 and H1: the tray program starts its listener on localhost:8888 and answers attention;
    ' U3: the updater with "1111" stops it and starts it again.
    <Fact>
    Public Sub StartsListensAndRestartsThroughTheUpdater()
        Dim program As Process = Start("RALVIDEXGear.exe")
        Try
            Assert.StartsWith("HTTP/1.1 200 OK", Request("GET /api/v3/attention HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf))
            Assert.False(Directory.GetFiles(Path.Combine(Folder, "LOG"), "owner_*").Any(Function(f) File.GetLastWriteTime(f) > program.StartTime))

            Dim updater As Process = Start("RalviDexUpdater.exe", "1111")
            Assert.True(updater.WaitForExit(30000))
            Assert.True(program.WaitForExit(10000))
            Dim restarted = Running().Where(Function(p) p.Id <> program.Id AndAlso p.Id <> updater.Id).ToList()
            Assert.Single(restarted)
            ' The restarted program listens on the port again.
            Threading.Thread.Sleep(10000)
            Assert.StartsWith("HTTP/1.1 ", Request("GET /api/v3/attention HTTP/1.1" & vbCrLf & vbCrLf))
        Finally
            For Each p As Process In Running()
                If p.Id <> Process.GetCurrentProcess().Id Then p.Kill()
            Next
        End Try
    End Sub
End Class
