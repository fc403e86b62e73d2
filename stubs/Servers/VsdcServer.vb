' Stand-in for the tax authority's V-SDC service, the secure element on the network that signs
' the invoices a device sends it (POST /api/v3/invoices) with the taxpayer's client certificate and
' PAC. Its identity (UID VSDC7K2M, the taxpayer's name, shop, address, district and TIN) and its
' signing key stand in vsdc.pfx beside it, the client certificate made once for it; its PAC is
' the constant Pac. It signs with the tax rates of the tax authority's stand-in (taxcore.json
' beside it) and keeps its counters while it runs.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Module VsdcServer

    Public Const Pac As String = "7QKSDA"
    Private ReadOnly Counters As New Dictionary(Of String, Integer)
    Private Total As Integer
    Private Certificate As X509Certificate2
    Private Identity As New Dictionary(Of String, String)
    ' Each tax label's category and rate, and the rates' group.
    Private ReadOnly Labels As New Dictionary(Of String, JObject)
    Private TaxGroup As JToken

    Sub Run(ByVal port As Integer)
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Certificate = New X509Certificate2(Path.Combine(folder, "vsdc.pfx"), "", X509KeyStorageFlags.Exportable)
        For Each part As String In Certificate.SubjectName.Decode(X500DistinguishedNameFlags.UseNewLines).Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Identity(part.Substring(0, part.IndexOf("="c))) = part.Substring(part.IndexOf("="c) + 1)
        Next
        Dim taxRates As JToken = JArray.Parse(File.ReadAllText(Path.Combine(folder, "taxcore.json"))).Children().First(Function(c) c("type").ToString() = "0")
        Dim group As JToken = JArray.Parse(taxRates("payload").ToString())(0)
        TaxGroup = group("groupId")
        For Each category As JToken In group("taxCategories")
            For Each rate As JToken In category("taxRates")
                Labels(rate("label").ToString()) = New JObject(New JProperty("categoryName", category("name")), New JProperty("rate", rate("rate")))
            Next
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("V-SDC on 127.0.0.1:" & port)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Serve(context, port)
            Catch ex As Exception
                Answer(context, 400, New JObject(New JProperty("message", ex.Message)).ToString())
            End Try
        Loop
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext, ByVal port As Integer)
        Dim request As HttpListenerRequest = context.Request
        ' The body in the charset its Content-Type names (the device's is utf-16), else UTF-8.
        Dim charset As String = If(request.ContentType Is Nothing, Nothing, New Mime.ContentType(request.ContentType).CharSet)
        Dim body As String = New StreamReader(request.InputStream, Encoding.GetEncoding(If(charset, "utf-8"))).ReadToEnd()
        Console.WriteLine(request.HttpMethod & " " & request.Url.AbsolutePath & " PAC " & request.Headers("PAC") & " " & body)
        If request.HttpMethod & " " & request.Url.AbsolutePath.TrimEnd("/"c) <> "POST /api/v3/invoices" Then
            Answer(context, 404, "")
            Return
        End If
        If request.Headers("PAC") <> Pac Then
            Answer(context, 401, """You have to provide valid PAC value""")
            Return
        End If
        Dim invoice As JObject = JObject.Parse(body)
        Dim items As JArray = CType(invoice.GetValue("items", StringComparison.OrdinalIgnoreCase), JArray)
        If items Is Nothing OrElse items.Count = 0 Then Throw New InvalidDataException("The invoice has no items.")
        ' The counter extension: the invoice type's letter and the transaction type's (Normal Sale НП).
        Dim invoiceType As Integer = Array.IndexOf({"Normal", "ProForma", "Copy", "Training", "Advance"}, invoice("invoiceType").ToString())
        Dim transactionType As Integer = Array.IndexOf({"Sale", "Refund"}, invoice("transactionType").ToString())
        If invoiceType < 0 OrElse transactionType < 0 Then Throw New InvalidDataException("Unknown invoice or transaction type.")
        Dim extension As String = "НПКТА"(invoiceType) & "ПР"(transactionType)

        ' The tax of each label: the part of the items' amounts that its rate holds.
        Dim totalAmount As Decimal = 0
        Dim taxes As New Dictionary(Of String, Decimal)
        For Each item As JToken In items
            Dim amount As Decimal = CDec(item("totalAmount"))
            totalAmount += amount
            For Each label As String In item("labels").Select(Function(l) l.ToString())
                If Not Labels.ContainsKey(label) Then Throw New InvalidDataException("Unknown tax label " & label & ".")
                Dim rate As Decimal = CDec(Labels(label)("rate"))
                taxes(label) = If(taxes.ContainsKey(label), taxes(label), 0D) + Math.Round(amount * rate / (100D + rate), 4)
            Next
        Next
        Dim taxItems As New JArray(taxes.Select(Function(t) New JObject(New JProperty("label", t.Key), New JProperty("categoryName", Labels(t.Key)("categoryName")),
                                                                         New JProperty("rate", Labels(t.Key)("rate")), New JProperty("amount", t.Value))))

        Dim uid As String = Identity("SERIALNUMBER")
        Dim totalCounter, typeCounter As Integer
        SyncLock Counters
            Total += 1
            totalCounter = Total
            Counters(extension) = If(Counters.ContainsKey(extension), Counters(extension), 0) + 1
            typeCounter = Counters(extension)
        End SyncLock
        Dim number As String = uid & "-" & uid & "-" & totalCounter
        Dim time As String = DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffzzz")
        ' What the signature covers: the invoice's number, time, amount and taxes.
        Dim signed As Byte() = Encoding.UTF8.GetBytes(number & "|" & time & "|" & totalAmount & "|" & taxItems.ToString(Newtonsoft.Json.Formatting.None))
        Dim signature As Byte() = CType(Certificate.PrivateKey, RSA).SignData(signed, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Dim internal As Byte() = CType(Certificate.PublicKey.Key, RSA).Encrypt(Encoding.UTF8.GetBytes(number & "|" & typeCounter & "|" & totalAmount), RSAEncryptionPadding.Pkcs1)
        ' The verification link: the invoice's number and time, and a hash of what was signed.
        Dim verification As Byte() = Encoding.UTF8.GetBytes(number & "|" & time & "|").Concat(SHA256.Create().ComputeHash(signed.Concat(signature).ToArray())).ToArray()

        Answer(context, 200, New JObject(
            New JProperty("requestedBy", uid), New JProperty("signedBy", uid), New JProperty("sdcDateTime", time),
            New JProperty("invoiceCounter", typeCounter & "/" & totalCounter & extension), New JProperty("invoiceCounterExtension", extension),
            New JProperty("invoiceNumber", number),
            New JProperty("verificationUrl", "http://127.0.0.1:" & port & "/v/?vl=" & Uri.EscapeDataString(Convert.ToBase64String(verification))),
            New JProperty("totalCounter", totalCounter), New JProperty("transactionTypeCounter", typeCounter), New JProperty("totalAmount", totalAmount),
            New JProperty("encryptedInternalData", Convert.ToBase64String(internal)), New JProperty("signature", Convert.ToBase64String(signature)),
            New JProperty("taxItems", taxItems), New JProperty("businessName", Identity("O")), New JProperty("locationName", Identity("OU")),
            New JProperty("address", Identity("STREET")), New JProperty("tin", Identity("OID.2.5.4.97")), New JProperty("district", Identity("S")),
            New JProperty("taxGroupRevision", TaxGroup), New JProperty("mrc", "00-0000-" & uid)).ToString())
    End Sub
End Module
