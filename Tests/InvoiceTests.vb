Imports System.IO
Imports Xunit

''' <summary>The socket API's invoices, behind the licence gate that a test opens itself.</summary>
Public Class InvoiceTests

    Public Const Sale As String = "{""invoiceType"":""Normal"",""transactionType"":""Sale"",""cashier"":""Pera"",""payment"":[{""amount"":350,""paymentType"":""Cash""}],""items"":[{""name"":""Hleb"",""quantity"":2,""unitPrice"":100,""labels"":[""Ђ""],""totalAmount"":200},{""name"":""Mleko"",""quantity"":1,""unitPrice"":150,""labels"":[""Е""],""totalAmount"":150}]}"

    Public Shared Function Post(ByVal path As String, ByVal body As String, Optional ByVal requestId As String = "r1") As String
        Return ProgramHost.Request("POST " & path & " HTTP/1.1" & vbCrLf & "PAC: ABCDEF" & vbCrLf & "RequestId: " & requestId & vbCrLf & "Content-Length: " & Text.Encoding.UTF8.GetByteCount(body) & vbCrLf & vbCrLf & body)
    End Function

    <Fact>
    Public Sub SignedInvoice()
        Dim program As ProgramHost = ProgramHost.Ready()
        program.SetRegistered(True)
        Try
            Dim answer As String = Post("/api/v3/invoices", Sale)
            Console.Error.WriteLine("DBG " & answer)
        Finally
            program.SetRegistered(False)
        End Try
    End Sub
End Class
