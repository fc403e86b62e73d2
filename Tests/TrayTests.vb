Imports System.IO
Imports Xunit

''' <summary>The tray program's start, its tray menu and its alerts (T1-T3).</summary>
Public Class TrayTests

    Private Shared ReadOnly Attention As String = "GET /api/v3/attention HTTP/1.1" & vbCrLf & vbCrLf

    ' T1: the start shows the tray icon with its nine items, starts the timer and the listener.
    <Fact>
    Public Sub StartShowsTheTrayAndListens()
        Dim program As ProgramHost = ProgramHost.Program()
        Assert.True(program.Tray().Visible)
        Assert.Equal("WinLPFR", program.Tray().Text)
        Assert.Equal({"Unos PIN-a", "Podesi IP", "Otvori", "Status", "Preuzmi komande", "Notifikacije", "Standardne poruke", "", "Otkaži"}, program.Menu().Select(Function(i) i.TrimStart("-"c)))
        Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Request(Attention))
    End Sub

    ' T2 ("Unos PIN-a" in CardTests): the items open their windows, toggle and store the two switches, and double click shows
    ' the menu alert once.
    <Fact>
    Public Sub TrayItemsDoWhatTheirHandlersSay()
        Dim program As ProgramHost = ProgramHost.Program()
        program.Click("Status")
        Assert.Contains("frmAlert:Status aplikacije", program.Forms("Status aplikacije"))

        ' The PIN window that the status check opens at start goes first: on Mono only the last
        ' modal window closes.
        Threading.Thread.Sleep(2000)
        program.CloseForms("frmCertPWD")
        program.Click("Otvori")
        Assert.Contains("frmMain:WinLPFR", program.Forms("WinLPFR"))
        program.CloseForms("frmMain")
        Assert.DoesNotContain("frmMain:WinLPFR", program.Forms())

        Dim before As String = program.Setting("msgboxes")
        program.Click("Notifikacije")
        Assert.NotEqual(before.Substring(0, 1), program.Setting("msgboxes").Substring(0, 1))
        program.Click("Notifikacije")
        Assert.Equal(before, program.Setting("msgboxes"))
        ' Commands are fetched only with a PIN.
        Assert.Equal(program.Menu().Contains("-Unos PIN-a"), program.Menu().Contains("Preuzmi komande"))

        ' With pop-ups on, a double click shows only the menu alert, and that once.
        program.Click("Standardne poruke")
        Assert.Equal(before.Substring(0, 1) & "1", program.Setting("msgboxes"))
        program.CloseForms("frmAlert")
        program.DoubleClickTray()
        Assert.Contains("frmAlert:Status aplikacije", program.Forms("Status aplikacije"))
        program.CloseForms("frmAlert")
        program.DoubleClickTray()
        Threading.Thread.Sleep(1000)
        Assert.DoesNotContain("frmAlert:Status aplikacije", program.Forms())
        program.Click("Standardne poruke")
        Assert.Equal(before.Substring(0, 1) & "0", program.Setting("msgboxes"))
    End Sub

    ' T3: a queued alert is shown by the timer and written to notif.txt and the day's log.
    <Fact>
    Public Sub TimerShowsAndLogsQueuedAlerts()
        Dim program As ProgramHost = ProgramHost.Program()
        Dim text As String = "Alert " & Guid.NewGuid().ToString()
        program.Alert("Proba", text)
        Assert.Contains("frmAlert:Proba", program.Forms("Proba"))
        Assert.Contains(text, ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")))
        Assert.Contains(Directory.GetFiles(Path.Combine(ProgramHost.Folder, "LOG"), "*.txt"), Function(f) ProgramHost.ReadShared(f).Contains(text))
        program.CloseForms("frmAlert")
    End Sub

    ' T2 "Podesi IP": SocketIP set back to localhost:8888, the restart alert, and the updater run
    ' with 1111, which stops the process RalviDexGear and starts the program again.
    <Fact>
    Public Sub SetIpStoresTheAddressAndRestartsThroughTheUpdater()
        Dim program As ProgramHost = ProgramHost.Program()
        ProgramHost.Query("settings.db", "UPDATE Predefinisano SET Value = 'localhost:8889', Opis = 'Adresa' WHERE Key = 'SocketIP'")
        Dim running As Process = ProgramHost.Run(ProgramHost.Folder, "StubServers.exe", "update 8095 " & Path.GetTempPath())
        Try
            ProgramHost.Request("GET / HTTP/1.1" & vbCrLf & vbCrLf, 8095)
            program.Click("Podesi IP")
            Assert.Equal("localhost:8888", program.Setting("SocketIP"))
            Assert.Equal("Adresa", ProgramHost.Query("settings.db", "SELECT Opis FROM Predefinisano WHERE Key = 'SocketIP'").Trim())
            Assert.True(running.WaitForExit(20000))
            Assert.True(ProgramHost.WaitFor(Function() ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")).Contains("Secket server zahteva restart!"), 10))
        Finally
            If Not running.HasExited Then running.Kill()
            ' The program the updater started, beside the one the tests run. Gone before the next
            ' test: its listener shares port 8888 (Mono's ReuseAddress), and a request it took
            ' would be reset.
            For i As Integer = 1 To 50
                Dim started As Process = Process.GetProcesses().FirstOrDefault(Function(p) File.Exists("/proc/" & p.Id & "/cmdline") AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("RALVIDEXGear.exe"))
                If started IsNot Nothing Then
                    started.Kill()
                    started.WaitForExit()
                    Exit For
                End If
                Threading.Thread.Sleep(200)
            Next
        End Try
    End Sub
End Class
