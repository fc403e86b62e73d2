Imports System.IO
Imports System.IO.Ports
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

Partial Module Main

    ''' <summary>
    ''' When True, UserCommandFP600 waits an extra 300 ms after writing, and the printer port
    ''' handler waits 50 ms before it reads.
    ''' </summary>
    Public _MYCOMMAND As Boolean
    ''' <summary>
    ''' Set by the fiscal-open command and cleared at fiscal close. Article and payment commands are
    ''' recorded only while it is True, so one that arrives outside a receipt is ignored in
    ''' pass-through mode and gets the error status when simulated.
    ''' </summary>
    Public _ISRECEIPTOPEN As Boolean

    ''' <summary>
    ''' Sequence byte that generateCommandFull puts into frames it builds. After a fiscal open it
    ''' becomes the host's counter plus 10, wrapping to 32 once that sum reaches 120. For example,
    ''' counter 40 gives 50, and counter 115 gives 32.
    ''' </summary>
    Public m_lSequence As Long
    ''' <summary>
    ''' Guards the reset of expectedEchoReceived, so a reset made before a write cannot interleave
    ''' with the printer handler's Set.
    ''' </summary>
    Public expectedEchoLock As Object
    ''' <summary>
    ''' Reset before each write to the printer port and set by spFP600Printer_DataReceived after it
    ''' processes what arrived. Senders wait on it for at most 500 ms.
    ''' </summary>
    Public expectedEchoReceived As Threading.ManualResetEvent

    ''' <summary>
    ''' Holds the data field of the last frame decoded from the printer port, with bytes of 128 and
    ''' up transcoded.
    ''' </summary>
    Public pvSendCommand As String

    ''' <summary>
    ''' Handles frames from the host on the status port. It keeps only frames that begin with 0x01
    ''' and end with 0x03, and splits out the sequence counter, command code and data field. In mode
    ''' 0 it records article, payment, open and close commands in the database and forwards the raw
    ''' frame to the real printer. In other modes PrepareCommandSimulate builds and writes the
    ''' answer itself. Every accepted frame is then logged with AddToSaobracaj.
    ''' </summary>
    Private Sub spFP600Status_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles spFP600Status.DataReceived

        ' Gives the rest of a frame time to reach the buffer before it is read in one go. A frame
        ' split across two reads fails the 0x01/0x03 check and is dropped.
        Thread.Sleep(50)

        Dim bytesToRead As Integer = spFP600Status.BytesToRead()

        ' When WatchSerialPorts makes the call, at least one byte is waiting, so the array is not
        ' empty.
        Dim bytes(bytesToRead - 1) As Byte

        spFP600Status.Read(bytes, 0, bytesToRead)

        Dim value As String = ""
        Dim i As Integer = 0
        ' Anything that is not a whole single frame is ignored and not logged.
        If bytes(0) = 1 And bytes(bytes.Length - 1) = 3 Then
            Console.WriteLine(Encoding.GetEncoding(1251).GetString(bytes))

            ' Frame layout: byte 1 is the length, byte 2 the sequence counter, byte 3 the command,
            ' and the data field starts at byte 4.
            Dim iLenght As Integer = bytes(1)
            Dim iCounter As Integer = bytes(2)
            Dim iCommand As Integer = bytes(3)
            Dim sParams As String = ""
            ' The result is used as the end of the data field, so the data runs from offset 4 up
            ' to that index. For example, in 01 len seq cmd 'P' 05 the index is 5, giving a
            ' one-byte data field "P".
            Dim iMaxIndex As Integer = GetFirstOccurance(bytes, 5)
            Dim sParamsFull As String = ""
            Dim retArrayParams(iMaxIndex - 4 - 1) As Byte
            Dim retArraySysCommand(6) As Byte

            Array.Copy(bytes, 4, retArrayParams, 0, (iMaxIndex - 4))

            ' The data is read as code page 1251 text, the same code page used for every frame
            ' built in this module.
            sParamsFull = Encoding.GetEncoding(1251).GetString(retArrayParams)
            Dim sql As New SQLLManipulation

            ' Mode 0 is pass-through: frames are recorded here and then sent on to the printer.
            ' Any other mode answers the host from the database through PrepareCommandSimulate.
            If _MODE = 0 Then
                Debug.Print("pvSendCommand " & pvSendCommand)
                Select Case iCommand
                    Case FPCommandsEnum.ucsFpcFiscalClose
                        If _ISRECEIPTOPEN Then
                            ' CreateReceipt builds the request from the stored rows of the open
                            ' receipt. The server's reply is parsed into a ServerResponse, and any
                            ' message other than "OK" raises a warning alert.
                            Dim line As String = sql.CreateReceipt()

                            Dim esdc As New ESDCCommand(4)
                            Dim result As New ServerResponse(esdc.ExecuteCommandWeb(line))

                            If result.message <> "OK" Then
                                oAlerts.Enqueue(New AlertBase("Slanje dokumenata", frmAlert.enmType.eWarning, result.message, Color.OrangeRed, result.explain, frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                            End If
                            ' Wraps the receipt JSON under a 'root' key so that Json.NET's
                            ' DeserializeXmlNode gets a single root element. The resulting XML is
                            ' stored together with the server's reply, invoice number and time.
                            Dim sJSON As String = "{ 'root': " & line & "}"
                            Dim esdcDocument As New Xml.XmlDocument
                            esdcDocument.LoadXml(JsonConvert.DeserializeXmlNode(sJSON).OuterXml)
                            sql.AddToWebSaobracaj(esdcDocument.OuterXml, result.fullXMLNResponse, result.invoiceNumber, 0, result.sdcDateTime)
                            ' Closed, as in the simulated printer: the next receipt starts empty.
                            _ISRECEIPTOPEN = False
                            sql.DeleteFromFiskalni()
                        End If

                    Case FPCommandsEnum.ucsFpcFiscalPayment

                        If _ISRECEIPTOPEN Then
                            ' A bare "P" pays whatever remains. The remaining amount comes from
                            ' GetPreostalo, rounded to two decimals, and is rewritten as "P" plus
                            ' the amount times 100, so PayToJSON gets the same shape as an
                            ' explicit payment. For example, 7 remaining becomes "P700".
                            If sParamsFull = "P" Then
                                Dim uplaceno As Decimal = Math.Round(CDbl(sql.GetPreostalo()), 2)
                                sParamsFull = "P" & CStr(uplaceno * 100)

                                sql.AddToFiskalniRacun(53, Encoding.GetEncoding(1251).GetString(bytes), iCounter, uplaceno, PayToJSON(sParamsFull))
                            Else
                                ' In an explicit payment, the text after the first character is
                                ' the amount in hundredths: "P1250" records 12.50.
                                Dim platio As Decimal = Math.Round(CDbl(sParamsFull.Substring(1)) / 100, 2)
                                sql.AddToFiskalniRacun(53, Encoding.GetEncoding(1251).GetString(bytes), iCounter, platio, PayToJSON(sParamsFull))
                            End If
                        End If

                    Case FPCommandsEnum.ucsFpcFiscalArticle

                        If _ISRECEIPTOPEN Then
                            Dim m As Integer = 1
                            If sParamsFull.Substring(1, 1) = "-" Then
                                m = -1
                            End If
                            ' Article data has the form "code*quantity[#price]". The price after
                            ' '#', when present, replaces the database price. For example,
                            ' "12*2#3.5" records 2 × 3.5 = 7.
                            Dim artikal As String = sParamsFull.Split("*")(0)
                            artikal = artikal.Replace("S", "").Replace("S", "-").Replace("S", "+")
                            Dim kolicina As Decimal = sParamsFull.Split("*")(1).Split("#")(0)
                            Dim storno As Decimal = -100
                            Dim art As Artikal = sql.GetSingleArtikleFromDB(artikal)
                            If sParamsFull.Split("#").Length = 2 Then

                                storno = sParamsFull.Split("#")(1)
                                art.dCena = storno

                            End If
                            ' Record type 52 is an article. It stores the raw frame, the counter,
                            ' the line amount and the article as JSON.
                            sql.AddToFiskalniRacun(52, Encoding.GetEncoding(1251).GetString(bytes), iCounter, kolicina * art.dCena, ArtToJSON(art, "", kolicina))
                        End If

                    Case FPCommandsEnum.ucsFpcFiscalOpen
                        ' Record type 48 opens the receipt and stores only the data before the
                        ' first ';'.
                        sql.AddToFiskalniRacun("48", "", iCounter, 0, sParamsFull.Split(";")(0))

                        _ISRECEIPTOPEN = True
                        m_lSequence = IIf(iCounter + 10 >= 120, 32, iCounter + 10)
                    Case FPCommandsEnum.ucsFpcInitItem
                        ' pvSendCommand still holds the printer's answer to the previous forwarded
                        ' frame, because this frame is forwarded to the printer only after the
                        ' Select. An AddArticle result other than 5 raises an alert.
                        If sParamsFull.ToLower.StartsWith("p") Then 'za artikle 
                            If pvSendCommand = "P" Then
                                If sql.AddArticle(sParamsFull) <> 5 Then
                                    oAlerts.Enqueue(New AlertBase("Unos artikala", frmAlert.enmType.eWarning, "Greška prilikom dodavanja artikla!", Color.OrangeRed))
                                End If
                            End If

                        End If
                    ' Command 61 data is read as ASCII, either "code" or "code,quantity".
                    Case 61 'citanje postavki azvitka
                        sParamsFull = Encoding.ASCII.GetString(retArrayParams)


                        If sParamsFull <> "" Then
                            If sParamsFull.Split(",").Length = 2 Then
                                Dim nShifra As Integer = sParamsFull.Split(",")(0)
                                Dim nKolicina As Integer = sParamsFull.Split(",")(1)
                            Else
                                Dim nShifra As Integer = sParamsFull.Split(",")(0)
                            End If

                        End If


                End Select

                Try
                    ' The raw frame goes to the printer whatever its command, since
                    ' UserCommandFP600 writes the buffer as it is. Exceptions are swallowed so
                    ' that the frame is still logged.
                    UserCommandFP600(FPCommandsEnum.ucsFpcInitDateTime, bytes)
                    If Not _ISRECEIPTOPEN Then

                    Else

                    End If

                Catch ex As Exception

                End Try
            Else
                'le array bytes ocita komandu
                PrepareCommandSimulate(iCommand, iCounter, System.Text.Encoding.GetEncoding(1251).GetString(bytes), sParamsFull)
            End If

            ' Runs in both modes, after the command has been handled or answered.
            sql.AddToSaobracaj(iCommand, bytes)
        Else 'data murgla


        End If
    End Sub
    ' Mono's SerialPort never raises DataReceived: there this thread, started with the program,
    ' hands what waits on the open FP600 ports to their handlers.
    Public Sub WatchSerialPorts()
        ' The loop never ends. It polls both ports every 20 ms and passes Nothing as event
        ' arguments, which neither handler reads. Exceptions are swallowed so that one bad read
        ' does not stop the polling.
        Do
            Try
                If spFP600Status IsNot Nothing AndAlso spFP600Status.IsOpen AndAlso spFP600Status.BytesToRead > 0 Then spFP600Status_DataReceived(spFP600Status, Nothing)
                If spFP600Printer IsNot Nothing AndAlso spFP600Printer.IsOpen AndAlso spFP600Printer.BytesToRead > 0 Then spFP600Printer_DataReceived(spFP600Printer, Nothing)
            Catch ex As Exception
            End Try
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Returns a new array one byte longer: the byte is put first when bStart is True and last
    ''' otherwise. Repeated prepends therefore leave the last-prepended byte at the front.
    ''' </summary>
    Public Function addByteToArray(bArray As Byte(), newByte As Byte, bStart As Boolean) As Byte()
        Dim newArray(bArray.Length) As Byte
        If bStart Then
            bArray.CopyTo(newArray, 1)
            newArray(0) = newByte
        Else
            bArray.CopyTo(newArray, 0)
            newArray(newArray.Length - 1) = newByte
        End If

        Return newArray
    End Function

    ''' <summary>
    ''' Gives "" for Nothing, DBNull or an empty string, and also when ToString throws.
    ''' </summary>
    Public Function TrueStringValue(ByVal xValue As Object) As String
        Dim sResult As String
        Try
            If xValue Is Nothing OrElse xValue Is DBNull.Value OrElse xValue.ToString = String.Empty Then
                sResult = ""
            Else
                sResult = xValue.ToString
            End If
        Catch
            sResult = ""
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Builds the data field of the answer for each command, appends the status block, wraps both
    ''' in a frame (0x01, length, counter, command, data, checksum, 0x03) and writes it to the
    ''' status port, back to the host. The answer goes out through that write, not through the
    ''' return value.
    ''' </summary>
    Public Function PrepareCommandSimulate(iCommand As Integer, iCounter As Integer, CommandB As String, sresponseData As String, Optional params As String = "") As String

        Dim sql As New SQLLManipulation

        ' A command that no case below answers, such as a payment with no receipt open, gets the
        ' error status.
        Dim aChecksumCalc As Byte() = MergeTwoArrays(RegisterAnswer(""), StatusBytesError)
        Dim bArrayPos As Byte()
        Dim lTotal As Long
        Select Case iCommand
            Case FPCommandsEnum.ucsFpcFiscalOpen
                sql.AddToFiskalniRacun("48", "", iCounter, 0, sresponseData.Split(";")(0))
                ' Answer to fiscal open: "0001,0000001" followed by the normal status.
                Dim brrredovi() As Byte = System.Text.Encoding.GetEncoding(1251).GetBytes("0001,0000001")
                aChecksumCalc = MergeTwoArrays(brrredovi, StatusBytes)
                _ISRECEIPTOPEN = True
            Case FPCommandsEnum.ucsFpcFiscalArticle 'prodaja artikla
                If _ISRECEIPTOPEN Then
                    Dim m As Integer = 1
                    If sresponseData.Substring(1, 1) = "-" Then
                        m = -1
                    End If

                    Dim artikal As String = sresponseData.Split("*")(0)
                    artikal = artikal.Replace("S", "").Replace("S", "-").Replace("S", "+")

                    Dim kolicina As Decimal = sresponseData.Split("*")(1).Split("#")(0)

                    Dim storno As Decimal = -100
                    Dim art As Artikal = sql.GetSingleArtikleFromDB(artikal)
                    If sresponseData.Split("#").Length = 2 Then

                        storno = sresponseData.Split("#")(1)
                        art.dCena = storno

                    End If
                    sql.AddToFiskalniRacun(52, CommandB, iCounter, kolicina * art.dCena, ArtToJSON(art, "", kolicina))

                    Dim brrredovi() As Byte = System.Text.Encoding.GetEncoding(1251).GetBytes("P")
                    aChecksumCalc = MergeTwoArrays(brrredovi, StatusBytes)

                Else

                End If

            Case FPCommandsEnum.ucsFpcFiscalPayment
                If _ISRECEIPTOPEN Then

                    ' Read before this payment is stored, so it is the amount still due when the
                    ' payment arrives.
                    Dim dKolicina As Decimal = Math.Round(CDbl(sql.GetPreostalo()), 2)

                    Dim iNova As Decimal = 0
                    If sresponseData = "P" Then
                        iNova = dKolicina
                        sresponseData = "P" & CStr(dKolicina * 100)

                        sql.AddToFiskalniRacun(53, CommandB, iCounter, dKolicina, PayToJSON(sresponseData))
                    Else
                        iNova = Math.Round(CDbl(sresponseData.Substring(1)) / 100, 2)
                        sql.AddToFiskalniRacun(53, CommandB, iCounter, iNova, PayToJSON(sresponseData))
                    End If

                    ' Pads the difference with ten zeros, strips the decimal separator of either
                    ' culture and keeps the last ten digits. For example, 10.00 due and 15.00 paid
                    ' gives "R0000000500", while 4.00 paid gives "D0000000600".
                    Dim sPreostalo As String = "0000000000"
                    Dim dRazlika As Decimal = Math.Abs(dKolicina - iNova)
                    Dim sRazlika As String = sPreostalo & dRazlika.ToString("0.00").Replace(".", "").Replace(",", "")
                    sRazlika = StrReverse(StrReverse(sRazlika).Substring(0, 10))
                    Dim sDR As String = ""
                    ' "D" when less than the amount due was paid, "R" otherwise, including an
                    ' exact payment with a difference of zero.
                    If iNova < dKolicina Then
                        sDR = "D"
                    Else
                        sDR = "R"
                    End If
                    Dim brrredovi() As Byte = System.Text.Encoding.GetEncoding(1251).GetBytes(sDR & sRazlika)
                    aChecksumCalc = MergeTwoArrays(brrredovi, StatusBytes)
                Else

                End If

            Case FPCommandsEnum.ucsFpcFiscalClose
                'stampati 

                If _ISRECEIPTOPEN Then

                    Dim esdc As New ESDCCommand(4)

                    Dim line As String = sql.CreateReceipt()
                    ' The receipt is closed and its rows are deleted before the send result is
                    ' checked. A send that returns "error" therefore still ends the receipt but
                    ' answers the host with the error status.
                    Dim result As String = esdc.ExecuteCommandWeb(line)
                    _ISRECEIPTOPEN = False

                    sql.AddToFiskalniRacun(56, CommandB, iCounter, 0, params)
                    sql.DeleteFromFiskalni()

                    If result <> "error" Then
                        Dim server As New ServerResponse(result)
                        If server.message <> "OK" Then
                            oAlerts.Enqueue(New AlertBase("Slanje dokumenata", frmAlert.enmType.eWarning, server.message, Color.OrangeRed, server.explain, frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                        End If

                        ' Answer to fiscal close: "0002,0000002," followed by the receipt total in
                        ' hundredths from DecToStr.
                        Dim brrredovi() As Byte = System.Text.Encoding.GetEncoding(1251).GetBytes("0002,0000002," & DecToStr(sql.IznosRacuna()))
                        aChecksumCalc = MergeTwoArrays(brrredovi, StatusBytes)
                        Dim sJSON As String = "{ 'root': " & line & "}"
                        Dim esdcDocument As New Xml.XmlDocument
                        esdcDocument.LoadXml(JsonConvert.DeserializeXmlNode(sJSON).OuterXml)
                        sql.AddToWebSaobracaj(esdcDocument.OuterXml, server.fullXMLNResponse, server.invoiceNumber, 0, server.sdcDateTime)

                    Else


                        aChecksumCalc = MergeTwoArrays(RegisterAnswer(""), StatusBytesError)

                    End If

                Else

                End If
            ' These commands are answered with stored data looked up by command code alone. Case
            ' Else instead looks up "command,data".
            Case 33, 35, 45, 47, 74
                Dim ARR() As Byte = sql.SelectCommand(iCommand)
                aChecksumCalc = MergeTwoArrays(ARR, StatusBytes)
            ' Command 51 is answered with the subtotal from Medjuzbir.
            Case 51
                Dim ARR() As Byte = sql.Medjuzbir()
                aChecksumCalc = MergeTwoArrays(ARR, StatusBytes)

            Case FPCommandsEnum.ucsFpcInfoTransaction

                Dim ARR() As Byte = sql.StatusFiskalneTransakcije()
                aChecksumCalc = MergeTwoArrays(ARR, StatusBytes)

            Case FPCommandsEnum.ucsFpcInitItem 'prodaja artikla
                Debug.Print("")
                ' Item commands are chosen by the first letter of the data. "R" reads an article,
                ' and the result of GetSingleArtikleLikeRegister is sent as it is, with no status
                ' appended. "P" programs an article and answers "P" when AddArticle returns 1,
                ' otherwise "F". "D" answers "P". Any other letter keeps the error default.
                If iCommand = FPCommandsEnum.ucsFpcInitItem And sresponseData.ToUpper.StartsWith("R") Then
                    aChecksumCalc = sql.GetSingleArtikleLikeRegister(sresponseData.Replace("R", ""))
                End If
                If iCommand = FPCommandsEnum.ucsFpcInitItem And sresponseData.ToUpper.StartsWith("P") Then
                    If sql.AddArticle(sresponseData) = 1 Then
                        aChecksumCalc = MergeTwoArrays(RegisterAnswer("P"), StatusBytes)
                    Else
                        aChecksumCalc = MergeTwoArrays(RegisterAnswer("F"), StatusBytes)

                    End If
                End If
                If iCommand = FPCommandsEnum.ucsFpcInitItem And sresponseData.ToUpper.StartsWith("D") Then
                    aChecksumCalc = MergeTwoArrays(RegisterAnswer("P"), StatusBytes)
                End If
            Case Else
                aChecksumCalc = MergeTwoArrays(sql.SelectCommand(CStr(iCommand) & "," & sresponseData), StatusBytes)
        End Select

        ' Each header byte is prepended, so the order of the calls is the reverse of the frame
        ' order. The finished frame starts 0x01, length, counter, command.
        bArrayPos = New Byte(2 - 1) {}


        bArrayPos(0) = CByte(iCommand)
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), True)

        bArrayPos(0) = CByte(iCounter)
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), True)

        ' The length counts the counter, command, data and status bytes, plus 1 and an offset of
        ' 32. For example, data "P" plus 8 status bytes plus counter and command is 11 bytes, so
        ' the length byte is 44.
        bArrayPos(0) = CByte(aChecksumCalc.Length + 32 + 1)
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), True)

        bArrayPos(0) = &H1
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), True)

        bArrayPos(0) = &H5

        ' The sum covers every byte after the leading 0x01, up to the 0x05 that closes the status
        ' block.
        For i As Integer = 1 To UBound(aChecksumCalc)
            lTotal += aChecksumCalc(i)
        Next

        ' Each of the four nibbles of the sum is sent as 0x30 plus its value, so 10 to 15 come out
        ' as ':' to '?'. For example, a sum of 679 (0x2A7) is sent as '0', '2', ':', '7'.
        bArrayPos(0) = (lTotal \ &H1000 Mod &H10) + 48
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), False)
        bArrayPos(0) = (lTotal \ &H100 Mod &H10) + 48
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), False)
        bArrayPos(0) = (lTotal \ &H10 Mod &H10) + 48
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), False)
        bArrayPos(0) = (lTotal \ &H1 Mod &H10) + 48
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), False)

        bArrayPos(0) = &H3
        aChecksumCalc = addByteToArray(aChecksumCalc, bArrayPos(0), False)

        spFP600Status.Write(aChecksumCalc, 0, aChecksumCalc.Length)
    End Function

    ''' <summary>
    ''' Resets the echo event, writes the buffer to the printer and then waits up to 500 ms for the
    ''' printer handler to set the event. It returns whether or not an answer came, and eCmd does
    ''' not affect what is sent. The calling thread is blocked for the whole wait.
    ''' </summary>
    Function UserCommandFP600(eCmd As FPCommandsEnum, Buffer As Byte()) As SortedList(Of Int32, FPCommands)

        SyncLock expectedEchoLock
            'First set the event to non-signaled state.
            expectedEchoReceived.Reset()
        End SyncLock
        spFP600Printer.Write(Buffer, 0, Buffer.Length)
        If _MYCOMMAND Then
            Thread.Sleep(300)
        End If
        expectedEchoReceived.WaitOne(500)
        Console.WriteLine(pvSendCommand)
    End Function

    ''' <summary>
    ''' Same as UserCommandFP600, but without the extra wait when _MYCOMMAND is set and without
    ''' logging the last answer.
    ''' </summary>
    Function UserCommandCustom(eCmd As String, Buffer As Byte()) As SortedList(Of Int32, FPCommands)

        SyncLock expectedEchoLock
            'First set the event to non-signaled state.
            expectedEchoReceived.Reset()
        End SyncLock
        spFP600Printer.Write(Buffer, 0, Buffer.Length)
        expectedEchoReceived.WaitOne(500)

    End Function

    Sub ArtikalIzKase(iPLU As Integer)
        ' Sends command 107 with data "R" plus the PLU. The answer arrives through the printer
        ' handler, which stores its data field in pvSendCommand.
        UserCommandFP600(FPCommandsEnum.ucsFpcInfoDateTime, generateCommandFull("107;R" & CStr(iPLU)))

    End Sub

    ''' <summary>
    ''' Decodes one frame's data field from the printer port into pvSendCommand. It always sets
    ''' expectedEchoReceived at the end, even when nothing matched, so a waiting sender is released
    ''' as soon as any bytes arrive.
    ''' </summary>
    Private Sub spFP600Printer_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles spFP600Printer.DataReceived
        Dim iPosStart As Integer
        Dim iPosStop As Integer

        If _MYCOMMAND Then
            Thread.Sleep(50)
        End If
        Dim bytesToRead As Integer = spFP600Printer.BytesToRead()

        Dim bytes(bytesToRead - 1) As Byte

        spFP600Printer.Read(bytes, 0, bytesToRead)
        Dim value As String = System.Text.Encoding.Default.GetString(bytes)

ContinueSeacrh:

        ' A frame must end with 0x03. The first 0x05 marks where the checksum begins.
        If Right(value, 1) = Chr(3) Then
            If Left(value, 1) = Chr(1) Then
                iPosStop = InStr(value, Chr(5))
                If iPosStop > 2 Then
                    'We get the length of the command
                    iPosStart = Asc(Mid$(value, 2, 1)) - 32

                    If iPosStart >= 4 And iPosStart < iPosStop Then
                        ' Moves the end to the last 0x04 before that 0x05, which starts the status
                        ' block.
                        iPosStop = InStrRev(value, Chr(4), iPosStop)
                        If iPosStop > 4 Then
                            Try
                                Dim lMaxIndex As Int32 = InStrRev(value, Chr(5), -1)
                                Dim cmdBytes() As Byte


                                ReDim cmdBytes(lMaxIndex - 4 - 1)
                                For i As Int32 = 0 To lMaxIndex - 4 - 1

                                    cmdBytes(i) = Asc(value.Substring((4 + i), 1))

                                Next
                                Console.WriteLine("")

                            Catch ex As Exception

                            End Try
                            ' The data then runs from position 5 up to just before the 0x04. For
                            ' example, 01 len seq cmd 'A' 'B' 04 gives iPosStart 6 and the data
                            ' "AB". Without an 0x04 after position 4, the value from the length
                            ' byte is used instead.
                            iPosStart = iPosStop - 1
                        Else
                        End If

                        Debug.Print(value, 5, iPosStart - 4)
                        Dim s As String = pvTranscodeFP600(Mid$(value, 5, iPosStart - 4), False)


                        pvSendCommand = s
                    Else
                    End If
                Else
                End If
            Else
                ' Text that does not start with 0x01 is cut to begin at the first 0x01 and
                ' searched again. The retried text starts with 0x01, so it jumps back at most
                ' once.
                iPosStart = InStr(value, Chr(1))
                If iPosStart > 1 Then
                    'Potential beginning of a new command
                    value = Mid$(value, iPosStart)

                    'Now we explore for that new command
                    GoTo ContinueSeacrh
                End If
            End If
        End If
        If _MYCOMMAND Then
        Else
        End If
        'De sets the event
        expectedEchoReceived.Set()
    End Sub

    ''' <summary>
    ''' Each character code of 128 or more has its 0x40 bit flipped, and lower codes are kept. For
    ''' example, 0xC0 becomes 0x80. bToPrinter does not change the result.
    ''' </summary>
    Private Function pvTranscodeFP600(ByVal sText As String, ByVal bToPrinter As Boolean) As String

        Dim retValue As String, i As Long, j As Long

        retValue = sText

        Dim lMax As Int64 = Len(retValue)

        For j = 1 To lMax

            i = Asc(Mid$(retValue, j, 1))

            Mid$(retValue, j, 1) = Chr(IIf(i >= 128, i Xor &H40, i))

        Next
        Return retValue
    End Function

    Public Function MergeTwoArrays(ByVal array1() As Byte, ByVal array2() As Byte) As Byte()
        Dim merged() As Byte = New Byte(array1.Length + array2.Length - 1) {}

        'Copy the first array into the result array
        Array.Copy(array1, merged, array1.Length)

        'Copy the second array into the result array, 
        'starting after the first array
        Array.Copy(array2, 0, merged, array1.Length, array2.Length)

        'Return the results
        Return merged
    End Function


    ''' <summary>
    ''' FormatNumber gives two decimals, and every ',' and '.' is then removed, group separators
    ''' too. For example, 1234.5 gives "123450", the amount in hundredths.
    ''' </summary>
    Public Function DecToStr(d As Decimal) As String
        Return FormatNumber(d, 2).ToString.Replace(",", "").Replace(".", "")
    End Function

    Public Function RegisterAnswer(sAnswer As String) As Byte()
        Dim ret() As Byte = System.Text.Encoding.GetEncoding(1251).GetBytes(sAnswer)
        Return ret
    End Function

    ''' <summary>
    ''' The eight-byte status block, framed by 0x04 and 0x05, that follows the data of every normal
    ''' answer. StatusBytesError differs only in its second byte.
    ''' </summary>
    Public Function StatusBytes() As Byte()
        Dim retars(7) As Byte
        retars(0) = 4
        retars(1) = 128
        retars(2) = 128
        retars(3) = 128
        retars(4) = 128
        retars(5) = 134
        retars(6) = 154
        retars(7) = 5
        Return retars
    End Function
    Public Function StatusBytesError() As Byte()
        Dim retars(7) As Byte
        retars(0) = 4
        retars(1) = 160
        retars(2) = 128
        retars(3) = 128
        retars(4) = 128
        retars(5) = 134
        retars(6) = 154
        retars(7) = 5

        Return retars
    End Function

    ''' <summary>
    ''' Returns True at once on one fixed computer name, or when the ping fails or throws. Otherwise
    ''' it reads a downloaded list whose lines hold a disk identifier and a value separated by a
    ''' space. It returns True only when sHDD is found with a nonzero value, and any failure while
    ''' reading the list also counts as True.
    ''' </summary>
    Function IsReg(ByVal sHDD As String) As Boolean
        Try
            If My.Computer.Name.ToLower = "workstation-a" Then
                Return True
            End If
        Catch ex As Exception

        End Try

        Dim Debug As Boolean = False
        Try
            If My.Computer.Network.Ping("8.8.8.8", 1000) = True Then

            Else
                Return True
            End If

        Catch Ex As Exception
            Return True
        End Try

        Dim key As String = "KEY_PLACEHOLDER"

        Dim encrypteKey As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(key)
        Dim serialNumber As UInt32 = UInt32.Parse("0")
        Dim maxName As UInt32 = UInt32.Parse("0")
        Dim volumeLabel As New Text.StringBuilder(256)
        Dim fileSystemFlag As UInt32 = 0
        Dim sysName As New Text.StringBuilder(256)

        Dim driveLetter As String = System.Environment.GetFolderPath(Environment.SpecialFolder.System).Substring(0, 1)
        Dim diskDrive As String = driveLetter & ":\\"

        Dim crypter As New HillScoresEncrypter()

        Dim strHDEncrypted As String = crypter.Encrypt(sHDD)

        Dim RegValue As Integer = 1
        Dim WebClient As New WebClient
        Dim srCIL As StreamReader
        Dim line As String
        Dim bFound As Boolean = False
        Try
            WebClient.Encoding = Encoding.Unicode
            Dim strCmndKey As Stream = WebClient.OpenRead("http://licensing.example/FPDriver.txt")

            Try
                srCIL = New StreamReader(strCmndKey, Encoding.Default)
                line = srCIL.ReadLine

                While line IsNot Nothing
                    If line <> "" Then
                        Dim split() As String = line.Split(" ")
                        If split(0).Trim() = sHDD Then
                            bFound = True
                            RegValue = CInt(split(1).Trim())

                            Exit While
                        End If


                    End If
                    Console.WriteLine(line)
                    line = srCIL.ReadLine
                End While
                strCmndKey.Close()
            Catch ex As Exception
                RegValue = 1
                bFound = True
            End Try

        Catch ex As Exception
            RegValue = 1
            bFound = True

        End Try
        ' Reached with bFound False only when the list was read to its end without a match.
        If bFound = True And RegValue <> 0 Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Writes an unregistered config when IsReg fails. Otherwise it writes a registered config when
    ''' a web page can be opened, and when it cannot, daljeLokalnoRegistrovan decides whether to
    ''' mark the program unregistered.
    ''' </summary>
    Public Sub CloseOnReg(ByVal sHDD As String)

        'provjera da li je registriran u Config ili u FPDriver fajlu 
        If IsReg(sHDD) = False Then
            WriteConfig(False)

            isAllReg = False
        Else 'registran je ili mu je istekao rok 
            Try
                Using Client = New WebClient()
                    Using Stream = Client.OpenRead("http://www.google.com")
                        WriteConfig(True)


                    End Using

                End Using

            Catch ex As Exception
                If daljeLokalnoRegistrovan() = False Then
                    WriteConfig(False)
                    isAllReg = False


                End If

                'UNREG

            End Try
        End If


    End Sub


    ''' <summary>
    ''' Reads Config.xml from the program folder and returns False as soon as a line equals that
    ''' exact comment text, otherwise True.
    ''' </summary>
    Public Function daljeLokalnoRegistrovan() As Boolean
        Dim sXMLPath As String = My.Application.Info.DirectoryPath & "/Config.xml"

        Dim lines() As String = File.ReadAllLines(sXMLPath)
        Dim isValid As Boolean = True
        For i As Integer = 0 To lines.Length - 1
            Dim sline As String = lines(i)
            If sline = "<!-- This section defines the logging configuration for My.Application.Log. -->" Then

                Return False
            End If
        Next

        Return True

    End Function


End Module
