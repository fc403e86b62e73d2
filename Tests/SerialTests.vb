Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' S1: the program on the FP600 lines (Socket_or_Printer_or_Files 1), a point of sale on the far
''' end of Port1's serial pair and a printer on the far end of Port2's.
''' </summary>
Public Class SerialTests

    Private Shared ReadOnly Cp1251 As Encoding = Encoding.GetEncoding(1251)
    Private Shared Sequence As Integer = 32

    ' A frame as the point of sale sends it: 01 LEN SEQ CMD DATA 05 BCC 03, the BCC the sum of LEN
    ' to 05 as four nibbles from 0x30.
    Private Shared Function Frame(ByVal command As Integer, ByVal data As String) As Byte()
        Sequence = If(Sequence >= 120, 32, Sequence + 1)
        Dim body As New List(Of Byte) From {CByte(36 + Cp1251.GetByteCount(data)), CByte(Sequence), CByte(command)}
        body.AddRange(Cp1251.GetBytes(data))
        body.Add(5)
        Dim whole As New List(Of Byte) From {1}
        whole.AddRange(body)
        whole.AddRange(Bcc(body))
        whole.Add(3)
        Return whole.ToArray()
    End Function

    Private Shared Function Bcc(ByVal bytes As IEnumerable(Of Byte)) As Byte()
        Dim sum As Integer = bytes.Sum(Function(b) CInt(b))
        Return {12, 8, 4, 0}.Select(Function(shift) CByte(((sum >> shift) And 15) + 48)).ToArray()
    End Function

    ' Sends a frame on Port1 and answers the data of the program's reply to it, after checking
    ' the reply's frame: its sequence and command, the status bytes (the first 160 for an error)
    ' and the BCC.
    Private Shared Function Ask(ByVal pos As SerialPair, ByVal command As Integer, ByVal data As String, Optional ByVal status0 As Byte = 128) As String
        Dim start As Integer = pos.Bytes().Length
        pos.Write(Frame(command, data))
        Assert.True(ProgramHost.WaitFor(Function() pos.Bytes().Skip(start).Contains(CByte(3)), 10), "no reply to " & command)
        Dim reply() As Byte = pos.Bytes().Skip(start).ToArray()
        Assert.Equal({1, reply(1), Sequence, command}, reply.Take(4).Select(Function(b) CInt(b)))
        Dim status As Integer = Array.IndexOf(reply, CByte(4))
        Assert.Equal(New Byte() {4, status0, 128, 128, 128, 134, 154, 5}, reply.Skip(status).Take(8))
        Assert.Equal(Bcc(reply.Skip(1).Take(status + 7)), reply.Skip(status + 8).Take(4))
        Assert.Equal(3, CInt(reply.Last()))
        Return Cp1251.GetString(reply, 4, status - 4)
    End Function

    ' The program with the V-SDC stand-in's address (the setting VSDC_Server) and, in the card's
    ' database, its client certificate's name and PAC, read with the PIN.
    Private Shared Function Signing() As ProgramHost
        Dim program As ProgramHost = ProgramHost.Ready()
        program.SetField("VSDC_Server", "http://127.0.0.1:8886/api/v3/")
        ProgramHost.Query("SE7A2K9Q.db", "UPDATE Predefinisano SET Value = 'VSDC7K2M' WHERE Key = 'CertificateCN'; UPDATE Predefinisano SET Value = '" & Servers.VsdcServer.Pac & "' WHERE Key = 'CertificatePAC'")
        Assert.Equal("""0100""", ProgramHost.Pin("1234"))
        Return program
    End Function

    ' The newest invoice recorded (RequestsWeb): its number and the service's reply.
    Private Shared Function Recorded() As String
        Return ProgramHost.Query("SE7A2K9Q.db", "SELECT ESDCNumber || '|' || Response FROM RequestsWeb ORDER BY Number DESC LIMIT 1")
    End Function

    ' With _MODE 1 the program answers the point of sale itself: articles (107), the receipt
    ' opened (48), an item (52), the subtotal (51), payment (53), status (76), the close (56),
    ' signed by the V-SDC service, and for other commands the ResponseFPs table's answer.
    <Fact>
    Public Sub ProgramAnswersAsThePrinter()
        Dim program As ProgramHost = Signing()
        ProgramHost.Query("SE7A2K9Q.db", "DELETE FROM FiskalniRacun; INSERT OR REPLACE INTO ResponseFPs VALUES ('90', 'FP-600 1.0')")
        Using pos As New SerialPair(), printer As New SerialPair()
            program.OpenSerial(pos.Near, printer.Near)
            program.SetRegistered(True)
            Try
                Assert.Equal("P", Ask(pos, 107, "PЂ903,120.00,Sok"))
                Assert.Equal("P903,?,120.00,0.00,0.00,,Sok" & Space(19), Ask(pos, 107, "R903"))
                Assert.Equal("0001,0000001", Ask(pos, 48, "Pera;1"))
                Assert.Equal("P", Ask(pos, 52, "903*9"))
                Assert.Equal("0000108000,+000000000,+000001080,+000000000", Ask(pos, 51, ""))
                ' A part paid, the rest (580.00) stands in hundredths; then paid in full.
                Assert.Equal("D0000058000", Ask(pos, 53, "P50000"))
                Assert.Equal("R0000000000", Ask(pos, 53, "P"))
                Assert.Equal("1,0000,+000000000,+000000000", Ask(pos, 76, ""))
                Assert.Equal("0002,0000002,000", Ask(pos, 56, ""))
                ' With the receipt closed a payment is refused.
                Assert.Equal("", Ask(pos, 53, "P", 160))
                Dim invoice As String = Recorded()
                Assert.Matches("^VSDC7K2M-VSDC7K2M-\d+\|<root><requestedBy>VSDC7K2M</requestedBy>", invoice)
                Assert.Contains("<totalAmount>1080", invoice)
                Assert.Contains("<taxItems><label>Ђ</label><categoryName>ECAL</categoryName><rate>20</rate><amount>180", invoice)
                Assert.Equal("FP-600 1.0", Ask(pos, 90, ""))
            Finally
                program.SetRegistered(False)
                program.CloseSerial()
            End Try
        End Using
    End Sub

    ' With _MODE 0 the frames pass on to the printer on Port2 and are recorded (Saobracaj,
    ' FiskalniRacun); 56 closes the receipt into an invoice, signed by the V-SDC service and
    ' recorded, and the next receipt starts empty; with a wrong PAC the service refuses it.
    <Fact>
    Public Sub FramesPassOnToThePrinter()
        Dim program As ProgramHost = Signing()
        ProgramHost.Query("SE7A2K9Q.db", "DELETE FROM FiskalniRacun; INSERT OR REPLACE INTO Artikli VALUES (903, 'Sok', 'Ђ', '120.00')")
        Dim invoices As String = ProgramHost.Query("SE7A2K9Q.db", "SELECT count(*) FROM RequestsWeb")
        Using pos As New SerialPair(), printer As New SerialPair()
            program.OpenSerial(pos.Near, printer.Near)
            program.SetField("_MODE", 0)
            program.SetRegistered(True)
            Try
                Dim frames As New List(Of Byte)
                ' A receipt of one item: each frame once the one before has reached the printer.
                Dim receipt = Sub(item As String)
                                  For Each sent In {Frame(48, "Pera;1"), Frame(52, item), Frame(53, "P"), Frame(56, "")}
                                      frames.AddRange(sent)
                                      pos.Write(sent)
                                      Assert.True(ProgramHost.WaitFor(Function() printer.Bytes().Length = frames.Count, 10))
                                  Next
                              End Sub
                receipt("903*2")
                Assert.Equal(frames, printer.Bytes())
                Assert.True(ProgramHost.WaitFor(Function() ProgramHost.Query("SE7A2K9Q.db", "SELECT group_concat(FriendlyName, '|') FROM (SELECT FriendlyName FROM Saobracaj ORDER BY ID DESC LIMIT 4)").Trim() = "56|53|52|48", 10))
                Assert.True(ProgramHost.WaitFor(Function() invoices <> ProgramHost.Query("SE7A2K9Q.db", "SELECT count(*) FROM RequestsWeb"), 10))
                Dim invoice As String = ProgramHost.Query("SE7A2K9Q.db", "SELECT Request FROM RequestsWeb ORDER BY Number DESC LIMIT 1")
                Assert.Contains("<cashier>Pera</cashier>", invoice)
                Assert.Contains("<name>Sok</name><quantity>2</quantity>", invoice)
                Assert.Matches("^VSDC7K2M-VSDC7K2M-\d+\|<root><requestedBy>VSDC7K2M</requestedBy>.*<signature>", Recorded())
                ' The receipt's rows (FiskalniRacun) go with its close.
                Assert.Equal("0", ProgramHost.Query("SE7A2K9Q.db", "SELECT count(*) FROM FiskalniRacun").Trim())

                program.SetField("_CertificatePAC", "WRONG1")
                Dim notif As String = Path.Combine(ProgramHost.Folder, "notif.txt")
                Dim known As Integer = ProgramHost.ReadShared(notif).Length
                receipt("903*1")
                Assert.True(ProgramHost.WaitFor(Function() ProgramHost.ReadShared(notif).Substring(known).Contains("12" & vbTab & "Slanje dokumenata"), 10))
            Finally
                program.SetField("_MODE", 1)
                program.SetField("_CertificatePAC", Servers.VsdcServer.Pac)
                program.SetRegistered(False)
                program.CloseSerial()
            End Try
        End Using
    End Sub
End Class
