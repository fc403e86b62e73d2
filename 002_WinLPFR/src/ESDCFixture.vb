' Drives a secure element in a PC/SC smart-card reader and exchanges requests with the tax server
' over HTTPS. Each card operation first finds a reader through GetReader or GetReaderOnTimer.
' These establish the shared hContext and hand back a reader still connected. The operation then
' builds an APDU from the region below, transmits it and maps the status word to the byte-array
' codes described on the class. RecreateMe reads identity fields, the PIB and the server URL from
' the card certificate into public fields and into Main; the HTTP methods then use
' Main.E_SDC_TaxCoreURL and the token from Manipulation. The constructors set flags in Main that
' Dispose clears, so each instance is wrapped around one piece of work and disposed afterwards.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Text
Imports PCSC
Imports PCSC.Iso7816
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Talks to the tax secure element over PC/SC and to the tax server over HTTPS. Card methods return
''' byte arrays: card data or {0} on success, {99} on a card or communication failure, {98} when no
''' reader can be used (SignInvoice also for a missing PIN), and {&amp;H63, SW2} when the card
''' rejects a command that needed the PIN ({&amp;H63, 0} for a status that ESDCErrors does not list).
''' </summary>
Public Class ESDCFixture
    Implements IDisposable

    ''' <summary>
    ''' Win32 CloseHandle, used only by Dispose to close handle when it is nonzero.
    ''' </summary>
    <DllImport("Kernel32")> _
    Private Shared Function CloseHandle(ByVal handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Single PC/SC context shared by every card method on this instance. The reader search
    ''' establishes it, and the calling method releases it after Disconnect, so card calls on one
    ''' instance all pass through this one context.
    ''' </summary>
    Dim hContext As SCardContext = New SCardContext
    ''' <summary>
    ''' Native handle closed through CloseHandle in Dispose when it is nonzero, then reset to zero
    ''' so a second Dispose does not close it again.
    ''' </summary>
    Private handle As IntPtr
    ''' <summary>
    ''' Component disposed only on the Dispose(True) path.
    ''' </summary>
    Dim comp As New System.ComponentModel.Component
    ''' <summary>
    ''' Set at the end of Dispose(Boolean) so that the cleanup inside runs once.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' UID and the cert_ fields below are filled by RecreateMe from the certificate subject and
    ''' then copied into Main.
    ''' </summary>
    Public UID As String = ""
    Public cert_OU As String = ""
    Public cert_O As String = ""
    Public cert_Adresa As String = ""
    Public cert_Opstina As String = ""
    ''' <summary>
    ''' Filled by RecreateMe from a UTF-8 certificate extension and copied to Main.ESDC_PIB, which
    ''' SignInvoice later places in the request.
    ''' </summary>
    Public PIB As String = ""

    ''' <summary>
    ''' Marks the card as taken; only Dispose sets the flag back to False.
    ''' </summary>
    Public Sub New()
        Main.ZAUZETA_KARTICA = True
    End Sub

    ''' <summary>
    ''' Sends the Amount_status APDU and returns the card data when SW1 is 0x90, else {99}. When
    ''' GetReader returns Nothing, reading ReaderName throws inside the Try and the method ends at
    ''' {99}.
    ''' </summary>
    Public Function AmountStatus() As Byte()
        Dim al As Boolean

        Dim reader As PCSC.Iso7816.IsoReader = GetReader(al)

        Try
            If Not reader.ReaderName Is Nothing Then
                Dim response As PCSC.Iso7816.Response = reader.Transmit(Me.Amount_status(reader))
                ' The reader is disconnected with Leave, keeping the card powered, and the context
                ' is released before the status is inspected, so every path after Transmit frees
                ' the card.
                reader.Disconnect(SCardReaderDisposition.Leave)
                hContext.Release()
                ' Only SW1 is tested, so any 90 xx status counts as success.
                If response.SW1 = &H90 Then
                    Return response.GetData
                Else
                    ' The code from ESDCErrors is not used here; every non-0x90 status returns
                    ' {99}.
                    ESDCErrors(response)
                    Return New Byte() {99}
                End If
            End If
        Catch ex As Exception

        End Try

        Return New Byte() {99}

    End Function

    ''' <summary>
    ''' Same search as GetReader, but it returns from inside the loop and never queues an alert, so
    ''' it fits callers that must stay silent. A matching reader comes back connected with hContext
    ''' established, and the caller has to disconnect and release. Nothing is returned when no
    ''' reader answers, and isSecureElement is only ever set to True.
    ''' </summary>
    Private Function GetReaderOnTimer(ByRef isSecureElement As Boolean) As PCSC.Iso7816.IsoReader
        hContext.Establish(SCardScope.System)

        ' Retrieve all available readers
        Dim readerNames() As String = hContext.GetReaders()

        Dim reader1 As IsoReader = New IsoReader(hContext, False)
        Dim bSelectcardOK As Boolean = False
        For Each readerName As String In readerNames
            Try

                ' Establish runs on every pass because a failed pass ends with Release; on the
                ' first pass it repeats the Establish made before the loop.
                hContext.Establish(SCardScope.System)
                reader1.Connect(readerName, SCardShareMode.Shared, SCardProtocol.T1 Or SCardProtocol.T0)

                Dim selectCommand As CommandApdu = Me.GetSelectAppBytes(reader1)
                Dim response As Response = reader1.Transmit(selectCommand)
                ' 144 is 0x90, the success SW1 that the SELECT of the application returns.
                If response.SW1 = 144 Then
                    bSelectcardOK = True 'Success: Leave the reader
                    isSecureElement = True
                    ' Records the name of the matching reader in Main.cbxReader before the reader
                    ' is returned.
                    Main.cbxReader = reader1.ReaderName
                    Return reader1
                End If

            Catch
                ' After a failed connect or SELECT, an exclusive-mode connect is attempted and its
                ' outcome ignored; the Release that follows ends the pass, so no reader is
                ' returned from this branch.
                Try
                    reader1.Connect(readerName, SCardShareMode.Exclusive, SCardProtocol.T0 Or SCardProtocol.T1)
                Catch
                End Try
            End Try

            Try
                hContext.Release()
            Catch ex As Exception

            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the secure element version as uppercase hex without separators, e.g. data bytes 01
    ''' 0A become "010A". The status word is not checked. Any exception, including a Nothing reader
    ''' from GetReaderOnTimer, gives "-". Using the timer search means no alert is queued when no
    ''' card is present.
    ''' </summary>
    Public Function SecureElemntVersionOnTimer() As String

        Dim al As Boolean
        Console.WriteLine("w")
        Try
            Dim reader As PCSC.Iso7816.IsoReader = GetReaderOnTimer(al)
            If Not reader.ActiveProtocol = SCardProtocol.Unset Then
                Dim response As Response = reader.Transmit(Me.GetSecureElementVersion(reader))
                reader.Disconnect(SCardReaderDisposition.Leave)
                hContext.Release()
                Return BitConverter.ToString(response.GetData()).Replace("-", "")
            End If
        Catch ex As Exception

        End Try
        Return "-"
    End Function

    ''' <summary>
    ''' Same version APDU, but it disconnects with Unpower, which powers the card down. It returns
    ''' the data on 0x90 and {99} on another status. Any exception in the Try, including reading
    ''' ActiveProtocol on a Nothing reader, ends at {0}.
    ''' </summary>
    Public Function SecureElemntVersion() As Byte()

        Dim al As Boolean

        Dim reader As PCSC.Iso7816.IsoReader = GetReaderOnTimer(al)
        Try
            If Not reader.ActiveProtocol = SCardProtocol.Unset Then
                Dim response As Response = reader.Transmit(Me.GetSecureElementVersion(reader))
                reader.Disconnect(SCardReaderDisposition.Unpower)
                hContext.Release()
                If response.SW1 = &H90 Then
                    Return response.GetData()
                Else
                    ESDCErrors(response)
                    Return New Byte() {99}
                End If
            End If
        Catch ex As Exception

        End Try
        Return New Byte() {0}
    End Function

    ''' <summary>
    ''' Parses a hex string two characters at a time, e.g. "0A1B" gives {&amp;H0A, &amp;H1B}. An
    ''' empty string yields an empty array because the upper bound is -1. An odd length makes the
    ''' last pass read past the end and throw.
    ''' </summary>
    Public Function getByteArrayfromString(str As String) As Byte()
        Dim ReturnedByteArray(str.Length \ 2 - 1) As Byte
        Dim i As Integer
        For i = 0 To str.Length - 1 Step 2
            ReturnedByteArray(i \ 2) = Byte.Parse(str(i).ToString & str(i + 1).ToString, Globalization.NumberStyles.HexNumber)
        Next
        Return ReturnedByteArray

    End Function

    ''' <summary>
    ''' Decodes the base64 payload before the Try, so invalid base64 throws FormatException to the
    ''' caller. The bytes are sent as the Case3Extended EndAuditAPDU (INS 0x20), and the result is
    ''' only {0} on 0x90 or {99}.
    ''' </summary>
    Public Function EndAudit(s64 As String) As Byte()

        Dim data As Byte() = Convert.FromBase64String(s64)

        Dim al As Boolean

        Dim reader As PCSC.Iso7816.IsoReader = GetReader(al)

        Try
            If Not reader.ReaderName Is Nothing Then
                Dim response As Response = reader.Transmit(EndAuditAPDU(reader, data))
                If response.SW1 = &H90 Then
                    Return New Byte() {0}
                Else
                    ESDCErrors(response)
                    Return New Byte() {99}
                End If
            End If
        Catch ex As Exception

        End Try

        Return New Byte() {99}

    End Function

    ''' <summary>
    ''' Forwards a base64 payload to the card with ExecForwardCommand (INS 0x40). Any response data
    ''' is dropped; the caller only sees {0} for SW1 0x90 or {99}.
    ''' </summary>
    Public Function ForwardDirective(s64 As String) As Byte()

        Dim data As Byte() = Convert.FromBase64String(s64)

        Dim al As Boolean

        Dim reader As PCSC.Iso7816.IsoReader = GetReader(al)

        Try

            If Not reader.ReaderName Is Nothing Then

                Dim response As Response = reader.Transmit(ExecForwardCommand(reader, data))
                If response.SW1 = &H90 Then
                    Return New Byte() {0}
                Else
                    ESDCErrors(response)
                    Return New Byte() {99}
                End If
            End If

        Catch ex As Exception

        End Try

        Return New Byte() {99}

    End Function

    ''' <summary>
    ''' No Try here, so exceptions from Transmit reach the caller; a Nothing reader gives {99}.
    ''' Me.StartAudit(reader) resolves to the private overload that builds the APDU, chosen by its
    ''' argument list.
    ''' </summary>
    Public Function StartAudit() As Byte()
        Dim al As Boolean

        Dim reader As PCSC.Iso7816.IsoReader = GetReader(al)

        If Not reader Is Nothing Then
            Dim response As Response = reader.Transmit(Me.StartAudit(reader))
            reader.Disconnect(SCardReaderDisposition.Leave)
            hContext.Release()
            If response.SW1 = &H90 Then
                Return response.GetData()
            Else
                ESDCErrors(response)
                Return New Byte() {99}
            End If

        End If
        Return New Byte() {99}
    End Function

    ''' <summary>
    ''' Returns the response data of GetTaxCorePublicKey without checking the status word. Only a
    ''' Nothing reader is mapped to {99}.
    ''' </summary>
    Public Function ExportTaxCorePublicKey() As Byte()
        Dim al As Boolean = False

        Dim reader As PCSC.Iso7816.IsoReader = GetReader(al)
        If reader Is Nothing Then Return New Byte() {99}
        Dim response As PCSC.Iso7816.Response = reader.Transmit(GetTaxCorePublicKey(reader))
        reader.Disconnect(SCardReaderDisposition.Leave)
        hContext.Release()
        Return response.GetData

    End Function

    ''' <summary>
    ''' Returns the certificate bytes sent by the card for ExportCert (INS 0x04); RecreateMe and
    ''' ProveriAPDUExportCertificate load them into X509Certificate2. Any exception, including
    ''' Transmit on a Nothing reader, returns {99}.
    ''' </summary>
    Public Function ExportCertificate() As Byte()

        Dim al As Boolean

        Try
            Dim reader As PCSC.Iso7816.IsoReader = GetReader(al)

            Dim response As PCSC.Iso7816.Response = reader.Transmit(ExportCert(reader))

            reader.Disconnect(SCardReaderDisposition.Leave)

            hContext.Release()

            ' If this log append throws, for example because the LOG folder is absent, the Catch
            ' turns an already completed export into {99}.
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "data ")

            Return response.GetData()

        Catch e As Exception
            Return New Byte() {99}
        End Try

    End Function

    ''' <summary>
    ''' Returns SW2 when the status pair is one of those listed, else 0, so that it fits the byte
    ''' that the callers return. strError starts as Nothing, which VB compares equal to "". Example:
    ''' 63 02 returns 2; 6A 80 returns 128.
    ''' </summary>
    Public Function ESDCErrors(responseSCard As PCSC.Iso7816.Response) As Integer

        ' Stays Nothing unless a pair below matches; each SW1/SW2 pair can match at most one of
        ' the tests.
        Dim strError As String

        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H2 Then strError = "Pogresan PIN."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H1 Then strError = "Potrebno je uneti PIN."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H3 Then strError = "Pogresna duzina PIN-a."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H4 Then strError = "Zahtev ima previse poreskih kategorija."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H5 Then strError = "Zahtev ima previse poreskih kategorija il AUDIT nije zapocet."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H6 Then strError = "AUDIT nije zapocet."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H7 Then strError = "Fiskalizacija je onemogucena od strane sistema."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &H10 Then strError = "Previse pogresnih pokusaja unosa PIN-a."
        If responseSCard.SW1 = &H63 And responseSCard.SW2 = &HFF Then strError = "Pogresno unet format broja(overflow)."
        ' SW2 is 0 for 67 00, so the method returns 0 here as it does for an unlisted status.
        If responseSCard.SW1 = &H67 And responseSCard.SW2 = &H0 Then strError = "Pogresno unet format broja(256 bytes long)."
        If responseSCard.SW1 = &H6A And responseSCard.SW2 = &H80 Then strError = "Pogresno unet format broja(overflow)."

        If Not strError = "" Then
            Return responseSCard.SW2
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Verifies a PIN given as iPin or, when iPin is empty, the stored Main._PIN.
    ''' bToshowNotification picks GetReader, which queues an alert when no card is found, or the
    ''' silent GetReaderOnTimer. Results are {98} for no usable reader, {99} when no PIN is stored,
    ''' {0} when accepted and {&amp;H63, code} when rejected.
    ''' </summary>
    Public Function VerifyPin(Optional ByVal iPin As String = "", Optional ByVal bToshowNotification As Boolean = True) As Byte()
        Dim al As Boolean
        Dim reader As PCSC.Iso7816.IsoReader

        Try
            If bToshowNotification = True Then
                reader = GetReader(al)
            Else
                reader = GetReaderOnTimer(al)
            End If

        Catch ex As Exception
            Return New Byte() {98}
        End Try

        If reader Is Nothing Then
            Return New Byte() {98}

        End If

        If reader.ReaderName Is Nothing Then
            Return New Byte() {98}

        End If

        Try

            Dim dataPin As Byte()
            If iPin = "" Then
                If Main._PIN = "" Then Return New Byte() {99}
                ' Each of the first four characters goes through Hex and back to Byte by
                ' late-bound conversion, so a digit becomes its value: "1234" gives {1, 2, 3, 4}.
                ' A PIN shorter than four characters makes Substring throw, which the Catch turns
                ' into {&H63}.
                dataPin = New Byte() {Hex(Main._PIN.Substring(0, 1)), Hex(Main._PIN.Substring(1, 1)), Hex(Main._PIN.Substring(2, 1)), Hex(Main._PIN.Substring(3, 1))}
            Else
                dataPin = New Byte() {Hex(iPin.Substring(0, 1)), Hex(iPin.Substring(1, 1)), Hex(iPin.Substring(2, 1)), Hex(iPin.Substring(3, 1))}
            End If

            Dim response As PCSC.Iso7816.Response = reader.Transmit(PINVerify(reader, dataPin))
            reader.Disconnect(SCardReaderDisposition.Leave)
            hContext.Release()

            If response.SW1 = &H90 Then
                Return New Byte() {0} 'Sifra prihvacena
            Else
                ' SW2 for a listed status, else 0; e.g. wrong PIN 63 02 gives {&H63, 2}, and an
                ' unlisted 6A 82 gives {&H63, 0}.
                Return New Byte() {&H63, ESDCErrors(response)}
            End If

        Catch ex As Exception
            Dim pPayload As Byte() = System.Text.Encoding.GetEncoding(1251).GetBytes(ex.Message & "#")

            ' Unlike a card rejection, this result has no second byte, which lets callers tell an
            ' exception from a refused PIN.
            Return New Byte() {&H63}
        End Try

    End Function

    ''' <summary>
    ''' Builds the request for the signing command, verifies the stored PIN and sends both commands
    ''' over one connection. Request layout: date 0–7, PIB 8–27, buyer id 28–47, invoice type 48,
    ''' transaction type 49, amount 50–56, tax count 57, then 8 bytes per tax from 58. Returns the
    ''' card data on success, {98} for no reader or no stored PIN, and {&amp;H63, code} when the PIN
    ''' or the signing is rejected.
    ''' </summary>
    Public Function SignInvoice(ByVal dDate As Int64, dAmount As Decimal, dTax As Decimal, sbuyerId As String, iinvoicetype As Integer, itransactiontype As Integer, oTaxes As SortedList(Of Integer, Decimal)) As Byte()

        ' The Int64 is widened to the ULong parameter; a value of 1 becomes 00 00 00 00 00 00 00
        ' 01.
        Dim sendCommandDate As Byte() = ConvertUInt64To8ByteBigEndianArray(dDate) ' Send as uint64 big-endian 
        Logger.Log("b1")
        ' Number of leading zero bytes in the 20-byte PIB field: a 9-character PIB gives 11, and
        ' one longer than 20 gives 0.
        Dim iTotalCount As Integer = 20 - IIf(Main.ESDC_PIB.Length > 20, 20, Main.ESDC_PIB.Length)
        Dim sendCommandPib As Byte() = New Byte(19) {}
        ' Prefixes 23 '0' characters and keeps the last 20 by reversing twice; "123456789" becomes
        ' eleven '0' characters followed by the nine digits, and a longer PIB keeps its last 20
        ' characters.
        Dim sAdd As String = "00000000000000000000000" & Main.ESDC_PIB : sAdd = StrReverse(StrReverse(sAdd).Substring(0, 20))
        sendCommandPib = System.Text.Encoding.ASCII.GetBytes(sAdd)
        ' Replaces the ASCII '0' padding with zero bytes, so the field is 11 bytes of 0x00
        ' followed by the nine ASCII digits.
        For i As Integer = 0 To iTotalCount - 1 Step 1 : sendCommandPib(i) = 0 : Next i
        Logger.Log("b2")
        Dim iBuyerIdPadCount As Integer = 0
        ' Same padding for the buyer id with a 40-character prefix; an empty buyer id yields 20
        ' zero bytes.
        iBuyerIdPadCount = 20 - IIf(sbuyerId.Length > 20, 20, sbuyerId.Length)

        sbuyerId = "0000000000000000000000000000000000000000" & sbuyerId : sbuyerId = StrReverse(StrReverse(sbuyerId).Substring(0, 20))
        Dim sendCommandBuyerId As Byte() = New Byte(19) {}
        sendCommandBuyerId = System.Text.Encoding.ASCII.GetBytes(sbuyerId)
        For z2 As Integer = 0 To iBuyerIdPadCount - 1 Step 1 : sendCommandBuyerId(z2) = 0 : Next z2

        Logger.Log("b3")
        ' Hex and the late-bound conversion back to Byte leave values 0 to 9 unchanged, so type 1
        ' is sent as byte 1.
        Dim sendCommandInvoiceType As Byte() = New Byte() {Hex(iinvoicetype)} : Dim sendCommandTransactionType As Byte() = New Byte() {Hex(itransactiontype)}
        ' Seven big-endian bytes of the amount times 10000, e.g. 12.3457 gives 00 00 00 00 01 E2
        ' 41.
        Dim sendCommandAmount As Byte() = ConvertAmountToUInt64_7ByteBigEndianArray(dAmount)
        Logger.Log("b4")
        Dim sendCommandTaxCount As Byte() = New Byte() {Hex(oTaxes.Count)}
        ' Scratch buffer of 1001 bytes, trimmed later; 58 header bytes plus 8 per tax fit at most
        ' 117 tax entries.
        Dim sendCommand As Byte() = New Byte(1000) {}

        sendCommandDate.CopyTo(sendCommand, 0)
        sendCommandPib.CopyTo(sendCommand, 8)
        sendCommandBuyerId.CopyTo(sendCommand, 28)
        sendCommandInvoiceType.CopyTo(sendCommand, 48)
        sendCommandTransactionType.CopyTo(sendCommand, 49)
        sendCommandAmount.CopyTo(sendCommand, 50)
        sendCommandTaxCount.CopyTo(sendCommand, 57)
        Logger.Log("b5")
        Dim iTotOldLen As Integer = 58
        ' SortedList yields keys in ascending order. Each entry is the key as a one-byte label, so
        ' it must fit in a byte, followed by its 7-byte amount.
        For Each ix As Integer In oTaxes.Keys
            Dim sendCommandTaxLabel As Byte() = New Byte() {ix}

            Dim sendCommandTaxAmount As Byte() = ConvertAmountToUInt64_7ByteBigEndianArray(oTaxes(ix))
            sendCommandTaxLabel.CopyTo(sendCommand, iTotOldLen)
            sendCommandTaxAmount.CopyTo(sendCommand, iTotOldLen + 1) 'Move in Command

            iTotOldLen += 8
        Next
        Logger.Log("b6")
        ' Cuts the buffer to the bytes written: two taxes give 58 + 16 = 74 bytes.
        sendCommand = SubArray(Of Byte)(sendCommand, 0, iTotOldLen)
        Dim al As Boolean = False
        Dim reader As PCSC.Iso7816.IsoReader
        Try
            reader = GetReader(al)
        Catch ex As Exception
            Return New Byte() {98}
        End Try

        If reader Is Nothing Then
            Return New Byte() {98}
        End If

        ' A missing stored PIN is reported as {98}, the same code as a missing reader.
        If Main._PIN = "" Then
            Return New Byte() {98}
        End If
        Dim dataPin As Byte() = New Byte() {Hex(Main._PIN.Substring(0, 1)), Hex(Main._PIN.Substring(1, 1)), Hex(Main._PIN.Substring(2, 1)), Hex(Main._PIN.Substring(3, 1))}

        ' The PIN is verified on the same connection just before the signing command is sent.
        Dim responsePIN As PCSC.Iso7816.Response = reader.Transmit(PINVerify(reader, dataPin))

        System.Threading.Thread.Sleep(100)

        If responsePIN.SW1 = &H90 Then
        Else
            ' A rejected PIN leaves the method before the signing command is ever sent.
            ESDCErrors(responsePIN)
            Return New Byte() {&H63, ESDCErrors(responsePIN)}
        End If

        ' Writes the request as hex without separators to signinv_zahtev.txt in the application
        ' folder, replacing the previous request.
        IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/signinv_zahtev.txt", BitConverter.ToString(sendCommand).Replace("-", ""))
        Dim response As PCSC.Iso7816.Response = reader.Transmit(Me.SignInvoiceCommand(reader, sendCommand))

        Dim Signiran As String = ""
        ' SW1 and SW2 are written as concatenated decimal text, so 90 00 appears as "1440".
        IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/signinv.txt", response.SW1 & response.SW2)
        Try
            Signiran = BitConverter.ToString(response.GetData()).Replace("-", " ")
        Catch : End Try

        reader.Disconnect(SCardReaderDisposition.Leave)
        hContext.Release()
        Logger.Log("b7")
        ' Only SW1 0x90 counts as success; any other status is logged and returned as {&H63,
        ' code}.
        If response.SW1 = &H90 Then
        Else

            Logger.Log(response.SW1 & response.SW2)
            Logger.Log("b8")
            Logger.Log(response.ToString)
            Return New Byte() {&H63, ESDCErrors(response)}
        End If

        Return response.GetData()
    End Function

    ''' <summary>
    ''' Connects to the first reader whose card answers the SELECT with 0x90. It returns that reader
    ''' still connected, with hContext still established, because Exit For skips the Release at the
    ''' end of the pass. Callers own both and must call Disconnect and hContext.Release. When no
    ''' reader matches, an alert is queued and Nothing is returned. isSecureElement is set only on
    ''' success and is never reset to False.
    ''' </summary>
    Private Function GetReader(ByRef isSecureElement As Boolean) As PCSC.Iso7816.IsoReader

        hContext.Establish(SCardScope.System)

        ' Retrieve all available readers
        Dim readerNames() As String = hContext.GetReaders()

        Dim reader1 As IsoReader = New IsoReader(hContext, False)
        Dim bSelectcardOK As Boolean = False
        For Each readerName As String In readerNames
            Try

                ' Establish runs on every pass because a pass that does not find the card ends
                ' with Release.
                hContext.Establish(SCardScope.System)
                reader1.Connect(readerName, SCardShareMode.Shared, SCardProtocol.T1 Or SCardProtocol.T0)

                Dim selectCommand As CommandApdu = Me.GetSelectAppBytes(reader1)
                Dim response As Response = reader1.Transmit(selectCommand)
                ' 144 is 0x90; the first reader whose card accepts the SELECT wins, and later
                ' readers are not tried.
                If response.SW1 = 144 Then
                    Main.cbxReader = reader1.ReaderName
                    isSecureElement = True
                    bSelectcardOK = True 'Success: Leave the reader

                    Exit For
                End If

            Catch
            End Try

            Try
                hContext.Release()
            Catch ex As Exception

            End Try
        Next
        If bSelectcardOK = False Then
            ' The same alert is queued whether no reader exists or no reader's card answers the
            ' SELECT.
            Main.oAlerts.Enqueue(New AlertBase("ESDC CardError", frmAlert.enmType.eError, "No card reader detected", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
            Return Nothing
        End If
        Return reader1
    End Function

#Region "APDU Commands"

    ''' <summary>
    ''' Case2Short sends no data and expects a short response; every command in this region uses
    ''' class 0x88 except the SELECT.
    ''' </summary>
    Private Function GetSecureElementVersion(ByVal isoReader As PCSC.Iso7816.IsoReader) As PCSC.Iso7816.CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case2Short, isoReader.ActiveProtocol) With {
        .CLA = &H88, 'Page 12 
        .Instruction = CType(&H9, InstructionCode),
        .P1 = &H4, .P2 = &H0
        }

    End Function

    Private Function GetSelectAppBytes(ByVal isoReader As PCSC.Iso7816.IsoReader) As PCSC.Iso7816.CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case4Short, isoReader.ActiveProtocol) With
            {
            .CLA = &H0, 'Page 12 
            .Instruction = InstructionCode.SelectFile,
            .P1 = &H4, .P2 = &H0,
            .Data = New Byte() {&HA0, &H0, &H0, &H7, &H48, &H46, &H4A, &H49, &H2D, &H54, &H61, &H78, &H43, &H6F, &H72, &H65}
            }

        'Select (select application command).
        'Command structure is:  00 A4 04 00 10 A0 00 00 07 48 46 4A 49 2D 54 61 78 43 6F 72 65

        '00 - CLA byte.
        'A4 - Instruction byte(Instruction: SELECT command)
        '04 - P1 byte. Bx = 0100bbbb(Select by DF name; b1 - b8 are indifferent.)

        '00 - P2 byte.Bits 7 - 5 of P2 are boolean; bits 4 - 1 are indifferent.Content of bit 8: '0'
        '10 - length of application identifier to be selected
        'A0 00 00 07 48 46 4A 49 2D 54 61 78 43 6F 72 65 - ESDC AID - 16 Bytes of application identifier

        'After the above command is executed, the card responds with just the status word 0x90 00.No output data field is returned.
    End Function

    ''' <summary>
    ''' Case2Extended allows a response longer than a short APDU can carry; ExportCert and
    ''' StartAudit use the same case.
    ''' </summary>
    Private Function GetTaxCorePublicKey(ByVal reader As PCSC.Iso7816.IsoReader) As PCSC.Iso7816.CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H7, '07 - Instruction
            .P1 = &H4, .P2 = &H0
            }
    End Function

    Private Function ExportCert(ByVal reader As PCSC.Iso7816.IsoReader) As PCSC.Iso7816.CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H4, '04 - Instruction
            .P1 = &H4, .P2 = &H0
            }
    End Function

    Private Function StartAudit(ByVal reader As PCSC.Iso7816.IsoReader) As PCSC.Iso7816.CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case2Extended, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H21, '21 - Instruction
            .P1 = &H4, .P2 = &H0
            }
    End Function

    ''' <summary>
    ''' Case2Short with INS 0x14; AmountStatus returns its data.
    ''' </summary>
    Private Function Amount_status(ByVal reader As PCSC.Iso7816.IsoReader) As PCSC.Iso7816.CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case2Short, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H14, '14 - Instruction
            .P1 = &H4, .P2 = &H0
            }
    End Function

    ''' <summary>
    ''' Case3Short sends data and expects only a status word; the data is the four PIN digit bytes.
    ''' </summary>
    Public Function PINVerify(ByVal reader As PCSC.Iso7816.IsoReader, ByVal bData As Byte()) As CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case3Short, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H11, '11 - Instruction
            .P1 = &H4, .P2 = &H0,
            .Data = bData
            }
    End Function


    ''' <summary>
    ''' Case4Extended sends data and expects data back, with extended length so the payload may
    ''' exceed 255 bytes; SignInvoiceCommand uses the same case.
    ''' </summary>
    Public Function ExecForwardCommand(ByVal reader As PCSC.Iso7816.IsoReader, ByVal data As Byte()) As CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H40, '40 - Instruction
            .P1 = &H4, .P2 = &H0,
            .Data = data
            }
    End Function

    Public Function SignInvoiceCommand(ByVal reader As PCSC.Iso7816.IsoReader, ByVal data As Byte()) As CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case4Extended, reader.ActiveProtocol) With
            {
            .CLA = &H88,
            .INS = &H13, '13 - Instruction
            .P1 = &H4, .P2 = &H0,
            .Data = data
            }
    End Function

    ''' <summary>
    ''' Case3Extended sends data of extended length and expects only a status word.
    ''' </summary>
    Public Function EndAuditAPDU(ByVal reader As PCSC.Iso7816.IsoReader, ByVal bData As Byte()) As CommandApdu
        Return New PCSC.Iso7816.CommandApdu(IsoCase.Case3Extended, reader.ActiveProtocol) With
         {
         .CLA = &H88,
         .INS = &H20, '20 - Instruction
         .P1 = &H4, .P2 = &H0,
         .Data = bData
         }
    End Function

#End Region

    ''' <summary>
    ''' BitConverter gives machine-order bytes, which on a little-endian machine are reversed into
    ''' big-endian order; 258 gives 00 00 00 00 00 00 01 02.
    ''' </summary>
    Public Function ConvertUInt64To8ByteBigEndianArray(ByVal counter As ULong) As Byte()
        Return BitConverter.GetBytes(counter).Reverse.ToArray()
    End Function

    ''' <summary>
    ''' Rounds to four decimals, scales by 10000 to a UInt64, makes it big-endian and drops the most
    ''' significant byte, so only values below 2^56 survive whole. E.g. 12.34567 becomes 12.3457,
    ''' then 123457, then 00 00 00 00 01 E2 41. A negative amount throws OverflowException in
    ''' Convert.ToUInt64.
    ''' </summary>
    Public Function ConvertAmountToUInt64_7ByteBigEndianArray(ByVal amount As Decimal) As Byte()
        Dim value As IEnumerable(Of Byte) = BitConverter.GetBytes(Convert.ToUInt64(HalfRoundUp4(amount) * 10000)).Reverse.Skip(1).Take(7)
        Return value.ToArray()
    End Function


    ''' <summary>
    ''' Same scaling as the 7-byte version but keeps all eight bytes.
    ''' </summary>
    Public Function ConvertAmountToUInt64_8ByteBigEndianArray(ByVal amount As Decimal) As Byte()
        Dim value As IEnumerable(Of Byte) = BitConverter.GetBytes(Convert.ToUInt64(HalfRoundUp4(amount) * 10000)).Reverse
        Return value.ToArray()
    End Function

    ''' <summary>
    ''' Midpoints round away from zero: 1.23455 gives 1.2346 and -1.23455 gives -1.2346.
    ''' </summary>
    Private Function HalfRoundUp4(ByVal value As Decimal) As Decimal
        Return Math.Round(value, 4, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Splits a number into decimal digits, most significant first: 305 gives {3, 0, 5}. Zero or a
    ''' negative number gives an empty array.
    ''' </summary>
    Private Function GetIntArray(ByVal num As Integer) As Byte()
        Dim listOfInts As New List(Of Byte)()
        While num > 0
            listOfInts.Add(CByte(num Mod 10))
            num = num \ 10
        End While
        listOfInts.Reverse()
        Return listOfInts.ToArray()
    End Function

    ''' <summary>
    ''' Probes whether the card exports its certificate through the APDU and records the answer in
    ''' Main.bExportCertificateAPDU: 1 when the export or parsing fails, 2 when it works. A
    ''' certificate within 60 days of expiry shows a message. Returns True only when the certificate
    ''' has already expired, and in that case the state is not set to 2.
    ''' </summary>
    Public Function ProveriAPDUExportCertificate() As Boolean

        Try
            Dim cert2 As New X509Certificate2
            Console.WriteLine(Now.Second & " " & Now.Millisecond)
            Dim res As Byte() = ExportCertificate()
            Dim s As String = Encoding.ASCII.GetString(res)
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "iz cert" & s & vbCrLf & vbCrLf)
            ' {99} from ExportCertificate sets state 1, and Exit Try goes straight to the final
            ' Return False.
            If res(0) = 99 Then Main.bExportCertificateAPDU = 1 : Exit Try
            cert2 = New X509Certificate2(res)

            ' DateDiff counts calendar-day boundaries from now to NotAfter, so NotAfter later
            ' today gives 0 and is treated as expired.
            Dim nofdays As Integer = DateDiff(DateInterval.Day, Now, cert2.NotAfter)

            ' E.g. 45 days left shows the remaining-days message and still reaches state 2; 61
            ' days or more shows nothing.
            If nofdays <= 60 Then
                If nofdays > 0 Then
                    MsgBox("Preostalo je " & DateDiff(DateInterval.Day, Now, cert2.NotAfter) & " dana do isteka sertifikata")
                Else
                    MsgBox("Certifikat je istekao " & cert2.NotAfter.ToString)
                    Return True
                End If
            End If

            Main.bExportCertificateAPDU = 2
        Catch ex As Exception
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "eee " & ex.Message & vbCrLf & vbCrLf)
            Main.bExportCertificateAPDU = 1
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Loads the card certificate, taking it from the CSP list while Main.bExportCertificateAPDU is
    ''' 0 or 1 and through the APDU export when it is 2. It then parses subject fields and two UTF-8
    ''' extensions into the public fields and Main, and makes the per-UID audit folder. Returns "2"
    ''' on success, ",2200 SE#Communication#Failed" when the APDU export fails, and ",9926 " plus
    ''' Main.oCustomErrors(9926) when parsing fails.
    ''' </summary>
    Public Function RecreateMe() As String
        Dim os As String = ""

        Dim cert2 As X509Certificate2

        cert2 = New X509Certificate2

        If Main.bExportCertificateAPDU = 0 Or Main.bExportCertificateAPDU = 1 Then
            Try
                ' Takes the first certificate in the list; with an empty list the empty
                ' X509Certificate2 created above is parsed instead.
                Dim certs As List(Of X509Certificate2) = CSP.NativeMethods.GetCertificates()
                If certs.Count > 0 Then
                    cert2 = certs(0)
                End If
                If Main.bExportCertificateAPDU = 0 Then
                    Dim t1 As New Threading.Thread(New System.Threading.ThreadStart(AddressOf ProveriAPDUExportCertificate)) 'Proverava da li je istekao sertifikat
                End If

            Catch ex As Exception

            End Try
        ElseIf Main.bExportCertificateAPDU = 2 Then


            Try
                Console.WriteLine(Now.Second & " " & Now.Millisecond)
                Dim res As Byte() = ExportCertificate()
                Dim s As String = Text.Encoding.Default.GetString(res)
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", s & "999" & vbCrLf & vbCrLf)
                ' {99} is the card-failure code of ExportCertificate; here it stops the method
                ' before any field is changed.
                If res(0) = 99 Then
                    IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww4")
                    Return ",2200 SE#Communication#Failed"

                End If

                cert2 = New X509Certificate2(res)
            Catch ex As Exception
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", ex.Message & vbCrLf & "eee")

                Return ",2200 SE#Communication#Failed"
            End Try
        End If

        Try

            Dim itemoid As String = ""
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", cert2.Subject & vbCrLf)

            ' Each comma-separated part is tested against every prefix with Contains, and a later
            ' matching part overwrites an earlier value.
            For s1 As Integer = 0 To cert2.Subject.Split(",").Length - 1
                If cert2.Subject.Split(",")(s1).Contains("SERIALNUMBER") Then
                    UID = cert2.Subject.Split(",")(s1).Replace("SERIALNUMBER=", "").Trim
                End If
                If cert2.Subject.Split(",")(s1).Contains("OU=") Then
                    cert_OU = cert2.Subject.Split(",")(s1).Replace("OU=", "").Trim
                End If
                If cert2.Subject.Split(",")(s1).Contains("O=") Then
                    cert_O = cert2.Subject.Split(",")(s1).Replace("O=", "").Trim
                End If
                If cert2.Subject.Split(",")(s1).Contains("STREET=") Then
                    cert_Adresa = cert2.Subject.Split(",")(s1).Replace("STREET=", "").Trim
                End If
                If cert2.Subject.Split(",")(s1).Contains("S=") Then
                    cert_Opstina = cert2.Subject.Split(",")(s1).Replace("S=", "").Trim
                End If

            Next

            ' Finds the enhanced key usage extension by its type name. Its loop stops at the first
            ' OID containing "49952"; if none contains it, itemoid keeps the last OID listed.
            For Each ex As X509Extension In cert2.Extensions
                Console.WriteLine(ex.Oid.FriendlyName & " fn")
                If ex.ToString = "System.Security.Cryptography.X509Certificates.X509EnhancedKeyUsageExtension" Then
                    Dim ext As X509EnhancedKeyUsageExtension = DirectCast(ex, X509EnhancedKeyUsageExtension)
                    For Each oid As Oid In ext.EnhancedKeyUsages

                        itemoid = oid.Value

                        If itemoid.Contains("49952") Then
                            Exit For
                        End If
                    Next
                End If
            Next

            IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "3" & itemoid & vbCrLf)

            ' Single and double quotes are stripped before the values pass through
            ' Main.FormatJSON.
            cert_Adresa = cert_Adresa.Replace("'", "").Replace("""", "")
            cert_Opstina = cert_Opstina.Replace("'", "").Replace("""", "")
            cert_O = cert_O.Replace("'", "").Replace("""", "")
            cert_OU = cert_OU.Replace("'", "").Replace("""", "")

            Dim ioPart As Integer = itemoid.Split(".")(itemoid.Split(".").Length - 4)
            Dim icert As Integer = itemoid.Split(".")(itemoid.Split(".").Length - 3)
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "if " & ioPart & " " & icert & vbCrLf)
            ' The whole raw extension value is decoded as UTF-8 text, with no ASN.1 parsing.
            Dim sUrl As String = Text.Encoding.UTF8.GetString(cert2.Extensions("1.3.6.1.4.1.49952." & ioPart & "." & icert & ".5").RawData)

            PIB = Text.Encoding.UTF8.GetString(cert2.Extensions("1.3.6.1.4.1.49952." & ioPart & "." & icert & ".6").RawData)
            cert2 = Nothing
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "TaxCoreURL" & sUrl & vbCrLf)
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "PIB" & PIB & vbCrLf)
            Main.ESDC_UID = UID
            Main.ESDC_cert_OU = Main.FormatJSON(cert_OU)
            Main.ESDC_cert_O = Main.FormatJSON(cert_O)
            Main.ESDC_cert_Adresa = Main.FormatJSON(cert_Adresa)
            Main.ESDC_cert_Opstina = Main.FormatJSON(cert_Opstina)
            Main.ESDC_PIB = PIB
            Main.E_SDC_TaxCoreURL = sUrl
            If Not Main.ESDC_UID = "" Then
                ' One audit folder per UID under Main._ESDC_putanja_do_fajlova; an alert reports
                ' whether creating it succeeded.
                Dim pp As String = Main._ESDC_putanja_do_fajlova & "\" & Main.ESDC_UID & "\"
                If Not Directory.Exists(pp) Then
                    Try
                        Directory.CreateDirectory(pp)
                        Main.oAlerts.Enqueue(New AlertBase("ESDC FolderPath", frmAlert.enmType.eProvera, "Audit folder uspešno kreiran.", Color.Turquoise, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                    Catch ex As Exception
                        Main.oAlerts.Enqueue(New AlertBase("ESDC FolderPath", frmAlert.enmType.eProvera, "Audit folder nije kreiran.", Color.Tomato, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                    End Try
                End If
            End If

        Catch ex As Exception
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "2 odavde" & ex.Message & vbCrLf)

            If Not os = "" Then Return os
            Return ",9926 " & Main.oCustomErrors(9926)
        End Try

        '9926  ESDC#Failed#to#extract#certificate or PIB

        Return "2"
    End Function

    ''' <summary>
    ''' Returns at once unless the certificate has a CSP private key on a removable hardware device.
    ''' It then opens the same key container with securePassword instead of a prompt and compares
    ''' the public-key XML of the certificate with that of the opened key. Nothing is returned, and
    ''' every path ends without further action.
    ''' </summary>
    Private Sub WithHardwareDeviceHandshake(certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, securePassword As System.Security.SecureString)

        If Not certificate.HasPrivateKey Then Return
        Dim asymmetricKey = TryCast(certificate.PrivateKey, System.Security.Cryptography.ICspAsymmetricAlgorithm)
        If asymmetricKey Is Nothing Then Return
        Dim cspInfo = asymmetricKey.CspKeyContainerInfo
        If cspInfo Is Nothing Then Return
        If Not cspInfo.HardwareDevice OrElse Not cspInfo.Removable Then Return
        Dim cspParams As New System.Security.Cryptography.CspParameters(cspInfo.ProviderType, cspInfo.ProviderName, cspInfo.KeyContainerName, New System.Security.AccessControl.CryptoKeySecurity(), securePassword)

        ' NoPrompt keeps the provider from showing its own dialog, so access rests on the password
        ' passed in CspParameters.
        cspParams.Flags = CspProviderFlags.UseMachineKeyStore Or
            CspProviderFlags.UseUserProtectedKey Or
            CspProviderFlags.NoPrompt
        Dim parameters = New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)
        Dim publicKey As String = certificate.PublicKey.Key.ToXmlString(False)
        Dim publicKey2 As String = parameters.ToXmlString(False)
        If Not publicKey = publicKey2 Then Return

    End Sub

    ''' <summary>
    ''' Sends a PUT to the commands endpoint with sContent appended to the path and returns the
    ''' status code and reason phrase joined by a space, or the exception message. Without a token
    ''' it returns "Token", and without internet ("X" in Main._INTERNET) it returns Nothing. sBody
    ''' is not read.
    ''' </summary>
    Public Function NotifyCommandProcessed(sContent As String, sBody As Boolean)
        Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
        If s = "" Then Return "Token"

        If Main._INTERNET <> "X" Then Exit Function

        Dim ss As String = "true"
        ' ss holds neither '=' nor a quote, so neither Replace changes it and the body is the JSON
        ' literal true.
        Dim json As New System.Net.Http.StringContent(ss.Replace("=", sContent).Replace("'", """"), Encoding.Unicode, "application/json")
        Dim responseString As String = ""

        Try

            Using handler As New WebRequestHandler()
                Using client As New HttpClient(handler)

                    client.DefaultRequestHeaders.Accept.Clear()
                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.DefaultRequestHeaders.Add("Accept", "application/json")
                    client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)

                    ' .Result blocks the calling thread until the request completes; a failure
                    ' arrives as an exception and becomes the return text.
                    Dim aresponseMessage As HttpResponseMessage = client.PutAsync(Main.E_SDC_TaxCoreURL & "/api/v3/sdc/commands/" & sContent, json).Result
                    Console.WriteLine("")
                    responseString = aresponseMessage.StatusCode & " " & aresponseMessage.ReasonPhrase

                End Using
            End Using
        Catch ex As Exception

            responseString = ex.Message
        End Try
        Return responseString

    End Function

    ''' <summary>
    ''' Without internet it returns "2", and without a token "1". Otherwise it fetches pending
    ''' commands and returns "True" or "False" from Manipulation.ExecuteESDCCommands. An exception
    ''' while executing them is swallowed and gives "False". An HTTP failure queues an alert and
    ''' also gives "False".
    ''' </summary>
    Public Function GetInitCommands() As String
        If Main._INTERNET <> "X" Then Return "2"

        Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
        If s = "" Then Return "1"

        Dim bExecutedCommands As Boolean = False
        Dim responseString As String = ""
        Try

            Using handler As New WebRequestHandler()

                Using client As New HttpClient(handler)
                    client.DefaultRequestHeaders.Accept.Clear()
                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.DefaultRequestHeaders.Add("Accept", "application/json;charset=utf-8")
                    client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)

                    responseString = client.GetAsync(Main.E_SDC_TaxCoreURL & "/api/v3/sdc/commands").Result.Content.ReadAsStringAsync().Result
                    Try
                        bExecutedCommands = Manipulation.ExecuteESDCCommands(responseString, False, False)
                    Catch ex As Exception
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Main.oAlerts.Enqueue(New AlertBase("ESDC GetCommands", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
        End Try

        Return bExecutedCommands.ToString
    End Function

    ''' <summary>
    ''' Performs the same steps and returns the same codes as GetInitCommands.
    ''' </summary>
    Public Function GetInitCommands2() As String
        If Main._INTERNET <> "X" Then Return "2"
        Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
        If s = "" Then Return "1"

        Dim bExecutedCommands As Boolean = False
        Dim responseString As String = ""
        Try
            Using handler As New WebRequestHandler()
                Using client As New HttpClient(handler)
                    client.DefaultRequestHeaders.Accept.Clear()
                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.DefaultRequestHeaders.Add("Accept", "application/json;charset=utf-8")
                    client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)
                    responseString = client.GetAsync(Main.E_SDC_TaxCoreURL & "/api/v3/sdc/commands").Result.Content.ReadAsStringAsync().Result
                    Try
                        bExecutedCommands = Manipulation.ExecuteESDCCommands(responseString, False, False)
                    Catch ex As Exception
                    End Try
                End Using
            End Using

        Catch ex As Exception
            Main.oAlerts.Enqueue(New AlertBase("ESDC GetCommands", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
        End Try

        Return bExecutedCommands.ToString
    End Function

    ''' <summary>
    ''' Posts the proof-of-audit JSON and returns the HTTP status. Without a token or internet, Exit
    ''' Function returns the default HttpStatusCode value 0. A failure while sending sets Forbidden
    ''' on the placeholder response.
    ''' </summary>
    Public Function ProofOfAuditRequest(ByVal sContent As String) As HttpStatusCode

        Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
        If s = "" Then Exit Function
        If Main._INTERNET <> "X" Then Exit Function

        Dim json As New System.Net.Http.StringContent(sContent, Encoding.Unicode, "application/json")
        Dim responseString As String = ""
        Dim responseMessage As HttpResponseMessage = New HttpResponseMessage()
        Try

            Using handler As New WebRequestHandler()
                Try

                    Using client As New HttpClient(handler)
                        client.DefaultRequestHeaders.Accept.Clear()
                        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                        client.DefaultRequestHeaders.Add("Accept", "application/json")
                        client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)
                        responseMessage = client.PostAsync(Main.E_SDC_TaxCoreURL & "/api/v3/sdc/audit-proof", json).Result
                        Console.WriteLine("")

                    End Using
                Catch ex As Exception
                    responseMessage.StatusCode = HttpStatusCode.Forbidden

                End Try
            End Using

        Catch ex As Exception
            Main.oAlerts.Enqueue(New AlertBase("ESDC NotifyCommandProcessed", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
        End Try
        ' This alert is queued on every call that gets past the token and internet checks.
        Main.oAlerts.Enqueue(New AlertBase("ESDC NotifyCommandProcessed", frmAlert.enmType.eSuccess, "POA zahtev poslat serveru.", Color.Green, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

        Return responseMessage.StatusCode
    End Function


    ''' <summary>
    ''' Posts a receipt to the audit endpoint with a 10-second timeout and returns the response
    ''' body, or "#No response from server" when the body is empty. On an exception it returns "#"
    ''' followed by the inner exception text. Unlike SendPOA it does not check the token or the
    ''' internet flag first. Each response and error is appended with a timestamp to LOG/w3.txt.
    ''' </summary>
    Public Function SendReceipt(sContent As String)

        Dim json As New System.Net.Http.StringContent(sContent, Encoding.Unicode, "application/json")
        Dim responseString As String = "#No response from server"
        Dim responseMessage As HttpResponseMessage = New HttpResponseMessage()
        Dim s As String
        Using handler As New WebRequestHandler()
            Using client As New HttpClient(handler)
                client.Timeout = New TimeSpan(0, 0, 10)

                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("Accept", "application/json")
                s = Manipulation.Get_TaxCoreAuthenticationToken()
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)

                Try
                    responseString = client.PostAsync(Main.E_SDC_TaxCoreURL & "/api/v3/sdc/audit", json).Result.Content.ReadAsStringAsync().Result
                    IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w3.txt", vbCrLf & Now.ToString("dd.MM.yyyy HH:mm:ss") & " " & (responseString))

                    If responseString = "" Then responseString = "#No response from server"

                Catch ex As Exception
                    IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w3.txt", vbCrLf & Now.ToString("dd.MM.yyyy HH:mm:ss") & " " & ex.InnerException.Message)

                    Return "#" & ex.InnerException.ToString
                End Try

            End Using
        End Using

        Return responseString

    End Function

    ''' <summary>
    ''' Posts to audit-proof like ProofOfAuditRequest, but returns the response body rather than the
    ''' status. It also returns "Token" without a token, Nothing without internet, and "#" plus the
    ''' inner exception text on failure.
    ''' </summary>
    Public Function SendPOA(sContent As String)
        Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
        If s = "" Then Return "Token"
        If Main._INTERNET <> "X" Then Exit Function

        Dim json As New System.Net.Http.StringContent(sContent, Encoding.Unicode, "application/json")
        Dim responseString As String = "#No response from server"
        Dim responseMessage As HttpResponseMessage = New HttpResponseMessage()
        Using handler As New WebRequestHandler()
            Using client As New HttpClient(handler)
                client.Timeout = New TimeSpan(0, 0, 10)

                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("Accept", "application/json")
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)

                Try
                    responseString = client.PostAsync(Main.E_SDC_TaxCoreURL & "/api/v3/sdc/audit-proof", json).Result.Content.ReadAsStringAsync().Result
                    If responseString = "" Then responseString = "#No response from server"

                Catch ex As Exception

                    Return "#" & ex.InnerException.ToString
                End Try


            End Using
        End Using

        Return responseString
    End Function

    ''' <summary>
    ''' Requests the encryption certificate with the card certificate attached for client
    ''' authentication and returns the response body as text. There is no exception handling, so a
    ''' failed request or a certificate that cannot be loaded throws to the caller.
    ''' </summary>
    Public Function GetEncKey() As Object

        Dim responseString As String = ""
        Dim responseMessage3 As HttpResponseMessage = New HttpResponseMessage()
        Using handler As New WebRequestHandler()
            handler.ClientCertificateOptions = ClientCertificateOption.Manual
            Dim clientCertificate2 As New X509Certificate2(Manipulation.GetDefaultCertificateStoredOnTheCard_cert())
            handler.ClientCertificates.Add(clientCertificate2)

            Using client As New HttpClient(handler) ''we are attaching our client certificate here 
                client.DefaultRequestHeaders.Accept.Clear()
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.DefaultRequestHeaders.Add("Accept", "application/json")
                Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
                client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)

                responseString = client.GetAsync(Main.E_SDC_TaxCoreURL & "/api/v3/encryption-certificate").Result.Content.ReadAsStringAsync().Result

            End Using
        End Using
        Return responseString

    End Function

    ''' <summary>
    ''' Fetches a token with the card certificate as client certificate. It stores the first two
    ''' JSON values joined by "#" in the database and in Main.E_SDC_TaxCoreAuthenticationToken, then
    ''' returns the raw JSON. Returns "0" without a certificate, "1" when the request fails, and
    ''' Nothing after any other exception, which queues an alert.
    ''' </summary>
    Public Function ExecuteCommandGetTokenOLD(ByVal sTaxCoreURL As String)
        Try
            Dim content As New StringContent("", System.Text.Encoding.Unicode, "application/json")
            Dim responseString As String = ""
            Dim SQL As SQLLManipulation
            Using handler As New WebRequestHandler()
                handler.ClientCertificateOptions = ClientCertificateOption.Manual

                Dim clientCertificate As X509Certificate2 = Manipulation.GetDefaultCertificateStoredOnTheCard_cert()
                If clientCertificate Is Nothing Then
                    Main.oAlerts.Enqueue(New AlertBase("ESDC CardError", frmAlert.enmType.eError, "Error obtaining certificate.", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

                    Return "0"
                End If
                handler.ClientCertificates.Add(clientCertificate)

                ' Sets TLS 1.2 on ServicePointManager for the whole process, so later requests
                ' through it use TLS 1.2 as well.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Using client As New HttpClient(handler) ''we are attaching our client certificate here 
                    client.DefaultRequestHeaders.Accept.Clear()
                    client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    client.DefaultRequestHeaders.Add("Accept", "application/json")

                    Try
                        responseString = client.GetStringAsync(sTaxCoreURL & "/api/v3/sdc/token").Result

                    Catch ex As Exception
                        Main.oAlerts.Enqueue(New AlertBase("GetToken", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                        Return "1"
                    End Try

                    client.Dispose()
                End Using
                handler.Dispose()
            End Using
            SQL = New SQLLManipulation
            Dim doc As Xml.XmlDocument = New Xml.XmlDocument()
            ' Wraps the response in a root object so JSON.NET can turn it into XML. For
            ' {"a":"t","b":"e"}, the children of root are read in order and the stored token is
            ' "t#e".
            doc.LoadXml(Newtonsoft.Json.JsonConvert.DeserializeXmlNode("{ 'root': " & responseString & "}").OuterXml)

            SQL.UpdatePredefinisano("TaxCoreAuthenticationToken", doc.ChildNodes(0).ChildNodes(0).InnerText & "#" & doc.ChildNodes(0).ChildNodes(1).InnerText, "")
            Main.E_SDC_TaxCoreAuthenticationToken = doc.ChildNodes(0).ChildNodes(0).InnerText & "#" & doc.ChildNodes(0).ChildNodes(1).InnerText

            Return responseString
        Catch ex As Exception
            Main.oAlerts.Enqueue(New AlertBase("GetToken", frmAlert.enmType.eError, ex.Message, Color.RosyBrown, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
        End Try
    End Function

    ''' <summary>
    ''' Reports online status with a PUT of true. It returns "Token" when there is no token or the
    ''' server denies authorization, "No internet" when offline, "response: no new messages" for a
    ''' body of 10 characters or fewer, and the exception message on failure. A longer body is
    ''' executed as commands, after which the method returns "2".
    ''' </summary>
    Public Function ExecuteCommandNotifyOnlineStatus(ByVal sTaxCoreURL As String)
        Dim s As String = Manipulation.Get_TaxCoreAuthenticationToken()
        If s = "" Then Return "Token"

        If Main._INTERNET <> "X" Then Return "No internet"
        Dim json As New System.Net.Http.StringContent("true", Encoding.Unicode, "application/json")
        Dim responseString As String = ""
        Try
            Using handler As New WebRequestHandler()
                Using client As New HttpClient(handler)
                    client.DefaultRequestHeaders.Add("TaxCoreAuthenticationToken", s)

                    Try
                        responseString = client.PutAsync(sTaxCoreURL & "/api/v3/sdc/status", json).Result.Content.ReadAsStringAsync().Result
                        If responseString.Contains("Authorization has been denied for this request") Then Return "Token"

                        ' A body longer than 10 characters is taken to carry commands; the result
                        ' of executing them is ignored.
                        If responseString.Length > 10 Then
                            Manipulation.ExecuteESDCCommands(responseString, False, False)
                        Else
                            Return "response: no new messages"
                        End If

                    Catch ex As Exception
                        ' The log file name is the short date with dots removed, so its form
                        ' depends on the current culture's date format.
                        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/" & Now.ToShortDateString.Replace(".", "") & ".txt", Now.ToString("ddMMyyyy HH:mm:ss") & vbTab & If(ex.InnerException, ex).Message)

                        Return If(ex.InnerException, ex).Message
                    End Try

                End Using
            End Using
        Catch ex As Exception
            IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/" & Now.ToShortDateString.Replace(".", "") & ".txt", Now.ToString("ddMMyyyy HH:mm:ss") & vbTab & If(ex.InnerException, ex).Message)

            Return If(ex.InnerException, ex).Message
        End Try

        Return "2"

    End Function

    ''' <summary>
    ''' Derives keyBytes bytes, 32 by default, from the password with PBKDF2 at 300 iterations and a
    ''' fixed salt, so the same password always yields the same key.
    ''' </summary>
    Private Shared Function CreateKey(password As String, Optional keyBytes As Integer = 32) As Byte()
        Dim strongPassword = New Rfc2898DeriveBytes(password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}, 300)
        Return strongPassword.GetBytes(keyBytes)
    End Function

    ''' <summary>
    ''' Encrypts the text with AES using the given key and IV and the default mode and padding of
    ''' Aes.Create. Empty text throws ArgumentNullException just like Nothing. The StreamWriter
    ''' writes UTF-8, so 5 ASCII characters give 5 bytes, padded to one 16-byte block.
    ''' </summary>
    Private Shared Function EncryptStringToBytes_Aes(plainText As String,
    Key As Byte(), IV As Byte()) As Byte()
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            Throw New ArgumentNullException("plainText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If
        Dim encrypted() As Byte
        Using aesAlg = Aes.Create()
            aesAlg.Key = Key
            aesAlg.IV = IV
            Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)
            Using msEncrypt As New MemoryStream()
                Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                    Using swEncrypt As New StreamWriter(csEncrypt)
                        swEncrypt.Write(plainText)
                    End Using
                    ' ToArray comes after the StreamWriter is disposed, which closes the
                    ' CryptoStream and writes the final padded block; reading inside the writer's
                    ' block would miss it.
                    encrypted = msEncrypt.ToArray()
                End Using
            End Using
        End Using
        Return encrypted
    End Function

    ''' <summary>
    ''' Marks the fixture as running and shows one of four tray icons, for iWhat 1 to 4; any other
    ''' value leaves the icon as it is. Unlike the parameterless constructor, it does not set
    ''' ZAUZETA_KARTICA, although Dispose clears both flags.
    ''' </summary>
    Public Sub New(ByVal iWhat As Integer)
        Main.IsESDCOn = True
        If iWhat = 1 Then Main.SetTrayIcon(My.Resources.card)
        If iWhat = 2 Then Main.SetTrayIcon(My.Resources.token)
        If iWhat = 3 Then Main.SetTrayIcon(My.Resources.upload)

        If iWhat = 4 Then Main.SetTrayIcon(My.Resources.notifycommand)

    End Sub
    ''' <summary>
    ''' Clears the card and fixture flags in Main around the usual dispose pattern and suppresses
    ''' finalization, because the cleanup has already run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Main.ZAUZETA_KARTICA = False
        Dispose(True)
        GC.SuppressFinalize(Me)
        Main.IsESDCOn = False
    End Sub
    ''' <summary>
    ''' The disposing flag limits managed cleanup to explicit Dispose calls, while the native handle
    ''' is closed in either case.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not disposed Then
            If disposing Then
                comp.Dispose()
            End If
            If handle <> IntPtr.Zero Then CloseHandle(handle)
            handle = IntPtr.Zero
        End If
        disposed = True
    End Sub
End Class
