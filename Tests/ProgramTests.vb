Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The programs as their users start them, from the program folder that the build fills.
''' </summary>
Public Class ProgramTests

    ' A copy of the program folder whose settings put the listener on port 8890, beside the program
    ' that other tests run on 8888.
    Private Shared ReadOnly Folder As String = ProgramHost.CopyOfProgram(8890)

    Private Shared Function Running() As Process()
        Return Process.GetProcessesByName("RalviDexGear")
    End Function

    ' T1 and H1: the tray program starts its listener on localhost:8888 and answers attention;
    ' U3: the updater with "1111" stops it and starts it again.
    <Fact>
    Public Sub StartsListensAndRestartsThroughTheUpdater()
        File.Delete(Path.Combine(Folder, "SE7A2K9Q.db"))
        Dim program As Process = ProgramHost.Run(Folder, "RALVIDEXGear.exe")
        Try
            Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Request("GET /api/v3/attention HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf, 8890))
            Assert.False(Directory.GetFiles(Path.Combine(Folder, "LOG"), "owner_*").Any(Function(f) File.GetLastWriteTime(f) > program.StartTime))
            ' R1 with the registration service out of reach: the error lands in ecnn1.txt.
            Assert.Equal("""0100""", ProgramHost.Pin("1234", 8890))
            Assert.True(ProgramHost.WaitFor(Function() File.Exists(Path.Combine(Folder, "ecnn1.txt")), 10), "ecnn1.txt")
            ' H7 on the fresh card database: nothing unsent.
            Dim unsent As String = ProgramHost.Request("GET /api/v3/sign HTTP/1.1" & vbCrLf & vbCrLf, 8890)
            Assert.StartsWith("HTTP/1.1 200 OK", unsent)
            Assert.Equal("{""unsent"":0,""files"":[]}", ProgramHost.Body(unsent))

            Dim updater As Process = ProgramHost.Run(Folder, "RalviDexUpdater.exe", "1111")
            Assert.True(updater.WaitForExit(30000), "updater")
            Assert.True(program.WaitForExit(10000), "program")
            Dim restarted = Running().Where(Function(p) p.Id <> program.Id AndAlso p.Id <> updater.Id).ToList()
            Assert.Single(restarted)
            ' The restarted program listens on the port again.
            Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Request("GET /api/v3/attention HTTP/1.1" & vbCrLf & vbCrLf, 8890))

            ' H11: /restart keeps the PIN for the updater's restart, whose start-up verifies it.
            Assert.Equal("""0100""", ProgramHost.Pin("1234", 8890))
            ProgramHost.Post("/api/v3/restart", "", port:=8890)
            Assert.True(ProgramHost.WaitFor(Function() Not Directory.Exists("/proc/" & restarted(0).Id), 20), "restarted")
            Assert.True(ProgramHost.WaitFor(Function() ProgramHost.Request("GET /api/v3/app_info HTTP/1.1" & vbCrLf & vbCrLf, 8890).Contains("""isPinRequired"":false"), 30))
        Finally
            For Each p As Process In Running()
                If p.Id <> Process.GetCurrentProcess().Id Then p.Kill()
            Next
        End Try
    End Sub
End Class
