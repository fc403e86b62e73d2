Imports System.Threading

''' <summary>
''' A small notification window at the bottom right of the screen. showAlert returns at once: the
''' window is shown on the tray's thread, so worker threads may call it too, and it closes itself
''' after a short, medium or long time.
''' </summary>
Public Class frmAlert
    Inherits Form

    Enum enmType
        eConnection
        eProvera
        ePIN
        eNovaV
        eMenu
        eRestart
        eError
        eSuccess
        eWarning
        eInfo
    End Enum

    Enum enmTipSlike
        eNone
        eExplain
    End Enum

    Enum enmActionAfther
        eShort
        eMedium
        eLong
    End Enum

    Private lblTitle As New Label
    Private lblText As New Label
    Private lblExplain As New Label
    Private WithEvents tmrClose As New System.Windows.Forms.Timer

    ' The tray's own thread, which shows every alert whichever thread asks (Sub Main sets it).
    Public Shared UiThread As SynchronizationContext

    Public Sub New()
        Name = "frmAlert"
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        Size = New Size(320, 110)
        BackColor = Color.White
        lblTitle.SetBounds(12, 8, 296, 20)
        lblTitle.Font = New Font(Font, FontStyle.Bold)
        lblText.SetBounds(12, 30, 296, 50)
        lblExplain.SetBounds(12, 82, 296, 20)
        lblExplain.ForeColor = Color.Gray
        Controls.AddRange(New Control() {lblTitle, lblText, lblExplain})
    End Sub

    Public Sub showAlert(ByVal sTitle As String, ByVal eType As enmType, ByVal sText As String, ByVal oColor As Color, ByVal eAction As enmActionAfther, ByVal sExplain As String, ByVal eSlika As enmTipSlike)
        Text = sTitle
        lblTitle.Text = sTitle
        lblTitle.ForeColor = If(oColor = Color.White, Color.Black, oColor)
        lblText.Text = sText
        lblExplain.Text = If(eSlika = enmTipSlike.eExplain, sExplain, "")
        Select Case eAction
            Case enmActionAfther.eShort
                tmrClose.Interval = 3000
            Case enmActionAfther.eMedium
                tmrClose.Interval = 6000
            Case Else
                tmrClose.Interval = 12000
        End Select
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Location = New Point(area.Right - Width - 10, area.Bottom - Height - 10)
        UiThread.Post(Sub(state)
                          tmrClose.Start()
                          Show()
                      End Sub, Nothing)
    End Sub

    Private Sub tmrClose_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrClose.Tick
        tmrClose.Stop()
        Close()
    End Sub

    Private Sub frmAlert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        Close()
    End Sub
End Class
