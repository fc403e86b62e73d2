' Provides the fiscal-printer helpers: switching a marker comment in Config.xml, building JSON
' fragments for payments and items, decoding Base64 images, probing a local HTTP endpoint over a
' raw TCP socket, and starting socket listeners. A simple threaded TCP server and BackgroundWorker
' handlers that run the audit and status checks share the RUNESDC flag. The MyPrint class turns
' receipt text, free-form markup and QR payloads into ESC/POS bytes, serial commands or bitmaps.
' Its constructor sets the line width (iLen) before any print path reads it, and every print path
' chooses its output from iPrintLaser and _MODE.
Imports WinLPFR.EFITRManipulation
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Management
Imports System.IO
Imports System.IO.Ports
Imports System.Convert
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports System.Reflection
Imports _lib
Imports PCSC
Imports PCSC.Iso7816
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.UTF8Encoding

Partial Module Main
    ''' <summary>
    ''' SOCKETSTART clears both listener fields and then creates only thS from SocketIP.
    ''' </summary>
    Public thA As AsynchronousSocketListener
    Public thS As SynchronousSocketListener
    ''' <summary>
    ''' ListenForClients binds serverSocket to ipLocalEndPoint, so the endpoint must be set before
    ''' OnStart is called.
    ''' </summary>
    Private serverSocket As Net.Sockets.TcpListener
    Private ipLocalEndPoint As System.Net.IPEndPoint

    ''' <summary>
    ''' Maps a tax-rate code to the label that ArtToJSON writes into "labels". Every rate an item
    ''' can carry needs an entry here.
    ''' </summary>
    Public oTaxRates As SortedList(Of String, String)

    ''' <summary>
    ''' Switches Config.xml between two forms of the same marker comment, which differ only by a
    ''' trailing period. A true bOK writes the form without the period and a false bOK writes the
    ''' form with it. If the line is already in the requested form, it is left unchanged. bOK goes
    ''' through CBool, so it must read as a Boolean, such as "True", "False" or a number. A matched
    ''' line is rewritten without its original indentation.
    ''' </summary>
    Public Sub WriteConfig(bOK As String)
        Dim BB As Boolean = False
        Dim sPut As String = My.Application.Info.DirectoryPath & "/Config.xml"
        Dim orl() As String = System.IO.File.ReadAllLines(sPut)
        ' Only the first line that matches either form is examined. BB records that a match was
        ' found.
        For i = 0 To orl.Length - 1
            If orl(i).Trim = "<!-- This section defines the logging configuration for My.Application.Log -->" Then
                BB = True
                If CBool(bOK) Then

                Else
                    orl(i) = "<!-- This section defines the logging configuration for My.Application.Log. -->"
                End If
                Exit For
            ElseIf orl(i).Trim = "<!-- This section defines the logging configuration for My.Application.Log. -->" Then
                BB = True
                If CBool(bOK) Then
                    orl(i) = "<!-- This section defines the logging configuration for My.Application.Log -->"
                End If
                Exit For
            End If
        Next
        If BB = False Then
            MsgBox("Error processing Configuration!", MsgBoxStyle.OkOnly, APPNAME)
            Application.Exit()
        End If
        System.IO.File.WriteAllLines(sPut, orl)
    End Sub

    ''' <summary>
    ''' The first character picks the payment type: P is Cash, C is Check and D is Card. A different
    ''' letter leaves the result Nothing, and an empty string throws from Substring. The return type
    ''' is Object, so callers receive the JSON text as an Object.
    ''' </summary>
    Public Function PayToJSON(ByVal sVal As String)
        Dim sRes As Object
        Select Case sVal.Substring(0, 1)
            Case "P"
                ' The part after the type letter is in hundredths, so "P1250" gives
                ' {"amount":12.5,"paymentType":"Cash"}, the number written with a decimal point
                ' whatever the culture.
                sRes = "{""amount"":" & (CDbl(sVal.Substring(1)) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ",""paymentType"":""Cash""}"
            Case "C"
                sRes = "{""amount"":" & (CDbl(sVal.Substring(1)) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ",""paymentType"":""Check""}"
            Case "D"
                sRes = "{""amount"":" & (CDbl(sVal.Substring(1)) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ",""paymentType"":""Card""}"
        End Select
        Return sRes
    End Function

    Public Function ArtToJSON(ByVal oArtikal As Artikal, ByVal sArtikal As String, dKolicina As Decimal) As String
        ' The tax label comes from oTaxRates keyed by sStopa, and a rate with no entry throws
        ' KeyNotFoundException. totalAmount is dCena times dKolicina; for example, 120 × 2
        ' gives 240, formatted with FormatNumber's regional digit settings but without digit
        ' grouping, which would break the JSON number from 1000 on.
        Return "{""name"": """ & oArtikal.sNaziv & """, ""quantity"": " & CStr(dKolicina) & ",""unitPrice"":" & CStr(oArtikal.dCena) & ", ""labels"":[""" & oTaxRates(oArtikal.sStopa.ToString) & """], ""totalAmount"": " & FormatNumber(oArtikal.dCena * dKolicina, -1, TriState.UseDefault, TriState.UseDefault, TriState.False) & " }"
    End Function
    ''' <summary>
    ''' Copying the decoded image into a new Bitmap detaches it from the MemoryStream. GDI+ needs
    ''' the source stream to stay open for an image made by Image.FromStream, so the copy is what
    ''' lets the Using block dispose the stream. Invalid Base64 throws FormatException.
    ''' </summary>
    Public Function LoadImage(ByVal sb64string As String) As Image
        'The basic conversion from data string to image object
        'Create an empty image

        Dim newImage As Image

        'Create an array of bytes from the received string
        Dim byteBuffer() As Byte = System.Convert.FromBase64String(sb64string)

        'Set up the memory stream
        Using memoryStream As New System.IO.MemoryStream(byteBuffer)

            'And load the image from the stream data
            newImage = New Bitmap(Image.FromStream(memoryStream))

        End Using

        'Return the loaded image
        Return newImage
    End Function

    ''' <summary>
    ''' sIP is not used. The probe always connects to the loopback address on sPort, sends a
    ''' hand-built HTTP request for the attention endpoint and reads one reply chunk. An iMsgType of
    ''' 0 shows the reply in a message box, and 1 queues an alert. Any other value reports nothing,
    ''' for both success and failure.
    ''' </summary>
    Public Sub CheckForSocket(ByVal sIP As String, sPort As String, iMsgType As Integer)
        Try
            Dim client As New System.Net.Sockets.TcpClient()
            client.Connect("127.0.0.1", CInt(sPort))
            Dim stream As Net.Sockets.NetworkStream = client.GetStream()

            Dim s As String = "POST /api/v3/attention HTTP/1.1" & vbCrLf & "Content-Type: application/json" & vbCrLf & vbCrLf & "Content-Length: 0" & vbCrLf & "Expect: 100-continue" & vbCrLf & "Connection: Keep-Alive" & vbCrLf & vbCrLf
            ' The request and the reply are both converted with code page 1251.
            Dim aB() As Byte = Encoding.GetEncoding(1251).GetBytes(s)
            stream.Write(aB, 0, aB.Length)
            stream.Flush()

            ' A VB array bound of 65536 gives 65537 bytes. The whole buffer is decoded, so any
            ' unused tail becomes NUL characters after the reply text.
            Dim aByte(65536) As [Byte]
            stream.Read(aByte, 0, CInt(client.ReceiveBufferSize))
            Dim line As String = Encoding.GetEncoding(1251).GetString(aByte)
            client.Close()
            If iMsgType = 0 Then
                MsgBox(line, MsgBoxStyle.OkOnly, "Server response")
            End If
            If iMsgType = 1 Then
                ' Splitting on CR keeps only the status line: a reply "HTTP/1.1 200 OK\r\n..."
                ' shows "HTTP/1.1 200 OK" in the alert.
                oAlerts.Enqueue(New AlertBase("Status socketa", frmAlert.enmType.eProvera, "Poslato" & vbCrLf & "attention HTTP/1.1" & vbCrLf & "Vraćeno " & vbCrLf & line.Split(Chr(13))(0), Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            End If
        Catch ex As Exception
            If iMsgType = 0 Then
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Socket")
            End If
            If iMsgType = 1 Then
                oAlerts.Enqueue(New AlertBase("Status socketa", frmAlert.enmType.eProvera, ex.Message, Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            End If
            Exit Sub
        End Try


    End Sub

    Public Sub SOCKETSTART()
        Dim sIP As String = SocketIP
        Try
            thA = Nothing
            thS = Nothing
        Catch ex As Exception

        End Try
        If IO.File.Exists(My.Application.Info.DirectoryPath & "/IPadresaLPFR.txt") Then
        End If
        thS = New SynchronousSocketListener(sIP.Split(":")(0), sIP.Split(":")(1))
        thS.StartListening()

    End Sub

    ''' <summary>
    ''' The accept loop runs on its own thread so that OnStart returns at once. args is ignored.
    ''' </summary>
    Public Sub OnStart(ByVal args() As String)
        Dim oThread As New Threading.Thread(AddressOf ListenForClients)
        oThread.Start()
    End Sub

    Public Sub OnStop()

    End Sub
    ''' <summary>
    ''' The loop has no exit. AcceptTcpClient blocks until a client connects, and each connection
    ''' then gets a dedicated thread, so one slow client does not hold up the others.
    ''' </summary>
    Private Sub ListenForClients()
        serverSocket = New Net.Sockets.TcpListener(ipLocalEndPoint)
        serverSocket.Start()

        '--incoming client connect request
        While True
            Dim clientSocket As Net.Sockets.TcpClient = serverSocket.AcceptTcpClient()
            Dim client As New Threading.Thread(AddressOf HandleClientComm)
            client.Start(clientSocket)
        End While
    End Sub

    ''' <summary>
    ''' Every read of up to 4096 bytes is answered with the same fixed ASCII text, whatever the
    ''' client sent. A read of 0 bytes means the peer closed its side, which ends the loop and
    ''' closes the connection.
    ''' </summary>
    Private Sub HandleClientComm(ByVal client As Object)
        Dim tcpClient As Net.Sockets.TcpClient = CType(client, Net.Sockets.TcpClient)
        Dim clientStream As Net.Sockets.NetworkStream = tcpClient.GetStream()
        '--data from a client
        Dim message(4095) As Byte
        Dim bytesRead As Integer
        While True
            bytesRead = clientStream.Read(message, 0, 4096)
            If (bytesRead = 0) Then
                Exit While
            End If

            Dim encoder As New System.Text.ASCIIEncoding()
            Dim data As String = "Response to send"
            Dim buffer() As Byte = System.Text.Encoding.ASCII.GetBytes(data)
            clientStream.Write(buffer, 0, buffer.Length)
        End While

        '---close the TCP connection
        tcpClient.Close()
    End Sub

    ''' <summary>
    ''' Does nothing when no PIN is set. The audit runs only when Internet is "X" and receives the
    ''' worker's argument.
    ''' </summary>
    Private Sub BW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)


        If _PIN = "" Then Exit Sub
        If Main.Internet = "X" Then Main.RunAudit(e.Argument, Nothing)
        RUNESDC = False
    End Sub

    Private Sub BWstatusi_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        ChechAppStatus(False)
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises RunWorkerCompleted even when DoWork throws, so clearing RUNESDC here
    ''' also covers the error path.
    ''' </summary>
    Private Sub BW_RunWorkerCompleted(sender As System.Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        RUNESDC = False
    End Sub

    Partial Public Class MyPrint
        Dim Journal As String
        Dim QR As String
        ''' <summary>
        ''' bm1 receives the rendered FreeText bitmap. _nonfiscal is set when a print has no QR code
        ''' or QR encoding fails.
        ''' </summary>
        Dim iTip As Integer
        Dim bm1, bm2, bm3 As Bitmap
        Dim _nonfiscal As Boolean

        ''' <summary>
        ''' Defaults to a 36-character line, non-internal output and empty receipt parts.
        ''' </summary>
        Sub New()
            iLen = 36
            _interno = False
            sDeo1 = ""
            sDeo2 = ""
        End Sub

        ''' <summary>
        ''' Text that contains both Cyrillic marker words is split: its last line goes to sDeo2 and
        ''' the lines before it are appended to sDeo1. Other text replaces sDeo1 and gets two blank
        ''' lines added. For example, "A", "B", "C" with the markers gives sDeo2 = "C" and sDeo1
        ''' gaining "A" and "B" as lines. Because += appends, sDeo1 keeps whatever an earlier call
        ''' left in it.
        ''' </summary>
        Public Sub TextiQRlukoil(ByVal stext As String, ByVal sqr As String)
            If stext.Contains("КРАЈ") AndAlso stext.Contains("ФИСКАЛНОГ") Then
                'print deo 2: iz fiskalnog
                sDeo2 = stext.Split(vbCrLf)(stext.Split(vbCrLf).Length - 1).Replace(vbLf, "")

                For i = 0 To stext.Split(vbCrLf).Length - 2
                    sDeo1 += stext.Split(vbCrLf)(i).Replace(vbLf, "") & vbCrLf
                Next
            Else
                'print deo 1
                sDeo1 = stext & vbCrLf & vbCrLf
            End If

            ' An empty QR payload prints the receipt as non-fiscal, without a code. qrCodeSlika is
            ' not touched in that case.
            If sqr = "" Then
                _nonfiscal = True

            Else

                Try
                    ' Error-correction level L gives the smallest symbol for a given payload.
                    Dim qrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.L)
                    Dim qrCode As Gma.QrCodeNet.Encoding.QrCode = qrEncoder.Encode(sqr)

                    ' Each QR module is 4×4 pixels, drawn black on white with no quiet zone. The
                    ' quiet zone comes instead from the white padding added below.
                    Dim renderer As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(4, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Zero), Brushes.Black, Brushes.White)

                    Dim ms As New MemoryStream
                    renderer.WriteToStream(qrCode.Matrix, Imaging.ImageFormat.Gif, ms)
                    Dim imgo As Image = Image.FromStream(ms)


                    ' For any width except 136, the code is drawn at the left of a white canvas
                    ' 150 pixels wider. For example, a 100×100 code becomes a 250×100 bitmap. At
                    ' width 136, the rendered image is used as it is.
                    If iLen <> 136 Then
                        Dim qrBmp As New Bitmap(imgo.Width + 150, imgo.Height)
                        Dim g As Graphics = Graphics.FromImage(qrBmp)
                        g.Clear(Color.White)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(imgo, New Point(0, 0))
                        qrCodeSlika = qrBmp
                    Else
                        qrCodeSlika = imgo
                    End If

                Catch ex As Exception
                    ' When encoding or rendering fails, the receipt still prints, only flagged as
                    ' non-fiscal.
                    _nonfiscal = True
                End Try

            End If
            ' iPrintLaser 2 prints through PrintToXPOSforVALVAREX; any other value prints
            ' through LUKPRINTESCPOS.
            If iPrintLaser = 2 Then
                PrintToXPOSforVALVAREX()
            Else
                LUKPRINTESCPOS()
            End If


        End Sub

        ''' <summary>
        ''' Resets the same defaults as the parameterless constructor and then applies interno and
        ''' iDuzina. A non-empty snonfiscal prints through NonFiscal and skips MainPrint. MainPrint
        ''' failures are appended to the daily LOG/owner_yyyyMMdd.txt file with a timestamp. The LOG
        ''' folder must already exist, or that append throws.
        ''' </summary>
        Sub New(ByVal sReq As String, ByVal sresp As String, ByVal iDuzina As Integer, Optional ByVal interno As Boolean = False, Optional ByVal snonfiscal As String = "")
            iLen = 36
            _interno = False
            sDeo1 = ""
            sDeo2 = ""
            _interno = interno
            iLen = iDuzina
            If snonfiscal <> "" Then
                _nonfiscal = True
                NonFiscal(snonfiscal)
            Else
                Try
                    MainPrint("", sReq, sresp)

                Catch ex As Exception
                    IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/owner" & "_" & Now.ToString("yyyyMMdd") & ".txt", Now.ToString("dd.MM.yyyy HH:mm:ss.") & vbTab & ex.Message.ToString & vbCrLf)
                End Try

            End If


        End Sub

        Sub Recap()

        End Sub
        ''' <summary>
        ''' Counts matches that do not overlap. Only Input is lowercased, so phrase must be
        ''' lowercase to match. For example, "abcABC" with "bc": the first match is at 2, ptr moves
        ''' to 3, the rest "abc" matches at 2, ptr reaches 6, and the result is 2.
        ''' </summary>
        Public Function NumberOfOccurences(ByVal Input As String, ByVal phrase As String)

            Dim occurences As Integer = 0
            Dim ptr As Integer = 0
            While ptr < Input.Length
                Dim tmp = Mid(LCase(Input), ptr + 1, Len(Input) - ptr)
                Dim pos As Integer = InStr(tmp, phrase)
                If pos > 0 Then
                    occurences += 1
                    ptr += pos + Len(phrase) - 1
                Else
                    ptr = Input.Length
                End If
            End While
            Return occurences
        End Function

        ''' <summary>
        ''' Sends "15" and then a 40-digit ruler, so the printed line shows how many characters the
        ''' printer fits on one line.
        ''' </summary>
        Public Sub PrintESCPOS()
            EscPOS.PrintBytes(Encoding.ASCII.GetBytes("15"))
            EscPOS.PrintBytes(Encoding.ASCII.GetBytes("0123456789012345678901234567890123456789"))

        End Sub

        Public Sub FreeText(sFreeText As String)
            Dim sLine As String = ""
            sFreeText = sFreeText.Replace("\r\n", vbCrLf)

            Dim iMid As Integer = 0

            If iLen = 36 Then iMid = 60
            If iLen = 32 Then iMid = 50
            If iLen = 40 Then iMid = 50
            Dim iCode As Integer = 30
            If iLen = 32 Then iCode = 29

            Dim iLocWidth As Integer = 440
            If iLen = 48 Then iLocWidth = 565
            Dim iTopm As Integer = 0
            Dim B As New Bitmap(iLocWidth, 1000)
            Dim G As Graphics = Graphics.FromImage(B)
            Dim iStartY As Integer = 30

            G.Clear(Color.White)
            Dim bB, bI, bU As Boolean
            Dim bmp5S As Boolean
            bB = False
            bI = False
            bU = False
            Dim bXls As Boolean = False
            bmp5S = False
            Dim ilNLX As Integer = 20
            Dim [oF] As Font = cFont(bB, bI, bU)
            Dim iBGX As Integer = 0
            G.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias


            For i = 0 To sFreeText.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList.Count - 1
                bmp5S = False
                Dim sl As String = sFreeText.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries).ToList(i)
                For j = 0 To sl.Length - 1


                    ' With fewer than three characters left from position j, no marker can start
                    ' here, so the character is drawn as text.
                    If sl.Length < j + 3 Then
                        G.DrawString(sl(j), [oF], Brushes.Black, iBGX, iStartY)
                        iBGX += G.MeasureString(sl(j), [oF], 30, StringFormat.GenericTypographic).Width
                    Else
                        If sl.Substring(j, 3) = "@1@" Then
                            bB = Not (bB)
                            [oF] = cFont(bB, bI, bU)
                            j += 2
                        Else
                            If sl.Substring(j, 3) = "@2@" Then
                                bI = Not (bI)
                                [oF] = cFont(bB, bI, bU)
                                j += 2
                            Else
                                If sl.Substring(j, 3) = "@3@" Then
                                    bU = Not (bU)
                                    [oF] = cFont(bB, bI, bU)
                                    j += 2
                                Else
                                    If sl.Substring(j, 3) = "@4@" Then
                                        If bXls = False Then
                                            Dim m As New System.Drawing.Drawing2D.Matrix()
                                            m.Scale(1.0F, 2.0F)
                                            G.Transform = m

                                            ' The 1×2 scale doubles every y coordinate, so halving
                                            ' iStartY keeps the pen where it was. For example, 90
                                            ' becomes 45, which lands at 90.
                                            iStartY = iStartY / 2
                                        Else
                                            ' Leaving double height restores unscaled
                                            ' coordinates, doubling iStartY back, and adds 15
                                            ' units of extra spacing.
                                            G.ResetTransform()
                                            iStartY = iStartY * 2 + 15
                                        End If
                                        bXls = Not (bXls)
                                        j += 2
                                    Else
                                        G.DrawString(sl(j), [oF], Brushes.Black, iBGX, iStartY)
                                        iBGX += G.MeasureString(sl(j), [oF], 30, StringFormat.GenericTypographic).Width
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If bXls = True Then
                        bmp5S = True
                    End If
                Next
                ' The next line normally starts 20 units lower. A line that was in double height
                ' at any point moves 60 units, as 20 plus 2×20.
                iStartY = iStartY + ilNLX + IIf(bmp5S = True, ilNLX * 2, 0)
                iBGX = 0

            Next

            ' Done drawing: on Mono, a bitmap's Graphics left to the finalizer after the bitmap was
            ' printed crashes libgdiplus.
            G.Dispose()
            bm1 = B
            PrintToXPOSFreeText()
        End Sub

        ''' <summary>
        ''' The nested branches give the same result as combining the Bold, Italic and Underline
        ''' flags that are set on a 17-point Consolas font. Every call creates a new Font.
        ''' </summary>
        Public Function cFont(bB As Boolean, bI As Boolean, bU As Boolean) As Font
            Dim oFont As Font

            Const sFontN As String = "Consolas"
            Const isize As Integer = 17
            If bB = True Then
                If bI = True Then
                    If bU = True Then
                        oFont = New Font(sFontN, isize, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline)
                    Else
                        oFont = New Font(sFontN, isize, FontStyle.Bold Or FontStyle.Italic)
                    End If

                Else
                    If bU = True Then
                        oFont = New Font(sFontN, isize, FontStyle.Bold Or FontStyle.Underline)
                    Else
                        oFont = New Font(sFontN, isize, FontStyle.Bold)
                    End If
                End If
            Else
                If bI = True Then
                    If bU = True Then
                        oFont = New Font(sFontN, isize, FontStyle.Italic Or FontStyle.Underline)
                    Else
                        oFont = New Font(sFontN, isize, FontStyle.Italic)
                    End If
                Else
                    If bU = True Then
                        oFont = New Font(sFontN, isize, FontStyle.Underline)
                    Else
                        oFont = New Font(sFontN, isize, FontStyle.Regular)
                    End If
                End If
            End If
            Return oFont


        End Function

        ''' <summary>
        ''' The last character is a flag. With "1", the rest is passed to MyPadLeftOverflow with
        ''' width iLen and MiddleRight alignment. With anything else, the last character is dropped
        ''' and the rest is used as it is. For example, "TOTAL1" sends "TOTAL" for right alignment.
        ''' An empty string throws from Substring.
        ''' </summary>
        Public Sub NonFiscal(sNonFiscal As String)
            Dim ssub As String = ""
            If sNonFiscal.EndsWith("1") Then
                ssub &= Manipulation.MyPadLeftOverflow(sNonFiscal.Substring(0, sNonFiscal.Length - 1), iLen, iLen, ContentAlignment.MiddleRight)
            Else
                ssub = sNonFiscal.Substring(0, sNonFiscal.Length - 1)
            End If
            sDeo1 = ssub

            ' An iPrintLaser of 0 sends to the device selected by _MODE. Any other value goes
            ' through PrintToXPOS.
            If iPrintLaser = 0 Then
                If _MODE = enumPrintMode.eESCPOS Then
                    EscPOS.PrintBytes(Encoding.GetEncoding(1251).GetBytes(ssub))
                    Thread.Sleep(100)
                    ' The bytes GS "V" "0" are the ESC/POS full-cut command. The 100 ms pause
                    ' comes before the cut.
                    EscPOS.PrintBytes(Encoding.ASCII.GetBytes(Chr(29) & "V" & "0"))
                Else
                    If _MODE = enumPrintMode.eFP600 Then
                        ' Opens the serial port as 8 data bits, no parity, 1 stop bit and no
                        ' handshake. A failure to open is swallowed, so the sends below still run.
                        spFP600Printer = New SerialPort
                        With spFP600Printer
                            .PortName = _PORT2
                            .BaudRate = _BaudRate2
                            .DataBits = 8
                            .Parity = Parity.None
                            .StopBits = StopBits.One
                            .Handshake = Handshake.None
                        End With
                        Try
                            spFP600Printer.Open()
                        Catch ex As Exception

                        End Try

                        Try
                            For i = 0 To sDeo1.Split(vbCrLf).Length - 1
                                Dim ssx As String = sDeo1.Split(vbCrLf)(i).Trim
                                ' The sequence number runs from 32 up to 120. The value after 120
                                ' wraps back to 32.
                                m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                ' Each trimmed line goes out as command 62 with a payload of "42;"
                                ' followed by the text, minus one leading line feed. The port is
                                ' closed in the Finally block, even when a send throws.
                                UserCommandCustom("62", generateCommandFull("42;" & If(ssx.StartsWith(vbLf), ssx.Substring(1), ssx)))
                                Thread.Sleep(50)
                            Next
                        Finally
                            spFP600Printer.Close()
                        End Try
                    End If

                End If
            Else
                PrintToXPOS()
            End If

        End Sub

#Region "IzmenaSlike"
        ''' <summary>
        ''' Holds the QR image that TextiQRlukoil builds. It keeps its earlier value when no payload
        ''' is given or encoding fails.
        ''' </summary>
        Dim qrCodeSlika As Bitmap
#End Region
    End Class


End Module
