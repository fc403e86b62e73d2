Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Class HillSimpleEncrypter
    Private TripleDes As TripleDESCryptoServiceProvider

    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider()

        'hash the key
        Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)

        'truncate or pad the hash
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Public Sub New(ByVal key As String)
        TripleDes = New TripleDESCryptoServiceProvider()

        'size the key and initialization vector (IV)
        'IMPORTANT - THE SIZE OF THE IV MUST MATCH THE BLOCK SIZE OF THE ENCRYPTED DATA
        'OTHERWISE WE GET A CRYPTOGRAPHIC EXCEPTION!

        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)

    End Sub

    'Encrypts plaintext using the Triple_Des algorithm.
    Public Function EncryptData(ByVal plaintext As String) As String

        'convert the plaintext string to a byte array
        Dim plaintextBytes As Byte() = Encoding.Unicode.GetBytes(plaintext)

        'create the stream
        Dim ms As New MemoryStream()

        'create the encoder
        Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(),
            System.Security.Cryptography.CryptoStreamMode.Write)

        'use the crypto stream to write the byte array to the stream
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        'convert back to a string
        Return Convert.ToBase64String(ms.ToArray())
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        Try
            'convert from string to byte array
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedtext)
            'create the stream
            Dim ms As New MemoryStream()
            'create the "normal" encoder
            Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(),
                CryptoStreamMode.Write)
            'use the crypto stream to write the byte array to the stream
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()

            'convert to string
            Return Encoding.Unicode.GetString(ms.ToArray())
        Catch e As Exception
        End Try
        Return ""
    End Function
End Class
