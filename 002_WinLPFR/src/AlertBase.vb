''' <summary>
''' Captures one alert as public fields, with sDate stamped from Now when constructed; ToString
''' renders the alert as one tab-separated text line ending in a newline.
''' </summary>
Public Class AlertBase
    Public sNaslov As String
    Public eType As frmAlert.enmType
    Public sLabel As String
    Public oColor As Color
    Public sExplain As String
    Public eSlika As frmAlert.enmTipSlike
    Public sDate As DateTime
    Public sDuration As frmAlert.enmActionAfther
    Public Sub New(_sNaslov As String, _eType As frmAlert.enmType, _sLabel As String, _oColor As System.Drawing.Color, Optional _SExplain As String = "", Optional _eSlika As frmAlert.enmTipSlike = frmAlert.enmTipSlike.eNone, Optional eDuration As frmAlert.enmActionAfther = frmAlert.enmActionAfther.eMedium)
        sNaslov = _sNaslov
        eType = _eType
        sLabel = _sLabel
        oColor = _oColor
        sExplain = _SExplain
        eSlika = _eSlika
        sDate = Now
        sDuration = eDuration
    End Sub
    ''' <summary>
    ''' Overloads hides rather than overrides, so a call through an Object reference gets the
    ''' default ToString.
    ''' </summary>
    Public Overloads Function ToString() As String
        Try
            ' A Nothing field throws here and falls through to the error line; embedded newlines
            ' become spaces, so each alert stays on one line.
            Return (sNaslov.ToString + vbTab + eType.ToString + vbTab + sLabel.ToString + vbTab + sExplain.ToString).Replace(vbNewLine, " ") + vbNewLine
        Catch ex As Exception
        End Try
        Return "error alert base" + vbNewLine
    End Function
End Class
