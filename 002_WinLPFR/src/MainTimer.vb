' Drives the module's periodic background work from ptTimer ticks, gated by RUNTIMER. Each tick
' may send one HTTP request, update the tray icon for the mode chosen by the IBFM setting, start
' the audit and cPOA jobs on the BW worker when their deadlines come up, and report online status.
' It then drains the shared oAlerts queue into balloon tips, alert forms or message boxes,
' filtered by per-title flags in oNotifications. SetCert clears RUNTIMER while it replaces PKI11,
' so ticks are skipped during the swap, and it sets bMakeHttpRequest so that the next tick sends a
' request. On the third tick a PIN file, if present, is verified, and the timing deadlines are
' reset from that result.
#Region "Imports"

Imports System.Xml
Imports System.Threading
Imports System.IO
Imports System.Management
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Security.Cryptography.X509Certificates


#End Region

Partial Module Main

#Region "Stanje"

    ''' <summary>
    ''' Read at the top of ptTimer_Tick; while False, every tick returns before doing any work.
    ''' </summary>
    Public RUNTIMER As Boolean
    Public IBFM As String
    ''' <summary>
    ''' Holds "dd-MM-yyyy HH" keys, one per hour already checked, so the demo alert is queued at
    ''' most once per clock hour. Entries are never removed here.
    ''' </summary>
    Public aHourlyCheckDemo As List(Of String)
    Public cYellow As Color
    ''' <summary>
    ''' Set True after a PIN from the download file is accepted, and cleared again at the start of
    ''' the next tick.
    ''' </summary>
    Public bTakePKI11 As Boolean
    ''' <summary>
    ''' Incremented on every tick and never reset, so it equals 3 only once and the PIN file is
    ''' checked only on the third tick after start.
    ''' </summary>
    Private iPinFromDownload As Long
    Public WithEvents BW As System.ComponentModel.BackgroundWorker

#End Region

#Region "MultyTasking"

    Public Sub SetCert(iPin As Integer)

        ' RUNTIMER = False makes ptTimer_Tick return at once while the certificate is being
        ' swapped. The outer Catch swallows any error, so RUNTIMER is always set back to True.
        RUNTIMER = False

        Dim bNewCert, bSetPIN As Boolean
        bNewCert = False
        bSetPIN = False

        Try

            ' With no certificate loaded, both a new certificate and a PIN are needed. With one
            ' loaded, only a different thumbprint in the reader triggers a reload, and that reload
            ' sets no PIN.
            If PKI11 Is Nothing Then
                bNewCert = True
                bSetPIN = True
            Else
                ' If the reader holds no certificate, inReader returns Nothing and reading
                ' Thumbprint throws. The outer Catch then skips the rest of the method, including
                ' setting bMakeHttpRequest.
                If PKI11.Thumbprint = inReader.Thumbprint Then
                Else
                    bNewCert = True
                End If
            End If

            If bNewCert Then

                ATRCard()

                If OpenReaders() > 0 Then
                End If

                ' Cleared before the lookup so that PKI11 stays Nothing when no certificate is
                ' returned.
                PKI11 = Nothing
                Dim oCerts As List(Of X509Certificate2) = CSP.NativeMethods.GetCertificates()
                If oCerts.Count > 0 Then
                    PKI11 = oCerts(0)
                    Try
                        If bSetPIN Then
                            PKI11.SetPinForPrivateKey(iPin)
                        End If
                    Catch ex As Exception
                        ' A rejected PIN only queues an alert; PKI11 keeps the newly loaded
                        ' certificate.
                        oAlerts.Enqueue(New AlertBase("PIN", frmAlert.enmType.eProvera, "Nepravilan PIN!", cYellow, , , frmAlert.enmActionAfther.eMedium))
                    End Try
                End If

            End If

            ' Set whether or not the certificate changed, so every SetCert call that gets this far
            ' causes one request on the next tick.
            bMakeHttpRequest = True



        Catch ex As Exception

        End Try

        RUNTIMER = True

    End Sub

    ''' <summary>
    ''' Enumerates certificates on every call and returns the first one, or Nothing when the list is
    ''' empty.
    ''' </summary>
    Public Function inReader() As X509Certificate2

        Dim oCerts As List(Of X509Certificate2) = CSP.NativeMethods.GetCertificates()
        If oCerts.Count > 0 Then
            inReader = oCerts(0)
        End If

    End Function

    Public Sub ptTimerThread()

        ' Toggles rather than sets, so two calls leave the timer as it started.
        ptTimer.Enabled = Not ptTimer.Enabled

    End Sub

#End Region

#Region "Internet"

    Public Function Internet() As String

        ' Only sets the shared _INTERNET value and returns it; no connection is tested here.
        _INTERNET = "X"

        Return _INTERNET

    End Function


#End Region

#Region "JSON"

    ''' <summary>
    ''' Returns a status code as a string: "-1" for blank input or text not wrapped in matching
    ''' braces or brackets, "0" when it parses, "1" when it fails to parse. For example, " [1,2] "
    ''' gives "0" after trimming, "{a" gives "-1", and "{,}" gives "1".
    ''' </summary>
    Public Function IsValidJson(strInput As String) As String

        If String.IsNullOrWhiteSpace(strInput) Then
            Return "-1"
        End If

        strInput = strInput.Trim()
        If (strInput.StartsWith("{") AndAlso strInput.EndsWith("}")) OrElse (strInput.StartsWith("[") AndAlso strInput.EndsWith("]")) Then
            Try

                Dim obj = Newtonsoft.Json.Linq.JToken.Parse(strInput)

                Return "0"

            Catch jex As Newtonsoft.Json.JsonReaderException
                Console.WriteLine(jex.Message)
                Return "1"
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                Return "1"
            End Try
        Else
            Return "-1"
        End If

    End Function


#End Region

    ''' <summary>
    ''' Module-level, so once a section has been found it stays True on later calls to cccc.
    ''' </summary>
    Private bFound_c As Boolean

    ''' <summary>
    ''' Makes sure the application config file has a system.serviceModel section. If none is found,
    ''' it appends a basicHttpBinding client endpoint, saves the file and restarts. Any error leaves
    ''' the file unchanged or partly processed, with no alert.
    ''' </summary>
    Sub cccc()

        Try

            Dim lpXML As XmlDocument = New XmlDocument()
            ' With no resolver, loading does not fetch external entities or DTDs referenced by the
            ' config file.
            lpXML.XmlResolver = Nothing
            lpXML.Load(System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)

            For Each xmlNode As XmlElement In lpXML.DocumentElement

                If xmlNode.Name = "system.serviceModel" Then
                    bFound_c = True
                End If

            Next

            If bFound_c = False Then

                Dim xmlF As System.Xml.XmlDocumentFragment = lpXML.CreateDocumentFragment
                xmlF.InnerXml = "<system.serviceModel> <bindings>" & _
                                    "                <basicHttpBinding>" & _
                                    "                    <binding name='WebService1Soap' />" & _
                                    "                </basicHttpBinding>" & _
                                    "            </bindings>" & _
                                    "            <client>" & _
                                    "                <endpoint address='http://registration.example/WebService1.asmx'" & _
                                    "                    binding='basicHttpBinding' bindingConfiguration='WebService1Soap'" & _
                                    "                    contract='ServiceReference1.WebService1Soap' name='WebService1Soap' />" & _
                                    "            </client>" & _
                                    "        </system.serviceModel>"
                lpXML.DocumentElement.AppendChild(xmlF)
                lpXML.Save(System.AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)

                ' The restart makes the new section take effect, since the config file is read
                ' when the process starts.
                Application.Restart()

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub ptTimer_Tick(sender As Object, e As EventArgs) Handles ptTimer.Tick

        If Not RUNTIMER Then Return
        ' Clears a flag that was set on the previous tick by a successful PIN download.
        If bTakePKI11 Then bTakePKI11 = False

        Dim aLabels As List(Of String)

        ' A request goes out only with a known PIN, when V_E_SDC is not 1, and when one has been
        ' requested.
        If _PIN <> "" And Not (V_E_SDC = 1) And bMakeHttpRequest Then
            If cbxReader <> "" Then ATRCard()
            Try
                If bMakeHttpRequest Then
                    ' Cleared before the call, so a failing request is not retried until something
                    ' sets the flag again.
                    bMakeHttpRequest = False
                    MakeHttpRequest(E_SDC_TaxCoreURL, True)
                End If
            Catch ex As Exception
            End Try
        End If

        If My.Settings.IBFM.ToString() = "0" Then
            Dim sPath As String
            ' On even seconds only, Internet runs on its own thread.
            If Now.Second Mod 2 = 0 Then
                Dim tInternet As New Thread(Sub() Internet())
                tInternet.Start()
            End If

            ' An SE_VERSION beginning with "-" is treated as no card present, so the PIN, UID and
            ' tax rates are all dropped.
            If SE_VERSION.StartsWith("-") And _PIN <> "" Then
                _PIN = ""
                ESDC_UID = ""
                oTaxRatesPortal.Clear()
            End If

            sPath = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\"
            ' The OK icon needs all of these at once: a card, a PIN, at least one tax rate, a
            ' non-empty UID and an existing audit folder for that UID.
            If Not SE_VERSION.StartsWith("-") And _PIN <> "" And oTaxRatesPortal.Count > 0 And (Directory.Exists(sPath) And ESDC_UID <> "") Then
                xAppContext.Tray.Icon = My.Resources.ringOK
            Else
                xAppContext.Tray.Icon = My.Resources.ringBad
            End If

            ' The card alert is queued only when SE_VERSION differs from the value stored on an
            ' earlier tick, not on every tick.
            If SE_VERSION <> bPreviousState_mod_0 Then
                bPreviousState_mod_0 = SE_VERSION
                oAlerts.Enqueue(New AlertBase("Card", frmAlert.enmType.eProvera, IIf(SE_VERSION.StartsWith("-"), "Kartica nije detektovana." & vbCrLf & "Ubacite karticu!", "Kartica detektovana." & vbCrLf & "ESIR treba da obezbedi PIN!"), Color.LightSeaGreen, , , frmAlert.enmActionAfther.eMedium))
            End If
        End If

        ' In mode "2" the icon is always the neutral one, and the UID and tax rates are cleared
        ' whenever no PIN is set.
        If My.Settings.IBFM.ToString() = "2" Then
            Internet()
            If _PIN = "" Then
                ESDC_UID = ""
                oTaxRatesPortal.Clear()
            End If
            xAppContext.Tray.Icon = My.Resources.ring
        End If

        If My.Settings.IBFM.ToString() = "1" Then
            ' In mode "1" a status check starts on a new MTA thread every third second.
            If Now.Second Mod 3 = 0 Then
                Dim tStatus As New Thread(Sub() ChechAppStatus(False))
                tStatus.SetApartmentState(ApartmentState.MTA)
                tStatus.Start()
            End If
        End If

        Try
            If V_E_SDC = 0 Or V_E_SDC = 2 Then
                Dim dNowAudit As Date = Now
                ' The difference is absolute, so the job fires in a window of 1 to 2 seconds on
                ' either side of IDUCI_AUDIT. For example, with a deadline of 10:00:00, a tick at
                ' 10:00:01 gives 1 and fires, while one at 10:00:03 gives 3 and does not. A tick
                ' that falls outside the window lets the deadline pass.
                Dim iSecAudit As Integer = CInt(Math.Abs(DateDiff(DateInterval.Second, IDUCI_AUDIT, dNowAudit)))
                If iSecAudit > 0 And iSecAudit < 3 Then
                    If _PIN <> "" Then
                        Dim oSQL As New SQLLManipulation
                        If oSQL.GetNeposlateFajlove(Nothing).Rows.Count > 0 Then
                            ' The audit job starts only when there are unsent files and the worker
                            ' is idle.
                            If Not BW.IsBusy Then BW.RunWorkerAsync(New cPOA(False, False, True))
                        End If
                        ' The deadline moves on even if the worker was busy, so that round of the
                        ' audit is skipped rather than queued.
                        IDUCI_AUDIT = Now.AddMinutes(ESDC_Minutes)
                    End If
                End If
            End If

            If V_E_SDC = 0 Or V_E_SDC = 2 Then
                Dim dNowPOA As Date = Now
                Dim iSecPOA As Integer = CInt(Math.Abs(DateDiff(DateInterval.Second, IDUCI_POA, dNowPOA)))
                If iSecPOA > 0 And iSecPOA < 3 Then
                    If Not BW.IsBusy Then BW.RunWorkerAsync(New cPOA(False, True, False))
                    ' The next cPOA run is set 10 minutes beyond the audit interval.
                    IDUCI_POA = Now.AddMinutes(ESDC_Minutes + 10)
                End If
            End If

            If V_E_SDC = 0 Or V_E_SDC = 2 Then
                Dim iSecNotify As Integer = CInt(Math.Abs(DateDiff(DateInterval.Second, dLastTime_ExecuteCommandNotifyOnlineStatus, Now)))
                ' Because the difference is absolute, a time set 15 minutes ahead fires about 22
                ' seconds before it, while a time set to Now (as after a PIN download) fires about
                ' 21 seconds later.
                If iSecNotify > 20 And iSecNotify < 23 Then
                    dLastTime_ExecuteCommandNotifyOnlineStatus = Now.AddMinutes(15)
                    If _PIN = "" Then
                        oAlerts.Enqueue(New AlertBase("PIN", frmAlert.enmType.ePIN, "Morate uneti validan PIN.", Color.Red, , , frmAlert.enmActionAfther.eMedium))
                        ' Returns from the whole tick, so queued alerts wait for the next tick and
                        ' the PIN, demo and download steps are skipped this time.
                        Return
                    End If
                    Dim oFixture As New ESDCFixture(1)
                    Dim sStatus As String = CStr(oFixture.ExecuteCommandNotifyOnlineStatus(E_SDC_TaxCoreURL))
                    ' A result of "2" is reported as a successful registration; any other value is
                    ' shown as it stands.
                    If sStatus <> "2" Then
                        oAlerts.Enqueue(New AlertBase("LPFR NotifyOnlineStatus", frmAlert.enmType.eSuccess, sStatus, Color.PowderBlue, "LPFR", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                    Else
                        oAlerts.Enqueue(New AlertBase("LPFR NotifyOnlineStatus", frmAlert.enmType.eSuccess, "LPFR prijavljen serveru.", Color.Green, "ESDC", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                    End If
                    oFixture.Dispose()
                End If
            End If
        Catch ex As Exception
            oAlerts.Enqueue(New AlertBase("LPFR NotifyOnlineStatus", frmAlert.enmType.eError, "LPFR " & ex.Message, Color.Red, ex.Message, frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
        End Try

        ' When all alerts are stopped, everything queued is discarded without being logged or
        ' shown.
        If bStopAllAlerts Then
            While oAlerts.Count > 0
                Dim oSkipped As AlertBase = CType(oAlerts.Dequeue(), AlertBase)
            End While
            oAlerts.Clear()
        End If

        ' Tracks the labels shown this tick, so alerts with the same text appear only once per
        ' tick.
        aLabels = New List(Of String)
        While oAlerts.Count > 0
            Dim oAlert As AlertBase = CType(oAlerts.Dequeue(), AlertBase)
            Dim bShow As Boolean = False
            ' Each alert is logged to notif.txt before any filtering, including ones that end up
            ' hidden.
            File.AppendAllText(My.Application.Info.DirectoryPath & "/notif.txt", CInt(oAlert.eType) & vbTab & oAlert.sLabel & vbTab & oAlert.sNaslov & vbTab & oAlert.oColor.ToString() & vbCrLf)
            ' These alert types are shown whatever their flags say.
            If oAlert.eType = frmAlert.enmType.ePIN Or oAlert.eType = frmAlert.enmType.eNovaV Or oAlert.eType = frmAlert.enmType.eMenu Or oAlert.eType = frmAlert.enmType.eConnection Or oAlert.eType = frmAlert.enmType.eProvera Or oAlert.eType = frmAlert.enmType.eRestart Then bShow = True
            Dim eDuration As frmAlert.enmActionAfther = oAlert.sDuration
            If oAlert.eType = frmAlert.enmType.eNovaV Then eDuration = frmAlert.enmActionAfther.eLong

            ' The flag string for a title is read by position: 0 for showing success alerts, 1 for
            ' showing error alerts, 2 for a message box and 3 for a sound. For example, "0110"
            ' shows errors but hides successes, uses a message box and plays no sound.
            If oNotifications.ContainsKey(oAlert.sNaslov) Then
                Select Case oAlert.eType
                    Case frmAlert.enmType.eError
                        If oNotifications(oAlert.sNaslov).Substring(1, 1) = "1" Then bShow = True
                    Case frmAlert.enmType.eSuccess
                        If oNotifications(oAlert.sNaslov).Substring(0, 1) = "1" Then bShow = True
                    ' Other types listed under a title are always shown.
                    Case Else
                        bShow = True
                End Select
            Else
                bShow = True
            End If

            If bShow And Not aLabels.Contains(oAlert.sLabel) Then
                aLabels.Add(oAlert.sLabel)
                If oNotifications.ContainsKey(oAlert.sNaslov) Then
                    If oNotifications(oAlert.sNaslov).Substring(2, 1) = "1" Then
                        MsgBox(oAlert.sLabel, IIf(oAlert.oColor = Color.Red, MsgBoxStyle.Critical, MsgBoxStyle.Exclamation), oAlert.sNaslov)
                    Else
                        If bPopUp Then
                            ' The values 3 and 1 map to ToolTipIcon.Error and ToolTipIcon.Info.
                            Dim iIcon As Integer = 0
                            If oAlert.eType = frmAlert.enmType.eError Then
                                iIcon = 3
                            Else
                                iIcon = 1
                            End If
                            xAppContext.Tray.ShowBalloonTip(200, oAlert.sNaslov, oAlert.sLabel, CType(iIcon, ToolTipIcon))
                        Else
                            Dim oFrmAlert As New frmAlert
                            oFrmAlert.showAlert(oAlert.sNaslov, oAlert.eType, oAlert.sLabel, oAlert.oColor, eDuration, oAlert.sExplain, oAlert.eSlika)
                        End If
                    End If
                    If oNotifications(oAlert.sNaslov).Substring(3, 1) = "1" Then My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Exclamation)
                Else
                    If bPopUp Then
                        Dim iIconDefault As Integer = 0
                        If oAlert.eType = frmAlert.enmType.eError Then
                            iIconDefault = 3
                        Else
                            iIconDefault = 1
                        End If
                        xAppContext.Tray.ShowBalloonTip(200, oAlert.sNaslov, oAlert.sLabel, CType(iIconDefault, ToolTipIcon))
                    Else
                        Dim oFrmAlertDefault As New frmAlert
                        oFrmAlertDefault.showAlert(oAlert.sNaslov, oAlert.eType, oAlert.sLabel, oAlert.oColor, eDuration, oAlert.sExplain, oAlert.eSlika)
                    End If
                End If
            End If

            ' Every dequeued alert is appended to a daily file, named by the short date with dots
            ' and slashes removed.
            File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/" & Now.ToShortDateString().Replace(".", "").Replace("/", "") & ".txt", Now.ToString("ddMMyyyy HH:mm:ss") & vbTab & oAlert.ToString())
        End While

        If bCheckPINMain Then
            If V_E_SDC = 0 Or V_E_SDC = 2 Then
                ' Cleared before the STA thread starts, so each request leads to exactly one PIN
                ' check.
                bCheckPINMain = False
                Console.WriteLine("t started")
                Dim tPIN As New Thread(AddressOf CheckPINMain)
                tPIN.SetApartmentState(ApartmentState.STA)
                tPIN.Start()
            End If
        End If

        If Not aHourlyCheckDemo.Contains(Now.ToString("dd-MM-yyyy HH")) Then
            Try
                aHourlyCheckDemo.Add(Now.ToString("dd-MM-yyyy HH"))
                ' The registration alert is queued when isAllReg is False, once for each new hour
                ' key.
                If Not isAllReg Then oAlerts.Enqueue(New AlertBase("DEMO MODE", frmAlert.enmType.eProvera, "Vasa registracija je istekla.", cYellow, , , frmAlert.enmActionAfther.eMedium))
            Catch ex As Exception
            End Try
        End If

        iPinFromDownload += 1
        If iPinFromDownload = 3 Then
            If File.Exists(My.Application.Info.DirectoryPath & "\qwad.txt") Then
                Dim oEncrypter As New HillSimpleEncrypter(sDateFormat)
                Dim sEncrypted As String = File.ReadAllText(My.Application.Info.DirectoryPath & "\qwad.txt")
                Dim sResult As String = ""
                Try
                    ' The decrypted content is verified as a PIN; any exception leaves sResult
                    ' empty, so it counts as not accepted.
                    sResult = CStr(Manipulation.VerifyPINfromPOS(oEncrypter.DecryptData(sEncrypted), False))
                Catch ex As Exception
                End Try
                ' When accepted, the online-status, audit and cPOA deadlines are reset, PKI11 is
                ' cleared so it is reloaded, and a request is queued.
                If sResult = "0100" Then
                    dLastTime_ExecuteCommandNotifyOnlineStatus = Now
                    Dim oSQLTime As New SQLLManipulation
                    Dim sLastTime As String = oSQLTime.GetLastTime(ESDC_UID)
                    ' A stored last time is created only when none exists for this UID.
                    If sLastTime = "" Then
                        oSQLTime.SetLastTime(ESDC_UID, Now.ToString())
                        LAST_AUTOMATIC_AUDIT = Now
                    End If
                    IDUCI_AUDIT = Now.AddMinutes(10)
                    IDUCI_POA = Now.AddMinutes(20)
                    bTakePKI11 = True
                    PKI11 = Nothing
                    bMakeHttpRequest = True
                End If
                ' The file is deleted whatever the result, so each downloaded PIN gets only one
                ' attempt.
                File.Delete(My.Application.Info.DirectoryPath & "\qwad.txt")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares each local address with the host part of SocketIP, before the first ':'. An alert
    ''' is queued only when none of them match.
    ''' </summary>
    Public Sub IPAdressChanged()

        Dim localhost As System.Net.IPHostEntry
        Dim index As Integer
        localhost = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)

        For index = 0 To localhost.AddressList.Length - 1
            If localhost.AddressList(index).ToString = SocketIP.Split(":")(0) Then Return
        Next

        oAlerts.Enqueue(New AlertBase("Status socketa", frmAlert.enmType.eProvera, "Predefinisana adresa socketa se ne nalazi u listi IP adresa. ", Color.OrangeRed, , , frmAlert.enmActionAfther.eMedium))

    End Sub

#Region "Dnevni imenik Faktura portala"

    ''' <summary>
    ''' Keyed by alert title; each value is a flag string that ptTimer_Tick reads by character
    ''' position.
    ''' </summary>
    Public oNotifications As SortedList(Of String, String)


#End Region

#Region "NIST VREME"

    ''' <summary>
    ''' Reports whether the audit folder for the current UID exists, and optionally queues an alert
    ''' when it does not.
    ''' </summary>
    Public Function ProveraESDC_putanje(bToAlert As Boolean) As Boolean

        If Not Directory.Exists(Main._ESDC_putanja_do_fajlova & "\" & Main.ESDC_UID & "\") Then

            If bToAlert Then
                oAlerts.Enqueue(New AlertBase("LPFR folder", frmAlert.enmType.eProvera, "Eksterna memorija AUDIT paketa nije pronadjena!", Color.OrangeRed, , , frmAlert.enmActionAfther.eMedium))
            End If

            Return False
        End If

        Return True

    End Function

    Public Sub GetVreme()

        Try
            ' The time sync is done by constructing NISTVreme; any exception it throws becomes an
            ' alert.
            Dim rtrnV As New NISTVreme
        Catch ex As Exception
            oAlerts.Enqueue(New AlertBase("Time Synch", frmAlert.enmType.eError, "Lokalno vreme nije sinhronizovano!" & vbCrLf & ex.Message, Color.OrangeRed, , , frmAlert.enmActionAfther.eMedium))
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Returns the index of the first byte equal to int. When there is no match or the buffer is
    ''' empty, the function returns its default of 0, the same value as a match at index 0.
    ''' </summary>
    Public Function GetFirstOccurance(comBuffer As Byte(), int As Integer) As Integer

        For i As Integer = 0 To comBuffer.Length - 1
            If comBuffer(i) = int Then
                GetFirstOccurance = i
                Exit For
            End If
        Next

    End Function

End Module
