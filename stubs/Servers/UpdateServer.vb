' Stand-in for the update server that the updater (003_AlviNo) asks: it serves the files of one
' folder over HTTP with their real length and date (Last-Modified), which the updater reads.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Module UpdateServer

    Sub Run(ByVal port As Integer, ByVal folder As String)
        Listen(port, Sub(client) Serve(client, folder))
    End Sub

    Private Sub Serve(ByVal client As TcpClient, ByVal folder As String)
        Dim stream As NetworkStream = client.GetStream()
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim requestLine As String = reader.ReadLine()
        Do While reader.ReadLine() <> ""
        Loop
        Dim parts() As String = requestLine.Split(" "c)
        Dim path As String = IO.Path.Combine(folder, IO.Path.GetFileName(Uri.UnescapeDataString(parts(1))))
        Dim head As New StringBuilder()
        Dim body() As Byte = {}
        If File.Exists(path) Then
            body = File.ReadAllBytes(path)
            head.Append("HTTP/1.1 200 OK" & vbCrLf)
            head.Append("Content-Length: " & body.Length & vbCrLf)
            head.Append("Content-Type: application/octet-stream" & vbCrLf)
            head.Append("Accept-Ranges: bytes" & vbCrLf)
            head.Append("Server: StubServers" & vbCrLf)
            head.Append("Last-Modified: " & File.GetLastWriteTimeUtc(path).ToString("r") & vbCrLf)
            head.Append("Date: " & DateTime.UtcNow.ToString("r") & vbCrLf)
        Else
            head.Append("HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf)
        End If
        head.Append("Connection: close" & vbCrLf & vbCrLf)
        Dim headBytes() As Byte = Encoding.ASCII.GetBytes(head.ToString())
        stream.Write(headBytes, 0, headBytes.Length)
        If parts(0) <> "HEAD" Then stream.Write(body, 0, body.Length)
    End Sub
End Module
