''' <summary>
''' The program's window, opened from the tray's "Otvori": it shows the device's state. "Zatvori"
''' closes it; "Izlaz" closes it with DialogResult.Abort, which ends the program.
''' </summary>
Public Class frmMain
    Inherits Form

    Private lblStatus As New Label
    Private btnClose As New Button
    Private btnExit As New Button

    Public Sub New()
        Name = "frmMain"
        Text = APPNAME
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 200)
        lblStatus.SetBounds(12, 12, 396, 140)
        btnClose.SetBounds(236, 162, 80, 28)
        btnClose.Text = "Zatvori"
        btnClose.DialogResult = DialogResult.Cancel
        btnExit.SetBounds(328, 162, 80, 28)
        btnExit.Text = "Izlaz"
        btnExit.DialogResult = DialogResult.Abort
        CancelButton = btnClose
        Controls.AddRange(New Control() {lblStatus, btnClose, btnExit})
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lblStatus.Text = "UID: " & ESDC_UID & vbCrLf &
            "PIB: " & ESDC_PIB & vbCrLf &
            ESDC_cert_O & vbCrLf & ESDC_cert_OU & vbCrLf &
            "PIN: " & If(_PIN = "", "nije unet", "unet") & vbCrLf &
            "Verzija SE: " & SE_VERSION & vbCrLf & sCurVersion
    End Sub
End Class
