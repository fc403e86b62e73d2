Imports System.Runtime.InteropServices

''' <summary>
''' The CryptoAPI calls that give a smart-card certificate's private key its PIN. They are Windows
''' DLLs; where they are missing the calls throw and their callers' Try blocks take over.
''' </summary>
Friend NotInheritable Class SafeNativeMethods

    Friend Enum CryptContextFlags As UInteger
        None = 0
        Silent = &H40
    End Enum

    Friend Enum CertificateProperty As UInteger
        None = 0
        CryptoProviderHandle = 1
    End Enum

    Friend Enum CryptParameter As UInteger
        None = 0
        KeyExchangePin = 32
    End Enum

    <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CryptAcquireContext(ByRef hProv As IntPtr, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As CryptContextFlags) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Friend Shared Function CryptSetProvParam(ByVal hProv As IntPtr, ByVal dwParam As CryptParameter, ByVal pbData As Byte(), ByVal dwFlags As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Friend Shared Function CryptSetProvParam(ByVal hProv As IntPtr, ByVal dwParam As UInteger, ByVal pbData As IntPtr, ByVal dwFlags As UInteger) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Friend Shared Function CryptReleaseContext(ByVal hProv As IntPtr, ByVal dwFlags As UInteger) As Boolean
    End Function

    <DllImport("crypt32.dll", SetLastError:=True)>
    Friend Shared Function CertSetCertificateContextProperty(ByVal pCertContext As IntPtr, ByVal dwPropId As CertificateProperty, ByVal dwFlags As UInteger, ByVal pvData As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Runs one call and throws its Win32 error when it fails.
    ''' </summary>
    Friend Shared Sub Execute(ByVal apiCall As Func(Of Boolean))
        If Not apiCall() Then Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
    End Sub
End Class

Namespace CSP
    Public NotInheritable Class NativeMethods
        ''' <summary>
        ''' The certificates of the user's store whose private key lives on a smart card (a
        ''' removable hardware key container).
        ''' </summary>
        Public Shared Function GetCertificates() As List(Of Security.Cryptography.X509Certificates.X509Certificate2)
            Dim oCerts As New List(Of Security.Cryptography.X509Certificates.X509Certificate2)
            Dim oStore As New Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreName.My, Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
            oStore.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            For Each oCert In oStore.Certificates
                Try
                    Dim oKey = TryCast(oCert.PrivateKey, Security.Cryptography.ICspAsymmetricAlgorithm)
                    If oKey IsNot Nothing AndAlso oKey.CspKeyContainerInfo.HardwareDevice AndAlso oKey.CspKeyContainerInfo.Removable Then oCerts.Add(oCert)
                Catch ex As Exception
                End Try
            Next
            oStore.Close()
            Return oCerts
        End Function
    End Class
End Namespace
