' Starts one of the stand-in servers of stubs/, each on 127.0.0.1 at the address its arguments name:
'   StubServers.exe update <port> <folder>
'   StubServers.exe taxcore <port> <commands file> [token lifetime in seconds]
'   StubServers.exe licence <port>
'   StubServers.exe printer <port> <folder>
'   StubServers.exe vsdc <port>
Imports System.Net
Imports System.Net.Sockets

Public Module Main

    Sub Main(ByVal args As String())
        Select Case args(0)
            Case "update"
                UpdateServer.Run(CInt(args(1)), args(2))
            Case "licence"
                LicenceServer.Run(CInt(args(1)))
            Case "printer"
                PrinterServer.Run(CInt(args(1)), args(2))
            Case "vsdc"
                VsdcServer.Run(CInt(args(1)))
            Case "taxcore"
                TaxCoreServer.Run(CInt(args(1)), args(2), If(args.Length > 3, CInt(args(3)), 3600))
        End Select
    End Sub

    ' Answers an HTTP request with a status and a JSON text.
    Sub Answer(ByVal context As HttpListenerContext, ByVal status As Integer, ByVal text As String)
        Dim bytes As Byte() = Global.System.Text.Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    ' Accepts connections on 127.0.0.1:port and hands each to handler on its own thread.
    Sub Listen(ByVal port As Integer, ByVal handler As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub()
                                              Using client
                                                  handler(client)
                                              End Using
                                          End Sub)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module
