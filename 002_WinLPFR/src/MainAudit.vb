' Runs an audit of the stored .json packages on the card-backed fixture, plus two small helpers
' for a connectivity check and a message box. RunAudit first records an hourly timestamp. It then
' verifies the PIN with retries and waits for the shared RUNESDC flag to clear. Next it builds the
' list of files from either the database or the folder. From there it takes one of two paths: a
' proof-of-audit request built from the card's audit payload and amounts, or sending each receipt
' and acting on the server's status. Alerts are queued on oAlerts instead of thrown, and most
' failures end the sub early after disposing the fixture.
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json

Imports System.ComponentModel
Imports System.IO
Imports System.IO.Stream
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Gma.QrCodeNet.Encoding
Imports System.Net

Partial Module Main

    ''' <summary>
    ''' Shared busy flag: RunAudit waits up to about 3 seconds for it to become False and gives up
    ''' with a CardBusy alert if it stays True.
    ''' </summary>
    Public RUNESDC As Boolean


    ''' <summary>
    ''' Used as the title of message boxes shown by ShowNotificationMessage.
    ''' </summary>
    Public APPNAME As String
    Public xAppContext As AppContext

    Public Sub RunAudit(_cPOA As cPOA, Optional oListOfFiles As List(Of String) = Nothing)

        Dim bLast As Boolean = _cPOA._bLast


        ' Abs makes a clock moved backwards count too. For example, last 10:00 and now 11:05 gives
        ' 65 > 60, so the stamp is refreshed and persisted. This runs before the PIN check, so it
        ' happens even when the audit is later abandoned.
        If Math.Abs(DateDiff(DateInterval.Minute, LAST_AUTOMATIC_AUDIT, Now)) > 60 Then

            LAST_AUTOMATIC_AUDIT = Now
            Dim ii As New SQLLManipulation
            ii.UpdatePredefinisano("LAST_AUTOMATIC_AUDIT", CStr(LAST_AUTOMATIC_AUDIT), "")
        Else

        End If


        ' With no PIN only an alert is queued and nothing is sent to the card.
        If _PIN = "" Then
            oAlerts.Enqueue(New AlertBase("PIN", frmAlert.enmType.ePIN, "Morate uneti validan PIN.", Color.Red, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
        Else

            Dim cnt As Integer = 0
            Dim bv As Boolean = False

            ' Up to 3 attempts 100 ms apart. A first result byte of 0 means the PIN was accepted,
            ' and any other value counts as a failed try.
            While bv = False And cnt < 3

                Dim mESDCf_pin As New ESDCFixture
                Dim aNewData2 As Byte() = mESDCf_pin.VerifyPin(_PIN, False)
                mESDCf_pin.Dispose()

                If aNewData2(0) = 0 Then
                    bv = True
                Else
                    System.Threading.Thread.Sleep(100)
                    cnt += 1
                End If

            End While


            If bv = False Then

                oAlerts.Enqueue(New AlertBase("LPFR CardError", frmAlert.enmType.eError, "CardBusy.", Color.Red, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

                Exit Sub

            End If

            Dim st As DateTime = Now()

            ' Busy-waits without sleeping. DateDiff counts whole seconds, so the actual wait can
            ' fall somewhat short of 3 seconds.
            Do While RUNESDC And DateDiff(DateInterval.Second, st, Now()) < 3
            Loop


            If RUNESDC Then
                oAlerts.Enqueue(New AlertBase("LPFR CardError", frmAlert.enmType.eError, "CardBusy.", Color.Red, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                Exit Sub
            End If

            ' Each early exit below disposes this fixture before returning.
            Dim mESDCF As New ESDCFixture(3)

            Dim spath As String = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\"
            Dim diri As New System.IO.DirectoryInfo(spath)

            If Not System.IO.Directory.Exists(spath) Then

                oAlerts.Enqueue(New AlertBase("LPFR FolderPath", frmAlert.enmType.eError, "Ne postoji" & vbCrLf & spath, Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

                mESDCF.Dispose()
                Exit Sub


            End If

            Dim Files_toAudit As New List(Of String)
            Dim ii As New SQLLManipulation

            If _cPOA._bNeposlate Then

                ' Rows whose value already contains a backslash are taken as full paths, and bare
                ' names are joined to the UID folder.
                For Each oRow As DataRow In ii.GetNeposlateFajlove(oListOfFiles).Rows

                    If oRow(0).ToString.Contains("\") Then
                        Files_toAudit.Add(CType(oRow(0), String))
                    Else
                        Files_toAudit.Add(spath & oRow(0))

                    End If

                Next

                If Files_toAudit.Count = 0 Then

                    oAlerts.Enqueue(New AlertBase("LPFR FolderPath", frmAlert.enmType.eError, "Ne postoje neposlati paketi", Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

                    mESDCF.Dispose()
                    Exit Sub

                End If

            Else
                ' Only names ending in .json are kept and joined to spath. With bLast set, just
                ' the first such name is taken.
                Dim aTemp2 As List(Of String) = GetFiles(False)
                For j As Integer = 0 To aTemp2.Count - 1
                    If aTemp2.Item(j).EndsWith(".json") Then
                        Files_toAudit.Add(spath & aTemp2.Item(j))
                        If bLast Then
                            Exit For
                        End If
                    End If
                Next

                If Files_toAudit.Count = 0 Then

                    oAlerts.Enqueue(New AlertBase("LPFR FolderPath", frmAlert.enmType.eError, "Ne postoje paketi" & vbCrLf & spath, Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

                    mESDCF.Dispose()
                    Exit Sub

                End If

            End If

            If _cPOA._bPOA And Files_toAudit.Count > 0 Then

                ' A first byte of 99 is treated as the start-audit failure signal. Otherwise the
                ' whole byte array is sent Base64-encoded.
                Dim aStartAudit As Byte() = mESDCF.StartAudit()

                If aStartAudit(0) = 99 Then

                    oAlerts.Enqueue(New AlertBase("LPFR ProofOfAuditReq", frmAlert.enmType.eError, "Start audita failed", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

                    mESDCF.Dispose()
                    Exit Sub

                End If

                Dim sAudit As String = Convert.ToBase64String(aStartAudit)

                Dim amounts As Byte() = mESDCF.AmountStatus()

                ' Only a lone 99 byte counts as failure. The parsing below needs at least 14
                ' bytes.
                If amounts.Length = 1 And amounts(0) = 99 Then

                    oAlerts.Enqueue(New AlertBase("LPFR CardError 3", frmAlert.enmType.eError, "Error obtaining amounts.", Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

                    mESDCF.Dispose()
                    Exit Sub

                End If

                ' Bytes 0–6 and 7–13 are each read as a big-endian hex number. For example, 00 00
                ' 00 00 00 01 2C gives "0000000000012C", which is 300. Single quotes are swapped
                ' for double quotes afterwards to produce valid JSON.
                Dim audit_file_content As String = ("{'auditRequestPayload':'" & sAudit & "','sum': " & Convert.ToInt64(BitConverter.ToString(SubArray(Of Byte)(amounts, 0, 7)).Replace("-", ""), 16).ToString & ",'limit': " & Convert.ToInt64(BitConverter.ToString(SubArray(Of Byte)(amounts, 7, 7)).Replace("-", ""), 16).ToString & "}").Replace("'", """")
                Dim msg As System.Net.HttpStatusCode = mESDCF.ProofOfAuditRequest(audit_file_content)

                mESDCF.Dispose()

                ' Both 200 and 204 are accepted as success. Any other status only raises an alert,
                ' and nothing is written.
                If msg = Net.HttpStatusCode.NoContent Or msg = Net.HttpStatusCode.OK Then

                    ' The request body is saved as <UID>.arp in the same folder the packages came
                    ' from. The audit table is then cleared and refilled with every file just
                    ' covered.
                    Dim sFilename As String = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\" & ESDC_UID & ".arp"

                    System.IO.File.WriteAllText(sFilename, audit_file_content)
                    ii.ClearAudit("")

                    Dim Files_toAudit_copy As New List(Of String)
                    For i As Integer = 0 To Files_toAudit.Count - 1
                        ii.AddAudit(Files_toAudit(i), "", Files_toAudit_copy)

                    Next

                Else
                    oAlerts.Enqueue(New AlertBase("LPFR AuditReceipts", frmAlert.enmType.eError, "POA failed" & vbCrLf & "server: " & msg.ToString, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                End If

            Else
                ' The receipt-sending path runs only when no proof-of-audit was requested.
                RUNESDC = False
                If BW.CancellationPending Then
                    RUNESDC = False
                Else

                    Dim remove_List As New List(Of String)
                    Dim bReceipts As New SortedList(Of String, String)

                    oAlerts.Enqueue(New AlertBase("LPFR AuditReceipts", frmAlert.enmType.eInfo, "Audit started" & vbCrLf & "paketa: " & Files_toAudit.Count, Color.Plum, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

                    For i As Integer = 0 To Files_toAudit.Count - 1

                        Try
                            Dim fInfo As FileInfo = New FileInfo(Files_toAudit(i))
                            ' Only .json files are sent. Any exception for one file is swallowed
                            ' and the loop moves on to the next.
                            If fInfo.Extension = ".json" Then
                                Dim drn As String = Files_toAudit(i).Replace(".json", "")
                                Dim bo As Boolean = True
                                SetTrayIcon(My.Resources.icons8_globe_1)
                                Dim sresponse As String = mESDCF.SendReceipt(System.IO.File.ReadAllText(fInfo.FullName))

                                ' A reply starting with "#" or an authorization-denied reply stops
                                ' the whole loop, so later files in the list are not sent in this
                                ' run.
                                If sresponse.StartsWith("#") Then

                                    sresponse = "{'commands': 'no connection', 'status':'32'}".Replace("'", """")
                                    Exit For
                                ElseIf sresponse.Contains("Authorization has been denied for ") Then

                                    System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "sending files  Authorization Token " & Now & vbCrLf)

                                    sresponse = "{'commands': 'no connection', 'status':'32'}".Replace("'", """")
                                    Exit For
                                Else
                                End If


                                Dim xdr As XmlDocument = New XmlDocument()
                                ' Wrapping the reply in a root key lets a JSON object become a
                                ' single-rooted XML document.
                                xdr.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & sresponse & "}").OuterXml)
                                Dim senx As String = xdr.InnerXml
                                ' The non-greedy pattern matches every tag and lowercases it, so
                                ' the lookups of "status" and "commands" work whatever casing the
                                ' server used.
                                Dim p As String = "<(.|\n)*?>"
                                Dim readd As String = Regex.Replace(senx, p, Function(m) m.Value.ToLower)
                                xdr = New XmlDocument()
                                xdr.LoadXml(readd)
                                Try

                                    Dim status As String = xdr.GetElementsByTagName("status")(0).InnerText

                                    Select Case status
                                        ' Status "4" marks the file for deletion from the unsent
                                        ' records. Every other status raises an alert and appends
                                        ' a line to response_server.txt.
                                        Case "4"
                                            remove_List.Add(Files_toAudit(i))
                                        Case Else

                                            Try

                                                ' Keys are the full reply text, so a duplicate reply
                                                ' throws on Add and is silently skipped.
                                                bReceipts.Add(sresponse, Files_toAudit(i))

                                            Catch ex As Exception

                                            End Try

                                            oAlerts.Enqueue(New AlertBase("LPFR AuditReceipts", frmAlert.enmType.eError, Files_toAudit(i) & vbCrLf & xdr.GetElementsByTagName("commands")(0).InnerText, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                                            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/response_server.txt", Files_toAudit(i) & "status " & xdr.GetElementsByTagName("status")(0).InnerText & vbCrLf)


                                    End Select

                                Catch ex As Exception

                                End Try

                                Try

                                    ' Server commands are run for every parsed reply, whatever its
                                    ' status, and their failures are ignored.
                                    Manipulation.ExecuteESDCCommands(sresponse, False.ToString, True)
                                Catch ex As Exception

                                End Try

                                ' With bLast set, only the first .json file is processed.
                                If bLast Then

                                    Exit For


                                End If

                            End If

                        Catch ex As Exception

                        End Try
                    Next

                    If remove_List.Count > -1 Then
                        oAlerts.Enqueue(New AlertBase("LPFR AuditReceipts", frmAlert.enmType.eSuccess, "Auditovano " & remove_List.Count & " paket(a)", Color.LightGreen, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                    End If

                    If Not System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\" & ESDC_UID & "\History") Then
                        System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\" & ESDC_UID & "\History")
                    Else
                    End If

                    ' Records are deleted by file name only, without the directory part.
                    For Each element As String In remove_List


                        Dim fInfo2 As FileInfo = New FileInfo(element)
                        ii.DeleteNeposlate(fInfo2.Name)


                    Next

                End If
                mESDCF.Dispose()

            End If

        End If


    End Sub

    ''' <summary>
    ''' Returns True once a stream to a fixed public site opens. Any exception, including DNS or
    ''' timeout failures, yields False, and the Using blocks close the stream and client.
    ''' </summary>
    Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead("http://www.google.com")

                    Return True
                End Using
            End Using
        Catch
            Return False

        End Try
    End Function

    Public Sub ShowNotificationMessage(ByVal s As String)

        ' Shows a modal box with the default button set and the application name as its caption.
        MsgBox(s,, APPNAME)

    End Sub


End Module
