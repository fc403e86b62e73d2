' Stand-in for the registration (licence) service that the program asks whether the device is
' registered: a SOAP 1.1 service with the operation ToVSDCone(sJID, sPIB, sREgID). A licence
' server is not rebuilt: this one always refuses. Its answer, ToVSDConeResult, is the XML that the
' program reads (Poruka, MRC, DateEnd), with a Poruka that says the device named in the request is
' not registered and no DateEnd.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Text
Imports System.Xml

Public Module LicenceServer

    Sub Run(ByVal port As Integer)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("registration service on 127.0.0.1:" & port)
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim request As New XmlDocument()
            request.Load(context.Request.InputStream)
            Console.WriteLine(context.Request.Headers("SOAPAction") & " " & request.OuterXml)
            Dim ns As New XmlNamespaceManager(request.NameTable)
            ns.AddNamespace("t", "http://tempuri.org/")
            Dim device As String = request.SelectSingleNode("//t:ToVSDCone/t:sJID", ns)?.InnerText
            Dim tin As String = request.SelectSingleNode("//t:ToVSDCone/t:sPIB", ns)?.InnerText
            Dim result As String = "<Registracija><Poruka>Uređaj " & SecurityElement.Escape(device) & " (PIB " & SecurityElement.Escape(tin.Replace("#", "")) &
                ") nije registrovan.</Poruka><MRC></MRC><DateEnd></DateEnd></Registracija>"
            Dim answer As Byte() = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                "<ToVSDConeResponse xmlns=""http://tempuri.org/""><ToVSDConeResult>" & SecurityElement.Escape(result) & "</ToVSDConeResult></ToVSDConeResponse></soap:Body></soap:Envelope>")
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.ContentLength64 = answer.Length
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
