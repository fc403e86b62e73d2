Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>The socket API's invoices; behind the licence gate a test opens it itself.</summary>
Public Class InvoiceTests

    ''' <summary>
    ''' The items come to 2 × 100 + 1 × 150 = 350, which equals the single cash payment, so the
    ''' invoice passes validation. PrintTests also posts this body.
    ''' </summary>
    Public Const Sale As String = "{""invoiceType"":""Normal"",""transactionType"":""Sale"",""cashier"":""Pera"",""payment"":[{""amount"":350,""paymentType"":""Cash""}],""items"":[{""name"":""Hleb"",""quantity"":2,""unitPrice"":100,""labels"":[""Ђ""],""totalAmount"":200},{""name"":""Mleko"",""quantity"":1,""unitPrice"":150,""labels"":[""Е""],""totalAmount"":150}]}"

    ' H4 and H5: the card signs the invoice; the reply carries its number, taxes, verification URL,
    ' QR code and journal; the audit package and the stored reply follow, and the audit worker
    ' (BWWAUTO) sends the package.
    <Fact>
    Public Sub InvoiceIsSignedStoredAndAudited()
        Dim program As ProgramHost = ProgramHost.Ready()
        ' Opens the licence gate in the program's domain. The Finally below closes it again, so
        ' later tests still find the program unregistered.
        program.SetRegistered(True)
        Try
            Dim requestId As String = Guid.NewGuid().ToString()
            Dim answer As String = ProgramHost.Post("/api/v3/invoices", Sale, requestId)
            Assert.StartsWith("HTTP/1.1 200 OK", answer)
            Dim invoice As JObject = JObject.Parse(ProgramHost.Body(answer))
            Dim number As String = invoice("invoiceNumber").ToString()
            Assert.Matches("^SE7A2K9Q-SE7A2K9Q-\d+$", number)
            Assert.Equal(350D, CDec(invoice("totalAmount")))
            ' Each label's tax is taken out of its gross amount: Ђ at 20 on 200 gives 200 × 20 /
            ' 120 = 33.3333, and Е at 10 on 150 gives 150 × 10 / 110 = 13.6364.
            Assert.Equal({"Ђ 20 33.3333", "Е 10 13.6364"}, invoice("taxItems").Select(Function(t) t("label").ToString() & " " & CDec(t("rate")) & " " & CDec(t("amount")).ToString(Globalization.CultureInfo.InvariantCulture)))
            Assert.StartsWith("http://127.0.0.1:8885/v/?vl=", invoice("verificationUrl").ToString())
            Assert.StartsWith("R0lGOD", invoice("verificationQRCode").ToString())
            Assert.Contains("ПФР број рачуна:", invoice("journal").ToString())

            ' The audit package is written under /tmp/LPFR/SE7A2K9Q and named by the invoice
            ' number.
            Dim package As JObject = JObject.Parse(File.ReadAllText(Path.Combine("/tmp/LPFR/SE7A2K9Q", number & ".json")))
            Assert.NotEmpty(package("key").ToString())
            Assert.NotEmpty(package("iv").ToString())
            ' A GET that carries the same RequestId header gets back the stored reply for that
            ' invoice, whatever path it names.
            Assert.Contains(number, ProgramHost.Request("GET /api/v3/invoices/x HTTP/1.1" & vbCrLf & "RequestId: " & requestId & vbCrLf & vbCrLf))
            ' The Neposlato row for the package disappears once the audit worker has sent it.
            Assert.True(ProgramHost.WaitFor(Function() ProgramHost.Query("SE7A2K9Q.db", "SELECT count(*) FROM Neposlato WHERE FileName LIKE '%" & number & ".json'").Trim() = "0", 20))
        Finally
            program.SetRegistered(False)
        End Try
    End Sub

    ' H4's refusals: ValidateField's codes, no card, no PIN (and H6 without a PIN).
    <Fact>
    Public Sub InvalidOrUnauthorisedInvoicesAreRefused()
        Dim program As ProgramHost = ProgramHost.Ready()
        program.SetRegistered(True)
        Try
            ' Each edited copy of Sale breaks one rule. Dropping a name gives 2805, the unknown
            ' label Ж gives 2310, and a four-decimal unit price gives 2801.
            Assert.Contains("""errors"":[""2805""]", ProgramHost.Post("/api/v3/invoices", Sale.Replace("""name"":""Hleb"",", "")))
            Assert.Contains("""errors"":[""2310""]", ProgramHost.Post("/api/v3/invoices", Sale.Replace("""Е""", """Ж""")))
            Assert.Contains("""errors"":[""2801""]", ProgramHost.Post("/api/v3/invoices", Sale.Replace("""unitPrice"":150", """unitPrice"":150.1234")))
            ProgramHost.Card(False)
            Try
                ' With the card out, the program forgets the PIN it was given.
                Assert.True(ProgramHost.WaitFor(Function() program.Field("_PIN") = "", 10))
                ' The card's SELECT finds no card: the request ends in the listener's own 400.
                Assert.StartsWith("HTTP/1.1 400 Bad Request", ProgramHost.Post("/api/v3/invoices", Sale))
            Finally
                ProgramHost.Card(True)
            End Try
            ' The pause gives the program time to show its windows after the card is put back;
            ' CloseForms then shuts them.
            Threading.Thread.Sleep(4000)
            program.CloseForms()
            ' The card is back but no new PIN has been given. Invoices are then answered 401 with
            ' error 1500, and so are environment parameters.
            Dim answer As String = ProgramHost.Post("/api/v3/invoices", Sale)
            Assert.StartsWith("HTTP/1.1 401", answer)
            Assert.Contains("""errors"":[""1500""]", answer)
            Assert.StartsWith("HTTP/1.1 401", ProgramHost.Request("GET /api/v3/environment-parameters HTTP/1.1" & vbCrLf & vbCrLf))
        Finally
            program.SetRegistered(False)
        End Try
    End Sub

    ' H7-H10 and A1: the unsent packages, the audit on request (busy while it runs) with its proof
    ' of audit 55 seconds later, whose EndProofOfAudit command reaches the card; the program's state
    ' and the recap of the week's invoices.
    <Fact>
    Public Sub AuditStateAndRecap()
        Dim program As ProgramHost = ProgramHost.Ready()
        program.SetRegistered(True)
        ' The number is declared outside the Try so it can still be used after the Finally has
        ' closed the gate again.
        Dim number As String
        Try
            number = JObject.Parse(ProgramHost.Body(ProgramHost.Post("/api/v3/invoices", Sale)))("invoiceNumber").ToString()
        Finally
            program.SetRegistered(False)
        End Try
        ' The test waits until the sign listing no longer names the invoice's package, which means
        ' it has been sent.
        Assert.True(ProgramHost.WaitFor(Function() Not ProgramHost.Request("GET /api/v3/sign HTTP/1.1" & vbCrLf & vbCrLf).Contains(number), 20))
        ' Adding a Neposlato row by hand makes that package count as unsent again, so the listing
        ' must show it.
        ProgramHost.Query("SE7A2K9Q.db", "INSERT INTO Neposlato(FileName) VALUES('" & number & ".json')")
        Assert.Contains(number & ".json", JObject.Parse(ProgramHost.Body(ProgramHost.Request("GET /api/v3/sign HTTP/1.1" & vbCrLf & vbCrLf)))("files").Values(Of String)())

        Dim arp As String = Path.Combine("/tmp/LPFR/SE7A2K9Q", "SE7A2K9Q.arp")
        ' Deleting the old .arp file means the wait below can only pass on a file from this audit.
        File.Delete(arp)
        Assert.Equal("""0100""", ProgramHost.Body(ProgramHost.Post("/api/v3/startaudit", "")))
        ' A second startaudit sent while the first is still running is answered 2200 instead of
        ' 0100.
        Assert.Equal("""2200""", ProgramHost.Body(ProgramHost.Post("/api/v3/startaudit", "")))
        Assert.True(ProgramHost.WaitFor(Function() ProgramHost.Query("SE7A2K9Q.db", "SELECT count(*) FROM Neposlato").Trim() = "0", 20))
        ' The wait allows 70 seconds, enough to cover the 55 seconds before the proof of audit is
        ' written.
        Assert.True(ProgramHost.WaitFor(Function() File.Exists(arp), 70))
        Assert.Contains("""auditRequestPayload""", File.ReadAllText(arp))
        program.Click("Preuzmi komande")
        ' When the command queue is empty and card.state shows Sum=0, the EndProofOfAudit command
        ' has been carried out on the card.
        Assert.True(ProgramHost.WaitFor(Function() ProgramHost.PendingCommands() = "[]" AndAlso ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "card.state")).Contains("Sum=0"), 20))

        Dim state As JObject = JObject.Parse(ProgramHost.Body(ProgramHost.Request("GET /api/v3/app_info HTTP/1.1" & vbCrLf & vbCrLf)))
        Assert.False(CBool(state("isPinRequired")))
        Assert.False(CBool(state("isRegistered")))
        ' The day's recap counts the day's items alone, also those sold on an earlier day.
        Dim today As String = Now.ToString("yyyyMMdd")
        ' The statement copies one of today's Mleko rows as number 999, dated yesterday, with
        ' quantity 5. INSERT OR REPLACE lets a rerun overwrite that row.
        ProgramHost.Query("SE7A2K9Q.db", "INSERT OR REPLACE INTO Rekapitulacija(Number, BrojFI, Naziv, Kolicina, Iznos, Tip, Datum, invoiceCounterExtension) SELECT 999, 'earlier', Naziv, 5, Iznos, Tip, '" & Now.AddDays(-1).ToString("yyyyMMdd") & "', invoiceCounterExtension FROM Rekapitulacija WHERE Naziv = 'Mleko' AND Datum = '" & today & "' LIMIT 1")
        ' The expected amount sums only the rows dated today, so the copied 5 is left out.
        Dim sold As Decimal = CDec(ProgramHost.Query("SE7A2K9Q.db", "SELECT SUM(Kolicina) FROM Rekapitulacija WHERE Naziv = 'Mleko' AND Datum = '" & today & "'").Trim())
        Dim recap As JObject = JObject.Parse(ProgramHost.Body(ProgramHost.Post("/api/v3/recap", "{""fromDate"":""" & today & """,""toDate"":""" & today & """}")))
        ' Mleko quantities are added across every recap entry's items, and the total must equal
        ' today's database sum.
        Assert.Equal(sold, recap("recap").SelectMany(Function(r) r("Items")).Where(Function(i) i("name").ToString() = "Mleko").Sum(Function(i) CDec(i("Quantity"))))
        Assert.NotEmpty(recap("journal").ToString())
    End Sub
End Class
