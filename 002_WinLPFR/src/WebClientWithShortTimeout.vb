Imports System.Net

''' <summary>
''' Subclasses WebClient so each request it builds gets a short timeout, letting a stalled request
''' fail quickly.
''' </summary>
Public Class WebClientWithShortTimeout
    Inherits WebClient

    Protected Overrides Function GetWebRequest(uri As Uri) As WebRequest
        ' Uses the base request so only the timeout differs from WebClient's default settings.
        Dim oReq As WebRequest = MyBase.GetWebRequest(uri)
        ' Milliseconds, so 1500 is 1.5 seconds per request.
        oReq.Timeout = 1500
        Return oReq
    End Function

End Class
