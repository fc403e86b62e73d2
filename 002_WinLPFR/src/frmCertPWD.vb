''' <summary>
''' The PIN window: takes the card's 4-digit PIN and verifies it through
''' Manipulation.VerifyPINfromPOS, which closes this window when the PIN is accepted.
''' </summary>
Public Class frmCertPWD
    Inherits Form

    Private lblPIN As New Label
    Private txtPIN As New TextBox
    Private lblAnswer As New Label
    Private WithEvents btnOK As New Button

    Public Sub New()
        Name = "frmCertPWD"
        Text = "Unos PIN-a"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ClientSize = New Size(300, 130)
        lblPIN.SetBounds(12, 16, 120, 20)
        lblPIN.Text = "PIN kartice:"
        txtPIN.SetBounds(140, 12, 80, 24)
        ' MaxLength stops typing or pasting beyond four characters, but nothing here checks that
        ' they are digits.
        txtPIN.MaxLength = 4
        txtPIN.PasswordChar = "*"c
        txtPIN.Name = "txtPIN"
        btnOK.SetBounds(208, 90, 80, 28)
        btnOK.Text = "OK"
        btnOK.Name = "btnOK"
        lblAnswer.SetBounds(12, 50, 276, 36)
        lblAnswer.Name = "lblAnswer"
        ' Enter in the text box runs btnOK_Click too.
        AcceptButton = btnOK
        Controls.AddRange(New Control() {lblPIN, txtPIN, lblAnswer, btnOK})
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim sAnswer As String = Manipulation.VerifyPINfromPOS(txtPIN.Text, True)
        ' VerifyPINfromPOS may already have closed and disposed this window, and touching
        ' lblAnswer afterwards would throw.
        If IsDisposed Then Exit Sub
        ' Only "0100" counts as accepted; any other answer is shown as a rejection, with its code
        ' in front.
        lblAnswer.Text = sAnswer & " " & If(sAnswer = "0100", "PIN je prihvaćen.", "PIN nije prihvaćen.")
        ' Selecting the text lets the next PIN overwrite the rejected one.
        txtPIN.SelectAll()
    End Sub
End Class
