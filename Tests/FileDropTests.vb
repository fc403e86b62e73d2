Imports System.IO
Imports Xunit

''' <summary>The program taking its requests from a folder (Socket_or_Printer_or_Files 2).</summary>
Public Class FileDropTests

    ' F1 with Files_FileExtension json: a request file is answered in response_<name>.
    <Fact>
    Public Sub JsonRequestFileIsAnswered()
        Dim folder As String = ProgramHost.CopyOfProgram(8892)
        Dim drop As String = Path.Combine(folder, "files")
        Directory.CreateDirectory(drop)
        File.Delete(Path.Combine(folder, "notif.txt"))
        ProgramHost.Query("settings.db", "UPDATE Predefinisano SET Value = '2' WHERE Key = 'Socket_or_Printer_or_Files'; UPDATE Predefinisano SET Value = '" & drop & "' WHERE Key = 'Files_FilePath'", folder)
        Dim program As Process = ProgramHost.Run(folder, "RALVIDEXGear.exe")
        Try
            Assert.True(ProgramHost.WaitFor(Function() File.Exists(Path.Combine(folder, "notif.txt")) AndAlso File.ReadAllText(Path.Combine(folder, "notif.txt")).Contains("File watcher je startovan!"), 30))
            File.WriteAllText(Path.Combine(drop, "p1.json"), "POST /api/v3/pin HTTP/1.1" & vbCrLf & "Content-Length: 4" & vbCrLf & vbCrLf & "1234")
            Dim answer As String = Path.Combine(drop, "response_p1.json")
            Assert.True(ProgramHost.WaitFor(Function() File.Exists(answer) AndAlso File.ReadAllText(answer).Contains("""0100"""), 20))
            Assert.StartsWith("HTTP/1.1 200 OK", File.ReadAllText(answer))
        Finally
            program.Kill()
        End Try
    End Sub
End Class
