' Sets a PIN on the provider behind a certificate's private key and ties that provider to the
' certificate. SetPinForPrivateKey first runs ClearPINCache2 on the key. It then acquires a handle
' to the key's own container and sets the PIN on that handle. Last, it stores the handle in the
' certificate's context property, so the acquire call must come first. SetContext runs the same
' three steps against a fixed container and provider.
Option Strict On
Option Explicit On
Friend Module X509Certificate2Extension

    <System.Runtime.CompilerServices.Extension>
    Public Sub SetPinForPrivateKey(certificate As Security.Cryptography.X509Certificates.X509Certificate2, pin As String)
        If (certificate Is Nothing) Then
            Throw New ArgumentNullException("certificate")
        End If
        ' CType throws InvalidCastException when the private key is of another type, and a missing
        ' key gives Nothing here.
        Dim rsaCsp As System.Security.Cryptography.RSACryptoServiceProvider = CType(certificate.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
        ' Its Boolean result is ignored, so the PIN is set whether or not clearing succeeded.
        ClearPINCache2(rsaCsp)
        ' The lambdas share this variable rather than a copy, so the handle the acquire call
        ' writes is the one the later calls use.
        Dim providerHandle As IntPtr = IntPtr.Zero
        ' ASCII turns any non-ASCII character into '?', so such PINs arrive altered. The provider
        ' reads the PIN up to its terminating zero.
        Dim pinArray As Byte() = System.Text.Encoding.ASCII.GetBytes(pin & vbNullChar)

        SafeNativeMethods.Execute(
            Function()
                Return SafeNativeMethods.CryptAcquireContext(
                    providerHandle,
                    rsaCsp.CspKeyContainerInfo.KeyContainerName,
                    rsaCsp.CspKeyContainerInfo.ProviderName,
                    1,
                    SafeNativeMethods.CryptContextFlags.None)
            End Function)

        SafeNativeMethods.Execute(
            Function()
                Return SafeNativeMethods.CryptSetProvParam(
                    providerHandle,
                    SafeNativeMethods.CryptParameter.KeyExchangePin,
                    pinArray,
                    0)
            End Function)

        SafeNativeMethods.Execute(
            Function()
                ' The certificate context now refers to the provider handle that carries the PIN.
                Return SafeNativeMethods.CertSetCertificateContextProperty(
                    certificate.Handle,
                    SafeNativeMethods.CertificateProperty.CryptoProviderHandle,
                    0,
                    providerHandle)
            End Function)

        pinArray = Nothing
        rsaCsp = Nothing
    End Sub

    Public Sub SetContext(cert As Security.Cryptography.X509Certificates.X509Certificate2)
        Dim hCryptProv As IntPtr = IntPtr.Zero

        ' The names are fixed, so the certificate's own key container is never consulted.
        SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptAcquireContext(hCryptProv, "keyContainer", "Siemens Card API CSP", 1, SafeNativeMethods.CryptContextFlags.None))
        Dim bytesPIN As Byte() = (New System.Text.ASCIIEncoding()).GetBytes("0000")
        SafeNativeMethods.Execute(Function() SafeNativeMethods.CryptSetProvParam(hCryptProv, SafeNativeMethods.CryptParameter.KeyExchangePin, bytesPIN, 0))
        SafeNativeMethods.Execute(Function() SafeNativeMethods.CertSetCertificateContextProperty(cert.Handle, SafeNativeMethods.CertificateProperty.CryptoProviderHandle, 0, hCryptProv))
    End Sub

    Public Function ClearPINCache2(key As System.Security.Cryptography.RSACryptoServiceProvider) As Boolean
        Dim cleared As Boolean = False
        Dim providerHandle As IntPtr = IntPtr.Zero
        Dim keyHandle As IntPtr = IntPtr.Zero

        ' The key's own provider handle; AndAlso runs each call only after the one before
        ' succeeds, and True means all did.
        If SafeNativeMethods.CryptAcquireContext(providerHandle, key.CspKeyContainerInfo.KeyContainerName, key.CspKeyContainerInfo.ProviderName, 1, SafeNativeMethods.CryptContextFlags.None) AndAlso
            SafeNativeMethods.CryptSetProvParam(providerHandle, 32UI, IntPtr.Zero, 0) AndAlso
            SafeNativeMethods.CryptSetProvParam(providerHandle, 33UI, IntPtr.Zero, 0) Then
            cleared = True
        End If
        ' This runs even when a set call failed, so a handle that was acquired is always released.
        If providerHandle <> IntPtr.Zero Then
            SafeNativeMethods.CryptReleaseContext(providerHandle, 0)
            providerHandle = IntPtr.Zero
        End If

        ' False if any of the three calls failed, acquisition included.
        Return cleared
    End Function
End Module
