' Certificate policy that accepts a server certificate only when the reported problem code is
' zero. CheckValidationResult1 is the method bound to ICertificatePolicy, and
' CheckValidationResult applies the same test.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Public Class TrustAllCertificatePolicy
    Implements System.Net.ICertificatePolicy
    Public Sub New()
        MyBase.New()
    End Sub
    Public Function CheckValidationResult(ByVal sp As ServicePoint, ByVal cert As X509Certificate, ByVal req As WebRequest, ByVal problem As Integer) As Boolean
        Return problem = 0
    End Function
    Public Function CheckValidationResult1(srvPoint As ServicePoint, certificate As X509Certificate, request As WebRequest, certificateProblem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
        Return certificateProblem = 0
    End Function
End Class
