Imports System.IO
Imports Xunit

''' <summary>The program taking its requests from a folder (Socket_or_Printer_or_Files 2).</summary>
Public Class FileDropTests

    ' F1 with Files_FileExtension json: a request file is answered in response_<name>.
    <Fact>
    Public Sub JsonRequestFileIsAnswered()
        Dim folder As String = ProgramHost.CopyOfProgram(8892)
        Dim drop As String = Path.Combine(folder, "files")
        Directory.CreateDirectory(drop)
        File.Delete(Path.Combine(folder, "notif.txt"))
        ProgramHost.Query("settings.db", "UPDATE Predefinisano SET Value = '2' WHERE Key = 'Socket_or_Printer_or_Files'; UPDATE Predefinisano SET Value = '" & drop & "' WHERE Key = 'Files_FilePath'", folder)
        Dim program As Process = ProgramHost.Run(folder, "RALVIDEXGear.exe")
        Try
            Assert.True(ProgramHost.WaitFor(Function() File.Exists(Path.Combine(folder, "notif.txt")) AndAlso File.ReadAllText(Path.Combine(folder, "notif.txt")).Contains("File watcher je startovan!"), 30))
            File.WriteAllText(Path.Combine(drop, "p1.json"), "POST /api/v3/pin HTTP/1.1" & vbCrLf & "Content-Length: 4" & vbCrLf & vbCrLf & "1234")
            Dim answer As String = Path.Combine(drop, "response_p1.json")
            Assert.True(ProgramHost.WaitFor(Function() File.Exists(answer) AndAlso File.ReadAllText(answer).Contains("""0100"""), 20))
            Assert.StartsWith("HTTP/1.1 200 OK", File.ReadAllText(answer))
        Finally
            program.Kill()
        End Try
    End Sub

    ' A new exchange folder for the program in the test process to watch.
    Private Shared Function Watched(ByVal program As ProgramHost, ByVal extension As String) As String
        Dim drop As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(drop)
        program.WatchFolder(extension, drop)
        Return drop
    End Function

    ' Puts a whole file into the folder at once, as a point of sale's copy does.
    Private Shared Sub PutFile(ByVal folder As String, ByVal name As String, ByVal text As String)
        Dim whole As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        File.WriteAllText(whole, text)
        File.Move(whole, Path.Combine(folder, name))
    End Sub

    ' The text of a file of the folder once it is there and holds the wanted text.
    Private Shared Function Answer(ByVal folder As String, ByVal name As String, ByVal wanted As String) As String
        Dim file As String = Path.Combine(folder, name)
        ProgramHost.WaitFor(Function() IO.File.Exists(file) AndAlso ProgramHost.ReadShared(file).Contains(wanted), 20)
        Return If(IO.File.Exists(file), ProgramHost.ReadShared(file), "")
    End Function

    ' F1 with txt: PP and PC lines add an article and change its price, PD deletes it (out.txt
    ' PASS,P,999); FS, FX, FP and FE lines make an invoice of it, answered PASS with its counter
    ' behind the licence gate and FAIL before it.
    <Fact>
    Public Sub TxtFilesChangeArticlesAndMakeInvoices()
        Dim program As ProgramHost = ProgramHost.Ready()
        Dim drop As String = Watched(program, "txt")
        PutFile(drop, "a.txt", "PP;901;Sok;0;Ђ;120.00" & vbCrLf & "PC;901;130.00" & vbCrLf)
        Assert.Equal("PASS,P,999", Answer(drop, "out.txt", "PASS"))
        Assert.Equal("Sok|Ђ|130", ProgramHost.Query("SE7A2K9Q.db", "SELECT Naziv, Stopa, Cena FROM Artikli WHERE PLU = 901").Trim())

        Dim receipt As String = "FS,Pera" & vbCrLf & "FX;901;2" & vbCrLf & "FP;P;260" & vbCrLf & "FE" & vbCrLf
        File.Delete(Path.Combine(drop, "out.txt"))
        PutFile(drop, "b.txt", receipt)
        Assert.Equal("FAIL", Answer(drop, "out.txt", "FAIL"))
        program.SetRegistered(True)
        Try
            File.Delete(Path.Combine(drop, "out.txt"))
            PutFile(drop, "c.txt", receipt)
            Assert.Matches("^PASS,\d+,\d+$", Answer(drop, "out.txt", "PASS"))
        Finally
            program.SetRegistered(False)
        End Try

        File.Delete(Path.Combine(drop, "out.txt"))
        PutFile(drop, "d.txt", "PD;901" & vbCrLf)
        Assert.Equal("PASS,P,999", Answer(drop, "out.txt", "PASS"))
        Assert.Equal("", ProgramHost.Query("SE7A2K9Q.db", "SELECT Naziv FROM Artikli WHERE PLU = 901").Trim())
    End Sub

    ' F1 with xml: pin, status, environment-parameters and invoices files answered in
    ' response_<name> as XML; an unknown request answered -1q.
    <Fact>
    Public Sub XmlRequestFilesAreAnswered()
        Dim program As ProgramHost = ProgramHost.Ready()
        Dim drop As String = Watched(program, "xml")
        PutFile(drop, "pin.xml", "<pin>1234</pin>")
        Assert.Equal("<pin>""0100""</pin>", Answer(drop, "response_pin.xml", "0100"))
        PutFile(drop, "s.xml", "<status/>")
        Assert.Contains("<isPinRequired>false</isPinRequired>", Answer(drop, "response_s.xml", "status"))
        ' The status leaves the card free: a point of sale's PIN next is not answered CardBusy.
        Assert.Equal("""0100""", ProgramHost.Pin("1234"))
        PutFile(drop, "e.xml", "<environment-parameters/>")
        Assert.StartsWith("<environment-parameters>", Answer(drop, "response_e.xml", "organizationName"))
        PutFile(drop, "x.xml", "<other/>")
        Assert.Equal("-1q", Answer(drop, "response_x.xml", "-1q"))
        program.SetRegistered(True)
        Try
            ' The file's RequestId goes with its invoice, as a point of sale's header does.
            PutFile(drop, "i.xml", "<invoices><PAC>ABC123</PAC><RequestId>x8</RequestId><invoiceType>Normal</invoiceType><transactionType>Sale</transactionType><cashier>Pera</cashier><payment><amount>200</amount><paymentType>Cash</paymentType></payment><items><name>Hleb</name><quantity>2</quantity><unitPrice>100</unitPrice><labels>Ђ</labels><totalAmount>200</totalAmount></items></invoices>")
            Dim number As String = Text.RegularExpressions.Regex.Match(Answer(drop, "response_i.xml", "invoiceNumber"), "<invoiceNumber>(SE7A2K9Q-SE7A2K9Q-\d+)</invoiceNumber>").Groups(1).Value
            Assert.NotEqual("", number)
            Assert.True(ProgramHost.WaitFor(Function() ProgramHost.Request("GET /api/v3/invoices/x HTTP/1.1" & vbCrLf & "RequestId: x8" & vbCrLf & vbCrLf).Contains(number), 10))
        Finally
            program.SetRegistered(False)
        End Try
    End Sub

    ' F1 with hcp xml: KOM_ answered in register_state.xml with the last invoice number, ART_ adds
    ' its articles (name.OK), RAC_ makes an invoice of them.
    <Fact>
    Public Sub HcpXmlFilesAreCarriedOut()
        Dim program As ProgramHost = ProgramHost.Ready()
        Dim drop As String = Watched(program, "hcp xml")
        PutFile(drop, "KOM_1.xml", "<KOMANDA/>")
        Assert.Matches("BROJ_RACUNA='\d+'", Answer(drop, "register_state.xml", "STANJE_KASE"))
        PutFile(drop, "ART_1.xml", "<ARTICLES><DATA PLU=""902"" VAT=""Е"" PRC=""15000"" DESC=""Kafa""/></ARTICLES>")
        Assert.True(ProgramHost.WaitFor(Function() File.Exists(Path.Combine(drop, "1.xml.OK")), 20))
        Assert.Equal("Kafa|Е|150", ProgramHost.Query("SE7A2K9Q.db", "SELECT Naziv, Stopa, Cena FROM Artikli WHERE PLU = 902").Trim())
        program.SetRegistered(True)
        Try
            PutFile(drop, "RAC_2.xml", "<RACUN><DATA BCR=""902"" AMN=""10"" PRC=""150""/><DATA PAY=""G"" AMN=""1500""/></RACUN>")
            Assert.True(ProgramHost.WaitFor(Function() File.Exists(Path.Combine(drop, "2..OK")), 20))
        Finally
            program.SetRegistered(False)
        End Try
        ' A receipt that is refused is marked failed alone.
        PutFile(drop, "RAC_3.xml", "<RACUN><DATA BCR=""902"" AMN=""1"" PRC=""150""/><DATA PAY=""G"" AMN=""150""/></RACUN>")
        Assert.True(ProgramHost.WaitFor(Function() File.Exists(Path.Combine(drop, "3..ERR")), 20))
        Assert.False(File.Exists(Path.Combine(drop, "3.xml.OK")))
    End Sub

    ' A missing exchange folder: the alert, and no watcher.
    <Fact>
    Public Sub MissingFolderIsReported()
        Dim program As ProgramHost = ProgramHost.Program()
        Dim notif As String = Path.Combine(ProgramHost.Folder, "notif.txt")
        Dim known As Integer = If(File.Exists(notif), ProgramHost.ReadShared(notif).Length, 0)
        program.WatchFolder("json", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Assert.True(ProgramHost.WaitFor(Function() File.Exists(notif) AndAlso ProgramHost.ReadShared(notif).Substring(known).Contains("Ne postoji folder za razmenu podataka!"), 10))
    End Sub
End Class
