Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports WinLPFR.HTTPParserConsole
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports HillDotMatrix.Alsavio.ESDC
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Thread
Imports System.ServiceModel.Dispatcher

Public Class SynchronousSocketListener

    ' Incoming data from the client.
    Dim data As String = ""
    ''' <summary>
    ''' Address text given to the socket-mode constructor. A value with four dot-separated parts is
    ''' matched against this host's DNS addresses; "localhost" in any casing maps to the loopback
    ''' address; any other value leaves no listener.
    ''' </summary>
    Dim localIP As String
    ''' <summary>
    ''' Port kept as text. It is converted implicitly when each IPEndPoint is built, so a
    ''' non-numeric value throws inside the constructor.
    ''' </summary>
    Dim sPort As String

    ''' <summary>
    ''' Assigned only when the dotted address was found among the host's DNS addresses or is
    ''' 127.0.0.1. It stays Nothing on the "localhost" path and whenever the address is rejected.
    ''' </summary>
    Public hostEntry As IPHostEntry
    ''' <summary>
    ''' Built by the constructor and bound by StartListening. When the address is rejected it stays
    ''' Nothing, so StartListening fails at its first use of the listener and lands in its outer
    ''' catch.
    ''' </summary>
    Private localEndPoint As IPEndPoint
    ''' <summary>
    ''' Listening TCP socket owned by this instance. It is created in the constructor but not bound
    ''' until StartListening runs, so the order of calls is constructor first, then StartListening.
    ''' </summary>
    Private listener As Socket
    'SortedList Of string with date, string with guid
    Public mCubs As New SortedList(Of String, String)

    ''' <summary>
    ''' Socket-mode constructor: it only resolves the endpoint and creates the socket. Nothing
    ''' listens until StartListening is called. File mode uses the parameterless constructor
    ''' instead.
    ''' </summary>
    Public Sub New(ByVal IP As String, Port As String)
        localIP = IP
        sPort = Port

        'if eth0 or en0.
        If localIP.Split(".").Length = 4 Then
            ' Establish the local endpoint for the socket.
            Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
            ' -1 marks "no match". The loop scans every entry without stopping early, so if the
            ' address appears twice the last index wins.
            Dim index As Integer = -1
            For i = 0 To ipHostInfo.AddressList.Length - 1
                If ipHostInfo.AddressList(i).ToString = localIP Then
                    index = i
                End If
            Next

            If index = -1 Then
                If localIP = "127.0.0.1" Then
                    index = 999
                End If
            End If

            ' A dotted address that matches neither a host address nor loopback only raises an
            ' alert; listener and localEndPoint stay Nothing.
            If index = -1 Then
                oAlerts.Enqueue(New AlertBase("Socket", frmAlert.enmType.eError, "IP address not in range", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
            Else
                hostEntry = ipHostInfo
                If index = 999 Then
                    Dim ipAddress As IPAddress = IPAddress.Parse("127.0.0.1")
                    localEndPoint = New IPEndPoint(ipAddress, sPort)
                    listener = New Socket(ipAddress.AddressFamily,
                        SocketType.Stream, ProtocolType.Tcp)
                Else
                    ' The socket's address family comes from the matched DNS entry. Because
                    ' localIP has four dotted parts, this is an IPv4 address and gives an IPv4
                    ' stream socket that fits the endpoint built on the next lines.
                    Dim ipAddress As IPAddress = ipHostInfo.AddressList(index)
                    Dim ipAddress2 As IPAddress = IPAddress.Parse(localIP)
                    localEndPoint = New IPEndPoint(IPAddress.Parse(localIP), sPort)
                    ' Create a TCP/IP socket.
                    listener = New Socket(ipAddress.AddressFamily,
                        SocketType.Stream, ProtocolType.Tcp)
                End If
            End If
        Else
            ' Only the literal "localhost" is accepted here, in any casing, and it binds to
            ' loopback. Host names or IPv6 text leave the listener unset without any alert.
            If localIP.ToLower = "localhost" Then
                Dim ipAddress As IPAddress = IPAddress.Parse("127.0.0.1")
                localEndPoint = New IPEndPoint(ipAddress, sPort)
                listener = New Socket(ipAddress.AddressFamily,
                    SocketType.Stream, ProtocolType.Tcp)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blocking server loop that serves one connection at a time. It reads until the request header
    ''' parses, dispatches through ObradiZahtev and RequstType, then closes the connection. It
    ''' returns only after bind, listen or accept throws, and then waits for console input.
    ''' </summary>
    Public Sub StartListening()
        ' The upper bound is 10230, so the buffer holds 10231 bytes. Longer requests arrive over
        ' several Receive calls and are joined in data.
        Dim bytes() As Byte = New [Byte](10230) {}
        Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)

        Dim stopwatch As New Stopwatch()
        Try
            ' Bind the socket to the local endpoint and 
            ' listen for incoming connections.
            ' On Linux a port whose last connections wait in TIME_WAIT cannot be bound again without
            ' this, so a restarted program would find its port taken for a minute.
            If Environment.OSVersion.Platform = PlatformID.Unix Then listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            ' Bind throws when the port is taken or the listener was never created. Both cases end
            ' in the outer catch, which prints the exception.
            listener.Bind(localEndPoint)
            ' Up to 20 connections can wait in the backlog while the loop is busy with the current
            ' one.
            listener.Listen(20)

            While True
                Console.WriteLine("Waiting for a connection...")
                ' Accept blocks until a client connects. Because the request is handled on this
                ' same thread, the next client waits until this connection is closed.
                Dim handler As Socket = listener.Accept()
                ' Cleared per connection so text from the previous client never leaks into this
                ' header parse.
                data = Nothing
                Dim oHttpHeader As HTTPHeader
                While (True)

                    Try
                        ' Receive the request from the remote device.
                        Dim bytesRec As Integer = handler.Receive(bytes)
                        ' Each chunk is appended and the whole accumulated text is parsed again
                        ' below. The header object therefore always reflects everything received
                        ' on this connection so far.
                        data &= Encoding.UTF8.GetString(bytes, 0, bytesRec)
                        Console.WriteLine(listener.ProtocolType)
                        'We have full message
                        oHttpHeader = New HTTPHeader(data)

                        ' Reading stops when HTTPHeader reports Method "0" or "1", or a method
                        ' value longer than three characters (the form later searched for paths
                        ' such as "/pin "). Any other value reads more data. A receive or parse
                        ' exception also ends the loop.
                        If oHttpHeader.Method = "0" Or oHttpHeader.Method = "1" Or oHttpHeader.Method.Length > 3 Then Exit While
                    Catch ex As Exception
                        Exit While
                    End Try 'read big data
                End While

                'First parse the header

                Try
                    ' Requests that ObradiZahtev rejects get a 9950 error body and never reach
                    ' RequstType.
                    If ObradiZahtev(oHttpHeader.Method) Then

                        ' These three paths use the smart card, so they first wait for RUNESDC to
                        ' clear. This class raises that shared flag around its own ESDCFixture
                        ' work, and other code reading it can hold it too.
                        If oHttpHeader.Method.Contains("/pin ") Or oHttpHeader.Method.Contains("/invoices ") Or oHttpHeader.Method.Contains("/status ") Then
                            Dim timer As DateTime = Now
                            ' Busy-wait of about three seconds. DateDiff counts whole seconds, so
                            ' the loop ends once the second count reaches 3 or the flag drops.
                            While RUNESDC = True And DateDiff(DateInterval.Second, timer, Now) < 3

                            End While

                            ' The card is still busy after the wait, so the client gets a CardBusy
                            ' error. bERROR is True, so Send replies with a 400 status.
                            If RUNESDC = True Then
                                Send(handler, ObradiErrorMessage(",9930 CardBusy"), , True)
                            Else
                                ' Header fields 52 and 53 fill RequstType's sPAC and sRequestID
                                ' parameters, in that order.
                                RequstType(handler, oHttpHeader.Method, oHttpHeader.StringData, oHttpHeader.HTTPField.Item(52).ToString, oHttpHeader.HTTPField.Item(53).ToString)
                            End If
                        Else
                            ' Methods "1" and "-1" get the "-1q" marker, which Send turns into a
                            ' 400 reply with a one-space body.
                            If oHttpHeader.Method = "1" Or oHttpHeader.Method = "-1" Then

                                Send(handler, "-1q")
                            Else
                                RequstType(handler, oHttpHeader.Method, oHttpHeader.StringData, oHttpHeader.HTTPField.Item(52).ToString, oHttpHeader.HTTPField.Item(53).ToString)
                            End If
                        End If
                    Else
                        Send(handler, ObradiErrorMessage(",9950 NoSuchMethod"))
                    End If
                Catch ex As Exception
                    ' Any exception during dispatch clears the card flag first, so a failed
                    ' request cannot leave the card marked busy for later requests. The client
                    ' then gets a 400.
                    RUNESDC = False
                    Send(handler, "-1q")
                End Try
                ' The flag is cleared and the socket shut down after every request. Each
                ' connection therefore carries exactly one request, even though Send's headers
                ' advertise Keep-Alive.
                RUNESDC = False
                handler.Shutdown(SocketShutdown.Both)
                handler.Close()
            End While

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
        ' Reached only after the listening loop has failed. The flag is cleared, then the thread
        ' blocks on console input.
        RUNESDC = False
        Console.WriteLine(ControlChars.Lf + "Press ENTER to continue...")
        Console.Read()

    End Sub

    ''' <summary>
    ''' Delivers a response in one of two ways. A Socket handler gets an HTTP reply. A String
    ''' handler is the name of a request file, and the response is written into the exchange folder
    ''' in the format set by Files_FileExtension. Afterwards sApi can trigger follow-up work:
    ''' "invoiceNumber-…" for every tenth invoice, and "pin" for the daily checks.
    ''' </summary>
    Private Sub Send(ByVal handler As Object, ByVal data As String, Optional ByVal sRequestID As String = "", Optional ByVal bERROR As Boolean = False, Optional ByVal bHeader As Boolean = True, Optional ByVal sApi As String = "")
        RUNTIMER = True
        If (TypeOf handler Is Socket) Then
            Dim headerstring = "200 OK"

            ' A Nothing body becomes a fixed JSON error with code 9928 and a 400 status, so the
            ' client still receives valid JSON.
            If data Is Nothing Then
                Logger.Log("data")
                data = "{'message': 'Socket Error.','modelState': [{'property': 'response','errors': ['9928']}]}".Replace("'", """")
                headerstring = "400 Bad Request"
            End If

            ' When bERROR is set, the status follows the body text: "Pin Code Required" gives 401,
            ' "NoSuchMethod" gives 405, and anything else gives 400. Without bERROR the status
            ' stays 200 whatever the body says.
            If bERROR = True Then
                If data.Contains("Pin Code Required") Then
                    headerstring = "401 Unauthorized"
                Else
                    If data.Contains("NoSuchMethod") Then
                        headerstring = "405 Method Not Allowed"
                    Else
                        headerstring = "400 Bad Request"
                    End If
                End If
            End If
            sRequestID = ""

            ' No Content-Length header is sent here. The client finds the end of the body when
            ' StartListening closes the connection after this reply.
            Dim str As String = "HTTP/1.1 " & headerstring & vbCrLf &
             "Content-Type: application/json;charset=utf-8" & vbCrLf &
             "Expect: 100-continue" & vbCrLf &
             "Accept: application/json" & vbCrLf &
             "Accept-Language: sr-Cyrl-rs" & vbCrLf &
             "Connection: Keep-Alive" & vbCrLf &
             IIf(sRequestID <> "", sRequestID & vbCrLf, "") & vbCrLf

            ' "-1q" is an internal marker, not a body. It becomes a 400 header followed by a
            ' single space.
            If data.ToString = "-1q" Then

                str = "HTTP/1.1 400 Bad Request" & vbCrLf &
                "Content-Type: application/json;charset=utf-8" & vbCrLf &
                "Expect: 100-continue" & vbCrLf &
                "Accept: application/json" & vbCrLf &
                "Accept-Language: sr-Cyrl-rs" & vbCrLf &
                "Connection: Keep-Alive" & vbCrLf &
                IIf(sRequestID <> "", sRequestID & vbCrLf, "") & vbCrLf

                data = " "
            End If

            ' "xx" is another marker: it sends a header-only reply with Content-Length 0 and
            ' Connection: Close. The generic /api/datecs/ paths use it.
            If data = "xx" Then
                str = "HTTP/1.1 " & headerstring & vbCrLf &
                "Content-Type: application/json;charset=utf-8" & vbCrLf &
                "Server: Datecs-Srv/1.0" & vbCrLf &
                "Content-Length: 0" & vbCrLf &
                "Connection: Close" & vbCrLf & vbCrLf
                data = ""
            End If
            ' Convert the string data to byte data using UTF-8 encoding.
            Dim byteData As Byte() = Encoding.UTF8.GetBytes(str & data)
            ' Begin sending the data to the remote device.
            Try
                ' Send errors are ignored, because the caller closes the connection right
                ' afterwards anyway.
                handler.Send(byteData)
                Console.WriteLine("@@@@@@@@@@@@@@@@@@@@@@@@@@@")
            Catch ex As Exception

            End Try

        End If

        ' File mode: handler holds the name of the request file, and the response is written
        ' beside it in Files_FilePath.
        If (TypeOf handler Is String) Then
            'Save to disk
            If Files_FileExtension = "json" Then
                ' Content-Length is data.Length, which counts characters rather than UTF-8 bytes.
                ' A request id, when present, follows after an extra line break.
                Dim textFinal As String = "HTTP/1.1 200 OK" & vbCrLf &
                    "Content-Type: application/json" & vbCrLf &
                    "Content-Length: " & CStr(data.Length) & vbCrLf &
                    "Expect: 100-continue" & vbCrLf &
                    "Accept: application/json" & vbCrLf &
                    "Connection: Keep-Alive" & vbCrLf &
                    IIf(sRequestID <> "", vbCrLf & sRequestID, "") & vbCrLf & vbCrLf
                Console.WriteLine("Response " & vbCrLf & textFinal & data)
                ' bHeader is False when the request file itself carried no HTTP request line. In
                ' that case only the JSON body is written.
                If bHeader = False Then
                    textFinal = ""
                End If
                Try
                    ' The "response_" prefix matters: OnChangedOK skips names that start with
                    ' "response", so writing this file does not trigger a new request.
                    File.WriteAllText(Files_FilePath & "\response_" & handler, textFinal & data)

                Catch ex As Exception

                End Try

            End If
            ' txt mode writes only a status line to out.txt: "FAIL" on error, otherwise "PASS"
            ' followed by the two parts of invoiceCounter.
            If Files_FileExtension = "txt" Then
                If bERROR = True Then
                    File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                Else
                    Dim oJson = CType(JsonConvert.DeserializeObject(data), JObject)
                    ' The last two characters of invoiceCounter are dropped, then the rest is
                    ' split on "/". For example, "15/27AB" becomes "15/27" and out.txt receives
                    ' "PASS,27,15". A missing token throws back to the caller.
                    Dim sPomON = oJson.SelectToken("invoiceCounter").ToString.Substring(0, oJson.SelectToken("invoiceCounter").ToString.Length - 2)
                    File.WriteAllText(Files_FilePath & "/out.txt", "PASS," & sPomON.Split("/")(1) & "," & sPomON.Split("/")(0))
                End If

            End If
            ' hcp xml mode writes an empty marker file. Its name is the request file name with
            ' "RAC_" and "xml" removed, ending in .ERR or .OK.
            If Files_FileExtension = "hcp xml" Then

                If bERROR Then
                    File.WriteAllText(Files_FilePath & "/" & handler.ToString.Replace("RAC_", "").Replace("xml", "") & ".ERR", "")
                Else
                    File.WriteAllText(Files_FilePath & "/" & handler.ToString.Replace("RAC_", "").Replace("xml", "") & ".OK", "")
                End If

            End If

            ' xml mode converts the JSON reply to XML before writing it. A reply to a file whose
            ' name contains "pin.xml" is wrapped in a <pin> element first.
            If Files_FileExtension = "xml" Then

                'Save to disk
                Dim sPomON = ""
                If handler.ToString.Contains("pin.xml") Then
                    data = "<pin>" & data & "</pin>"
                End If
                Dim sPomAone = ""
                ' The root element name is picked from a key found in the body. Checks later in
                ' the sequence overwrite earlier ones, and a body that matches none of them is
                ' written unchanged.
                If data.ToString.Contains("isPinRequired") Then
                    sPomAone = "status"
                End If
                If data.ToString.Contains("organizationName") Then
                    sPomAone = "environment-parameters"
                End If
                If data.ToString.Contains("requestedBy") Then
                    sPomAone = "invoice"
                End If

                If sPomAone <> "" Then
                    Dim doc1 As XmlDocument = New XmlDocument()
                    ' Wrapping the reply as {"name": data} gives the converted XML a single root.
                    ' For example, {"a":1} under "invoice" becomes <invoice><a>1</a></invoice>.
                    doc1.LoadXml(JsonConvert.DeserializeXmlNode("{ '" & sPomAone & "': " & data & "}").OuterXml)
                    data = doc1.OuterXml
                End If

                Try
                    ' sPomON is always empty here, so the file holds only the (possibly converted)
                    ' data.
                    File.WriteAllText(Files_FilePath & "\response_" & handler, sPomON & data)

                Catch ex As Exception

                End Try

            End If
        End If

        Try
            ' The fourth dash-separated part of sApi is read as a number. For example,
            ' "invoiceNumber-AB-CD-120" gives 120; because 120 Mod 10 = 0, LLastinvoicenumber is
            ' set and OversoServer starts on its own thread. A part that is not a number throws
            ' and is ignored.
            If sApi.ToString.StartsWith("invoiceNumber-") Then
                Dim sGg1 = CType(sApi.ToString.Split("-")(3), Long)
                If sGg1 Mod 10 = 0 Then
                    LLastinvoicenumber = sGg1
                    Dim Thread1 = New System.Threading.Thread(Sub()
                                                                   OversoServer(False)
                                                               End Sub)
                    Thread1.Start()
                End If

            End If
        Catch ex As Exception

        End Try

        ' Follow-up work after a PIN reply. The date-keyed lists aDailyCheckOverso and
        ' aDailyCheckMoreThan5Days limit these checks to once per calendar day.
        If sApi = "pin" Then
            Try

                If aDailyCheckOverso.Contains(Now.ToString("dd-MM-yyyy")) = False Then
                    Try
                        Dim Thread1 = New System.Threading.Thread(Sub()
                                                                       OversoServer(False)
                                                                   End Sub)
                        Thread1.Start()
                    Catch ex As Exception

                    End Try
                    Try
                        ' ProveraESDC_putanje runs only outside web mode (V_E_SDC other than 1)
                        ' and when aDailyCheckOverso already has more than one entry.
                        ' RekapitulacijaDelete then runs regardless; each step ignores its own
                        ' errors.
                        If V_E_SDC <> 1 And aDailyCheckOverso.Count > 1 Then ProveraESDC_putanje(True)
                        Try
                            Dim sqlLLM As New SQLLManipulation
                            sqlLLM.RekapitulacijaDelete()
                        Catch ex As Exception

                        End Try

                    Catch ex As Exception

                    End Try


                End If

                ' Hour > 9 means the check first runs at 10:00. The first unsent file older than
                ' 72 hours records today's date and shows its age on a separate thread; for a file
                ' created 80 hours ago the message is "80". Rows whose files no longer exist are
                ' deleted from the unsent list.
                If Now.Hour > 9 Then
                    If aDailyCheckMoreThan5Days.Contains(Now.ToString("dd-MM-yyyy")) = False Then
                        Try
                            Dim dt = New SQLLManipulation().GetNeposlateFajlove(Nothing)
                            Dim dtTime = Now
                            For Each r As DataRow In dt.Rows
                                If File.Exists(_ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\\" & r(0)) Then
                                    Dim fi As IO.FileInfo = New IO.FileInfo(_ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\\" & r(0))
                                    If DateDiff(DateInterval.Hour, fi.CreationTime, Now) > 72 Then
                                        aDailyCheckMoreThan5Days.Add(Now.ToString("dd-MM-yyyy"))
                                        Dim Thread1 = New System.Threading.Thread(Sub()
                                                                                       MsgbShow(CStr(DateDiff(DateInterval.Hour, fi.CreationTime, Now)))

                                                                                   End Sub)
                                        Thread1.Start()
                                        Exit For
                                    End If
                                Else
                                    Dim sqlLLMRemove As SQLLManipulation = New SQLLManipulation
                                    sqlLLMRemove.DeleteNeposlate(CStr(r(0)))
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                    End If
                End If




            Catch ex As Exception

            End Try

        End If


    End Sub
    ''' <summary>
    ''' Sends a request to the tax core server and returns its response
    ''' </summary>
    ''' <remarks></remarks>
    Public Function VSDCRequest2(ByVal sJson As String, ByVal sCommand As String, ByVal sPac As String, ByVal sRequestID As String) As String
        ' Status-type commands are read with GET and everything else is posted, so for example
        ' "invoices" becomes a POST of sJson.
        Dim sMetod = ""
        If sCommand = "attention" Or sCommand = "status" Or sCommand = "environment-parameters" Then
            sMetod = "GET"
        Else
            sMetod = "POST"
        End If

        ' An invoice lookup moves the request id into the path and switches to GET. For example,
        ' sCommand "invoices/" with id "ABC" requests VSDC_Server & "invoices/ABC".
        If sRequestID <> "" And sCommand = "invoices/" Then
            sCommand = "invoices/" & sRequestID
            sMetod = "GET"
        End If

        'command, attention, sign, getstatus, environment-parameters
        Dim oContent = New StringContent(sJson, Encoding.UTF8, "application/json")
        ' Every call loads the client certificate from the user store by _CertificateCN and
        ' attaches it to the handler. Both the handler and the client are disposed when the call
        ' returns.
        Using Handler = New WebRequestHandler
            Handler.ClientCertificateOptions = ClientCertificateOption.Manual
            Handler.ClientCertificates.Add(LoadMyCertificate(_CertificateCN))

            Using client = New HttpClient(Handler)

                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("Accept", "application/json")
                ' The PAC header uses the caller's value, falling back to the configured
                ' _CertificatePAC when that is empty.
                client.DefaultRequestHeaders.Add("PAC", IIf(sPac <> "", sPac, _CertificatePAC))
                ' The RequestId header goes only with a plain "invoices" call. Lookups already
                ' carry the id in their path.
                If sRequestID <> "" And sCommand = "invoices" Then
                    client.DefaultRequestHeaders.Add("RequestId", sRequestID)
                End If
                Dim sRet = ""

                'make request
                If (sMetod = "POST") Then
                    ' The body text is returned whatever the HTTP status is. Network errors are
                    ' not caught here and reach the caller through .Result.
                    Return CStr(client.PostAsync(VSDC_Server & sCommand, oContent).Result.Content.ReadAsStringAsync().Result)
                Else
                    If sCommand = "attention" Then
                        ' For "attention", only the status code is returned. CStr on the enum
                        ' gives its number, for example "200", which RequstType compares against.
                        Return CStr(client.GetAsync(VSDC_Server & sCommand).Result.StatusCode)
                    End If
                    Return CStr(client.GetAsync(VSDC_Server & sCommand).Result.Content.ReadAsStringAsync().Result)

                End If

            End Using
        End Using

    End Function
    ''' <summary>
    ''' HttpWebRequest-based call to the same server. It returns the response body, or Nothing when
    ''' anything fails, including error status codes, because GetResponse throws on those.
    ''' </summary>
    Public Function VSDCRequest(ByVal sJson As String, ByVal sCommand As String, ByVal sPac As String) As String
        Dim retval As String = Nothing
        Dim oContent = New StringContent(sJson, Encoding.UTF8, "application/json")
        Dim sServer As String = ""


        sServer = VSDC_Server
        Dim request As HttpWebRequest = Nothing

        Try
            ' ServicePointManager settings apply to the whole process, so they also change every
            ' later HttpWebRequest made elsewhere. An idle time of 1 ms drops pooled connections
            ' almost immediately.
            ServicePointManager.Expect100Continue = False
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ServicePointManager.ServerCertificateValidationCallback = Function(se, cert1, chain, sslerror) sslerror = System.Net.Security.SslPolicyErrors.None
            ServicePointManager.MaxServicePointIdleTime = 1

            Dim sMetod = ""
            request = CType(WebRequest.Create(sServer & sCommand), HttpWebRequest)

            ' Establish the HttpWebResponse object. It will be nothing if
            ' the server is not available on the specified port.
            Dim response As HttpWebResponse
            ' Only "attention" and "status" use GET here, unlike VSDCRequest2, which also treats
            ' "environment-parameters" as GET.
            If sCommand = "attention" Or sCommand = "status" Then
                request.Method = "GET"
            Else
                request.Method = "POST"
            End If


            ' Unlike VSDCRequest2, the certificate is optional here: when none is found, the
            ' request goes out without one.
            request.ClientCertificates.Clear()
            Dim cert As X509Certificate2 = LoadMyCertificate(_CertificateCN)
            If (cert IsNot Nothing) Then
                request.ClientCertificates.Add(cert)
            End If

            If sPac = "" Then sPac = _CertificatePAC
            request.Headers.Add("PAC", sPac)
            request.ContentType = "application/json"
            request.Accept = "application/json"
            If request.Method = "POST" Then
                request.KeepAlive = False
                request.UseDefaultCredentials = True

                ' The 15-second timeout is set only for POST; GET keeps the default timeout.
                request.Timeout = 15000    ' timeout 15 secs
                ' Single quotes are turned into double quotes, so callers may pass JSON written
                ' with single quotes.
                Dim data As Byte() = Encoding.UTF8.GetBytes(sJson.Replace("'", """"))
                request.ContentLength = data.Length

                Dim dataStream As IO.Stream = request.GetRequestStream()
                dataStream.Write(data, 0, data.Length)
                dataStream.Flush()
                dataStream.Close()
            Else

                request.KeepAlive = False


            End If
            response = CType(request.GetResponse(), HttpWebResponse)

            cert = Nothing

            Using reader = New IO.StreamReader(response.GetResponseStream(), True)
                retval = reader.ReadToEnd()
                ' The connection group is closed after the body has been read, so no connection
                ' stays open for reuse.
                request.ServicePoint.CloseConnectionGroup(request.ConnectionGroupName)
                request = Nothing
                reader.Close()
                reader.Dispose()
                Return retval
            End Using

        Catch ex As Exception

            ' retval is still Nothing on this path, so any failure returns Nothing to the caller.
            request = Nothing
            Return retval
        End Try
    End Function
    ''' <summary>
    ''' Looks in the current user's personal store for certificates whose subject name matches cn.
    ''' Because validOnly is True, only certificates that pass validation count. The first match is
    ''' returned, or Nothing if there is none. OpenExistingOnly makes the call throw when the store
    ''' does not exist.
    ''' </summary>
    Private Function LoadMyCertificate(ByVal cn As String) As X509Certificate2

        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.OpenExistingOnly)
        'is it for client or server
        Dim results As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindBySubjectName, cn, True)


        If results.Count > 0 Then
            LoadMyCertificate = results(0)
        Else
            LoadMyCertificate = Nothing
        End If

    End Function


    ''' <summary>
    ''' Handle http requests
    ''' </summary>
    ''' <param name="handler">A handler parameter is used for socket listener, If handler is string, then we use file listener</param>
    ''' <param name="sRequest">A sRequest parameter send http method, for example /api/v3/pin</param>
    ''' <param name="dataFromClient">A dataFromClient parameter is string object that contain JSON, all fields with | must be validated here likewise</param>
    ''' <param name="sRequestID">A sRequestID parameter contain 6 byte string.</param>
    ''' <remarks></remarks>
    Public Function RequstType(ByVal handler As Object, ByVal sRequest As String, ByVal dataFromClient As String, ByVal sPAC As String, ByVal sRequestID As String, Optional bHeader As Boolean = True) As String

        ' Forward the request to the tax core server when it is reachable
        If My.Settings.IBFM = "0" And sRequest.Contains("/api/v3/pin") = False And File.Exists(My.Application.Info.DirectoryPath & "\log.txt") Then
            ' Forwarding to the server happens only when setting IBFM is "0", the request is not a
            ' PIN request, and log.txt exists in the program folder. It also needs the attention
            ' probe to return "200". In every other case the request is handled locally below.
            If VSDCRequest2(dataFromClient, "attention", sPAC, "") = "200" Then
                Dim sCommand As String = ""
                ' Later matches overwrite earlier ones. "/api/v3/invoices/ABC" contains both
                ' invoice patterns, so it ends as "invoices/".
                If sRequest.Contains("/api/v3/status") Then sCommand = "status"
                If sRequest.Contains("/api/v3/invoices") Then sCommand = "invoices"
                If sRequest.Contains("/api/v3/invoices/") Then sCommand = "invoices/"
                If sRequest.Contains("/api/v3/environment-parameters") Then sCommand = "environment-parameters"

                ' Forwarding needs a PAC, taken from the request or from configuration, and also a
                ' certificate name. Without them the request falls through to local handling.
                If Not ((sPAC = "" And _CertificatePAC = "") Or _CertificateCN = "") Then
                    ' While the program is not registered, SetItemsDEMOMODE rewrites the request
                    ' before it is sent.
                    If isAllReg = False Then dataFromClient = CStr(SetItemsDEMOMODE(dataFromClient))
                    Dim sResponse As String = VSDCRequest2(dataFromClient, sCommand, sPAC, sRequestID)
                    If sRequest.Contains("/api/v3/invoices") Then
                        ' IsValidJson returns "0" for valid JSON. Only then is the reply inspected
                        ' for "messages", which triggers printing when _XPOS names an installed
                        ' printer (trimmed, case-insensitive). Printing errors are ignored.
                        If IsValidJson(sResponse) = "0" Then
                            Dim oResponse = CType(JsonConvert.DeserializeObject(sResponse), JObject)
                            If oResponse.SelectToken("messages") IsNot Nothing Then
                                Try
                                    If _XPOS.Trim <> "" Then
                                        If System.Drawing.Printing.PrinterSettings.InstalledPrinters.Cast(Of String)().Any(Function(name) _XPOS.ToUpper.Trim = name.ToUpper.Trim) Then
                                            Dim docRequest As XmlDocument = New XmlDocument()
                                            Dim docResponse As XmlDocument = New XmlDocument()
                                            ' DefaultSettings is process-wide. Decimal float
                                            ' parsing keeps amounts as exact decimals when JSON is
                                            ' turned into XML here and everywhere after.
                                            JsonConvert.DefaultSettings = Function()
                                                                              Return New JsonSerializerSettings() With {
                                                                              .FloatParseHandling = FloatParseHandling.Decimal
                                                                          }
                                                                          End Function
                                            docRequest.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)
                                            docResponse.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & sResponse & "}").OuterXml)
                                            Dim oPrint = New MyPrint
                                            oPrint.iLen = iPrintLineLength
                                            oPrint.MainPrint("0", docRequest.OuterXml, docResponse.OuterXml)
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                    ' The server's reply goes back unchanged and no local handling follows.
                    Send(handler, sResponse.ToString)
                    Exit Function
                End If
            End If
        End If

        ' Shared by the status and invoice-lookup branches below.
        Dim sqlLLM = New SQLLManipulation

        ' These device-control paths are acknowledged with an empty body and do nothing else.
        If sRequest.Contains("/api/datecs/post_settings") Then Send(handler, "")
        If sRequest.Contains("/api/datecs/ex_disp_ctrl") Then Send(handler, "")
        If sRequest.Contains("/api/datecs/open_drawer") Then Send(handler, "")

        ' The patterns remove escaped "\r\n" sequences and backslash-quote pairs, and the plain
        ' Replace removes literal "\r\n" text. The reply goes out before printing, so a slow
        ' printer does not hold the client.
        If sRequest.Contains("/api/datecs/post_free_text") Then
            Dim sCleaned As String = Regex.Replace(dataFromClient, "\\r\\n", "")
            dataFromClient = Regex.Replace(sCleaned, "\\""", "")
            dataFromClient = dataFromClient.Replace("\r\n", "")
            sRequest = "proslo"
            Send(handler, "")
            Dim oPrint = New MyPrint
            oPrint.iLen = iPrintLineLength
            Dim bQR = False
            ' Nothing is printed when the body is not valid JSON. With a "text" field, that text
            ' is printed (together with "qr" when present); without it, the whole body is printed.
            If IsValidJson(dataFromClient) = "0" Then
                Dim oText = CType(JsonConvert.DeserializeObject(dataFromClient), JObject)
                Console.WriteLine("")
                If oText.SelectToken("qr") IsNot Nothing Then bQR = True
                If oText.SelectToken("text") IsNot Nothing Then
                    If bQR Then
                        oPrint.TextiQRlukoil(oText.SelectToken("text").ToString, oText.SelectToken("qr").ToString)
                    Else
                        oPrint.TextiQRlukoil(oText.SelectToken("text").ToString, "")
                    End If
                Else
                    oPrint.TextiQRlukoil(dataFromClient, "")
                End If
            End If
        Else

            ' Status reply built from the smart card, the database and mrc.txt. The result is
            ' cached in sWELTANEX.
            If sRequest.Contains("/api/v3/status") Then
                ' When lukpin.txt exists and a status was cached earlier, that cached status is
                ' returned without touching the card. Only sdcDateTime and isPinRequired are
                ' refreshed.
                If System.IO.File.Exists(My.Application.Info.DirectoryPath & "/lukpin.txt") Then
                    If sWELTANEX <> "" Then
                        Dim uplataObject = CType(JsonConvert.DeserializeObject(sWELTANEX), JObject)
                        Dim sPomeronn = Now
                        Dim d1 As DateTime = DateTime.UtcNow
                        Dim d As DateTime = d1.AddHours(0)
                        Dim sPomeroin As Long = (d - New DateTime(1970, 1, 1, 0, 0, 0)).TotalMilliseconds
                        Dim GregDT = New DateTime(1970, 1, 1, 0, 0, 0)
                        GregDT.AddMilliseconds(sPomeroin)
                        Dim ss3 = DateTimeOffset.Now.Offset.Hours
                        'datetime-format sdcDateTime "2018-01-24T00:00:00.001+0100"
                        uplataObject.SelectToken("sdcDateTime").Replace(CStr(GregDT.AddMilliseconds(sPomeroin).AddHours(1).ToString("o") & "Z"))
                        ' Parsing "false" and lowercasing it yields Boolean False, which replaces
                        ' the cached isPinRequired.
                        uplataObject.SelectToken("isPinRequired").Replace(CBool(JsonConvert.DeserializeObject("false").ToString.ToLower))

                        Send(handler, uplataObject.ToString)
                        Exit Function
                    End If
                End If

                ' The card flag is raised around each ESDCFixture session so that StartListening's
                ' wait sees the card as busy.
                RUNESDC = True
                Dim ESDCFixture As New ESDCFixture(1)
                Dim bSE_VERSION() As Byte = ESDCFixture.SecureElemntVersion
                ' A one-byte version reply is treated as "card not present". Clearing _PIN forces
                ' a new PIN entry before the next signing.
                If bSE_VERSION.Length = 1 Then
                    'Return ErrorMessage
                    Send(handler, ObradiErrorMessage(",1300 Smart#Card#is#not#present"), , True)
                    _PIN = ""
                    RUNESDC = False
                    Exit Function
                End If
                'ESDC is initialized
                Dim aUkupno() As Byte = ESDCFixture.AmountStatus
                ' The fixture is recreated and disposed before the flag drops, so the card is
                ' released before other users can take it.
                ESDCFixture.RecreateMe()
                ESDCFixture.Dispose()
                RUNESDC = False
                ' The first seven bytes and the next seven are each read as a big-endian hex
                ' number, and the ratio is scaled by 100. For example, 75 over 100 gives 75, and
                ' auditRequired is true only above 75.
                Dim iRez As Decimal = 100 * (CDbl(Convert.ToInt64(System.BitConverter.ToString(SubArray(Of Byte)(aUkupno, 0, 7)).Replace("-", ""), 16)) / CDbl(Convert.ToInt64(System.BitConverter.ToString(SubArray(Of Byte)(aUkupno, 7, 7)).Replace("-", ""), 16)))

                Dim sPomOnca = sqlLLM.GetLastNumberESDC(True, ESDC_UID)

                ' Stored JSON fragment holding the tax rates. It is appended as-is to the status
                ' object, so its trailing comma is cut off first.
                Dim sComaSeparatedVatRate = sqlLLM.GetPredefinisanoSingle("ESDC_TAX_RATES_JSON")

                If sComaSeparatedVatRate.EndsWith(",") Then sComaSeparatedVatRate = sComaSeparatedVatRate.Substring(0, sComaSeparatedVatRate.Length - 1)
                Dim boolPin As Boolean = False
                ' isPinRequired is true exactly when no PIN is held in _PIN.
                If _PIN = "" Then
                    boolPin = True
                Else
                    boolPin = False
                End If

                ' Built-in defaults; mrc.txt below can replace each of them.
                Dim sSoftwar As String = "00-0000-YOUR_DEVICE_SERIAL"
                Dim sVersion As String = "1.0"
                Dim sMAKE As String = "EXAMPLE MAKER"
                Dim sMODEL As String = "Example Win LPFR"
                Try
                    ' mrc.txt holds "key#value" lines. An empty value keeps the default. A missing
                    ' file or a line without "#" stops parsing silently, keeping whatever was read
                    ' before that point.
                    Dim sMrc As String = File.ReadAllText(My.Application.Info.DirectoryPath & "/mrc.txt")
                    For i = 0 To sMrc.Split({vbCrLf}, StringSplitOptions.None).Length - 1
                        Dim sFirstWord = sMrc.Split({vbCrLf}, StringSplitOptions.None)(i).Split("#")(0)
                        Dim sSecondWord = sMrc.Split({vbCrLf}, StringSplitOptions.None)(i).Split("#")(1)
                        Select Case sFirstWord
                            Case "softwareVersion"
                                sVersion = IIf(sSecondWord = "", sVersion, sSecondWord)
                            Case "make"
                                sMAKE = IIf(sSecondWord = "", sMAKE, sSecondWord)
                            Case "model"
                                sMODEL = IIf(sSecondWord = "", sMODEL, sSecondWord)
                            Case "deviceSerialNumber"
                                sSoftwar = IIf(sSecondWord = "", sSoftwar, sSecondWord)
                        End Select
                    Next
                Catch ex As Exception

                End Try

                Dim sListError = ""
                For Each entierror As Integer In oCustomErrors.Keys
                    sListError &= ",'" & entierror & "'"
                Next

                Dim sListGSC = "'0000','0100','0210','0220','1100','1300','1400','1500','1999','2100','2110','2210','2220','2230','2310','2400','2800','2801','2802','2803','2804','2805','2806','2807','2808'"

                Dim ESDCFixture1 As New ESDCFixture

                Dim sSE_VERSION As String = ""

                ' The text read here decides one code: "1300" is added to gsc only when this call
                ' returns "-".
                sSE_VERSION = ESDCFixture1.SecureElemntVersionOnTimer

                ' Without a PIN: mssc is ["9923"] and gsc starts with "1500". With a PIN: mssc is
                ' empty and gsc starts with "0100". In both cases "0210" follows when _INTERNET is
                ' "X", otherwise "0220"; for example, a set PIN with _INTERNET "X" gives
                ' ["0100","0210"].
                If _PIN = "" Then
                    sListError = "'9923'"
                    sListGSC = "'1500'" & IIf(sSE_VERSION <> "-", "", ",'1300'") & IIf(_INTERNET = "X", ",'0210'", ",'0220'")
                Else
                    sListError = ""
                    sListGSC = "'0100'" & IIf(_INTERNET = "X", ",'0210'", ",'0220'")
                End If

                ' SerialNumber is padded to five digits, so 42 becomes "EXAMPLEWINLPFR00042".
                Dim sDeviceSerial As String = "EXAMPLEWINLPFR" & SerialNumber.ToString("00000")

                RUNESDC = True
                Dim sLimitAmount As String = ""
                Try
                    Dim ESDCFixturex1 As New ESDCFixture
                    ' Each byte becomes two hex digits (0x0A gives "0A"). Bytes 0–6 form
                    ' SaleRefund and the remaining bytes form limitAmount. Too few bytes make the
                    ' conversion throw, and both fields are then left out of the reply.
                    Dim baAMS = ESDCFixturex1.AmountStatus
                    Dim sSumX = ""

                    Dim dSaleRefund As Decimal = 0
                    Dim dLimitAmount As Decimal = 0

                    For i As Integer = 0 To baAMS.Length - 1
                        Dim sA1 = Hex(baAMS(i))
                        sSumX &= IIf(sA1.Length = 1, "0" & sA1, sA1)
                        If i = 6 Then
                            dSaleRefund = Convert.ToInt64(sSumX, 16)
                            sSumX = ""
                        End If
                    Next
                    dLimitAmount = Convert.ToInt64(sSumX, 16)
                    sLimitAmount = ",'SaleRefund':" & dSaleRefund & ", 'limitAmount':" & dLimitAmount

                Catch ex As Exception

                End Try
                RUNESDC = False

                Dim sValueForSign = "{'isPinRequired':" & IIf(boolPin = True, "true", "false") &
                              ",'auditRequired':" & IIf(iRez > 75, "true", "false") &
                              sLimitAmount &
                              ",'sdcDateTime':'" & CStr(DateTime.UtcNow.AddHours(1).ToString("o")) & "'," &
                              "'lastInvoiceNumber':'" & CStr(sPomOnca) & "','secureElementVersion':'1.0.0.0','protocolVersion':'1.0.0.0','hardwareVersion':'1.0.0.0','softwareVersion':'" & _
                              CStr(sVersion) & "','mssc':[" & sListError & "],'gsc':[" & _
                              sListGSC & "]" &
                              ",'deviceSerialNumber':'" & CStr(sDeviceSerial) & "','make':'" & CStr(sMAKE) & "','model':'" & _
                              CStr(sMODEL) & "','supportedLanguages':['en-US','sr-Cyrl-RS'],'uid':'" & CStr(ESDC_UID) & "','taxCoreApi':'" & E_SDC_TaxCoreURL & "'," & sComaSeparatedVatRate & ""
                ' Drops a trailing comma left by the tax-rate fragment so the closing brace forms
                ' valid JSON.
                If sValueForSign.Trim.EndsWith(",") Then sValueForSign = sValueForSign.Substring(0, sValueForSign.Length - 1)
                sValueForSign = sValueForSign.Replace(vbCrLf, "")
                sValueForSign = sValueForSign.Replace("'", """") & "}"
                ' Cached for the lukpin.txt shortcut at the start of this branch.
                sWELTANEX = sValueForSign

                Send(handler, sValueForSign)
                Exit Function
            End If

            ' The client gets an empty reply first. Only then are the tray icon and SE_VERSION
            ' refreshed, with every "0" stripped from the version text.
            If sRequest.Contains("/api/v3/attention") Then  ' Don't send via VSDC
                Send(handler, "")
                SetTrayIcon(My.Resources.Resources.s_ok1)
                Dim ESDCFixture1 As New ESDCFixture
                SE_VERSION = ESDCFixture1.SecureElemntVersionOnTimer.Replace("0", "")
                ESDCFixture1.Dispose()
            End If

            'Internal, Get list of all files that are not posted to server.
            If sRequest.Contains("/api/v3/sign") Then
                ' Lists unsent files from the database. Two rows "a" and "b" give
                ' {"unsent":2,"files":["a","b"]}, and Mid drops the leading comma. With no rows
                ' the list is empty.
                Dim sqlSign = New SQLLManipulation
                If _PIN <> "" Then
                    Dim dt = sqlSign.GetNeposlateFajlove(Nothing)
                    Dim sValueForSign = ""
                    For Each r As DataRow In dt.Rows
                        sValueForSign &= ",'" & r(0) & "'"
                    Next
                    sValueForSign = "{'unsent':" & dt.Rows.Count & ",'files':[" & Mid(sValueForSign, 2) & "]}"
                    Send(handler, sValueForSign.Replace("'", """"))
                Else
                    ' Without a PIN this internal call answers with the 1500 error. bHeader
                    ' decides whether a file response keeps its header.
                    Send(handler, ObradiErrorMessage(",1500 Pin#Code#Required"), , True, bHeader)
                End If
            End If

            'Internal, Start Audit request.
            If sRequest.Contains("/api/v3/startaudit") Then
                If _PIN <> "" Then
                    ' Only one audit can run at a time. An idle worker starts it, moves IDUCI_POA
                    ' 55 seconds ahead, and the reply is "0100"; a busy worker gives "2200".
                    If BW.IsBusy <> True Then
                        ' Start the asynchronous operation.
                        BW.RunWorkerAsync(New cPOA(False, False, True))
                        IDUCI_POA = Now.AddSeconds(55)
                        Send(handler, "'0100'".Replace("'", """"))
                    Else
                        Send(handler, "'2200'".Replace("'", """"))
                    End If

                Else
                    Send(handler, ObradiErrorMessage(",1500 Pin#Code#Required"), , True, bHeader)
                End If
            End If
            'Internal, get app_info
            If sRequest.Contains("/api/v3/app_info") Then
                Dim bPIN = False
                If _PIN = "" Then
                    bPIN = True
                Else
                    bPIN = False
                End If
                ' Uptime is the absolute number of minutes since tStartTime. "expired" carrying
                ' sEnc appears only while registered.
                Dim sValueForSign = "{'isPinRequired':" & IIf(bPIN, "true", "false") & ", 'isRegistered':" & IIf(isAllReg = True, "true,'expired':'" & sEnc & "'", "false") & ",'uptime':" & Math.Abs(DateDiff(DateInterval.Minute, Now, tStartTime)) & "}"
                sValueForSign = sValueForSign.Replace("'", """")
                Send(handler, sValueForSign)
            End If


            If sRequest.Contains("/api/v3/recap") Then
                ' Recap needs a PIN.
                If _PIN = "" Then
                    Send(handler, ObradiErrorMessage(",1500 Pin#Code#Required"))
                    Exit Function
                End If
                Try
                    SetTrayIcon(My.Resources.Resources.filter)
                    Dim uplataObject = CType(JsonConvert.DeserializeObject(dataFromClient), JObject)
                    Dim sDatume1 = ""
                    Dim sDatume2 = ""
                    Dim iType = 0
                    ' A case-insensitive copy is used only to list the keys, so "fromDate",
                    ' "toDate" and "type" are found in any casing. The values are still read with
                    ' the original key. A non-numeric type throws and yields the 1400 error.
                    Dim dictionary As Dictionary(Of String, JToken) = New Dictionary(Of String, JToken)(uplataObject.ToObject(Of IDictionary(Of String, JToken))(), StringComparer.CurrentCultureIgnoreCase)
                    For Each keyx As String In dictionary.Keys
                        If keyx.ToLower = "fromdate".ToLower Then
                            sDatume1 = uplataObject.SelectToken(keyx).ToString
                        End If
                        If keyx.ToLower = "todate".ToLower Then
                            sDatume2 = uplataObject.SelectToken(keyx).ToString
                        End If
                        If keyx.ToLower = "type".ToLower Then
                            iType = uplataObject.SelectToken(keyx).ToString
                        End If
                    Next

                    Dim sqlRecap = New SQLLManipulation
                    Dim sValueForSign = CStr(sqlRecap.Rekapitulacija(sDatume1, sDatume2, iType))
                    Send(handler, sValueForSign)
                Catch ex As Exception
                    Send(handler, ObradiErrorMessage(",1400 No#or#bad#data"), , , True)
                End Try
            End If

            ' Any /api/datecs/ path gets the header-only "xx" reply.
            If sRequest.Contains("/api/datecs/") Then ' Don't send via VSDC
                Send(handler, "xx")
            End If
            'Environment parameters
            If sRequest.Contains("/api/v3/environment-parameters") Then ' Don't send via VSDC
                ' Environment parameters come from the stored "EnvironmentParameters" value, not
                ' from the server, and require a PIN.
                Dim sqlEnv = New SQLLManipulation
                SetTrayIcon(My.Resources.Resources.s_ok1)
                If _PIN = "" Then

                    Send(handler, ObradiErrorMessage(",1500 Pin#Code#Required"), , True)
                Else
                    Send(handler, sqlEnv.GetPredefinisanoSingle("EnvironmentParameters"))
                End If
            End If


            ' After replying, the current PIN is encrypted with a HillSimpleEncrypter built from
            ' sDateFormat and written to a text file in the program folder. The updater executable
            ' there is then started with the argument "1111".
            If sRequest.Contains("/api/v3/restart") Then
                Send(handler, "")
                File.WriteAllText(My.Application.Info.DirectoryPath & "\RalviDexUpdater.txt", (New HillSimpleEncrypter(sDateFormat)).EncryptData(_PIN))
                System.Diagnostics.Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "RalviDexUpdater.exe"), "1111")
            End If

            If sRequest.Contains("/api/v3/nonfiscal") Then

                ' The acknowledgement goes out before printing, so the client is answered even
                ' when no printer is attached.
                Send(handler, "{'response':'OK'}".Replace("'", """")) 'in case there is no printer
                Dim doc2 As XmlDocument = New XmlDocument()

                dataFromClient = dataFromClient.Replace(vbCrLf, "")
                ' The body is wrapped under a root element and converted to XML. Only its
                ' InnerText, the concatenated text values, reaches MyPrint.
                doc2.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)
                SetTrayIcon(My.Resources.Resources.s_ok1)
                Dim mmt = New MyPrint("0", "", iPrintLineLength, -1, doc2.InnerText)
            End If

            If sRequest.Contains("/api/v3/freetext") Then

                Send(handler, "{'response':'OK'}".Replace("'", """")) 'in case there is no printer
                Dim doc2 As XmlDocument = New XmlDocument()

                dataFromClient = dataFromClient.Replace(vbCrLf, "")
                ' Same conversion as for nonfiscal; FreeText prints the concatenated text at the
                ' configured line length.
                doc2.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)
                SetTrayIcon(My.Resources.Resources.s_ok1)
                Dim oo = New MyPrint
                oo.iLen = iPrintLineLength
                oo.FreeText(doc2.InnerText)
            End If

            ' PIN entry. When lukpin.txt exists, the reply is a fixed "0100" without checking the
            ' card.
            If sRequest.Contains("/api/v3/pin") Then
                If File.Exists(My.Application.Info.DirectoryPath & "/lukpin.txt") Then
                    Send(handler, "'0100'")
                    Exit Function
                Else
                    Dim s_PIN As String = _PIN
                    RUNESDC = True
                    Dim sRestorePIN = ""
                    Try
                        ' A failed verification leaves sRestorePIN empty. Replies containing a
                        ' comma are error texts in the ",code text" form; anything else is
                        ' returned as a quoted code. sApi "pin" makes Send run its daily checks.
                        sRestorePIN = CStr(Manipulation.VerifyPINfromPOS(dataFromClient.Trim, False))
                    Catch ex As Exception

                    End Try
                    RUNESDC = False
                    Send(handler, IIf(sRestorePIN.Contains(","), ObradiErrorMessage(sRestorePIN), ("'" & sRestorePIN & "'").Replace("'", """")), , , bHeader, "pin")
                    ' "0100" means the PIN was accepted. The first sign time is stored if none
                    ' exists yet, the audit is scheduled 10 minutes ahead and IDUCI_POA 20 minutes
                    ' ahead, PKI11 is cleared with bTakePKI11 raised, and bMakeHttpRequest is set.
                    If sRestorePIN = "0100" Then
                        Dim bQuick = True
                        dLastTime_ExecuteCommandNotifyOnlineStatus = Now
                        Dim sqlPin = New SQLLManipulation
                        Dim sMinDateSign = sqlPin.GetLastTime(ESDC_UID)
                        If sMinDateSign = "" Then
                            sqlPin.SetLastTime(ESDC_UID, Now.ToString())
                            LAST_AUTOMATIC_AUDIT = Now
                        End If
                        'Here we set audit
                        IDUCI_AUDIT = Now.AddMinutes(10)

                        IDUCI_POA = Now.AddMinutes(20)
                        bTakePKI11 = True
                        PKI11 = Nothing
                        bMakeHttpRequest = True
                    End If
                End If
            End If

            'invoices/6656-765-8745
            If sRequest.Contains("/api/v3/invoices/") Then
                ' Get the last signed invoice block by RequestId
                Dim ESDCFixture As New ESDCFixture(1)
                ' Invoice lookups are checked before the generic invoice branch and exit
                ' afterwards. Without that, "/api/v3/invoices/…" would also match the signing
                ' branch below.
                Dim bSE_VERSION() As Byte = ESDCFixture.SecureElemntVersion
                If bSE_VERSION.Length = 1 Then
                    'Return ErrorMessage
                    Send(handler, ObradiErrorMessage(",1300 Smart#Card#is#not#present"), , True)
                    _PIN = ""
                    Exit Function
                End If

                ' An empty lookup result is sent with bERROR set, so a socket client gets a 400
                ' status.
                Dim sLastSignedInvoice = sqlLLM.GetLastSignedInvoice(sRequestID)
                Send(handler, sLastSignedInvoice, "1", sLastSignedInvoice = "")
                Exit Function
            End If

            If sRequest.Contains("/api/v3/invoices") Then
                ' The numbered log entries mark progress through this branch, to show where a
                ' request stopped.
                Logger.Log("0")
                ' In web mode (V_E_SDC = 1) the card is not checked, and on the next condition the
                ' PIN is not required.
                If V_E_SDC <> 1 Then
                    Dim ESDCFixture As New ESDCFixture(1)
                    Dim bSE_VERSION() As Byte = ESDCFixture.SecureElemntVersion
                    Logger.Log("1")
                    If bSE_VERSION.Length = 1 Then
                        'Return ErrorMessage
                        Send(handler, ObradiErrorMessage(",1300 Smart#Card#is#not#present"), , True)
                        _PIN = ""
                        Exit Function
                    End If

                    Logger.Log("2")
                End If
                If _PIN = "" And V_E_SDC <> 1 Then
                    Dim sPINMessageErrors As String = ""

                    Send(handler, ObradiErrorMessage(",1500 Pin#Code#Required" & sPINMessageErrors), , True, bHeader)
                    Exit Function
                End If

                Dim sRR As ServerResponse
                Logger.Log("3")
                ' ValidateField returns an empty string for a valid body. Otherwise it returns
                ' error text that ObradiErrorMessage can format.
                Dim sTpmValidation = Manipulation.ValidateField(dataFromClient)
                Dim sFullXMLN As String = ""
                If sTpmValidation <> "" Then
                    Send(handler, ObradiErrorMessage(sTpmValidation), , True, bHeader)
                    Exit Function
                End If

                ' An unregistered program rejects signing with 9931. The registration prompt opens
                ' on its own thread, so the listener is not blocked.
                If isAllReg = False Then
                    Logger.Log("4")
                    Send(handler, ObradiErrorMessage(",9931 NotRegistered"), , True, bHeader)
                    Dim Thread1 = New System.Threading.Thread(Sub()
                                                                   MsgbShowReg("")
                                                               End Sub)
                    Thread1.Start()
                    Exit Function
                End If
                Dim sqlInvoice = New SQLLManipulation

                ' When the flags are set, referentDocumentNumber and referentDocumentDT are
                ' removed in any casing. Parent is the property that owns the value. The loop
                ' walks the separate dictionary copy, so removing properties does not disturb it.
                ' Parse errors leave the body unchanged.
                If Manipulation.bToremoverefDocNumber Or Manipulation.bToremoverefDocDT Then

                    Try
                        Dim uplataObject = CType(JsonConvert.DeserializeObject(dataFromClient), JObject)
                        Dim dictionary As Dictionary(Of String, JToken) = New Dictionary(Of String, JToken)(uplataObject.ToObject(Of IDictionary(Of String, JToken))(), StringComparer.CurrentCultureIgnoreCase)
                        For Each keyx As String In dictionary.Keys

                            If keyx.ToLower = "referentDocumentNumber".ToLower Then
                                If Manipulation.bToremoverefDocNumber = True Then
                                    uplataObject.SelectToken(keyx).Parent.Remove()
                                End If
                            End If
                            If keyx.ToLower = "referentDocumentDT".ToLower Then
                                If Manipulation.bToremoverefDocDT = True Then
                                    uplataObject.SelectToken(keyx).Parent.Remove()
                                End If
                            End If
                        Next
                        dataFromClient = uplataObject.ToString
                    Catch ex As Exception

                    End Try
                End If

                ' V_E_SDC picks the signing path: 0 signs locally, 1 signs only through the web
                ' service, and 2 tries the web service and falls back to local signing when the
                ' internet is unavailable.
                Select Case V_E_SDC

                    Case 0 'Normal fiscalization

                        Logger.Log("5")
                        Dim sRespFromPOS As String = ""
                        Try
                            ' An exception is logged and leaves sRespFromPOS empty. The text then
                            ' fails the "{" test and goes back as an error.
                            sRespFromPOS = Manipulation.ResponseFromPOSRequest(dataFromClient, 0)
                        Catch ex As Exception
                            Logger.LogException(ex)
                        End Try
                        Logger.Log("6")
                        ' A reply that starts with "{" is a signed result. Anything else is
                        ' treated as error text.
                        If sRespFromPOS.TrimStart.StartsWith("{") Then
                            'success
                            Logger.Log("7")
                            sRR = New ServerResponse(sRespFromPOS)
                            If sRR.message = "OK" Then
                                Dim reparseXml As New XmlDocument()
                                JsonConvert.DefaultSettings = Function()
                                                                  Return New JsonSerializerSettings() With {
                                                                  .FloatParseHandling = FloatParseHandling.Decimal
                                                              }
                                                              End Function
                                ' The request is converted to XML under a root element, and
                                ' decimal parsing keeps amounts exact.
                                reparseXml.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)

                                Dim sJson As String = reparseXml.InnerXml
                                Dim pattern As String = "<(.|\n)*?>" 'all tags, to lower case
                                ' The lazy pattern matches each whole tag, attributes included,
                                ' and lowercases it. For example, <Items><UnitPrice> becomes
                                ' <items><unitprice>, whatever casing the client sent.
                                Dim result As String = Regex.Replace(sJson, pattern, Function(m As Match) m.Value.ToLower())
                                reparseXml = New XmlDocument()
                                reparseXml.LoadXml(result)

                                Dim tparse1 = Now
                                ' When iFormatJournal is 1, the journal uses the configured print
                                ' width; any other value uses 40 characters. In both cases the
                                ' "journal" field is replaced with the two parts MyPrint builds.
                                If iFormatJournal = 1 Then


                                    Dim mmt1 = New MyPrint(reparseXml.OuterXml, sRR.fullXMLNResponse, iPrintLineLength, True, "")
                                    Dim sOVO As JObject
                                    Try
                                        sOVO = CType(JsonConvert.DeserializeObject(sRR.fullJSONResponse), JObject)
                                        sOVO.SelectToken("journal").Replace(CStr(mmt1.sDeo1 & mmt1.sDeo2))
                                    Catch ex As Exception

                                    End Try
                                    ' Here sApi is "invoice", so Send's every-tenth-invoice
                                    ' follow-up is not triggered. The other branch passes
                                    ' "invoiceNumber-" plus the number to enable it.
                                    Send(handler, sOVO.ToString.Replace(vbCrLf, "").Replace(""": """, """:"""), sRequestID, , bHeader, "invoice")
                                Else
                                    Dim mmt1 = New MyPrint(reparseXml.OuterXml, sRR.fullXMLNResponse, 40, True, "")
                                    Dim sOVO As JObject
                                    Try
                                        sOVO = CType(JsonConvert.DeserializeObject(sRR.fullJSONResponse), JObject)
                                        sOVO.SelectToken("journal").Replace(CStr(mmt1.sDeo1 & mmt1.sDeo2))
                                    Catch ex As Exception

                                    End Try
                                    Send(handler, sOVO.ToString.Replace(vbCrLf, "").Replace(""": """, """:"""), sRequestID, , bHeader, "invoiceNumber-" & sOVO.SelectToken("invoiceNumber").ToString)
                                End If

                                Dim t2parse1 = Now

                                ' Only the milliseconds component of the span is printed, a value
                                ' from 0 to 999, not the total duration.
                                Dim dif1 As TimeSpan = CType(t2parse1, DateTime) - tparse1

                                Console.WriteLine("ms:" & dif1.Milliseconds)
                                ' ParseReceipt runs on its own thread so the reply and the traffic
                                ' record below are not delayed. The thread captures the reparsed
                                ' XML and sRR.
                                Dim Thread1 = New System.Threading.Thread(Sub()
                                                                               sqlInvoice.ParseReceipt(sRR.invoiceNumber, sRR.invoiceCounterExtension, reparseXml.OuterXml, sRR.fullXMLNResponse)
                                                                           End Sub)
                                Thread1.Start()
                                ' The fourth argument marks local signing (0), while the web paths
                                ' pass 1.
                                sqlInvoice.AddToWebSaobracaj(reparseXml.OuterXml, sRR.fullXMLNResponse, sRR.invoiceNumber, 0, sRR.sdcDateTime, sRequestID, sRR.fullJSONResponse)
                                ' With BWWAUTO at 1, an audit starts after each receipt when the
                                ' worker is idle; otherwise an alert reports that an audit is
                                ' already running.
                                If BWWAUTO = 1 Then
                                    If BW.IsBusy <> True Then
                                        ' Start the asynchronous operation.
                                        BW.RunWorkerAsync(New cPOA(True, False, False))
                                    Else
                                        oAlerts.Enqueue(New AlertBase("ESDC AuditReceipts", frmAlert.enmType.eSuccess, "Audit je u toku.", Color.LightGreen, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                                    End If
                                End If

                            Else
                                sRespFromPOS = ", 1999 Undefined#Warning"
                                Send(handler, ObradiErrorMessage(sRespFromPOS), , True, bHeader)
                            End If
                        Else
                            Send(handler, ObradiErrorMessage(sRespFromPOS), , True, bHeader)
                        End If

                    Case 1
                        'Fiscalization through the web service

                        ' Here we are in urgent mode, we have to wait for the TaxCore server.

                        Logger.Log("8")
                        ' Web signing only. Result codes "10", "11" and "12" map to errors 0220,
                        ' 9220 and 9221; the text for the latter two comes from oCustomErrors.
                        Dim sqlLLMurgent = New ESDCCommand(4, "")
                        sRR = New ServerResponse(CStr(sqlLLMurgent.ExecuteCommandWeb(dataFromClient, sPAC)))
                        If sRR.message = "10" Then
                            Send(handler, ObradiErrorMessage(",0220 Internet#Unavailable"), , True, True)

                        ElseIf sRR.message = "11" Then
                            Send(handler, ObradiErrorMessage(",9220 " & oCustomErrors(9220)), , True, True)
                        ElseIf sRR.message = "12" Then
                            Send(handler, ObradiErrorMessage(",9221 " & oCustomErrors(9221)), , True, True)

                        ElseIf sRR.message = "OK" Then
                            Logger.Log("10")
                            Dim reparseXml As New XmlDocument()
                            JsonConvert.DefaultSettings = Function()
                                                              Return New JsonSerializerSettings() With {
                                                              .FloatParseHandling = FloatParseHandling.Decimal
                                                          }
                                                          End Function
                            reparseXml.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)

                            Dim sJson As String = reparseXml.InnerXml
                            Dim pattern As String = "<(.|\n)*?>" 'all tags, to lower case
                            Dim result As String = Regex.Replace(sJson, pattern, Function(m As Match) m.Value.ToLower())
                            reparseXml = New XmlDocument()
                            reparseXml.LoadXml(result)
                            ' Recorded with mode flag 1 and no request id. The server's JSON is
                            ' then returned unchanged.
                            sqlInvoice.AddToWebSaobracaj(reparseXml.OuterXml, sRR.fullXMLNResponse, sRR.invoiceNumber, 1, sRR.sdcDateTime, "", "")

                            Send(handler, sRR.fullJSONResponse, sRequestID, , True)


                        Else
                            Dim sRespFromPOS = ", 1999 Undefined#Warning"
                            Send(handler, ObradiErrorMessage(sRespFromPOS), , True, True)
                        End If

                    Case 2
                        'Fiscalization through the web service, in parallel without interruption

                        Dim sFIRSTPASS As String = ""
                        ' Web signing is tried first. Only result "10" falls back to local signing
                        ' below; any other failure returns 1999.
                        Dim sqlLLMurgent = New ESDCCommand(4, "")
                        sRR = New ServerResponse(CStr(sqlLLMurgent.ExecuteCommandWeb(dataFromClient, sPAC)))
                        If sRR.message = "OK" Then
                            Dim reparseXml As New XmlDocument()
                            JsonConvert.DefaultSettings = Function()
                                                              Return New JsonSerializerSettings() With {
                                                              .FloatParseHandling = FloatParseHandling.Decimal
                                                          }
                                                          End Function
                            reparseXml.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)

                            Dim sJson As String = reparseXml.InnerXml
                            Dim pattern As String = "<(.|\n)*?>" 'all tags, to lower case
                            Dim result As String = Regex.Replace(sJson, pattern, Function(m As Match) m.Value.ToLower())
                            reparseXml = New XmlDocument()
                            reparseXml.LoadXml(result)
                            sqlInvoice.AddToWebSaobracaj(reparseXml.OuterXml, sRR.fullXMLNResponse, sRR.invoiceNumber, 1, sRR.sdcDateTime, "", "")
                            Send(handler, sRR.fullJSONResponse, sRequestID, , True)

                        ElseIf sRR.message = "10" Then
                            sFIRSTPASS = ", 0220 Internet#Unavailable"
                            ' Local signing fallback. It follows the same success test as mode 0,
                            ' except the reply is sent before the traffic record is written.
                            Dim sDontMatter = Manipulation.ResponseFromPOSRequest(dataFromClient, 0)
                            If sDontMatter.TrimStart.StartsWith("{") Then
                                'success
                                sRR = New ServerResponse(sDontMatter)
                                If sRR.message = "OK" Then
                                    Dim reparseXml As New XmlDocument()
                                    JsonConvert.DefaultSettings = Function()
                                                                      Return New JsonSerializerSettings() With {
                                                                      .FloatParseHandling = FloatParseHandling.Decimal
                                                                  }
                                                                  End Function
                                    reparseXml.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & dataFromClient & "}").OuterXml)

                                    Dim sJson As String = reparseXml.InnerXml
                                    Dim pattern As String = "<(.|\n)*?>" 'all tags, to lower case
                                    Dim result As String = Regex.Replace(sJson, pattern, Function(m As Match) m.Value.ToLower())
                                    reparseXml = New XmlDocument()
                                    reparseXml.LoadXml(result)
                                    Send(handler, sRR.fullJSONResponse, sRequestID, , True)
                                    sqlInvoice.AddToWebSaobracaj(reparseXml.OuterXml, sRR.fullXMLNResponse, sRR.invoiceNumber, 0, sRR.sdcDateTime, "", "")
                                    If BWWAUTO = 1 Then
                                        If BW.IsBusy <> True Then
                                            ' Start the asynchronous operation.
                                            BW.RunWorkerAsync(New cPOA(True, False, False))
                                        Else
                                            oAlerts.Enqueue(New AlertBase("ESDC AuditReceipts", frmAlert.enmType.eSuccess, "Audit je u toku.", Color.LightGreen, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                                        End If
                                    End If
                                Else
                                    sDontMatter = ", 1999 Undefined#Warning"
                                    Send(handler, ObradiErrorMessage(sDontMatter), , True, True)
                                End If
                            Else
                                Send(handler, ObradiErrorMessage(sDontMatter), , True, True)
                            End If

                        Else
                            Send(handler, ObradiErrorMessage(", 1999 Undefined#Warning"), , True, True)
                        End If

                End Select
            End If
        End If

    End Function

    Public Sub FILESTART()

        ' File-exchange mode: requests arrive as files in Files_FilePath, and responses are
        ' written back into the same folder.
        Dim watcher = New HillFileWatcher()
        ' Without the exchange folder, only an alert is raised and no watcher is started.
        If Directory.Exists(Files_FilePath) = True Then
        Else
            oAlerts.Enqueue(New AlertBase("Exchange folder", frmAlert.enmType.eError, "Ne postoji folder za razmenu podataka!", Color.Red, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            Exit Sub
        End If
        watcher.Path = Files_FilePath
        watcher.NotifyFilter = (IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName _
                              Or IO.NotifyFilters.LastWrite Or IO.NotifyFilters.LastAccess)
        watcher.Filter = "*.*"
        ' Only Created events are handled, so rewriting an existing file does not trigger a
        ' request. The *.* filter passes every file, and OnChangedOK checks the extension.
        AddHandler watcher.Created,
             New FileSystemEventHandler(AddressOf OnChangedOK)

        ' Begin watching.
        watcher.EnableRaisingEvents = True
        oAlerts.Enqueue(New AlertBase("Exchange folder", frmAlert.enmType.eSuccess, "File watcher je startovan!", Color.Green, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
    End Sub

    ''' <summary>
    ''' The parameterless constructor starts file mode. The socket-mode constructor does not start
    ''' the watcher.
    ''' </summary>
    Sub New()
        FILESTART()
    End Sub
    ''' <summary>
    ''' Handles one newly created file according to Files_FileExtension. It runs on the watcher's
    ''' thread, so it can overlap with other handling. Errors escaping a branch are logged, and no
    ''' response file is written for them.
    ''' </summary>
    Public Sub OnChangedOK(sender As Object, e As FileSystemEventArgs)

        Dim watcher As HillFileWatcher = CType(sender, HillFileWatcher)
        SetTrayIcon(My.Resources.Resources.folder)
        Try
            Select Case Files_FileExtension
                Case "txt"
                    ' txt protocol: each line starts with a command code. PP, PD and PC edit
                    ' articles; FS, FX, FP and FE build one receipt.
                    If e.FullPath.ToLower.EndsWith(".txt") = True Then
                        'FILE FOR SINGLE RECEIPT
                        Dim sMam As Decimal = 0D
                        ' out.txt is this handler's own output, so its creation is ignored.
                        If e.FullPath.Contains("out.txt") Then Exit Sub
                        ' An unreadable or empty file writes FAIL, yet processing continues on the
                        ' empty text.
                        Dim sInputText As String = TryOpenFile(e.FullPath, 0)
                        If sInputText = "" Then
                            File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                        End If
                        ' Template placeholders: "#" is the cashier, "%" the invoice type, "!" the
                        ' payments and "@" the items.
                        Dim sValueForSign = "{ 'cashier':'#', 'invoiceType': '%', 'transactionType': 'Sale', 'payment': [!],'PAC': '" & _CertificatePAC & "', 'items': [@]}"
                        Dim sItems As String = ""
                        Dim sPayments As String = ""
                        Dim sqlLLM1 = New SQLLManipulation
                        Dim bFE = False
                        Dim bFS = False
                        ' With a plain string argument here, Split breaks on the first character
                        ' of vbCrLf, the carriage return. Trim then removes the line feed left at
                        ' the start of each piece. The first blank line ends reading.
                        For i As Integer = 0 To sInputText.Split(vbCrLf).Length - 1
                            Dim a1 = sInputText.Split(vbCrLf)(i).Trim
                            If a1 = "" Then Exit For
                            ' Fields 4, 1, 5 and 2 go to AddArticle in that order; ART_ files fill
                            ' the same positions with VAT, PLU, price and DESC. One affected row
                            ' writes "PASS,P,999".
                            If a1.StartsWith("PP") Then
                                'Add, Movie ticket;PP;1;1;Film karta;200,00
                                Dim iRezit = sqlLLM1.AddArticle(a1.Split(";")(4), CInt(a1.Split(";")(1)), CDec(a1.Split(";")(5)), a1.Split(";")(2))
                                If iRezit = 1 Then
                                    File.WriteAllText(Files_FilePath & "/out.txt", "PASS,P,999")
                                Else
                                    File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                End If
                            End If

                            ' Each field after PD is an article id to delete; "A" deletes all
                            ' articles and must remove as many as GetArtikle counted. For example,
                            ' "PD;3;5" deletes 3 and 5. The first failure writes FAIL and stops.
                            If a1.StartsWith("PD") Then
                                For i2 As Integer = 1 To a1.Split(";").Length - 1
                                    If a1.Split(";")(i2) = "A" Then
                                        Dim iVratiBrojArt = sqlLLM1.GetArtikle("").Rows.Count
                                        Dim iRezit = sqlLLM1.DeleteAllArticle
                                        If iRezit = iVratiBrojArt Then
                                            File.WriteAllText(Files_FilePath & "/out.txt", "PASS,P,999")
                                        Else
                                            File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                            Exit Sub
                                        End If
                                    Else
                                        Dim iRezit = sqlLLM1.DeleteArticle(CInt(a1.Split(";")(i2)))
                                        If iRezit = 1 Then
                                            File.WriteAllText(Files_FilePath & "/out.txt", "PASS,P,999")
                                        Else
                                            File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                            Exit Sub
                                        End If
                                    End If

                                Next

                            End If

                            ' The cashier name is the text after the first comma, so "FS,K1" gives
                            ' "K1". A line without a comma uses "kasir". bFS must be set for the
                            ' receipt to be sent.
                            If a1.StartsWith("FS") Then
                                'FS;kasa1..x
                                bFS = True
                                If a1.Split(",").Length > 1 Then
                                    sValueForSign = sValueForSign.Replace("#", a1.Split(",")(1))
                                Else
                                    sValueForSign = sValueForSign.Replace("#", "kasir")
                                End If


                            End If
                            ' Field 1 is the article id and field 2 the new price. Success writes
                            ' nothing; a failure writes FAIL and stops.
                            If a1.StartsWith("PC") Then

                                'Action, Change price;PC;1;100;
                                Dim iRezit = sqlLLM1.UpdateCenuArtikla(CInt(a1.Split(";")(1)), CDec(a1.Split(";")(2)))
                                If iRezit = 1 Then
                                Else
                                    File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                    Exit Sub
                                End If

                            End If
                            If a1.StartsWith("FX") Then
                                ' Seven fields describe a free item. For example,
                                ' "FX;0;Tea;A;2;150;" (the trailing ";" makes the seventh field)
                                ' adds Tea with quantity 2, unit price 150, labels ["A"] and total
                                ' 300. Any other field count looks up article id field 1 with
                                ' quantity from field 2.
                                If a1.Split(";").Length = 7 Then
                                    'FX;0;ceneOtvaranje;1;1;1000
                                    Dim a2 = a1.Split(";")(2).Trim

                                    Dim sStopa = ""
                                    For i2 As Integer = 0 To a1.Split(";")(3).Split(",").Length - 1
                                        sStopa &= ",'" & a1.Split(";")(3).Split(",").ElementAt(i2) & "'"
                                    Next
                                    sStopa = sStopa.Substring(1)
                                    Dim dOtvaranje = CDec(FormatNumber(a1.Split(";")(5), 2))
                                    sItems &= ",{'name':'" & a2 & "','quantity':" & NormalizeDouble(CDbl(a1.Split(";")(4)), 3) & ",'unitPrice':" & NormalizeDouble(CDbl(dOtvaranje), 2) & ",'labels':[" & sStopa & "],'totalAmount':" & NormalizeDouble(CDbl(dOtvaranje) * CDbl(a1.Split(";")(4)), 2) & "}"
                                    ' sMam accumulates the receipt total. It becomes the cash
                                    ' payment when no FP line is given.
                                    sMam += dOtvaranje * a1.Split(";")(4)
                                Else
                                    Dim sqlLLM = New SQLLManipulation
                                    Dim bAction As Artikal = sqlLLM.GetSingleArtikleFromDB(CInt(a1.Split(";")(1)))
                                    ' A lookup that returns an empty name means the article is
                                    ' unknown: FAIL is written and the receipt is dropped.
                                    If bAction.sNaziv = "" Then
                                        File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                        Exit Sub
                                    Else
                                        Dim sStopa = ""
                                        For i2 As Integer = 0 To bAction.sStopa.Split(",").Length - 1
                                            sStopa &= ",'" & bAction.sStopa.Split(",").ElementAt(i2) & "'"
                                        Next
                                        sStopa = sStopa.Substring(1)
                                        sItems &= ",{'name':'" & bAction.sNaziv & "','quantity':" & NormalizeDouble(CDbl(a1.Split(";")(2)), 3) & ",'unitPrice':" & NormalizeDouble(CDbl(bAction.dCena), 2) & ",'labels':[" & sStopa & "],'totalAmount':" & NormalizeDouble(CDbl(bAction.dCena) * CDbl(a1.Split(";")(2)), 2) & "}"
                                        sMam += bAction.dCena * a1.Split(";")(2)
                                    End If
                                End If
                            End If

                            ' Field 1 selects the payment type (P cash, N card, C check; anything
                            ' else counts as cash) and field 2 the amount, rounded to two
                            ' decimals.
                            If a1.StartsWith("FP") Then
                                'Payment;FP;P/N/C;100; 
                                Select Case a1.Split(";")(1)
                                    Case "P"
                                        sPayments &= ",{'amount':" & NormalizeDouble(CDbl(a1.Split(";")(2)), 2) & ",'paymentType':'Cash'}"
                                    Case "N"
                                        sPayments &= ",{'amount':" & NormalizeDouble(CDbl(a1.Split(";")(2)), 2) & ",'paymentType':'Card'}"
                                    Case "C"
                                        sPayments &= ",{'amount':" & NormalizeDouble(CDbl(a1.Split(";")(2)), 2) & ",'paymentType':'Check'}"

                                    Case Else
                                        sPayments &= ",{'amount':" & NormalizeDouble(CDbl(a1.Split(";")(2)), 2) & ",'paymentType':'Cash'}"
                                End Select

                            End If
                            If a1.StartsWith("FE") Then
                                bFE = True
                            End If
                        Next
                        ' The receipt is sent only when both an FS and an FE line were seen.
                        ' Otherwise only the article commands take effect.
                        If bFE = True And bFS = True Then
                            Try
                                ' With no FP lines, one cash payment equal to sMam is added; items
                                ' totalling 300 give a payment of 300.
                                If sPayments.Trim = "" Then sPayments &= ",{'amount':" & NormalizeDouble(CDbl(sMam), 2) & ",'paymentType':'Cash'}"

                                ' Substring(1) drops the leading comma from both lists. An empty
                                ' item list makes Substring throw, and the catch writes FAIL.
                                If sPayments.Length > 1 Then
                                    sPayments = sPayments.Substring(1)
                                    sItems = sItems.Substring(1)
                                Else
                                    File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                    Exit Sub
                                End If
                                sValueForSign = sValueForSign.Replace("%", "0").Replace("@", sItems).Replace("!", sPayments)

                                ' The file name serves as the handler, so RequstType's reply
                                ' reaches Send's file branch, which writes out.txt.
                                RequstType(e.Name, "/api/v3/invoices", sValueForSign, "", "", True)
                            Catch ex As Exception
                                File.WriteAllText(Files_FilePath & "/out.txt", "FAIL")
                                Exit Sub
                            End Try

                        End If


                    End If

                ' In this mode created files are ignored, and response files are skipped as well.
                Case "md xml" ' eSDC FILE AFTER ASICS ON SELLER SIDE

                    If e.FullPath.EndsWith(".xml") Then
                        If e.Name.StartsWith("response") Then Exit Sub

                    End If

                Case "json" ' eSDC FILE AFTER ASICS ON SELLER SIDE

                    ' A json request file holds either raw HTTP text (request line, headers, blank
                    ' line, body) or bare JSON.
                    If e.FullPath.EndsWith(".json") Then
                        'Parse headers
                        If e.Name.StartsWith("response") Then Exit Sub

                        Dim sHTTP As String = ""
                        Dim bFullfile As Boolean = False
                        Dim sBody As String = ""
                        Dim sPAC As String = ""
                        Dim sLine As String = ""
                        Dim sRequestId As String = ""

                        Try
                            sLine = TryOpenFile(e.FullPath, 0)
                            ' An empty read produces a 9929 error response file.
                            If sLine = "" Then
                                Send(e.Name, ObradiErrorMessage(",9929 " & oCustomErrors.Item(9929)))
                                Exit Sub
                            End If
                        Catch ex As Exception
                            ' When the read throws, an attention request is handled instead and
                            ' the error is logged.
                            RequstType(e.Name, "/api/v3/attention", "", POS_PAC, "")
                            Logger.Log(ex.Message)
                            Exit Sub
                        End Try


                        ' Splitting on the carriage return leaves a line feed at the start of each
                        ' later piece. The blank line between headers and body is therefore a
                        ' piece equal to a lone line feed, which switches on body collection. Body
                        ' pieces are joined without separators.
                        For i = 0 To sLine.Split(vbCrLf).Length - 1
                            Logger.Log(i & "a")
                            ' Any line containing "HTTP" is taken as the request line, and the
                            ' last such line wins. The whole line becomes sRequest, which
                            ' RequstType searches with Contains.
                            If sLine.Split(vbCrLf).ElementAt(i).Contains("HTTP") Then
                                sHTTP = sLine.Split(vbCrLf).ElementAt(i)
                            End If

                            If bFullfile = True Then
                                sBody &= sLine.Split(vbCrLf).ElementAt(i)
                            End If
                            If sLine.Split(vbCrLf).ElementAt(i).Replace(vbCrLf, "") = vbLf Then
                                bFullfile = True
                            End If

                            If sLine.Split(vbCrLf).ElementAt(i).Contains("RequestId:") Then
                                sRequestId = sLine.Split(vbCrLf).ElementAt(i).Replace("RequestId:", "").Replace(vbCrLf, "")
                            End If
                            If sLine.Split(vbCrLf).ElementAt(i).Contains("PAC:") Then
                                sPAC = sLine.Split(vbCrLf).ElementAt(i).Replace("PAC:", "").Replace(vbCrLf, "")
                            End If
                        Next

                        Dim bSend = True
                        Dim sCommand = sHTTP 'Analyze request method.
                        ' A file without a request line is answered without a header (bSend
                        ' False). JSON containing a "pin" key becomes a PIN request carrying that
                        ' value; anything else is signed as an invoice.
                        If sCommand = "" Then
                            'if JSON has field "pin" send to /api/v3/pin

                            bSend = False
                            If sLine.ToLower.Contains("""pin""") Then
                                Dim uplataObject = CType(JsonConvert.DeserializeObject(sLine), JObject)
                                sCommand = "/api/v3/pin"
                                sBody = uplataObject.SelectToken("pin").ToString
                            End If
                            If sCommand = "" Then
                                sCommand = "/api/v3/invoices"
                                sBody = sLine
                            End If

                        End If
                        Try
                            Logger.Log(e.Name)
                            Logger.Log(sCommand)
                            Logger.Log(sRequestId)
                            Logger.Log(CStr(bSend))
                            ' Trim removes the line feeds left by the split from the PAC and
                            ' request id.
                            RequstType(e.Name, sCommand, sBody, sPAC.Trim, sRequestId.Trim, bSend)

                        Catch ex As Exception
                            Logger.Log("eee" & ex.Message)
                        End Try
                    End If
                Case "xml"

                    If e.FullPath.EndsWith(".xml") Then
                        If e.Name.StartsWith("response") Then Exit Sub
                        Try
                            Dim doc1 As XmlDocument = New XmlDocument()
                            JsonConvert.DefaultSettings = Function()
                                                              Return New JsonSerializerSettings() With {
                                                              .FloatParseHandling = FloatParseHandling.Decimal
                                                          }
                                                          End Function

                            Dim sJson As String = TryOpenFile(e.FullPath, 0)

                            Dim pattern As String = "<(.|\n)*?>" 'all tags, to lower case
                            ' Lowercasing every tag makes the root-name switch and the //pac and
                            ' //requestid lookups work with any casing in the input file.
                            Dim result As String = Regex.Replace(sJson, pattern, Function(m As Match) m.Value.ToLower())
                            doc1 = New XmlDocument()
                            doc1.LoadXml(result)


                            Dim sCommand = ""
                            Dim bSend = True 'Do we need to hide or send for file save etc..
                            Dim sBody = ""
                            Dim sPAC = ""
                            Dim sLine = ""
                            Dim sRequestId = ""
                            Dim sMixedCaps = ""

                            ' By default the whole document becomes JSON; most cases below replace
                            ' this body.
                            sBody = JsonConvert.SerializeXmlNode(doc1)

                            Select Case doc1.ChildNodes(0).Name.ToLower
                                Case "pin"
                                    sCommand = "/api/v3/pin"
                                    sBody = doc1.ChildNodes(0).InnerText
                                Case "invoices"
                                    sCommand = "/api/v3/invoices"
                                    ' An invoices root with a single child is a lookup: its text
                                    ' becomes the body and the command becomes
                                    ' "/api/v3/invoices/".
                                    If doc1.ChildNodes(0).ChildNodes.Count = 1 Then
                                        sBody = doc1.ChildNodes(0).InnerText.Trim
                                        sCommand = "/api/v3/invoices/"
                                    Else
                                        'Json array issue: mark items, labels and payment as arrays
                                        Dim nodes As XmlNodeList = doc1.GetElementsByTagName("items")
                                        If nodes.Count <> 0 Then
                                            ' The json:Array attribute in the Json.NET namespace
                                            ' forces an element to serialize as an array even when
                                            ' it occurs once. It is put on the first items
                                            ' element, on every labels element and on the first
                                            ' payment element.
                                            Dim jsonArrayAttribute As XmlAttribute = doc1.CreateAttribute("json", "Array", "http://james.newtonking.com/projects/json")

                                            jsonArrayAttribute.InnerText = "true"
                                            Dim jsonArrayElement As XmlNode = nodes.Item(0)
                                            jsonArrayElement.Attributes.Append(jsonArrayAttribute)
                                        End If
                                        nodes = doc1.GetElementsByTagName("labels")
                                        If nodes.Count <> 0 Then
                                            For i1 = 0 To nodes.Count - 1
                                                Dim jsonArrayAttribute As XmlAttribute = doc1.CreateAttribute("json", "Array", "http://james.newtonking.com/projects/json")
                                                jsonArrayAttribute.InnerText = "true"
                                                Dim jsonArrayElement As XmlNode = nodes.Item(i1)
                                                jsonArrayElement.Attributes.Append(jsonArrayAttribute)
                                            Next
                                        End If

                                        nodes = doc1.GetElementsByTagName("payment")
                                        If nodes.Count <> 0 Then
                                            Dim jsonArrayAttribute As XmlAttribute = doc1.CreateAttribute("json", "Array", "http://james.newtonking.com/projects/json")
                                            jsonArrayAttribute.InnerText = "true"
                                            Dim jsonArrayElement As XmlNode = nodes.Item(0)
                                            jsonArrayElement.Attributes.Append(jsonArrayAttribute)
                                        End If

                                        sBody = JsonConvert.SerializeXmlNode(doc1.ChildNodes(0))
                                        ' Removes the 12-character prefix {"invoices": and the
                                        ' final "}". For example, {"invoices":{"a":"1"}} becomes
                                        ' {"a":"1"}.
                                        sBody = sBody.Substring(12)
                                        sBody = sBody.Substring(0, sBody.Length - 1).Trim
                                    End If

                                Case "environment-parameters"
                                    sCommand = "/api/v3/environment-parameters"
                                    sBody = ""
                                Case "status"
                                    sCommand = "/api/v3/status"
                                    sBody = ""
                                Case "attention"
                                    sCommand = "/api/v3/attention"
                                    sBody = ""
                                Case Else
                                    ' An unknown root gets the "-1q" marker written as its
                                    ' response.
                                    Send(e.Name, "-1q")
                            End Select

                            Try
                                ' When the pac node is missing, the exception also skips reading
                                ' requestid, and both stay empty.
                                sPAC = doc1.SelectSingleNode("//pac").InnerText
                                sRequestId = doc1.SelectSingleNode("//requestid").InnerText
                            Catch ex As Exception

                            End Try
                            ' bHeader is False, so xml-mode responses are written without an HTTP
                            ' header.
                            RequstType(e.Name, sCommand, sBody, sPAC.Trim, sRequestId.Trim, False)

                        Catch ex As Exception
                            ' Any load, conversion or dispatch error writes "-1q" as the response.
                            Send(e.Name, "-1q")
                        End Try

                    End If

                Case "hcp xml"
                    If e.FullPath.EndsWith(".xml") Then
                        ' KOM_ files trigger register_state.xml. BROJ_RACUNA is the third
                        ' dash-separated part of the last number, so "AB-CD-57" gives "57", and
                        ' VREME is the current time.
                        If e.Name.StartsWith("KOM_") Then
                            Dim sqll = New SQLLManipulation
                            Dim sBroj = sqll.GetLastNumberESDC(False, "")
                            sBroj = sBroj.Split("-")(2)
                            Dim sValue = ""
                            sValue = "<?xml version='1.0' encoding='UTF-8' standalone='true'?><STANJE_KASE VREME_FISKALIZACIJE='26.04.2018,08:58:41' PIB='104015171' IBFM='TД011711' VREME='" & CStr(Now.ToString("yyyy-MM-dd HH:mm:ss")) & "' BROJ_DNEVNOG_IZVESTAJA='1273' BROJ_RACUNA='" & sBroj & "'> </STANJE_KASE>"
                            File.WriteAllText(Files_FilePath & "/register_state.xml", sValue)
                        End If
                        If e.Name.StartsWith("ART_") Then
                            ' <ARTICLES>
                            ' <DATA PLU="1" VAT="A" PRC="2000" DESC="..."/>
                            Dim doc1 As XmlDocument = New XmlDocument()
                            JsonConvert.DefaultSettings = Function()
                                                              Return New JsonSerializerSettings() With {
                                                               .FloatParseHandling = FloatParseHandling.Decimal
                                                           }
                                                          End Function
                            ' ART_ files list DATA elements. Each one adds an article from its
                            ' VAT, PLU, PRC and DESC attributes.
                            doc1.LoadXml(TryOpenFile(e.FullPath, 0))
                            Dim nodeList As XmlNodeList
                            nodeList = doc1.GetElementsByTagName("DATA")

                            Dim sqlLLM06 = New SQLLManipulation
                            For i = 0 To nodeList.Count - 1
                                ' PRC is given in hundredths, so PRC="2000" becomes 20. A missing
                                ' attribute throws, and the outer catch logs it without writing an
                                ' .OK file.
                                sqlLLM06.AddArticle(CStr(nodeList(i).Attributes("VAT").Value), CInt(nodeList(i).Attributes("PLU").Value), CDec(CDbl(nodeList(i).Attributes("PRC").Value) / 100), nodeList(i).Attributes("DESC").Value)

                                Console.WriteLine(nodeList(i).InnerText)
                            Next
                            ' The marker keeps the extension: "ART_12.xml" produces "12.xml.OK".
                            File.WriteAllText(Files_FilePath & "/" & e.Name.Replace("ART_", "") & ".OK", "")
                        End If

                        If e.Name.StartsWith("RAC_") Then
                            ' BCR is the unique identifier of an article (barcode).
                            ' Payments: <DATA PAY="G" AMN="200"/>, <DATA PAY="K" AMN="20"/>
                            Dim doc1 As XmlDocument = New XmlDocument()
                            JsonConvert.DefaultSettings = Function()
                                                              Return New JsonSerializerSettings() With {
                                                             .FloatParseHandling = FloatParseHandling.Decimal
                                                         }
                                                          End Function
                            doc1.LoadXml(TryOpenFile(e.FullPath, 0))

                            Dim nodeList As XmlNodeList
                            nodeList = doc1.GetElementsByTagName("DATA")

                            Dim sValueForSign = "{ 'cashier':'1', 'invoiceType': '%', 'transactionType': 'Sale', 'payment': [!],'PAC': '" & _CertificatePAC & "', 'items': [@]}"
                            Dim sItems = ""
                            Dim sPayments = ""
                            Dim sqlLLM06 = New SQLLManipulation
                            For i = 0 To nodeList.Count - 1
                                ' First check whether the element is a payment
                                If nodeList(i).Attributes("PAY") IsNot Nothing Then
                                    ' Payment entries with a zero amount are skipped. Known PAY
                                    ' codes map to cash, card or check, and any other code counts
                                    ' as cash.
                                    If CDbl(nodeList(i).Attributes("AMN").Value) = 0 Then Continue For
                                    Select Case nodeList(i).Attributes("PAY").Value
                                        Case "G" ' Cash
                                            sPayments &= ",{'amount':" & nodeList(i).Attributes("AMN").Value & ",'paymentType':'Cash'}"

                                        Case "K" ' Card
                                            sPayments &= ",{'amount':" & nodeList(i).Attributes("AMN").Value & ",'paymentType':'Card'}"

                                        Case "C" ' Check
                                            sPayments &= ",{'amount':" & nodeList(i).Attributes("AMN").Value & ",'paymentType':'Check'}"

                                        Case Else
                                            sPayments &= ",{'amount':" & nodeList(i).Attributes("AMN").Value & ",'paymentType':'Cash'}"
                                    End Select

                                Else
                                    ' An item is looked up by its BCR value. AMN and PRC are used
                                    ' as written (not divided by 100 as in ART_ files), and the
                                    ' total uses two decimals without digit grouping: PRC 150 with
                                    ' AMN 2 gives 300.00 in the current culture's format.
                                    Dim bAction As Artikal = sqlLLM06.GetSingleArtikleFromDB(CInt(nodeList(i).Attributes("BCR").Value))

                                    Dim sStopa = ""
                                    For i2 As Integer = 0 To bAction.sStopa.Split(",").Length - 1
                                        sStopa &= ",'" & bAction.sStopa.Split(",").ElementAt(i2) & "'"
                                    Next
                                    sStopa = sStopa.Substring(1)
                                    sItems &= ",{'name':'" & bAction.sNaziv & "','quantity':" & nodeList(i).Attributes("AMN").Value & ",'unitPrice':" & nodeList(i).Attributes("PRC").Value & ",'labels':[" & sStopa & "],'totalAmount':" & FormatNumber(CDbl(nodeList(i).Attributes("PRC").Value) * CDbl(nodeList(i).Attributes("AMN").Value), 2, , , TriState.False) & "}"
                                End If


                            Next

                            Try
                                ' A receipt without payments gets an .ERR marker and is not sent.
                                If sPayments.Length > 1 Then
                                    sPayments = sPayments.Substring(1)
                                    sItems = sItems.Substring(1)
                                Else
                                    File.WriteAllText(Files_FilePath & "/" & e.Name.Replace("RAC_", "") & ".ERR", "")

                                    Exit Sub
                                End If
                                sValueForSign = sValueForSign.Replace("%", "0").Replace("@", sItems).Replace("!", sPayments)

                                ' The reply goes through Send's hcp xml branch, which writes the
                                ' .OK or .ERR marker. Errors here are ignored.
                                RequstType(e.Name, "/api/v3/invoices", sValueForSign, "", "", True)
                            Catch ex As Exception

                            End Try

                        End If

                    End If

            End Select
        Catch ex As Exception
            ' Errors escaping any branch are only logged; the sender of the file receives no
            ' response file.
            Logger.LogException(ex)
        End Try

    End Sub
End Class
