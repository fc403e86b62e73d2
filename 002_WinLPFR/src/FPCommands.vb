' Holds one command with its numeric code, its original and converted text, and its response, all
' set together in the constructor.
Imports System.Management
Imports System.Timers

Public Class FPCommands
    Public eComand As Integer
    Public sOriginalCommand As String
    Public sCommand As String
    Public sResponse As String
    Public Sub New(_eComand As Integer, _sOriginalCommand As String, _sCommand As String, _sresponse As String)
        Me.eComand = _eComand
        Me.sCommand = _sCommand
        Me.sResponse = _sresponse
        Me.sOriginalCommand = _sOriginalCommand
    End Sub
    Public Overrides Function ToString() As String
        ' For example, code 3 with "A", "B" and "ok" gives "3 A B response: ok".
        Return eComand & " " & sOriginalCommand & " " & sCommand & " response: " & sResponse
    End Function

End Class
