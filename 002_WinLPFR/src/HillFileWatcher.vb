''' <summary>
''' Extends the file-system watcher with a public field holding a file name.
''' </summary>
Public Class HillFileWatcher
    Inherits System.IO.FileSystemWatcher
    Public sFileName As String
End Class
