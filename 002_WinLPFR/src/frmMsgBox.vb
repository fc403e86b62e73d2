''' <summary>
''' A modal message: shows sMsg until OK is pressed.
''' </summary>
Public Class frmMsgBox
    Inherits Form

    ''' <summary>
    ''' sMsg must be set before the window is shown, because Load copies it to the label only once.
    ''' </summary>
    Public sMsg As String = ""
    Private lblMsg As New Label
    Private WithEvents btnOK As New Button

    Public Sub New()
        Text = APPNAME
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ClientSize = New Size(380, 150)
        lblMsg.SetBounds(12, 12, 356, 90)
        btnOK.SetBounds(288, 112, 80, 28)
        btnOK.Text = "OK"
        ' When the window is shown modally, this closes it and returns OK without a click handler.
        btnOK.DialogResult = DialogResult.OK
        AcceptButton = btnOK
        Controls.AddRange(New Control() {lblMsg, btnOK})
    End Sub

    Private Sub frmMsgBox_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lblMsg.Text = sMsg
    End Sub
End Class
