Namespace HTTPParserConsole

    ''' <summary>
    ''' Parses the text of an HTTP request received so far. Method is the request line ("POST
    ''' /api/v3/pin HTTP/1.1") once the headers and the Content-Length body are in, "-1" while more
    ''' is needed, "0" when nothing came and "1" when it is not HTTP. StringData is the body;
    ''' HTTPField(PAC) and HTTPField(RequestId) hold those headers, "" when absent.
    ''' </summary>
    Public Class HTTPHeader
        Public Const PAC As Integer = 52
        Public Const RequestId As Integer = 53

        Public Method As String = "0"
        Public StringData As String = ""
        Public HTTPField As New Dictionary(Of Integer, String) From {{PAC, ""}, {RequestId, ""}}

        Public Sub New(ByVal sRaw As String)
            If String.IsNullOrEmpty(sRaw) Then Exit Sub
            Dim iLineEnd As Integer = sRaw.IndexOf(vbCrLf)
            Dim sFirst As String = If(iLineEnd < 0, sRaw, sRaw.Substring(0, iLineEnd))
            Dim aParts() As String = sFirst.Split(" "c)
            If Not {"GET", "POST", "PUT", "DELETE", "HEAD", "OPTIONS", "PATCH"}.Contains(aParts(0)) Then
                Method = "1"
                Exit Sub
            End If
            If iLineEnd < 0 Then
                Method = "-1"
                Exit Sub
            End If
            If aParts.Length <> 3 OrElse Not aParts(2).StartsWith("HTTP/") Then
                Method = "1"
                Exit Sub
            End If
            Dim iHeadEnd As Integer = sRaw.IndexOf(vbCrLf & vbCrLf)
            If iHeadEnd < 0 Then
                Method = "-1"
                Exit Sub
            End If
            Dim iLength As Integer = 0
            For Each sLine As String In sRaw.Substring(iLineEnd, iHeadEnd - iLineEnd).Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = sLine.IndexOf(":"c)
                If i < 0 Then Continue For
                Dim sName As String = sLine.Substring(0, i).Trim().ToLower()
                Dim sValue As String = sLine.Substring(i + 1).Trim()
                If sName = "content-length" Then Integer.TryParse(sValue, iLength)
                If sName = "pac" Then HTTPField(PAC) = sValue
                If sName = "requestid" Then HTTPField(RequestId) = sValue
            Next
            StringData = sRaw.Substring(iHeadEnd + 4)
            Method = If(Text.Encoding.UTF8.GetByteCount(StringData) < iLength, "-1", sFirst)
        End Sub
    End Class
End Namespace
