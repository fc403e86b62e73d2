' Stand-in for the secure-element smart card that the PCSC library reads: a device that answers
' the program's APDUs from its own state. Its settings are card.txt in the program folder (whether
' the card is in, the reader, the PIN, the amount limit, the certificate and the tax authority's
' public key); its counters and running sum are kept in card.state beside it.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Namespace PCSC

    Public Class Card
        Private Shared ReadOnly AID As Byte() = {&HA0, &H0, &H0, &H7, &H48, &H46, &H4A, &H49, &H2D, &H54, &H61, &H78, &H43, &H6F, &H72, &H65}
        Private Shared ReadOnly StateLock As New Object()
        ' The PIN, once verified, holds while the card stays powered: across connections that
        ' leave it, until it is powered down, reset or taken out.
        Private Shared bPinVerified As Boolean

        Public Shared Sub PowerDown()
            bPinVerified = False
        End Sub

        Public Shared Function Folder() As String
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function

        Public Shared Function Settings() As Dictionary(Of String, String)
            Return ReadPairs(Path.Combine(Folder(), "card.txt"))
        End Function

        Public Shared Function IsInserted() As Boolean
            Dim s = Settings()
            Return s.ContainsKey("Inserted") AndAlso s("Inserted") = "1"
        End Function

        Public Shared Function ReaderName() As String
            Dim s = Settings()
            Return If(s.ContainsKey("Reader"), s("Reader"), "")
        End Function

        Private Shared Function ReadPairs(ByVal file As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            If Not IO.File.Exists(file) Then Return d
            For Each line As String In IO.File.ReadAllLines(file)
                Dim i As Integer = line.IndexOf("="c)
                If Not line.StartsWith("#") AndAlso i > 0 Then d(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
            Next
            Return d
        End Function

        ' Written whole beside it and put in its place at once, so that one who reads it meanwhile
        ' (the amount status, the tests) sees it whole and is not refused by Mono.
        Private Shared Sub WriteState(ByVal state As Dictionary(Of String, String))
            Dim file As String = Path.Combine(Folder(), "card.state")
            IO.File.WriteAllLines(file & ".new", state.Select(Function(p) p.Key & "=" & p.Value).ToArray())
            If IO.File.Exists(file) Then IO.File.Replace(file & ".new", file, Nothing) Else IO.File.Move(file & ".new", file)
        End Sub

        Private Shared Function Certificate() As X509Certificate2
            Return New X509Certificate2(Path.Combine(Folder(), Settings()("Certificate")), "", X509KeyStorageFlags.Exportable)
        End Function

        ' Answers one command APDU (header, then Lc and data in short or extended form) with its
        ' data followed by SW1 SW2.
        Public Function Transmit(ByVal apdu As Byte()) As Byte()
            Dim data As Byte() = {}
            If apdu.Length > 5 AndAlso apdu(4) = 0 AndAlso apdu.Length >= 7 Then
                data = apdu.Skip(7).Take(apdu(5) * 256 + apdu(6)).ToArray()
            ElseIf apdu.Length > 5 Then
                data = apdu.Skip(5).Take(apdu(4)).ToArray()
            End If
            Dim s = Settings()
            If apdu(0) = &H0 AndAlso apdu(1) = &HA4 Then
                Return If(data.SequenceEqual(AID), Sw(&H90, 0), Sw(&H6A, &H82))
            End If
            If apdu(0) <> &H88 Then Return Sw(&H6E, 0)
            Select Case apdu(1)
                Case &H9
                    Dim v As Byte() = s("Version").Split("."c).SelectMany(Function(p) BigEndian(CULng(p), 4)).ToArray()
                    Return Sw(&H90, 0, v)
                Case &H4
                    Return Sw(&H90, 0, Certificate().Export(X509ContentType.Cert))
                Case &H7
                    Dim rsa As New RSACryptoServiceProvider()
                    rsa.FromXmlString(s("TaxCorePublicKey"))
                    Dim p As RSAParameters = rsa.ExportParameters(False)
                    Return Sw(&H90, 0, p.Modulus.Concat(BigEndian(BigEndianValue(p.Exponent), 3)).ToArray())
                Case &H11
                    If data.Length <> 4 Then Return Sw(&H63, &H3)
                    bPinVerified = String.Concat(data.Select(Function(b) b.ToString())) = s("PIN")
                    Return If(bPinVerified, Sw(&H90, 0), Sw(&H63, &H2))
                Case &H13
                    If Not bPinVerified Then Return Sw(&H63, &H1)
                    Return Sw(&H90, 0, SignInvoice(data))
                Case &H14
                    Dim st = ReadPairs(Path.Combine(Folder(), "card.state"))
                    Dim sum As ULong = If(st.ContainsKey("Sum"), CULng(st("Sum")), 0UL)
                    Return Sw(&H90, 0, BigEndian(sum, 7).Concat(BigEndian(CULng(s("Limit")) * 10000UL, 7)).ToArray())
                Case &H21
                    If Not bPinVerified Then Return Sw(&H63, &H1)
                    Return Sw(&H90, 0, Sealed(Encoding.ASCII.GetBytes(UID() & "#" & String.Join("#", ReadPairs(Path.Combine(Folder(), "card.state")).Select(Function(p) p.Key & "=" & p.Value)))))
                Case &H20
                    SyncLock StateLock
                        Dim st = ReadPairs(Path.Combine(Folder(), "card.state"))
                        st("Sum") = "0"
                        WriteState(st)
                    End SyncLock
                    Return Sw(&H90, 0)
                Case &H40
                    Return Sw(&H90, 0)
            End Select
            Return Sw(&H6D, 0)
        End Function

        Private Function UID() As String
            Return Certificate().GetNameInfo(X509NameType.SimpleName, False).Split("="c).Last()
        End Function

        ' Counts the invoice, adds its amount to the running sum and answers: the UID, date, PIB,
        ' buyer and invoice type (57 bytes), the total and transaction-type counters (4 bytes each),
        ' the internal data sealed for the tax authority (256 bytes) and the signature (256 bytes).
        Private Function SignInvoice(ByVal payload As Byte()) As Byte()
            Dim total, typeCounter As UInteger
            SyncLock StateLock
                Dim st = ReadPairs(Path.Combine(Folder(), "card.state"))
                Dim key As String = "Counter" & payload(48) & payload(49)
                total = If(st.ContainsKey("Total"), CUInt(st("Total")), 0UI) + 1UI
                typeCounter = If(st.ContainsKey(key), CUInt(st(key)), 0UI) + 1UI
                st("Total") = total.ToString()
                st(key) = typeCounter.ToString()
                st("Sum") = (If(st.ContainsKey("Sum"), CULng(st("Sum")), 0UL) + BigEndianValue(payload.Skip(50).Take(7).ToArray())).ToString()
                WriteState(st)
            End SyncLock
            Dim head As Byte() = Encoding.ASCII.GetBytes(UID().PadRight(8).Substring(0, 8)).Concat(payload.Take(49)).ToArray()
            Dim counters As Byte() = BigEndian(total, 4).Concat(BigEndian(typeCounter, 4)).ToArray()
            Dim body As Byte() = head.Concat(counters).Concat(Sealed(payload.Take(58).Concat(counters).ToArray())).ToArray()
            Return body.Concat(Sign(body)).ToArray()
        End Function

        ' Internal data: encrypted with the tax authority's public key, so only it can read them.
        Private Function Sealed(ByVal data As Byte()) As Byte()
            Dim rsa As New RSACryptoServiceProvider()
            rsa.FromXmlString(Settings()("TaxCorePublicKey"))
            Return rsa.Encrypt(data.Take(200).ToArray(), False)
        End Function

        Private Function Sign(ByVal data As Byte()) As Byte()
            Dim key As RSACryptoServiceProvider = CType(Certificate().PrivateKey, RSACryptoServiceProvider)
            Return key.SignData(data, "SHA256")
        End Function

        Private Shared Function Sw(ByVal sw1 As Byte, ByVal sw2 As Byte, Optional ByVal data As Byte() = Nothing) As Byte()
            Return If(data, New Byte() {}).Concat({sw1, sw2}).ToArray()
        End Function

        Private Shared Function BigEndian(ByVal value As ULong, ByVal length As Integer) As Byte()
            Return BitConverter.GetBytes(value).Reverse().Skip(8 - length).ToArray()
        End Function

        Private Shared Function BigEndianValue(ByVal bytes As Byte()) As ULong
            Dim v As ULong = 0
            For Each b As Byte In bytes
                v = v * 256UL + b
            Next
            Return v
        End Function
    End Class
End Namespace
