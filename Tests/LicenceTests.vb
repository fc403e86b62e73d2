Imports System.IO
Imports Xunit

''' <summary>The licence check against the registration stand-in, which always refuses (R1).</summary>
Public Class LicenceTests

    Private Const Invoice As String = "{""invoiceType"":""Normal"",""transactionType"":""Sale"",""cashier"":""Pera"",""payment"":[{""amount"":120,""paymentType"":""Cash""}],""items"":[{""name"":""Hleb"",""quantity"":1,""unitPrice"":120,""labels"":[""Ђ""],""totalAmount"":120}]}"

    ' The first PIN of the day asks the registration service: its refusal is shown, the program
    ' stays unregistered, and an invoice stops at the gate.
    <Fact>
    Public Sub RefusalKeepsTheProgramUnregistered()
        Dim program As ProgramHost = ProgramHost.Ready()
        ProgramHost.WaitFor(Function() ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")).Contains("Uređaj SE7A2K9Q (PIB 100000001) nije registrovan." & vbTab & "Server"), 10)
        Assert.Contains("Uređaj SE7A2K9Q (PIB 100000001) nije registrovan." & vbTab & "Server", ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")))
        Assert.Equal("False", program.Field("isAllReg"))
        Assert.Contains("""isRegistered"":false", ProgramHost.Request("GET /api/v3/app_info HTTP/1.1" & vbCrLf & vbCrLf))
        Dim answer As String = ProgramHost.Post("/api/v3/invoices", Invoice)
        Assert.StartsWith("HTTP/1.1 400", answer)
        Assert.Contains("""errors"":[""9931""]", answer)
        Assert.Contains(vbTab & "DEMO MODE" & vbTab, ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")))
        ' The user closes the refusal and the message that the program is not registered.
        Threading.Thread.Sleep(1000)
        program.CloseForms()
    End Sub
End Class
