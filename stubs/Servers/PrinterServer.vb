' Stand-in for the receipt printer: a raw network printer (as on port 9100) behind the CUPS queue
' that the program's setting XPOS names. Each job that CUPS sends over a connection is kept whole
' as a file of one folder, in the order they came.
Imports System.IO

Public Module PrinterServer

    Private Jobs As Integer

    Sub Run(ByVal port As Integer, ByVal folder As String)
        Directory.CreateDirectory(folder)
        Listen(port, Sub(client)
                         Dim job As String = Path.Combine(folder, Now.ToString("yyyyMMddHHmmss") & "-" & Threading.Interlocked.Increment(Jobs) & ".prn")
                         Using output As FileStream = File.Create(job & ".part")
                             client.GetStream().CopyTo(output)
                         End Using
                         File.Move(job & ".part", job)
                     End Sub)
    End Sub
End Module
