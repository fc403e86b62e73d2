''' <summary>
''' Appends one line per call to lpfr_log.txt in the application folder, but only while the switch
''' file tolog_lpfr.txt exists there. Each line holds the time, source file, method and line number
''' of either the caller of Log or the throw site of the exception given to LogException, then the
''' message.
''' </summary>
Public Class Logger
    Private Shared logFile As String = My.Application.Info.DirectoryPath & "\lpfr_log.txt"

    Private Shared iniFile As String = My.Application.Info.DirectoryPath & "\tolog_lpfr.txt"

    Public Shared Sub Log(ByVal message As String)
        Try
            ' If the existence check itself throws, the exception is swallowed and logging goes
            ' on.
            If System.IO.File.Exists(iniFile) <> True Then
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        Dim stackTrace As New StackTrace(True)
        Dim frame As StackFrame = stackTrace.GetFrame(1)

        Dim lineNumber As Integer = frame.GetFileLineNumber()
        Dim fileName As String = System.IO.Path.GetFileName(frame.GetFileName())
        Dim methodName As String = frame.GetMethod().Name

        Dim logMessage As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} | {1} | {2} | Line {3} | {4}",
                                                  Date.Now, fileName, methodName, lineNumber, message)

        ' AppendAllText creates the log file on first use.
        System.IO.File.AppendAllText(logFile, logMessage & Environment.NewLine)
    End Sub

    Public Shared Sub LogException(ByVal ex As Exception)
        Try
            If System.IO.File.Exists(iniFile) <> True Then
                Exit Sub
            End If
        Catch ex1 As Exception

        End Try
        Dim stackTrace As New StackTrace(ex, True)
        ' Frame 0 of an exception's trace is where it was thrown; an exception that was never
        ' thrown has no frames, hence the null-conditional reads falling back to 0 and Nothing.
        Dim frame As StackFrame = stackTrace.GetFrame(0)

        Dim lineNumber As Integer = If(frame?.GetFileLineNumber(), 0)
        Dim fileName As String = System.IO.Path.GetFileName(frame?.GetFileName())
        Dim methodName As String = frame?.GetMethod()?.Name

        ' Only the message is written, not the stack or inner exceptions.
        Dim logMessage As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} | {1} | {2} | Line {3} | EX: {4}",
                                                  Date.Now, fileName, methodName, lineNumber, ex.Message)

        System.IO.File.AppendAllText(logFile, logMessage & Environment.NewLine)
    End Sub

End Class
