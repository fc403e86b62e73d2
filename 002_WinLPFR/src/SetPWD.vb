Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Helper functions to set a password for the private key of a certificate.
''' Example:
''' <code>
''' Dim p12Cert = New X509Certificate2(PATH/TO/YOUR/CERTIFICATE/CERTIFICATE.P12, "PASSWORD")
''' SetPWD.SetPinForPrivateKey(p12Cert, "PASSWORD")
''' </code>
''' </summary>
Public Class SetPWD
    Implements IDisposable

    ''' <summary>
    ''' Sets the pin for private key object related to the certificate. 
    ''' </summary>
    ''' <param name="certificate">The certificate.</param>
    ''' <param name="pin">The password.</param>
    Public Sub SetPinForPrivateKey(certificate As X509Certificate2, pin As String)
        ' Every failure, including a null certificate, is thrown on to the caller.
        Try
            If certificate Is Nothing Then Throw New ArgumentNullException("certificate")

            ' DirectCast requires an RSACryptoServiceProvider key. Any other key type throws.
            Dim privateKey As RSACryptoServiceProvider = DirectCast(certificate.PrivateKey, RSACryptoServiceProvider)
            Dim provHandle As IntPtr = IntPtr.Zero

            ' Encoding.ASCII turns characters outside ASCII into '?', so such a PIN is stored
            ' differently from how it was typed.
            Dim passwordBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(pin & vbNullChar)

            ' Acquire the CSP handle.
            SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptAcquireContext(
                provHandle,
                privateKey.CspKeyContainerInfo.KeyContainerName,
                privateKey.CspKeyContainerInfo.ProviderName,
                privateKey.CspKeyContainerInfo.ProviderType,
                SafeNativeMethods.CryptContextFlags.Silent))

            ' Set the pin.
            SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptSetProvParam(
                provHandle,
                SafeNativeMethods.CryptParameter.KeyExchangePin,
                passwordBytes,
                0UI))

            ' Set its property.
            SafeNativeMethods.Execute(Function() SafeNativeMethods.CertSetCertificateContextProperty(
                certificate.Handle,
                SafeNativeMethods.CertificateProperty.CryptoProviderHandle,
                0UI,
                provHandle))

            ' release the private key object 
            privateKey.Dispose()
            ' The provider handle is attached to the certificate context by the property set
            ' above, so the local variable is only cleared.
            provHandle = IntPtr.Zero

        Catch ex As Exception
            Throw
        End Try
    End Sub




    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Nothing is held to release, so disposing only marks the object as disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
