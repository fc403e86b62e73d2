Imports System.Data.SqlClient
Imports System.Reflection
Imports HillDotMatrix
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Partial Module Main


    Public SerialNumber As Integer
    Public isAllReg As Boolean
    Public sCurVersion As String
    ''' <summary>
    ''' Holds the download link of a forced new version, set by OversoServer_two from its first
    ''' result row. An empty value means there is nothing to download.
    ''' </summary>
    Public bPostojiNovaV As String
    Public OversoCNN As String
    ''' <summary>
    ''' Days until DateEnd, as Overso2 computes it. Below zero switches to demo mode, and 0 to 5
    ''' triggers a warning.
    ''' </summary>
    Public iDanaDoIsteka As Integer
    Public LigtPath As String
    Public bOdUpdatera As String


    ''' <summary>
    ''' Hours are not wrapped at 24. 1500 minutes gives TotalHours 25 and Minutes 0, so the result
    ''' is "25:00".
    ''' </summary>
    Public Function FormatHoursAndMinutes(totalMinutes As Integer) As String
        Dim span = TimeSpan.FromMinutes(totalMinutes)
        Return String.Format("{0:00}:{1:00}", CInt(Math.Floor(span.TotalHours)), span.Minutes)
    End Function


    ''' <summary>
    ''' An empty value means no PIN has been entered. RunAudit and watcher_EventArrived both check
    ''' for this.
    ''' </summary>
    Public _PIN As String
    ''' <summary>
    ''' Compared with a volume's DriveName plus "\", so drive events are matched only when this
    ''' holds a drive root such as "E:\".
    ''' </summary>
    Public _ESDC_putanja_do_fajlova As String
    ''' <summary>
    ''' One dd-MM-yyyy entry is appended each time a server check runs.
    ''' </summary>
    Public aDailyCheckOverso As List(Of String)
    Public oTaxRatesPortal As SortedList(Of String, Decimal)

    ''' <summary>
    ''' The card identity. An empty ESDC_UID makes Overso2 return at once, and an empty PIB together
    ''' with an empty UID makes OversoServer_two return.
    ''' </summary>
    Public ESDC_UID As String
    Public ESDC_cert_OU As String
    Public ESDC_cert_O As String
    Public ESDC_cert_Adresa As String
    Public ESDC_cert_Opstina As String
    Public ESDC_PIB As String

    ''' <summary>
    ''' Returns True for any request without reading it.
    ''' </summary>
    Public Function ObradiZahtev(sRequest As String) As Boolean
        Return True
    End Function



    ''' <summary>
    ''' Hex writes no leading zero, so the output is not fixed width. The bytes 01 AB give "1AB",
    ''' not "01AB".
    ''' </summary>
    Public Function Bytes_To_String2(ByVal bytes_Input As Byte()) As String
        Dim lcv_stringBuilder As New System.Text.StringBuilder(bytes_Input.Length * 2)
        For Each lcv_byte As Byte In bytes_Input
            lcv_stringBuilder.Append(Hex(lcv_byte))
        Next

        Return lcv_stringBuilder.ToString
    End Function


    ''' <summary>
    ''' Must be created before AddFont or ReceiptFontFamily is called.
    ''' </summary>
    Private _privateFontCollection As PrivateFontCollection

    ''' <summary>
    ''' The array is pinned so the garbage collector cannot move it while AddMemoryFont reads from
    ''' its address. The handle is freed in Finally even when adding fails.
    ''' </summary>
    Public Sub AddFont(fontBytes As Byte())
        Dim fontDataHandle = GCHandle.Alloc(fontBytes, GCHandleType.Pinned)
        Dim fontPointer = fontDataHandle.AddrOfPinnedObject()
        Try
            _privateFontCollection.AddMemoryFont(fontPointer, fontBytes.Length)
        Finally
            fontDataHandle.Free()
        End Try
    End Sub

    ' The receipt font's family. Mono's libgdiplus draws the faces of a private collection as empty
    ' boxes, so there the installed face of the same name is taken.
    Public Function ReceiptFontFamily() As FontFamily
        ' Families(0) is the first loaded family, and it throws when no font was added.
        If Environment.OSVersion.Platform = PlatformID.Unix Then Return New FontFamily(_privateFontCollection.Families(0).Name)
        Return _privateFontCollection.Families(0)
    End Function


    ''' <summary>
    ''' Log lines go to one file per day under LOG. AppendAllText does not create folders, so the
    ''' LOG folder must already exist. A failed write is tried once more, and a second failure is
    ''' dropped.
    ''' </summary>
    Private Sub Application_ThreadException(sender As Object, t As Threading.ThreadExceptionEventArgs)
        Try
            Dim myFile As String = My.Application.Info.DirectoryPath & "/LOG/owner_" & Now.ToString("yyyyMMdd") & ".txt"
            IO.File.AppendAllText(myFile, Now.ToString("dd.MM.yyyy HH:mm:ss.") & vbTab & t.Exception.ToString & vbNewLine)

        Catch ex As Exception
            Try
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/owner_" & Now.ToString("yyyyMMdd") & ".txt", Now.ToString("dd.MM.yyyy HH:mm:ss.") & vbTab & t.Exception.ToString & vbNewLine)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Only the exception message is logged, not the stack trace. Any logging failure is ignored.
    ''' </summary>
    Private Sub CurrentDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            Dim ex As Exception = CType(e.ExceptionObject, Exception)

            Dim myFile As String = My.Application.Info.DirectoryPath & "/LOG/owner_" & Now.ToString("yyyyMMdd") & ".txt"
            IO.File.AppendAllText(myFile, Now.ToString("dd.MM.yyyy HH:mm:ss..") & vbTab & ex.Message + vbNewLine)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The format is currency with three decimals and no symbol, and Trim removes the space left
    ''' where the symbol was. One trailing zero is then dropped: 1234.5 formats as "1.234,500" and
    ''' is returned as "1.234,50".
    ''' </summary>
    Public Function SetNumebrFormatSR(d As Decimal)
        Dim nfi = New CultureInfo("sr-Cyrl-RS", False).NumberFormat
        nfi.CurrencyDecimalDigits = 3
        nfi.CurrencySymbol = "" 'din
        Dim snum = d.ToString("c", nfi).Trim()
        If snum.EndsWith("0") Then
            snum = snum.Substring(0, snum.Length - 1)
        End If

        Return snum
    End Function

    ''' <summary>
    ''' The ReflectionContext type only exists on frameworks that also have the static
    ''' DefaultThreadCurrentCulture properties, so it chooses the branch. The Else branch sets
    ''' private static fields by name. All four sit in one Try, so the first missing field stops the
    ''' rest silently.
    ''' </summary>
    Public Sub SetDefaultCulture(culture As CultureInfo)
        Dim cultureType = GetType(CultureInfo)

        Try
            If Type.GetType("System.Reflection.ReflectionContext", False) IsNot Nothing Then
                cultureType.GetProperty("DefaultThreadCurrentCulture").SetValue(Threading.Thread.CurrentThread.CurrentCulture, culture, Nothing)
                cultureType.GetProperty("DefaultThreadCurrentUICulture").SetValue(Threading.Thread.CurrentThread.CurrentCulture, culture, Nothing)
            Else
                cultureType.InvokeMember("s_userDefaultCulture", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, culture, New Object() {culture})
                cultureType.InvokeMember("s_userDefaultUICulture", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, culture, New Object() {culture})
                cultureType.InvokeMember("m_userDefaultCulture", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, culture, New Object() {culture})
                cultureType.InvokeMember("m_userDefaultUICulture", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.SetField, Nothing, culture, New Object() {culture})
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' EventType 2 is a volume arriving and 3 is a volume leaving, and only the drive holding the
    ''' package folder is reported. Alerts are queued rather than shown from the WMI thread.
    ''' </summary>
    Public Sub watcher_EventArrived(sender As Object, e As EventArrivedEventArgs)
        Try
            If (e.NewEvent.Properties("DriveName").Value.ToString & "\") = _ESDC_putanja_do_fajlova Then
                If e.NewEvent.Properties("EventType").Value = 2 Then
                    oAlerts.Enqueue(New AlertBase("LPFR folder", frmAlert.enmType.eProvera, "Eksterna memorija AUDIT paketa je priključena!" & vbNewLine & IIf(_PIN = "", "Unesite PIN!", "PIN je OK"), IIf(_PIN = "", Color.Red, Color.Olive), "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                End If
                If e.NewEvent.Properties("EventType").Value = 3 Then
                    oAlerts.Enqueue(New AlertBase("LPFR folder", frmAlert.enmType.eProvera, "Eksterna memorija AUDIT paketa nije pronadjena!" & vbNewLine & "LPFR servis nije funkcionalan.", Color.OrangeRed, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' After this, both Overso2 and OversoServer_two return without contacting the server.
    ''' oTaxRatesPortal must already exist.
    ''' </summary>
    Public Sub setMainParamsToNothing()
        ESDC_UID = ""
        ESDC_cert_OU = ""
        ESDC_cert_O = ""
        ESDC_cert_Adresa = ""
        ESDC_cert_Opstina = ""
        ESDC_PIB = ""
        oTaxRatesPortal.Clear()
    End Sub



    ''' <summary>
    ''' WaitForNextEvent blocks the calling thread until a matching volume event arrives, so this
    ''' belongs on a worker thread.
    ''' </summary>
    Public Sub watchUSB()
        Dim watcher As New Management.ManagementEventWatcher()

        Dim wQuery As New Management.WqlEventQuery("SELECT * FROM Win32_VolumeChangeEvent WHERE EventType = 2 or EventType = 3")
        AddHandler watcher.EventArrived, New Management.EventArrivedEventHandler(AddressOf watcher_EventArrived)
        watcher.Query = wQuery
        watcher.Start()
        watcher.WaitForNextEvent()
    End Sub

    Public Sub oMainSohow()

        Dim _frm As New frmMain
        _frm.ShowDialog()
    End Sub


    ''' <summary>
    ''' Hex digit pairs are read from the end, which reverses the big-endian text into the byte
    ''' order BitConverter reads on little-endian machines. "3FF0000000000000" becomes 00 … F0 3F,
    ''' which is 1.0. Fewer than 16 digits leave under 8 bytes and throw.
    ''' </summary>
    Function BigEndianHexToDouble(ByVal s As String) As Double
        Dim output As New List(Of Byte)
        For i = s.Length - 2 To 0 Step -2
            output.Add(Convert.ToByte(s.Substring(i, 2), 16))
        Next
        Return BitConverter.ToDouble(output.ToArray, 0)
    End Function


    ''' <summary>
    ''' Application.Exit closes the forms, and Environment.Exit then ends the process even while
    ''' other threads, such as watchUSB, are still running.
    ''' </summary>
    Public Sub ExitApplication()
        Application.Exit()
        Environment.Exit(0)
    End Sub


    ''' <summary>
    ''' Reads DBRepair from the remote SQL Server and runs each row's second column as a statement
    ''' against the local SQLite database at LigtPath. The connection string is decrypted with
    ''' sDateFormat as the key. Each statement gets its own connection, and one that fails is
    ''' skipped while the rest still run.
    ''' </summary>
    Public Function OversoServerDB()
        Try
            Dim rngEnc = New HillSimpleEncrypter(sDateFormat)
            Dim fc As New SQLLManipulation
            Dim cn As New SqlConnection(rngEnc.DecryptData(OversoCNN))
            cn.Open()
            Dim ds As New DataSet
            If cn.State = ConnectionState.Open Then
                Dim cmd As New SqlCommand
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = "SELECT  * from DBRepair"
                End With
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(ds, "StrucneSpreme")
                da.Dispose()
                cmd.Dispose()
                cn.Close()
            End If

            For Each ro As DataRow In ds.Tables(0).Rows
                Dim cnSQL As New SQLite.SQLiteConnection(LigtPath)
                cnSQL.Open()
                Try
                    If cnSQL.State = ConnectionState.Open Then
                        Dim cmd As New SQLite.SQLiteCommand
                        With cmd
                            .Connection = cnSQL
                            .CommandType = CommandType.Text
                            .CommandText = ro(1)
                        End With
                        cmd.ExecuteScalar()
                        cmd.Dispose()
                        cnSQL.Close()
                    End If

                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Waits one second, runs Overso2 and records today's date only if Overso2 did not throw. A
    ''' failure overwrites ecnn.txt with its message.
    ''' </summary>
    Public Function OversoServer(bForceCheck As Boolean) As Boolean
        Threading.Thread.Sleep(1000)

        Try
            Overso2()
            aDailyCheckOverso.Add(Now.ToString("dd-MM-yyyy"))
        Catch ex As Exception
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/ecnn.txt", ex.Message)
        End Try
    End Function




    Public Sub Overso2()
        If ESDC_UID = "" Then
            Exit Sub
        End If

        ' For this one PIB the licence string is built from fixed values instead of being taken
        ' from the web service.
        If ESDC_PIB = "103156895" Then
            Dim hge As New HillScoresEncrypter
            Dim ds As String = CDate("12.05.2045").ToString("ddMMyy")
            Dim rng As New HillSimpleEncrypter(sDateFormat)
            ' The licence is the encrypted hardware id joined by "_" to the ddMMyy end date and a
            ' number, then encrypted again. The file is rewritten only when it differs; a missing
            ' file reads as "" and is therefore written.
            Dim reg As String = rng.EncryptData(rng.EncryptData(Get_GetHDD()) & "_" & ds & "_" & "487")

            Dim fcont As String = ""
            Try
                fcont = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "/lic.lic")
            Catch ex As Exception

            End Try

            If fcont <> reg Then
                System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/lic.lic", reg)
            End If
        Else

            Try
                ' The reply is an XML document. Its Poruka, MRC and DateEnd elements drive the
                ' steps below.
                Dim ser As New ServiceReference1.WebService1SoapClient()
                Dim odg = ser.ToVSDCone(ESDC_UID, ESDC_PIB & "###", 14)

                Dim doc As New XmlDocument
                doc.LoadXml(odg)
                Console.WriteLine("")
                ' A non-empty Poruka is both queued as an alert and shown modally. Send blocks
                ' this thread until the dialog closes.
                If TrueStringValue(doc.GetElementsByTagName("Poruka").Item(0).InnerText).Trim() <> "" Then

                    oAlerts.Enqueue(New AlertBase("Server", frmAlert.enmType.eError, doc.GetElementsByTagName("Poruka").Item(0).InnerText, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
                    Dim frmOk As New frmMsgBox
                    frmOk.sMsg = doc.GetElementsByTagName("Poruka").Item(0).InnerText
                    ' On the tray's thread, as every window: drawn from this thread beside it, Mono crashed.
                    frmAlert.UiThread.Send(Sub(state) frmOk.ShowDialog(), Nothing)

                End If
                Try
                    ' A non-numeric or missing MRC leaves SerialNumber as it was.
                    SerialNumber = CInt(doc.GetElementsByTagName("MRC").Item(0).InnerText)
                Catch ex As Exception

                End Try

                ' Registration changes only when DateEnd parses as a date. Otherwise isAllReg and
                ' sCurVersion keep their values.
                If IsDate(doc.GetElementsByTagName("DateEnd").Item(0).InnerText) Then

                    sCurVersion = ""
                    isAllReg = True


                    Dim hge As New HillScoresEncrypter
                    Dim ds As String = CDate(doc.GetElementsByTagName("DateEnd").Item(0).InnerText).ToString("ddMMyy")
                    Dim rng As New HillSimpleEncrypter(sDateFormat)
                    Dim reg As String = rng.EncryptData(rng.EncryptData(Get_GetHDD()) & "_" & ds & "_" & doc.GetElementsByTagName("MRC").Item(0).InnerText)

                    Dim fcont As String = ""
                    Try
                        fcont = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "/lic.lic")
                    Catch ex As Exception

                    End Try

                    ' The licence here carries the server's DateEnd and MRC, so a change to either
                    ' rewrites the file.
                    If fcont <> reg Then
                        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/lic.lic", reg)
                    End If
                    iDanaDoIsteka = DateDiff(DateInterval.Day, Now(), CDate(doc.GetElementsByTagName("DateEnd").Item(0).InnerText))

                    ' A negative day count switches to demo mode and clears isAllReg. From 0 to 5
                    ' days only a warning is shown. These alerts are shown directly rather than
                    ' queued.
                    If (iDanaDoIsteka < 0) Then
                        Dim frm As New frmAlert
                        frm.showAlert("Registracija aplikacije", frmAlert.enmType.eInfo, "Vaša registracija je istekla!" & vbNewLine & "Molimo Vas da obnovite registraciju!", Color.Orange, frmAlert.enmActionAfther.eMedium, "", frmAlert.enmTipSlike.eNone)
                        sCurVersion = "DEMO MODE"

                        isAllReg = False

                    ElseIf iDanaDoIsteka <= 5 Then
                        Dim frma As New frmAlert
                        frma.showAlert("Registracija aplikacije", frmAlert.enmType.eInfo, "Vaša registracija ističe za " & iDanaDoIsteka & " dan(a).", Color.Orange, frmAlert.enmActionAfther.eMedium, "", frmAlert.enmTipSlike.eNone)

                    End If

                End If

            Catch ex As Exception
                ' Any failure in the web service exchange overwrites ecnn1.txt with its message.
                System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "/ecnn1.txt", ex.Message)
            End Try
        End If
    End Sub


    Public Function OversoServer_two(bForceCheck As Boolean) As Boolean
        Threading.Thread.Sleep(1000)
        If (ESDC_PIB & " " & ESDC_UID).Trim() = "" Then
            Exit Function
        End If

        aDailyCheckOverso.Add(Now.ToString("dd-MM-yyyy"))
        Dim rngEnc = New HillSimpleEncrypter(sDateFormat)
        Try
            Dim fc As New SQLLManipulation

            Dim cn As New SqlConnection(rngEnc.DecryptData(OversoCNN))
            cn.Open()
            Dim ds As New DataSet
            Dim irezSafe As Decimal = 0
            Dim irezKupca As Decimal = 0

            If cn.State = ConnectionState.Open Then
                Dim cmd As New SqlCommand
                With cmd
                    .Connection = cn
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.AddWithValue("@Key", rngEnc.EncryptData(Get_GetHDD()))

                    .CommandText = "usp_korisnici "
                    ' When DWN.exe exists, @Type and @pib are added as well. Of the names set
                    ' below, the last, usp_korisnici_insert_lpfr_two, is the one called.
                    If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\DWN.exe") Then

                        .Parameters.AddWithValue("@Type", IIf(bOdUpdatera = "dist0910", 2, 1)) '1-LAPTOP 2-DESKTOP
                        .Parameters.AddWithValue("@pib", ESDC_PIB & " " & ESDC_UID)


                        .CommandText = "usp_korisnici_2"

                        .CommandText = "usp_korisnici_insert_lpfr_two"

                    Else
                        .CommandText = "usp_korisnici"
                    End If


                End With
                Dim da As New SqlDataAdapter(cmd)
                da.Fill(ds, "StrucneSpreme")

                If ds.Tables(0).Rows.Count = 0 Then
                    bPostojiNovaV = ""
                Else
                    ' Only the first result row is read. A link is taken only when Force is "1"
                    ' and ExePath is not empty.
                    If ds.Tables(0).AsEnumerable().ElementAtOrDefault(0).Item("Force").Trim() = "1" And ds.Tables(0).AsEnumerable().ElementAtOrDefault(0).Item("ExePath").Trim() <> "" Then
                        bPostojiNovaV = ds.Tables(0).AsEnumerable().ElementAtOrDefault(0).Item("Link").Trim()
                    End If

                    ' A DateEnd less than a minute from now asks the application to exit.
                    If IsDate(ds.Tables(0).AsEnumerable().ElementAtOrDefault(0).Item("DateEnd")) AndAlso DateTime.Compare(ds.Tables(0).AsEnumerable().ElementAtOrDefault(0).Item("DateEnd"), Now.AddMinutes(1)) < 0 Then
                        System.Windows.Forms.Application.Exit()
                    End If

                    Try
                        If bPostojiNovaV <> "" Then
                            Dim downloader As New WebClient()
                            AddHandler downloader.DownloadFileCompleted, AddressOf OnDownloadComplete
                            ' The download runs asynchronously into mw.dwn. OnDownloadComplete
                            ' then decides whether the updater runs.
                            downloader.DownloadFileAsync(New Uri(bPostojiNovaV), My.Application.Info.DirectoryPath & "\mw.dwn")
                        End If
                    Catch ex As Exception

                    End Try

                End If

            End If
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' The encrypted PIN is written to qwad.txt whatever the download outcome. DWN.exe is started,
    ''' and the process ended, only after a download that neither failed nor was cancelled.
    ''' </summary>
    Private Sub OnDownloadComplete(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim rngEnc = New HillSimpleEncrypter(sDateFormat)
        System.IO.File.WriteAllText((My.Application.Info.DirectoryPath & "\qwad.txt"), rngEnc.EncryptData(_PIN))
        If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso System.IO.File.Exists(My.Application.Info.DirectoryPath & "\DWN.exe") Then

            System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\DWN.exe", "dist0910")
            Main.ExitApplication()
        End If

    End Sub

    ''' <summary>
    ''' The key for every HillSimpleEncrypter here. It must be set before any licence,
    ''' connection-string or PIN encryption.
    ''' </summary>
    Public sDateFormat As String


    Public oMainForm As frmMain

    ''' <summary>
    ''' Alerts from worker code are enqueued here instead of opening windows directly.
    ''' </summary>
    Public oAlerts As Queue

    ''' <summary>
    ''' A new frmMain is created and shown modally on each call. Closing it with Abort ends the
    ''' whole process.
    ''' </summary>
    Public Sub ShowDialog()

        If oMainForm IsNot Nothing AndAlso Not oMainForm.IsDisposed Then
        End If

        Dim closeWin = False

        oMainForm = New frmMain()
        oMainForm.ShowDialog()

        closeWin = (oMainForm.DialogResult = DialogResult.Abort)
        oMainForm = Nothing

        If closeWin Then
            ExitApplication()
        End If
    End Sub

    ''' <summary>
    ''' Takes the sid of the last account named Administrator that WMI returns. The first regex
    ''' match plus "#" is the result. Any failure, including no such account, gives "#".
    ''' </summary>
    Private Function GetMachineSid() As String
        Dim val As String
        Dim strMachineSid As String
        Try
            Dim oq As New System.Management.ObjectQuery("SELECT * from Win32_UserAccount where Name='Administrator'")
            Dim query As New System.Management.ManagementObjectSearcher(oq)
            Dim queryCollection As System.Management.ManagementObjectCollection = query.Get()

            For Each mo As Management.ManagementObject In queryCollection
                val = CStr(mo.Item("sid"))
            Next
            Dim sMachineSid = "(?<MachineSid>\w-\d-\d-\d{2}-\d{10}-\d{10}-\d{10})"
            Dim objRegEx = New Regex(sMachineSid)
            Dim result = objRegEx.Matches(val)
            strMachineSid = result(0).Groups("MachineSid").Value & "#"
        Catch ex As Exception
            strMachineSid = "#"
        End Try

        Return strMachineSid
    End Function


    ''' <summary>
    ''' The hardware id starts with the serial of the first SCSI drive, or the fixed default when
    ''' there is none. The BIOS serial follows between "#" signs.
    ''' </summary>
    Public Function Get_GetHDD() As String
        Dim result As String = "310118070910"

        Dim searchProcedure As New Management.ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")
        For Each item As Management.ManagementObject In searchProcedure.Get
            Try
                If item("InterfaceType") = "SCSI" Then
                    result = item("SerialNumber").ToString
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next


        Try
            Dim diskSearcher = New Management.ManagementObjectSearcher("select * from Win32_bios")

            For Each item As Management.ManagementObject In diskSearcher.Get
                result = result & "#" & item.Item("serialnumber") & "#"
                Exit For
            Next

        Catch ex As Exception
        End Try

        ' The result lacks a trailing "#" only when the BIOS part was not added. A fixed suffix
        ' then keeps the same three-part shape, as in "serial#bios#sid#".
        If result.EndsWith("#") Then
        Else
            result = result & "31.01.08" & "#"
        End If


        Try
            result = result & GetMachineSid()
        Catch ex As Exception
        End Try

        Return result.Trim()
    End Function

End Module
