Imports System.Text
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Encrypts ASCII text with DES and returns Base64. Encrypt and Decrypt round-trip only while both
''' use the same TheKey and Vector fields, and every failure becomes an empty string.
''' </summary>
Public Class HillScoresEncrypter

    Private TheKey As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
    ''' <summary>
    ''' Eight bytes, the DES block size, used as the initialization vector in both directions.
    ''' </summary>
    Private Vector As Byte() = {&H11, &H22, &H33, &H44, &H55, &H66, &H77, CByte(255)}

    Public Function Encrypt(ByVal message As String) As String
        Dim des As New DESCryptoServiceProvider()
        Dim ms As New MemoryStream()
        If message = "" Then
            Return ""
        End If

        ' ASCII encoding turns non-ASCII characters into '?', so such text does not survive the
        ' round trip.
        Dim inputbytearray As Byte() = Encoding.ASCII.GetBytes(message)
        Dim retByte As Byte()

        Try
            ' FlushFinalBlock pads to whole 8-byte blocks. "hello" (5 bytes) becomes 8 bytes,
            ' which is 12 Base64 characters, and an 8-byte message gains a full extra block.
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(TheKey, Vector), CryptoStreamMode.Write)
            cs.Write(inputbytearray, 0, inputbytearray.Length)
            cs.FlushFinalBlock()
            retByte = ms.ToArray()
            ms.Close()
            cs.Close()
        Catch e As CryptographicException
            Return ""
        End Try

        Return Convert.ToBase64String(retByte)
    End Function

    Public Function Decrypt(ByVal message As String) As String

        Dim des As New DESCryptoServiceProvider()
        Dim ms As New MemoryStream()
        If message = "" Then
            Return ""
        End If

        Dim inputbytearray As Byte()
        Dim retByte As Byte()

        Try
            ' Invalid Base64 returns "", as a padding or key mismatch does below. Callers cannot
            ' tell empty input from failure.
            inputbytearray = Convert.FromBase64String(message)
        Catch i As FormatException
            Return ""
        End Try

        Try
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(TheKey, Vector), CryptoStreamMode.Write)
            cs.Write(inputbytearray, 0, inputbytearray.Length)
            cs.FlushFinalBlock()
            retByte = ms.ToArray()
            ms.Close()
            cs.Close()
        Catch e As CryptographicException
            Return ""
        End Try
        Return Encoding.ASCII.GetString(retByte)

    End Function
End Class
