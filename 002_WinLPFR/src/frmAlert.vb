Imports System.Threading

''' <summary>
''' A small notification window at the bottom right of the screen. showAlert returns at once: the
''' window runs on a thread of its own, so worker threads may call it too, and it closes itself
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
        Dim t As New Thread(Sub()
                                tmrClose.Start()
                                Application.Run(Me)
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub tmrClose_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrClose.Tick
        tmrClose.Stop()
        Close()
    End Sub

    Private Sub frmAlert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        Close()
    End Sub
End Class
