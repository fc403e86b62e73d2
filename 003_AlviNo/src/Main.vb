' Defines a WebClient whose requests time out after 15 seconds, and an entry point that shows a
' modal frmUpdateExe dialog set up from the first command-line argument.
Imports System.Net

Public Class MyWebClient
    Inherits WebClient
    Protected Overrides Function GetWebRequest(ByVal uri As Uri) As WebRequest
        Dim w As WebRequest = MyBase.GetWebRequest(uri)
        ' Timeout is in milliseconds, so 15000 is 15 seconds.
        w.Timeout = 15000
        Return w
    End Function
End Class

Module Main
    <STAThread()> _
    Sub Main(ByVal args As String())
        Dim f As frmUpdateExe = New frmUpdateExe
        f._PUMPID = 1
        f.EXEdate = Now
        ' Running with no arguments makes args(0) throw IndexOutOfRangeException before the dialog
        ' opens.
        f.sWEBLocation = args(0)
        f.ShowDialog()
    End Sub
End Module
