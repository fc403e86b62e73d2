Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>Requests as they reach the listener through HTTPHeader.</summary>
Public Class ListenerTests

    ' A body split over two packets is read whole; a line that is not HTTP gets the listener's 400.
    <Fact>
    Public Sub RequestsAreReadWholeOrRefused()
        ProgramHost.Program()
        Using client As New TcpClient("127.0.0.1", 8888)
            Dim first As Byte() = Encoding.UTF8.GetBytes("POST /api/v3/pin HTTP/1.1" & vbCrLf & "Content-Length: 4" & vbCrLf & vbCrLf & "12")
            client.GetStream().Write(first, 0, first.Length)
            Threading.Thread.Sleep(500)
            client.GetStream().Write(Encoding.UTF8.GetBytes("34"), 0, 2)
            Assert.EndsWith("""0100""", New IO.StreamReader(client.GetStream(), Encoding.UTF8).ReadToEnd())
        End Using
        Assert.StartsWith("HTTP/1.1 400 Bad Request", ProgramHost.Request("hello" & vbCrLf & vbCrLf))
    End Sub
End Class
