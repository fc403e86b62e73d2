Imports System.IO
Imports System.Threading

Partial Module Main

    Public sLastStateREADER As String = ""
    Public _CardsMonitor As CardsMonitor
    Public _ReaderMonitor As ReaderMonitor
    ''' <summary>
    ''' Tax label to "Name#Type#RateID".
    ''' </summary>
    Public oTaxRatesPortalElse As SortedList(Of String, String)
    Public oTaxCategoryCategoryId As SortedList(Of String, Integer)
    Public _CertificatePAC As String = ""
    Public _CertificateCN As String = ""
    Public UpdateVerificationURL As String = ""
    Public _ESDC As Integer
    Public POS_PAC As String = ""
    Public sWELTANEX As String = ""
    Public sEnc As String = ""
    Public tStartTime As Date
    Public LLastinvoicenumber As String = ""
    Public aDailyCheckMoreThan5Days As List(Of String)
    Public oUniqueAlert As List(Of String)
    Public iomitQRCodeGen As Integer
    Public iomitTextualRepresentation As Integer
    Public ESDC_TAX_RATES_JSON_DATE As Date
    Public IsESDCOn As Boolean
    Public ZAUZETA_KARTICA As Boolean
    ''' <summary>
    ''' 0 not yet checked, 1 the card does not export its certificate, 2 it does.
    ''' </summary>
    Public bExportCertificateAPDU As Integer

    ''' <summary>
    ''' Asks for the PIN with the PIN window, unless it is already open. The window, like every
    ''' message here, is shown on the tray's thread (frmAlert.UiThread).
    ''' </summary>
    Public Sub CheckPINMain()
        frmAlert.UiThread.Post(Sub(state)
                                   If Application.OpenForms.OfType(Of frmCertPWD).Any Then Exit Sub
                                   Dim frm As New frmCertPWD
                                   frm.ShowDialog()
                               End Sub, Nothing)
    End Sub

    ''' <summary>
    ''' Shows an icon in the tray from any thread, on the tray's thread (frmAlert.UiThread): Mono's
    ''' NotifyIcon frees the icon before on the thread that sets it, while the tray's thread may
    ''' draw it or another thread free it too, and the drawing then crashed.
    ''' </summary>
    Public Sub SetTrayIcon(ByVal oIcon As Icon)
        frmAlert.UiThread.Post(Sub(state) xAppContext.Tray.Icon = oIcon, Nothing)
    End Sub

    ''' <summary>
    ''' Turns ",code Word#Word[,code field...]" into the JSON error body that Send answers with:
    ''' {"message":...,"modelState":[{"property":...,"errors":["code"]}]}, '#' read as a space.
    ''' </summary>
    Public Function ObradiErrorMessage(ByVal sErrors As String) As String
        Dim oModelState As New List(Of String)
        Dim sMessage As String = ""
        For Each sPart As String In sErrors.Split(","c)
            sPart = sPart.Trim()
            If sPart = "" Then Continue For
            Dim sCode As String = sPart.Split(" "c)(0)
            Dim sProperty As String = FormatJSON(sPart.Substring(sCode.Length).Trim().Replace("#", " "))
            If sMessage = "" Then sMessage = sProperty
            oModelState.Add("{""property"":""" & sProperty & """,""errors"":[""" & FormatJSON(sCode) & """]}")
        Next
        If oModelState.Count > 1 Then sMessage = "Invalid Data Format"
        Return "{""message"":""" & sMessage & """,""modelState"":[" & String.Join(",", oModelState) & "]}"
    End Function

    Public Function SubArray(Of T)(ByVal data As T(), ByVal index As Integer, ByVal length As Integer) As T()
        Dim result(length - 1) As T
        Array.Copy(data, index, result, 0, length)
        Return result
    End Function

    ''' <summary>
    ''' The file's text, read once it is no longer locked; waits up to iMilliseconds for that. ""
    ''' when there is no such file.
    ''' </summary>
    Public Function TryOpenFile(ByVal sPath As String, ByVal iMilliseconds As Integer) As String
        If Not File.Exists(sPath) Then Return ""
        Dim tStart As Date = Now
        While IsFileLocked(New FileInfo(sPath)) And DateDiff(DateInterval.Second, tStart, Now) * 1000 < iMilliseconds
            Thread.Sleep(50)
        End While
        Return File.ReadAllText(sPath)
    End Function

    ''' <summary>
    ''' The number rounded to iDecimals, with '.' as the decimal separator, for JSON.
    ''' </summary>
    Public Function NormalizeDouble(ByVal dValue As Double, ByVal iDecimals As Integer) As String
        Return Math.Round(dValue, iDecimals, MidpointRounding.AwayFromZero).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The digits after the decimal separator ('.' or ','), or with bAllDigits all the digits.
    ''' </summary>
    Public Function NumberOfDecimalPlaces(ByVal sNumber As String, ByVal bAllDigits As Boolean) As Integer
        If bAllDigits Then Return sNumber.Count(Function(c) Char.IsDigit(c))
        Dim i As Integer = sNumber.LastIndexOfAny({"."c, ","c})
        If i < 0 Then Return 0
        Return sNumber.Substring(i + 1).Count(Function(c) Char.IsDigit(c))
    End Function

    ''' <summary>
    ''' The text escaped to stand inside a JSON string.
    ''' </summary>
    Public Function FormatJSON(ByVal sText As String) As String
        If sText Is Nothing Then Return ""
        Return Newtonsoft.Json.JsonConvert.ToString(sText).Trim(""""c)
    End Function

    ''' <summary>
    ''' The text word-wrapped into lines of at most iWidth characters; a longer word is cut.
    ''' </summary>
    Public Function SplitLine(ByVal sText As String, ByVal iWidth As Integer) As List(Of String)
        Dim oLines As New List(Of String)
        Dim sLine As String = ""
        For Each sWord As String In sText.Split(" "c)
            While sWord.Length > iWidth
                If sLine <> "" Then oLines.Add(sLine) : sLine = ""
                oLines.Add(sWord.Substring(0, iWidth))
                sWord = sWord.Substring(iWidth)
            End While
            If sLine = "" Then
                sLine = sWord
            ElseIf sLine.Length + 1 + sWord.Length <= iWidth Then
                sLine &= " " & sWord
            Else
                oLines.Add(sLine)
                sLine = sWord
            End If
        Next
        If sLine <> "" Or oLines.Count = 0 Then oLines.Add(sLine)
        Return oLines
    End Function

    Public Function ScaleImage(ByVal oImage As Image, ByVal dFactor As Double) As Image
        Return New Bitmap(oImage, Math.Max(1, CInt(oImage.Width * dFactor)), Math.Max(1, CInt(oImage.Height * dFactor)))
    End Function

    ''' <summary>
    ''' The FP600 frame of "CMD;DATA": 01, length, sequence, command, data, 05, the checksum as four
    ''' nibbles from 0x30, 03; ArtikalIzKase sends it for command 107.
    ''' </summary>
    Public Function generateCommandFull(ByVal sCmd As String) As Byte()
        Dim sCommand As String = sCmd.Split(";")(0)
        Dim sData As String = sCmd.Substring(sCommand.Length + 1)
        Dim sFrame As String = Chr(1) & Chr(36 + Len(sData)) & Chr(m_lSequence) & Chr(sCommand) & sData & Chr(5)
        Dim arr() As Byte = System.Text.Encoding.GetEncoding(1251).GetBytes(sFrame)
        Dim sum As Long
        For index As Integer = 1 To UBound(arr)
            sum = sum + arr(index)
        Next
        sFrame = sFrame & Chr((sum \ &H1000 Mod &H10) + 48)
        sFrame = sFrame & Chr((sum \ &H100 Mod &H10) + 48)
        sFrame = sFrame & Chr((sum \ &H10 Mod &H10) + 48)
        sFrame = sFrame & Chr((sum \ &H1 Mod &H10) + 48)
        sFrame = sFrame & Chr(&H3)
        Return System.Text.Encoding.GetEncoding(1251).GetBytes(sFrame)
    End Function

    ''' <summary>
    ''' The names of the audit packages in the card's folder, newest first (the audit after an
    ''' invoice sends the first); with bLast only the newest.
    ''' </summary>
    Public Function GetFiles(ByVal bLast As Boolean) As List(Of String)
        Dim sFolder As String = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\"
        Dim oFiles As New List(Of String)
        If Not Directory.Exists(sFolder) Then Return oFiles
        oFiles = New DirectoryInfo(sFolder).GetFiles().OrderByDescending(Function(f) f.CreationTime).Select(Function(f) f.Name).ToList()
        If bLast And oFiles.Count > 0 Then oFiles = New List(Of String) From {oFiles.First()}
        Return oFiles
    End Function

    ''' <summary>
    ''' Alerts, once a day, when an unsent audit package is older than five days; True when one is.
    ''' </summary>
    Public Function ViseOD5Dana(ByVal bAlert As Boolean) As Boolean
        Try
            For Each r As DataRow In New SQLLManipulation().GetNeposlateFajlove(Nothing).Rows
                Dim sFile As String = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\" & r(0)
                If File.Exists(sFile) AndAlso DateDiff(DateInterval.Day, New FileInfo(sFile).CreationTime, Now) > 5 Then
                    If bAlert And Not aDailyCheckMoreThan5Days.Contains(Now.ToString("dd-MM-yyyy")) Then
                        aDailyCheckMoreThan5Days.Add(Now.ToString("dd-MM-yyyy"))
                        oAlerts.Enqueue(New AlertBase("LPFR Audit", frmAlert.enmType.eError, "Postoje neposlati audit paketi starije od 5 dana!", Color.Red, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eLong))
                    End If
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Sub MsgbShow(ByVal sHours As String)
        frmAlert.UiThread.Post(Sub(state) MsgBox("Postoje neposlati audit paketi stari " & sHours & " sati." & vbCrLf & "Proverite internet konekciju i pošaljite audit.", MsgBoxStyle.Exclamation, APPNAME), Nothing)
    End Sub

    Public Sub MsgbShowReg(ByVal sText As String)
        frmAlert.UiThread.Post(Sub(state) MsgBox("Aplikacija nije registrovana." & IIf(sText = "", "", vbCrLf & sText), MsgBoxStyle.Critical, APPNAME), Nothing)
    End Sub
End Module
