' Stand-in for tk.exe, the outside helper that gets the program a token from the tax authority.
' Started as tk.exe "PIN#URL#port", it asks URL/api/v3/sdc/token and writes the answer, whose
' first two JSON values are the token and its expiry, to tk.txt beside the program. When the
' server can't be reached, the old tk.txt goes.
Imports System.IO
Imports System.Net

Module Tk
    Sub Main(ByVal args As String())
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tk.txt")
        Dim url As String = args(0).Split("#"c)(1)
        Using client As New WebClient()
            client.Encoding = Text.Encoding.UTF8
            Try
                IO.File.WriteAllText(file, client.DownloadString(url & "/api/v3/sdc/token"))
            Catch ex As WebException
                IO.File.Delete(file)
            End Try
        End Using
    End Sub
End Module
