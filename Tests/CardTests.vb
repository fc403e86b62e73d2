Imports System.IO
Imports Xunit

''' <summary>The program on the stand-in card: the PIN, the status and the card coming and going.</summary>
Public Class CardTests

    ' H3: the PIN from the point of sale, per card and PIN; the right one opens the card's database
    ' and reads the card's certificate.
    <Fact>
    Public Sub PinAnswersPerCardAndPin()
        Dim program As ProgramHost = ProgramHost.Program()
        Assert.Equal("""1300""", ProgramHost.Pin("123"))
        Assert.Equal("""2100""", ProgramHost.Pin("1111"))
        Assert.Equal("""0100""", ProgramHost.Pin("1234"))
        Assert.Equal("SE7A2K9Q", program.Field("ESDC_UID"))
        Assert.Equal("100000001", program.Field("ESDC_PIB"))
        Assert.Equal("http://127.0.0.1:8885", program.Field("E_SDC_TaxCoreURL"))
        Assert.True(File.Exists(Path.Combine(ProgramHost.Folder, "SE7A2K9Q.db")))
        ProgramHost.Card(False)
        Try
            Threading.Thread.Sleep(1500)
            Assert.Equal("""1300""", ProgramHost.Pin("1234"))
        Finally
            ProgramHost.Card(True)
        End Try
    End Sub

    ' H2: the status names the card, its amounts and the last invoice number.
    <Fact>
    Public Sub StatusDescribesTheCard()
        ProgramHost.Program()
        Assert.Equal("""0100""", ProgramHost.Pin("1234"))
        ' mrc.txt beside the program names the device, one key#value a line.
        Dim mrc As String = Path.Combine(ProgramHost.Folder, "mrc.txt")
        File.WriteAllText(mrc, "make#Proizvodjac" & vbCrLf & "model#Model 2" & vbCrLf)
        Dim answer As String
        Try
            answer = ProgramHost.Request("GET /api/v3/status HTTP/1.1" & vbCrLf & vbCrLf)
        Finally
            File.Delete(mrc)
        End Try
        Dim status = Newtonsoft.Json.Linq.JObject.Parse(answer.Substring(answer.IndexOf("{")))
        Assert.Equal("SE7A2K9Q", status("uid").ToString())
        Assert.Equal(1000000000000D, CDec(status("limitAmount")))
        Assert.Equal("Proizvodjac", status("make").ToString())
        Assert.Equal("Model 2", status("model").ToString())
        ' The newest invoice recorded, whether the card or the V-SDC service signed it, or the
        ' card's with counter 0 when that has no number.
        Dim last As String = ProgramHost.Query("SE7A2K9Q.db", "SELECT ESDCNumber FROM RequestsWeb WHERE Tip = 0 ORDER BY Number DESC LIMIT 1").Trim()
        Assert.Equal(If(last = "", "SE7A2K9Q-SE7A2K9Q-0", last), status("lastInvoiceNumber").ToString())
        Assert.False(CBool(status("isPinRequired")))
    End Sub

    ' The card taken out drops the PIN with the status check's alert; put back, the PIN window asks again and
    ' takes the PIN.
    <Fact>
    Public Sub CardOutAndBackAsksForThePinAgain()
        Dim program As ProgramHost = ProgramHost.Program()
        Assert.Equal("""0100""", ProgramHost.Pin("1234"))
        program.CloseForms("frmCertPWD")
        ProgramHost.Card(False)
        Try
            ProgramHost.WaitFor(Function() program.Field("_PIN") = "", 10)
            Assert.Equal("", program.Field("_PIN"))
            Threading.Thread.Sleep(1500)
            Assert.Contains("Card removed!", ProgramHost.ReadShared(Path.Combine(ProgramHost.Folder, "notif.txt")))
        Finally
            ProgramHost.Card(True)
        End Try
        Assert.Contains("frmCertPWD:Unos PIN-a", program.Forms("Unos PIN-a"))
        ' The tray's PIN item, enabled with the card in and no PIN, opens the window as well.
        Threading.Thread.Sleep(1500)
        program.CloseForms("frmCertPWD")
        Assert.Contains("Unos PIN-a", program.Menu())
        Assert.Contains("-Preuzmi komande", program.Menu())
        program.Click("Unos PIN-a")
        Assert.Contains("frmCertPWD:Unos PIN-a", program.Forms("Unos PIN-a"))
        program.EnterPin("1234")
        Assert.Equal("1234", program.Field("_PIN"))
        Assert.DoesNotContain("frmCertPWD:Unos PIN-a", program.Forms())
        Assert.Contains("-Unos PIN-a", program.Menu())
        Assert.Contains("Preuzmi komande", program.Menu())
    End Sub
End Class
