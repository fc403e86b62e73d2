' Tracks whether the internet link and the smart card are available, and turns each change into a
' queued alert, a tray icon and a reset of session data. Each call of ChechAppStatus builds a
' state string whose shape depends on V_E_SDC. It compares that string with the one kept in
' bPreviousState from the call before and acts only on differences, except that AlwaysToShow also
' re-announces the stored state. Card removal clears _PIN and other session fields, and card
' insertion raises bCheckPINMain for other code to act on. MakeHttpRequest3 needs _INTERNET set to
' "X" and a non-empty _PIN before it runs tk.exe, then reads tk.txt into
' E_SDC_TaxCoreAuthenticationToken and saves it; ATRCard and OpenReaders talk to readers through
' the PCSC library.
Option Strict Off
Imports System
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ServiceModel.Security
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Threading

Imports System.Management
Imports System.Data.SqlClient


Imports System.Xml
Imports System.Drawing.Printing
Imports System.Data.Common
Imports System.Data.OleDb
Imports PCSC
Imports PCSC.Iso7816
Imports System.Drawing

Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Gma.QrCodeNet.Encoding
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.Net.Mail
Imports Newtonsoft
Imports Newtonsoft.Json
Partial Module Main

    ''' <summary>
    ''' Name of the PC/SC reader that ATRCard sends its commands to.
    ''' </summary>
    Public cbxReader As String

    ''' <summary>
    ''' Internet flag where only the value "X" counts as online, both for the mode 0 status text and
    ''' for letting MakeHttpRequest3 run.
    ''' </summary>
    Public _INTERNET As String
    ''' <summary>
    ''' Set to True by ChechAppStatus when a card is present and no PIN is held; nothing in this
    ''' module sets it back to False.
    ''' </summary>
    Public bCheckPINMain As Boolean

    ''' <summary>
    ''' Set to True on each mode 2 and mode 0 check, then set to False in the same call when the
    ''' card is found missing.
    ''' </summary>
    Public IsCardInserted As Boolean
    ''' <summary>
    ''' Two values joined by "#", taken from the first two fields of the JSON that tk.exe leaves in
    ''' tk.txt, and also stored through UpdatePredefinisano.
    ''' </summary>
    Public E_SDC_TaxCoreAuthenticationToken As String

    ''' <summary>
    ''' TaxCore address passed to tk.exe as the middle "#"-separated part of its argument.
    ''' </summary>
    Public E_SDC_TaxCoreURL As String

    ''' <summary>
    ''' Untyped last state seen by ChechAppStatus, unset before the first call. Its format follows
    ''' V_E_SDC: "True#version" in mode 2, "True" or "False" in mode 1, and version plus internet,
    ''' tax-rate and folder flags in mode 0. A missing card shows up as a "-" version.
    ''' </summary>
    Dim bPreviousState

    ''' <summary>
    ''' Certificate set to Nothing when mode 0 sees the card removed.
    ''' </summary>
    Public PKI11 As X509Certificate2


    ''' <summary>
    ''' Reads the current state for the mode in V_E_SDC and compares it with bPreviousState, so
    ''' alerts and thread starts happen only on a change. AlwaysToShow adds one more alert, titled
    ''' "Status aplikacije", that reports the stored state. A value of V_E_SDC other than 0, 1 or 2
    ''' does nothing.
    ''' </summary>
    Sub ChechAppStatus(Optional ByVal AlwaysToShow As Boolean = False)

        If V_E_SDC = 2 Then

            ' First call: there is no earlier state to compare with, so the current state is
            ' announced at once and ViseOD5Dana(True) runs.
            If bPreviousState = "" Then

                Dim se_version = New ESDCFixture(100).SecureElemntVersionOnTimer
                bPreviousState = CheckForInternetConnection.ToString & "#" & se_version

                ' The colour is red only for "False#-", meaning offline with no card; any other
                ' mix, even offline with a card in, shows green.
                oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(bPreviousState.ToString.Split("#")(0) = "True", "Connected to internet.", "Internet not connected!") & vbCrLf & CType(IIf(bPreviousState.ToString.Split("#")(1) <> "-", "Card inserted.", "Card removed!"), String), String), CType(IIf(bPreviousState <> "False#-", System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

                ViseOD5Dana(True)

            Else

                Dim sCurrentState = CheckForInternetConnection.ToString & "#" & New ESDCFixture(100).SecureElemntVersionOnTimer
                Dim sSerial As String
                If bPreviousState <> sCurrentState Then


                    sSerial = ""
                    Try
                        If Not sCurrentState.EndsWith("-") Then
                            ' Cuts the card's version, after the "#", into 8-character chunks. A
                            ' version of length 16 splits at 8 and at 16, which leaves an empty last
                            ' element that is skipped below.
                            Dim strArray As List(Of String) = New List(Of String)(Regex.Split(sCurrentState.Split("#")(1), "(?<=\G.{8})", RegexOptions.Singleline))
                            ' Each chunk goes through CInt, which drops leading zeros, so chunks
                            ' "00000012" and "00000034" give sSerial "1234". A chunk that CInt
                            ' cannot parse throws, and the empty Catch keeps whatever was built up
                            ' to that point.
                            For i As Integer = 0 To strArray.Count - 1

                                If strArray(i) <> "" Then
                                    sSerial &= CInt(strArray(i))
                                End If
                            Next
                        End If
                    Catch ex As Exception


                    End Try

                    ' Unlike the first-call alert, the inserted message here carries the serial
                    ' built above.
                    oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(sCurrentState.ToString.Split("#")(0) = "True", "Connected to internet.", "Internet not connected!") & vbCrLf & CType(IIf(sCurrentState.ToString.Split("#")(1) <> "-", "Card inserted." & vbCrLf & sSerial, "Card removed!"), String), String), CType(IIf(sCurrentState <> "False#-", System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                    Try
                        ' IPAdressChanged runs on its own thread so the status check does not wait
                        ' for it; it starts only when the state string changed.
                        Dim objThread As Thread = New Thread(AddressOf IPAdressChanged)
                        objThread.Start()

                    Catch ex As Exception
                    End Try
                End If

                ' Folder named by ESDC_UID under the files path; its existence decides the icon
                ' when a card is in but the link is down.
                Dim Path = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\"

                IsCardInserted = True
                ' An online state with a card shows the OK icon. The card-removed handling below is
                ' reached online and offline.
                If sCurrentState.StartsWith("Tr") And Not sCurrentState.EndsWith("-") Then
                    SetTrayIcon(My.Resources.ringOK)
                Else
                    If sCurrentState.EndsWith("-") Then
                        ' Card gone: the PIN is cleared, setMainParamsToNothing runs and the card
                        ' flag drops.
                        _PIN = ""

                        setMainParamsToNothing()

                        IsCardInserted = False
                        SetTrayIcon(My.Resources.ringBad)


                    Else

                        ' Offline with a card in, the icon is green only if the folder for
                        ' ESDC_UID already exists.
                        If System.IO.Directory.Exists(Path) Then
                            SetTrayIcon(My.Resources.ringOK)
                        Else
                            SetTrayIcon(My.Resources.ringBad)
                        End If

                    End If
                End If


                ' True only on the step from present to removed, so the certificate password form
                ' is closed once, not on every check.
                If sCurrentState.EndsWith("-") And Not bPreviousState.ToString.EndsWith("-") Then
                    If Application.OpenForms.OfType(Of frmCertPWD).Any Then
                        Application.OpenForms("frmCertPWD").Close()
                    Else

                    End If


                End If


                ' Only the step from removed to present flags a PIN request.
                If Not sCurrentState.EndsWith("-") And bPreviousState.ToString.EndsWith("-") Then
                    bPreviousState = sCurrentState
                    Try
                        bCheckPINMain = True

                    Catch ex As Exception

                    End Try

                End If

                ' Saved last so that every comparison above still saw the earlier state.
                bPreviousState = sCurrentState



            End If
            ' bPreviousState now holds the current state, so on the first call with AlwaysToShow
            ' two alerts are queued.
            If AlwaysToShow Then
                oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(bPreviousState.ToString.Split("#")(0) = "True", "Connected to internet.", "Internet not connected!") & vbCrLf & CType(IIf(bPreviousState.ToString.Split("#")(1) <> "-", "Card inserted.", "Card removed!"), String), String), CType(IIf(bPreviousState <> "False#-", System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            Else
            End If
        End If
        ' Mode 1 tracks only internet reachability, stored as "True" or "False".
        If V_E_SDC = 1 Then

            If bPreviousState = "" Then


                bPreviousState = CheckForInternetConnection.ToString
                oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(bPreviousState = "True", "Connected to internet.", "Internet not connected!"), String), CType(IIf(bPreviousState = "True", System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

            Else

                Dim sCurrentState = CheckForInternetConnection.ToString

                If bPreviousState <> sCurrentState Then
                    oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(sCurrentState = "True", "Connected to internet.", "Internet not connected!"), String), CType(IIf(sCurrentState = "True", System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                    Try
                        Dim objThread As Thread = New Thread(AddressOf IPAdressChanged)
                        objThread.Start()

                    Catch ex As Exception
                    End Try
                End If

                bPreviousState = sCurrentState

            End If

            ' The tray icon is set only when AlwaysToShow is False; an explicit status request
            ' leaves the icon as it was.
            If AlwaysToShow Then


                oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(bPreviousState = "True", "Connected to internet.", "Internet not connected!"), String), CType(IIf(bPreviousState = "True", System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            Else
                If bPreviousState = "False" Then
                    SetTrayIcon(My.Resources.ringBad)
                Else
                    SetTrayIcon(My.Resources.ringOK)
                End If
            End If
        End If
        'staro
        If V_E_SDC = 0 Then
            ' Mode 0 reads the card version through a fresh ESDCFixture, which is disposed right
            ' after the read.
            Dim oSE = New ESDCFixture
            Dim Path = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\"

            Dim se_version = ""
            ' Every "0" character is removed from the version, not only leading ones.
            SE_VERSION = oSE.SecureElemntVersionOnTimer.Replace("0", "")
            se_version = SE_VERSION
            oSE.Dispose()

            If bPreviousState = "" Then
                ' State is the version, then the result of Internet(), then "1" if more than one
                ' tax rate is loaded, then "1" if the folder exists for a non-empty ESDC_UID.
                bPreviousState = (se_version & Internet() & IIf(oTaxRatesPortal.Count > 1, "1", "0") & IIf(System.IO.Directory.Exists(Path) And ESDC_UID <> "", "1", "0"))
                Dim Boja As Drawing.Color
                ' Green needs a state longer than one character, an "X" somewhere in it and both
                ' trailing flags at "1".
                If bPreviousState.ToString.Length > 1 And bPreviousState.contains("X") And bPreviousState.endswith("11") Then
                    Boja = System.Drawing.Color.Green
                Else
                    Boja = System.Drawing.Color.Red
                End If

                ' The first alert reports only card presence and is coloured by that alone.
                oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, CType(IIf(Not bPreviousState.ToString.StartsWith("-"), "Card inserted.", "Card removed!"), String), CType(IIf(Not bPreviousState.ToString.StartsWith("-"), System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                ViseOD5Dana(True)

                ' A card found on the first check with no PIN yet flags a PIN request.
                If Not bPreviousState.ToString.StartsWith("-") And _PIN = "" Then bCheckPINMain = True

            Else

                ' Built the same way as the first-call state, so any change in version, internet,
                ' tax-rate count or folder counts as a change.
                Dim sCurrentState As String = (se_version & Internet() & IIf(oTaxRatesPortal.Count > 1, "1", "0") & IIf(System.IO.Directory.Exists(Path) And ESDC_UID <> "", "1", "0"))

                IsCardInserted = True
                ' A version starting with "-" means no card, so the PIN, certificate and ESDC_UID
                ' are cleared. Path was built before ESDC_UID was cleared, so it still names the
                ' old folder for the rest of this call.
                If sCurrentState.StartsWith("-") Then
                    _PIN = ""
                    PKI11 = Nothing
                    IsCardInserted = False
                    ESDC_UID = ""
                    SetTrayIcon(My.Resources.ringBad)

                    If Not bPreviousState.ToString.StartsWith("-") Then
                        ' On the change to removed, stored tax rates are deleted from the database
                        ' and the list is emptied, unless OpisPolja.txt exists in the application
                        ' folder.
                        If IO.File.Exists(My.Application.Info.DirectoryPath & "/OpisPolja.txt") Then

                        Else
                            Dim o = New SQLLManipulation
                            o.DeleteTaxRates()
                            oTaxRatesPortal.Clear()

                        End If
                    End If

                Else
                    ' With a card in, green needs a PIN, at least one tax rate, the folder and a
                    ' non-empty UID.
                    If _PIN <> "" And oTaxRatesPortal.Count > 0 And System.IO.Directory.Exists(Path) And ESDC_UID <> "" Then
                        SetTrayIcon(My.Resources.ringOK)
                    Else
                        SetTrayIcon(My.Resources.ringBad)
                    End If
                End If


                ' Any changed part of the state, such as the tax-rate or folder flag alone, queues
                ' an alert that lists all four conditions.
                If bPreviousState <> sCurrentState Then

                    Dim sInternetText = ""
                    ' The internet text comes from _INTERNET, not from the state string.
                    If _INTERNET = "X" Then
                        sInternetText = " Internet OK"
                    Else
                        sInternetText = " No internet "
                    End If
                    Dim Boja As Drawing.Color
                    If Not sCurrentState.ToString.StartsWith("-") And sCurrentState.Contains("X") And sCurrentState.EndsWith("11") Then
                        Boja = System.Drawing.Color.Green
                    Else
                        Boja = System.Drawing.Color.Red
                    End If

                    Dim str_ As String = CType(IIf(Not sCurrentState.StartsWith("-"), "Card Inserted", "Card removed!"), String) & sInternetText & vbCrLf & CType(IIf(oTaxRatesPortal.Count > 0, " Taxrates OK", " No Taxrates "), String) & CType(IIf(System.IO.Directory.Exists(Path) And ESDC_UID <> "", " Audit folder OK", " No Audit folder"), String)

                    oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, str_, Boja, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                End If

                If sCurrentState.StartsWith("-") And Not bPreviousState.ToString.StartsWith("-") Then
                    ' On the change to removed, the certificate password form and the main form
                    ' are closed by name inside a lambda handed to frmAlert.UiThread.Send, not
                    ' called directly.
                    frmAlert.UiThread.Send(Sub(state)
                                               If Application.OpenForms.OfType(Of frmCertPWD).Any Then
                                                   Application.OpenForms("frmCertPWD").Close()
                                               Else

                                               End If
                                               If Application.OpenForms.OfType(Of frmMain).Any Then
                                                   Application.OpenForms("frmMain").Close()
                                               Else

                                               End If
                                           End Sub, Nothing)
                End If


                ' A newly inserted card with no PIN held flags a PIN request.
                If Not sCurrentState.StartsWith("-") And bPreviousState.StartsWith("-") Then
                    bPreviousState = sCurrentState
                    Try
                        If _PIN = "" Then bCheckPINMain = True

                    Catch ex As Exception

                    End Try

                End If

                bPreviousState = sCurrentState

            End If
            ' The message text is rebuilt from the current globals, while the colour follows card
            ' presence only.
            If AlwaysToShow Then

                Dim sInternetText = ""
                If _INTERNET = "X" Then
                    sInternetText = " Internet OK"
                Else
                    sInternetText = " No internet "
                End If
                Dim txtPorukaJeste As String = CType(IIf(Not bPreviousState.ToString.StartsWith("-"), "Card Inserted", "Card removed!"), String) & sInternetText & vbCrLf & CType(IIf(oTaxRatesPortal.Count > 0, " Taxrates OK", " No Taxrates "), String) & CType(IIf(System.IO.Directory.Exists(Path) And ESDC_UID <> "", " Audit folder OK", " No Audit folder"), String)

                oAlerts.Enqueue(New AlertBase(IIf(AlwaysToShow, "Status aplikacije", "Promena statusa"), frmAlert.enmType.eConnection, txtPorukaJeste, CType(IIf(Not bPreviousState.ToString.StartsWith("-"), System.Drawing.Color.Green, System.Drawing.Color.Red), System.Drawing.Color), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            Else
            End If

        End If
    End Sub

    ''' <summary>
    ''' Sends six fixed hex command strings in order to the reader in cbxReader and writes each
    ''' reply to the console; only indexes 0 to 5 of the 29-slot array are filled and used.
    ''' </summary>
    Sub ATRCard()

        Dim card(28) As String
        card(0) = "00 A4 04 00 09 A0 00 00 03 97 42 54 46 59 00"
        card(1) = "00 CB A0 10 04 5C 02 DF 24"
        card(2) = "00 C0 00 00 01 00"
        card(3) = "00 C0 00 00 01 00"
        card(4) = "00 C0 00 00 01 00"
        card(5) = "00 C0 00 00 01 00"

        Dim m_SmartPCSC As New SmartPCSC()


        For index As Integer = 0 To 5
            Dim toStringAPDU As String = card(index)
            ' Spaces are removed so that the converter gets one continuous hex string.
            toStringAPDU = toStringAPDU.Replace(" ", "")
            ' Every command is sent with the Case4Short case, whatever its length.
            Dim sCase As IsoCase = IsoCase.Case4Short

            Dim toByteAPDU As Byte()
            Try
                toByteAPDU = m_SmartPCSC.getByteArrayfromString(toStringAPDU)

            Catch ex As Exception
                ' A command that will not convert stops the whole sequence after an error box,
                ' while a failed transmit stops it without any message.
                MessageBox.Show(ex.Message, "TranslatingAPDU : ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit For
            End Try


            Try

                Dim recvBuff = m_SmartPCSC.trasmitAPDU(cbxReader, toByteAPDU, sCase)

                Console.WriteLine(recvBuff)
            Catch ex As Exception
                Exit For

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Tries to open the file for read-write with no sharing, and any IOException counts as locked.
    ''' FileNotFoundException is an IOException, so a missing file also returns True, while other
    ''' exceptions propagate.
    ''' </summary>
    Private Function IsFileLocked(ByVal file As FileInfo) As Boolean
        Dim stream As FileStream = Nothing
        Try
            stream = file.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
            Return True
        Finally
            ' The test handle is closed at once, so the check itself leaves the file unlocked.
            If stream IsNot Nothing Then stream.Close()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing on every path; its effect is the token it stores. It stops early unless
    ''' _INTERNET is "X" and a PIN is held.
    ''' </summary>
    Function MakeHttpRequest3(ByVal sTaxCoreURL As String, ByVal bDOInit As Boolean) As String
        If _INTERNET = "X" Then

        Else
            Exit Function

        End If
        If _PIN = "" Then Exit Function

        Try

            Dim startTime As Date = Now
            Dim startInfo As New ProcessStartInfo()

            ' tk.exe gets the PIN, E_SDC_TaxCoreURL and 8885 joined by "#" as one argument string.
            Dim MyProcess As Process = Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "tk.exe"), _PIN & "#" & E_SDC_TaxCoreURL & "#" & "8885")
            Console.WriteLine(Now.Second)
            ' WaitForInputIdle throws for a process without a graphical interface; that or any
            ' later failure lands in the empty Catch and skips the rest.
            MyProcess.WaitForInputIdle()
            ' Waits up to 8 seconds; a process still running is asked to close its main window
            ' when it responds, and is killed otherwise.
            MyProcess.WaitForExit(8000)
            Console.WriteLine(Now.Second)
            If Not MyProcess.HasExited Then
                If MyProcess.Responding Then
                    MyProcess.CloseMainWindow()
                Else
                    MyProcess.Kill()
                End If

            End If


            Dim strJsonIzFajla As String = TryOpenFile(My.Application.Info.DirectoryPath & "\tk.txt", 1000)

            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' With no resolver, the document loads without fetching external resources.
            xmlDoc.XmlResolver = Nothing

            ' Wrapping the JSON as the value of 'root' gives DeserializeXmlNode a single root
            ' element: {"a":"x","b":"y"} becomes <root><a>x</a><b>y</b></root>.
            xmlDoc.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & strJsonIzFajla & "}").OuterXml)


            ' The token is the text of the first two children joined by "#", which gives "x#y" for
            ' the example above; with fewer than two fields this throws into the empty Catch.
            E_SDC_TaxCoreAuthenticationToken = xmlDoc.ChildNodes.Item(0).ChildNodes(0).InnerText & "#" & xmlDoc.ChildNodes.Item(0).ChildNodes(1).InnerText
            Dim o = New SQLLManipulation
            o.UpdatePredefinisano("E_SDC_TaxCoreAuthenticationToken", E_SDC_TaxCoreAuthenticationToken, "")


            ' With bDOInit, GetInitCommands runs on a new ESDCFixture(1), which is disposed
            ' afterwards.
            If bDOInit = True Then


                Dim oSE = New ESDCFixture(1)
                If oSE.GetInitCommands = "2" Then
                End If
                oSE.Dispose()


            End If


        Catch ex As Exception

        End Try


    End Function


    ''' <summary>
    ''' Runs MakeHttpRequest3 and always returns Nothing.
    ''' </summary>
    Function MakeHttpRequest(ByVal sTaxCoreURL As String, ByVal bDOInit As Boolean) As String

        MakeHttpRequest3(sTaxCoreURL, bDOInit)
        Return Nothing
    End Function



    ''' <summary>
    ''' Counts the readers known to PC/SC in system scope, prints the count and returns it; errors
    ''' from the library are not caught here.
    ''' </summary>
    Function OpenReaders() As Integer
        Dim contextFactory As IContextFactory = PCSC.ContextFactory.Instance
        Using hContext As ISCardContext = contextFactory.Establish(SCardScope.System)
            Dim list = hContext.GetReaders()

            hContext.Dispose()
            Console.WriteLine("ridera " & list.Length)
            Return list.Length


        End Using
    End Function


End Module
