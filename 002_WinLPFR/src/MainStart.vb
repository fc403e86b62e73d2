' Startup and shared state for a fiscal service: module-level fields hold settings read from the
' settings.db SQLite file, two-way lookup tables for payment, transaction and invoice codes, and
' error texts read from text files beside the executable. StartItAll runs the whole sequence once:
' it verifies an optional PIN from file, loads settings, fills the lookup tables, opens serial
' ports or starts a socket thread depending on Socket_or_Printer_or_Files, and then starts a timer
' and background threads. The SortedList fields must already be created before StartItAll runs,
' and it must not run twice, because Add throws on a duplicate key. TDV turns loose setting values
' into numbers, and SetItemsDEMOMODE rewrites a JSON request so that its invoice type becomes
' training.
Imports System.Data
Imports System.Data.SQLite
Imports System.IO.Ports
Imports PCSC
Imports System.Threading
Imports System.Net.Mail
Imports System.Threading.Thread
Imports System.IO
Imports Newtonsoft.Json

Partial Module Main

    ''' <summary>
    ''' Set only after the PIN in the updater file verifies with "0100": the audit is due 10 minutes
    ''' after startup and IDUCI_POA 20 minutes after.
    ''' </summary>
    Public IDUCI_AUDIT As DateTime      'za automatski audit
    Public IDUCI_POA As DateTime
    Public SLEEP_TIME_MILLISECONDS As Integer
    Public LAST_AUTOMATIC_AUDIT As DateTime

    Public AdminPWD As String
    ''' <summary>
    ''' 0 gives LPFR, 1 gives VPFR and 2 gives both; LoadDefSettings forces 0 unless the computer
    ''' name contains "ZMRC" (case-sensitive).
    ''' </summary>
    Public V_E_SDC As Integer
    Public bStopAllAlerts As Boolean
    ''' <summary>
    ''' Filled from the first and second characters of the "msgboxes" setting.
    ''' </summary>
    Public bPopUp As Boolean

    ''' <summary>
    ''' Filled from ErrorCodes.txt; only the token right after the first space is kept, so "5 Bad
    ''' value" stores "Bad".
    ''' </summary>
    Public oCustomErrors As SortedList(Of Integer, String)

    Public dKorekcijaRacuna As Decimal

    Public _MODE As Integer
    Public _PORT1 As String
    Public _PORT2 As String
    Public _BaudRate1 As Integer
    Public _BaudRate2 As Integer
    Public QR_show As Integer
    Public FR_show As Integer

    Public Prompt_for_PIN As Integer ' da li da pita za lozinku pre prikaza prozora za testiranje
    Public _XPOS As String
    ''' <summary>
    ''' 0 starts the SOCKETSTART thread, 1 opens the two serial ports, and 2 constructs a
    ''' SynchronousSocketListener; any other value opens neither.
    ''' </summary>
    Public Socket_or_Printer_or_Files As Integer
    Public Files_FileExtension As String
    Public Files_FilePath As String
    Public iPrintLaser As Integer

    Public ESDC_Minutes As Integer
    Public sESDCVSDC As String
    Public BWWAUTO As Integer
    Public iFormatJournal As Integer
    Public VSDC_Server As String
    Public iPrintLineLength As Integer
    Public SocketIP As String
    '' FP600 Statusna
    Public WithEvents spFP600Status As System.IO.Ports.SerialPort

    Public WithEvents spFP600Printer As System.IO.Ports.SerialPort

    'FP 600 functions
    Public WithEvents ptTimer As System.Windows.Forms.Timer
    Public WithEvents ptTimerS As System.Timers.Timer

    Public dLastTime_ExecuteCommandNotifyOnlineStatus As DateTime
    Public bMakeHttpRequest As Boolean
    ''' <summary>
    ''' Receives SE_VERSION once the updater-file PIN verifies.
    ''' </summary>
    Private bPreviousState_mod_0 As Object

    ''' <summary>
    ''' Forward maps go from numeric code to lowercase name; the ...R/...r maps below reverse them,
    ''' and their string keys are case-sensitive under the default comparer.
    ''' </summary>
    Public oPaymentType As SortedList(Of Integer, String)
    Public oErrorCodes As SortedList(Of Integer, String)
    Public oTransactionType As SortedList(Of Integer, String)
    Public oInvoiceType As SortedList(Of Integer, String)
    Public oTaxcategoryType As SortedList(Of Integer, String)
    Public oTransactionTypeFull As SortedList(Of Integer, String)
    Public oPaymentTypeSR As SortedList(Of String, String)
    Public oSEAlerts As SortedList(Of Integer, String)

    Public oInvoiceTypeR As SortedList(Of String, Integer)
    Public oTransactionTypeFullR As SortedList(Of String, Integer)
    Public oTransactionTypeR As SortedList(Of String, Integer)
    Public oPaymentTyper As SortedList(Of String, Integer)

    ''' <summary>
    ''' Both are keyed by the first two characters of each ITTT.txt line.
    ''' </summary>
    Public oZaglavljeRacuna As SortedList(Of String, String)
    Public oExtenzijaRacuna As SortedList(Of String, String)

    Public SE_VERSION As String


    ''' <summary>
    ''' Returns 0 for Nothing, for an empty string or for non-numeric text; "9600" gives 9600D.
    ''' Callers that assign the result to Integer round it implicitly with banker's rounding, so
    ''' "2.5" becomes 2.
    ''' </summary>
    Public Function TDV(ByVal sVal As Object) As Decimal
        Dim ret As Decimal

        If sVal Is Nothing Then
            Return ret
        End If

        If sVal.ToString() = "" Then
            Return ret
        End If

        If IsNumeric(sVal) Then
            ret = CDec(sVal)
        Else
            ret = 0
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Each row of table Predefinisano is a key in column 0 and a value in column 1; unknown keys
    ''' are ignored, and a repeated key lets the last row win.
    ''' </summary>
    Public Sub LoadDefSettings()
        Dim SettingsCNN As New SQLiteConnection("Data Source = " & My.Application.Info.DirectoryPath & "/settings.db")
        Dim ds As New DataSet()
        SettingsCNN.Open()
        If SettingsCNN.State = ConnectionState.Open Then
            Dim DefSet As New SQLiteCommand
            With DefSet
                .Connection = SettingsCNN
                .CommandType = CommandType.Text
                .CommandText = "Select * from Predefinisano"
            End With

            Dim DefSetAdapter As New SQLiteDataAdapter(DefSet)
            ' The DataSet holds only this table, so it is read back below as Tables(0) whatever
            ' its name.
            DefSetAdapter.Fill(ds, "StrucneSpreme")
            DefSetAdapter.Dispose()
            DefSet.Dispose()
            SettingsCNN.Close()
        End If

        For Each dRow As DataRow In ds.Tables(0).Rows

            ' Keys match exactly and case-sensitively. Values outside the TDV cases convert
            ' implicitly, so non-numeric text in a numeric setting throws out of the loop.
            Select Case dRow(0)
                Case "_MODE"
                    _MODE = dRow(1)
                Case "Port1"
                    _PORT1 = dRow(1)
                Case "Port2"
                    _PORT2 = dRow(1)
                Case "BaudRate2"
                    _BaudRate2 = TDV(dRow(1))
                Case "BaudRate1"
                    _BaudRate1 = TDV(dRow(1))
                Case "QR_show"
                    QR_show = TDV(dRow(1))
                Case "FR_show"
                    FR_show = dRow(1)
                Case "Prompt_for_PIN"
                    Prompt_for_PIN = dRow(1)
                Case "XPOS"
                    _XPOS = dRow(1).ToString
                Case "SocketIP"
                    SocketIP = dRow(1)
                Case "Socket_or_Printer_or_Files"
                    Socket_or_Printer_or_Files = dRow(1)
                Case "iPrintLineLength"
                    iPrintLineLength = dRow(1)
                Case "V_E_SDC"
                    ' Only machines whose name contains "ZMRC" keep the stored mode; every other
                    ' machine runs as LPFR.
                    If My.Computer.Name.Contains("ZMRC") Then
                        V_E_SDC = dRow(1)
                    Else
                        V_E_SDC = 0
                    End If

                Case "Files_FileExtension"
                    Files_FileExtension = dRow(1)
                Case "Files_FilePath"
                    Files_FilePath = dRow(1)
                Case "iPrintLaser"
                    ' Normalized to 0 or 1, so any nonzero stored value means 1.
                    iPrintLaser = IIf(dRow(1) <> 0, 1, 0)
                Case "ESDC_Minutes"
                    ESDC_Minutes = dRow(1)  '' sekunde rade
                Case "AdminPWD"
                    AdminPWD = dRow(1)
                Case "CNN"
                    OversoCNN = dRow(1)
                Case "BWWAUTO"
                    BWWAUTO = dRow(1)  ' kad se cita stanje artikla bez barkova uvek se daje slika
                Case "dKorekcijaRacuna"
                    dKorekcijaRacuna = dRow(1)  'npr 0,03m to je za printer
                Case "SLEEP_TIME_MILLISECONDS"
                    SLEEP_TIME_MILLISECONDS = dRow(1)  ' 200
                Case "ESDC_putanja_do_fajlova"
                    ' Unlike the V_E_SDC check, this comparison ignores case.
                    If My.Computer.Name.ToLower.Contains("zmrc") Then
                        _ESDC_putanja_do_fajlova = "F:\WORK\ESDC\Audit\"
                    Else
                        _ESDC_putanja_do_fajlova = dRow(1)
                    End If

                Case "iFormatJournal"
                    iFormatJournal = dRow(1)   '' iFormatJournal=1 za welltech i bizerba ES 2113
                Case "VSDC_Server"
                    VSDC_Server = dRow(1)
                Case "msgboxes"
                    ' A value such as "10" sets bStopAllAlerts True and bPopUp False; a value
                    ' shorter than two characters throws at Substring(1, 1).
                    bStopAllAlerts = (dRow(1).ToString.Substring(0, 1) = 1)
                    bPopUp = (dRow(1).ToString.Substring(1, 1) = 1)
            End Select

        Next

    End Sub

    Public Sub StartItAll()

        ' With lukpin.txt present, its text is used as the PIN and verified without a prompt, and
        ' HTTP requests are switched on.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "/lukpin.txt") Then
            _PIN = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "/lukpin.txt")
            Manipulation.VerifyPINfromPOS(_PIN, False)


            bMakeHttpRequest = True
        End If

        Dim s As New settingsSQLLManipulation
        ' UpdateHCP runs before the settings are loaded, so it cannot depend on values set by
        ' LoadDefSettings.
        s.UpdateHCP()

        Dim A3 As New SQLLManipulation
        LoadDefSettings()
        ' A result of 1 raises an alert to check the configured address; otherwise an empty
        ' SocketIP falls back to localhost:8888.
        Dim iDefS As Integer = A3.SetDefaultSettings
        If iDefS = 1 Then
            oAlerts.Enqueue(New AlertBase(SocketIP, frmAlert.enmType.eInfo, "Postavljena IP adresa. Proverite dostupnost porta i adrese!", Color.Orange, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eShort))
        Else

            If SocketIP = "" Then
                SocketIP = "localhost:8888"
            End If
        End If

        ' Any other value leaves sESDCVSDC unchanged.
        Select Case V_E_SDC
            Case 0
                sESDCVSDC = "LPFR"
            Case 1
                sESDCVSDC = "VPFR"
            Case 2
                sESDCVSDC = "VPFR/LPFR"
        End Select


        ' Each payment type appears in three maps: code to name, name to Serbian label, and name
        ' back to code. All names are lowercased, so every later lookup must lowercase too.
        oPaymentType.Add(0, "Other".ToLower)
        oPaymentTypeSR.Add("Other".ToLower, "Друго")
        oPaymentTyper.Add("Other".ToLower, 0)

        oPaymentType.Add(10, "Deposit".ToLower)
        oPaymentTypeSR.Add("Deposit".ToLower, "Аванс")
        oPaymentTyper.Add("Deposit".ToLower, 10)

        oPaymentType.Add(1, "Cash".ToLower)
        oPaymentTypeSR.Add("Cash".ToLower, "Готовина")
        oPaymentTyper.Add("Cash".ToLower, 1)

        oPaymentType.Add(2, "Card".ToLower)
        oPaymentType.Add(3, "Check".ToLower)
        oPaymentType.Add(4, "WireTransfer".ToLower)
        oPaymentType.Add(5, "Voucher".ToLower)
        oPaymentType.Add(6, "MobileMoney".ToLower)

        oPaymentTypeSR.Add("Card".ToLower, "Платна картица")
        oPaymentTypeSR.Add("Check".ToLower, "Чек")
        oPaymentTypeSR.Add("WireTransfer".ToLower, "Пренос на рачун")
        oPaymentTypeSR.Add("Voucher".ToLower, "Ваучер")
        oPaymentTypeSR.Add("MobileMoney".ToLower, "Инстант плаћање")

        oPaymentTyper.Add("Card".ToLower, 2)
        oPaymentTyper.Add("Check".ToLower, 3)
        ' ToLower makes "Wiretransfer" equal "wiretransfer", so it matches the key that the
        ' forward map yields.
        oPaymentTyper.Add("Wiretransfer".ToLower, 4)
        oPaymentTyper.Add("Voucher".ToLower, 5)
        oPaymentTyper.Add("Mobilemoney".ToLower, 6)

        ' These short codes are not lowercased, so reverse lookups need "NS" and "RF" in upper
        ' case.
        oTransactionType.Add(0, "NS")
        oTransactionType.Add(1, "RF")


        oTransactionTypeR.Add("NS", 0)
        oTransactionTypeR.Add("RF", 1)

        oTransactionTypeFull.Add(0, "Sale".ToLower)
        oTransactionTypeFull.Add(1, "Refund".ToLower)

        oTransactionTypeFullR.Add("Sale".ToLower, 0)
        oTransactionTypeFullR.Add("Refund".ToLower, 1)

        oInvoiceType.Add(0, "Normal".ToLower)
        oInvoiceType.Add(1, "Proforma".ToLower)
        oInvoiceType.Add(2, "Copy".ToLower)
        oInvoiceType.Add(3, "Training".ToLower)
        oInvoiceType.Add(4, "Advance".ToLower)

        oInvoiceTypeR.Add("Normal".ToLower, 0)
        oInvoiceTypeR.Add("Proforma".ToLower, 1)
        oInvoiceTypeR.Add("Copy".ToLower, 2)
        oInvoiceTypeR.Add("Training".ToLower, 3)
        oInvoiceTypeR.Add("Advance".ToLower, 4)


        ' Tax categories have no reverse map and keep their mixed-case names.
        oTaxcategoryType.Add(0, "TaxOnNet")
        oTaxcategoryType.Add(1, "TaxOnTotal")
        oTaxcategoryType.Add(2, "AmountPerQuantity")

        ''2100 - Pogresan PIN.

        oSEAlerts.Add(2, "2100 Pogresan PIN.")
        oSEAlerts.Add(1, "Potrebno je uneti PIN.")
        oSEAlerts.Add(3, "Pogresna duzina PIN-a.")

        oSEAlerts.Add(4, "Zahtev ima previse poreskih kategorija.")
        oSEAlerts.Add(5, "Zahtev ima previse poreskih kategorija il AUDIT nije zapocet.")
        oSEAlerts.Add(6, "AUDIT nije zapocet.")
        oSEAlerts.Add(7, "Fiskalizacija je onemogucena od strane sistema.")
        oSEAlerts.Add(16, "2110 Previse pogresnih pokusaja unosa PIN-a.")

        oSEAlerts.Add(255, "Pogresno unet format broja(overflow).")
        oSEAlerts.Add(0, "Pogresno unet format broja(256 bytes long).")
        oSEAlerts.Add(128, "Pogresan format broja")

        ' Lines look like "code#text". A line without '#', a non-integer code or a repeated code
        ' throws and is skipped. A missing file is not caught and aborts StartItAll.
        For Each row In System.IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "/errors.txt")
            Try
                oErrorCodes.Add(CInt(row.Split("#")(0)), row.Split("#")(1))
            Catch ex As Exception

            End Try
        Next

        For Each row In System.IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "/ErrorCodes.txt")
            Try
                oCustomErrors.Add(CInt(row.Split(" ")(0)), row.Split(" ")(1))
            Catch ex As Exception

            End Try
        Next
        ' A line needs at least 44 characters: 2 for the key, 40 for the header and 2 for the
        ' extension. A line of 42 or 43 characters adds the header but not the extension.
        For Each row In System.IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "/ITTT.txt")
            Try
                oZaglavljeRacuna.Add(row.Substring(0, 2), row.Substring(2, 40))
                oExtenzijaRacuna.Add(row.Substring(0, 2), row.Substring(42, 2))
            Catch ex As Exception

            End Try
        Next

        If Socket_or_Printer_or_Files = 2 Then
            ' Only constructed; the reference is not kept.
            Dim startme As New SynchronousSocketListener

        End If

        ' Both ports use 8 data bits, no parity, one stop bit and no handshake. Open failures are
        ' swallowed, so a port may stay closed and users must check IsOpen.
        If Socket_or_Printer_or_Files = 1 Then
            spFP600Status = New SerialPort
            With spFP600Status
                .PortName = _PORT1
                .BaudRate = _BaudRate1
                .DataBits = 8
                .Parity = Parity.None
                .StopBits = StopBits.One
                .Handshake = Handshake.None
            End With
            Try
                spFP600Status.Open()
            Catch ex As Exception
            End Try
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
        End If
        Dim iPIN As Integer
        ' One-shot handoff: the file is deleted after a decrypt attempt even if decryption fails.
        ' In that case iPIN stays 0 and is still passed to verification.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\RalviDexUpdater.txt") Then
            Try
                Try
                    iPIN = New HillSimpleEncrypter(sDateFormat).DecryptData(System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\RalviDexUpdater.txt"))
                Catch ex As Exception
                End Try
                System.IO.File.Delete(My.Application.Info.DirectoryPath & "\RalviDexUpdater.txt")
                Dim sRetr As String = Manipulation.VerifyPINfromPOS(iPIN, False)

                ' "0100" is the success code that starts the audit schedule.
                If sRetr = "0100" Then
                    bPreviousState_mod_0 = SE_VERSION

                    dLastTime_ExecuteCommandNotifyOnlineStatus = Now

                    Dim sql As New SQLLManipulation
                    Dim sResp As String = sql.GetLastTime(ESDC_UID)
                    ' An empty result means no last time is stored for this UID, so now is
                    ' recorded as the first automatic audit.
                    If sResp = "" Then
                        sql.SetLastTime(ESDC_UID, Now.ToString)
                        LAST_AUTOMATIC_AUDIT = Now
                    End If

                    IDUCI_AUDIT = DateAndTime.Now.AddMinutes(10)  ' osta 10 minuta pa da startujem audit
                    IDUCI_POA = DateAndTime.Now.AddMinutes(20)

                Else

                End If
            Catch ex As Exception
            End Try
        Else

        End If
        ' A Forms timer raises Tick only on a thread that pumps messages, so StartItAll must run
        ' on the UI thread.
        ptTimer = New System.Windows.Forms.Timer
        ptTimer.Interval = 1000
        ptTimer.Start()

        ptTimerS = New System.Timers.Timer
        ptTimerS.Interval = 1000
        ' Creates the LOG folder beside the executable if it is missing.
        If System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "/LOG") = False Then
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "/LOG")
        Else

        End If
        If Socket_or_Printer_or_Files = 0 Then
            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "/lukpin.txt") Then
            End If
            Dim thread As New System.Threading.Thread(AddressOf SOCKETSTART)
            thread.Start()
        End If

        ' The USB watcher runs in LPFR mode and in mixed mode, not in VPFR-only mode.
        If V_E_SDC <> 1 Then
            Dim thread As New System.Threading.Thread(AddressOf watchUSB)
            thread.Start()
        End If


        Try
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Returns the input unchanged when it is empty, fails IsValidJson, or is not a JSON object,
    ''' for example an array that fails the JObject cast. Otherwise it returns reformatted JSON;
    ''' {"InvoiceType":"Normal","x":1} becomes {"x":1,"invoicetype":"training"}.
    ''' </summary>
    Public Function SetItemsDEMOMODE(sReqStr As String)
        If sReqStr = "" Then Return ""
        Try

            If IsValidJson(sReqStr) = "0" Then
                Dim jss As New JsonSerializerSettings()
                ' Parsing numbers as Decimal keeps amounts such as 0.1 exact when the JSON is
                ' written back out.
                jss.FloatParseHandling = FloatParseHandling.Decimal

                Dim oRequestJson As Newtonsoft.Json.Linq.JObject = JsonConvert.DeserializeObject(sReqStr, jss)

                Try
                    oRequestJson = JsonConvert.DeserializeObject(sReqStr, jss)
                    ' Only the first property named invoicetype, in any case, is replaced; the new
                    ' property goes at the end with a lowercase name. If there is no such
                    ' property, the JSON comes back reformatted without an invoice type.
                    Dim dictRequestKeys As New Dictionary(Of String, Newtonsoft.Json.Linq.JToken)(oRequestJson.ToObject(Of IDictionary(Of String, Newtonsoft.Json.Linq.JToken))(), StringComparer.CurrentCultureIgnoreCase)
                    For Each k As String In dictRequestKeys.Keys
                        If k.ToLower = "invoicetype".ToLower Then
                            oRequestJson.SelectToken(k).Parent.Remove()
                            oRequestJson.Add("invoicetype", "training")
                            Exit For
                        End If
                    Next
                    Return oRequestJson.ToString

                Catch ex As Exception

                End Try

            End If


        Catch ex As Exception

        End Try
        Return sReqStr
    End Function


End Module
