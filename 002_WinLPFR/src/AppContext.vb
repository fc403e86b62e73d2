' Runs the program as a notification-area icon with a context menu instead of a main window. The
' constructor builds the menu and icon. MainMenu_Opening refreshes each item's enabled and checked
' state from shared globals every time the menu opens. The click handlers flip those globals,
' persist them through settingsSQLLManipulation, or start a thread that calls
' Main.ChechAppStatus(True).
Imports System.Threading

Public Class AppContext
    Inherits ApplicationContext

    Public WithEvents Tray As NotifyIcon

    Private WithEvents MainMenu As ContextMenuStrip
    Private WithEvents mnuDisplayForm, mnuPin As ToolStripMenuItem
    Private WithEvents mnuSep1 As ToolStripSeparator
    Private WithEvents mnuExit, mnuStatus, mnuNotify, mnuKomande, mnuPopUp, mnuIP As ToolStripMenuItem
    Private WithEvents HTTPBW As System.ComponentModel.BackgroundWorker = New System.ComponentModel.BackgroundWorker()

    Public Sub New()
        Application.EnableVisualStyles()
        mnuPin = New ToolStripMenuItem("Unos PIN-a")
        mnuDisplayForm = New ToolStripMenuItem("Otvori")
        mnuStatus = New ToolStripMenuItem("Status")
        mnuKomande = New ToolStripMenuItem("Preuzmi komande")
        mnuNotify = New ToolStripMenuItem("Notifikacije")
        mnuSep1 = New ToolStripSeparator()
        mnuExit = New ToolStripMenuItem("Otkaži")
        mnuPopUp = New ToolStripMenuItem("Standardne poruke")
        mnuIP = New ToolStripMenuItem("Podesi IP")

        MainMenu = New ContextMenuStrip()
        ' Items appear top to bottom in this array order, with the separator setting the exit item
        ' apart from the rest.
        MainMenu.Items.AddRange(New ToolStripItem() {mnuPin, mnuIP, mnuDisplayForm, mnuStatus, mnuKomande, mnuNotify, mnuPopUp, mnuSep1, mnuExit})
        Tray = New NotifyIcon()
        Tray.Icon = My.Resources.ring
        Tray.ContextMenuStrip = MainMenu
        Tray.Text = "Formless tray application"
        Tray.Visible = True
        ' The tooltip shown is APPNAME, because this assignment replaces the text set just above.
        Tray.Text = APPNAME
        Tray.Visible = True
    End Sub

    Private Sub AppContext_ThreadExit(
    ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Me.ThreadExit
        ' Hiding the icon before the thread ends keeps it from lingering in the notification area
        ' after the program exits.
        Tray.Visible = False
    End Sub

    Private Sub mnuDisplayForm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDisplayForm.Click
        ' ShowDialog is modal, so this handler does not return until the Main form closes.
        Main.ShowDialog()
    End Sub

    Private Sub mnuKomande_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuKomande.Click
        Dim es As New ESDCFixture(1)
        ' Commands are fetched only when _INTERNET is "X". A result of "2" queues a red error
        ' alert asking the user to transfer the commands by hand, and the fixture is disposed in
        ' both cases.
        If _INTERNET = "X" Then
            If es.GetInitCommands() = "2" Then oAlerts.Enqueue(New AlertBase("ESDC Commands", frmAlert.enmType.eError, "Došlo je do greške." & vbNewLine & "Komande morate da prebacite ručno.", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
        End If
        es.Dispose()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.Click
        Main.ExitApplication()
    End Sub

    Private Sub mnuNotify_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuNotify.Click
        bStopAllAlerts = Not bStopAllAlerts
        Dim s As New settingsSQLLManipulation()

        ' The stored value packs both flags, alerts-stopped first and pop-up second. For example,
        ' alerts stopped with pop-ups off gives "10". mnuPopUp_Click writes the same layout, so
        ' the two must keep this order.
        s.UpdatePredefinisano("msgboxes", IIf(bStopAllAlerts, "1", "0") & IIf(bPopUp, "1", "0"), "")
    End Sub
    Private Sub mnuStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStatus.Click
        Dim fr As New frmAlert
        fr.showAlert("Status aplikacije", frmAlert.enmType.eMenu, "Pokrenite aplikaciju za više opcija!", Color.Aqua, frmAlert.enmActionAfther.eMedium, "", frmAlert.enmTipSlike.eNone)
        ' The status check runs on its own thread so the menu closes without waiting for it.
        Dim t As New Thread(Sub() Main.ChechAppStatus(True))
        t.Start()
    End Sub

    Public Sub Tray_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Tray.Click
        ' A click sets bMakeHttpRequest only on computers whose name contains "ZMRC3".
        If My.Computer.Name.Contains("ZMRC3") Then
            bMakeHttpRequest = True
            If Not HTTPBW.IsBusy Then Exit Sub
        End If
    End Sub

    Private Sub Tray_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles Tray.DoubleClick
        Dim t As Thread
        ' The "meni" marker in oUniqueAlert limits the status alert to one showing while the
        ' marker remains. The status check itself is skipped whenever bPopUp is set.
        If oUniqueAlert.Contains("meni") Then
        Else
            Dim fr As New frmAlert
            fr.showAlert("Status aplikacije", frmAlert.enmType.eMenu, "Pokrenite aplikaciju za više opcija!", Color.Aqua, frmAlert.enmActionAfther.eMedium, "", frmAlert.enmTipSlike.eNone)
            oUniqueAlert.Add("meni")
        End If

        If bPopUp Then Exit Sub

        t = New Thread(Sub() Main.ChechAppStatus(True))
        ' A single-threaded apartment lets the check create Windows Forms windows or use COM
        ' components that need STA.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
    End Sub

    Private Sub Tray_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Tray.MouseClick

    End Sub

    Private Sub Tray_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Tray.MouseDoubleClick

    End Sub

    Private Sub mnuPin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPin.Click
        bCheckPINMain = True
    End Sub

    Private Sub MainMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MainMenu.Opening

        mnuPin.Enabled = True

        ' PIN entry stays enabled only when V_E_SDC is not 1, IsCardInserted is true and _PIN is
        ' still empty.
        If V_E_SDC = 1 Then
            mnuPin.Enabled = False
        Else
            If IsCardInserted Then
                If _PIN = "" Then
                Else
                    mnuPin.Enabled = False
                End If

            Else
                mnuPin.Enabled = False
            End If
        End If
        ' The commands item is enabled exactly when a PIN is held, so with a card inserted and
        ' V_E_SDC not 1 it is the reverse of the PIN item.
        mnuKomande.Enabled = Not (_PIN = "")

        mnuPopUp.Checked = bPopUp
        ' The notification item is checked when alerts are on, the inverse of bStopAllAlerts.
        mnuNotify.Checked = Not bStopAllAlerts

    End Sub

    Private Sub HTTPBW_DoWork(ByVal sender As System.Object, _
     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles HTTPBW.DoWork
        ' DoWork runs on a thread-pool thread, and bMakeHttpRequest is set only after Main.ATRCard
        ' returns without throwing.
        Main.ATRCard()
        bMakeHttpRequest = True

    End Sub

    Private Sub mnuPopUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPopUp.Click
        bPopUp = Not bPopUp
        Dim s As New settingsSQLLManipulation()

        s.UpdatePredefinisano("msgboxes", IIf(bStopAllAlerts, "1", "0") & IIf(bPopUp, "1", "0"), "")
    End Sub

    Private Sub mnuIP_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuIP.Click
        Dim X_IP As String = ""
        Dim answer As Integer = 0

        ' The socket address is always localhost:8888. It is saved under SocketIP before the
        ' status thread starts, then a restart alert is queued and the updater in the application
        ' folder is launched with the argument "1111".
        X_IP = "localhost:8888"



        With New settingsSQLLManipulation()

            .UpdatePredefinisano("SocketIP", X_IP, "")

        End With

        Dim t As New Thread(Sub() Main.ChechAppStatus(True))
        t.Start()


        oAlerts.Enqueue(New AlertBase("Restart", frmAlert.enmType.eInfo, "Secket server zahteva restart!", Color.HotPink, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eShort))
        Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "RalviDexUpdater.exe"), "1111")
    End Sub
End Class
