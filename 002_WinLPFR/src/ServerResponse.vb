' Turns one reply string from the server into public fields. Three sentinel strings map straight
' to codes: "error" to 10, "error 1" to 11 and "error 2" to 12. Any other text is treated as a
' JSON object, wrapped under a root property and converted to XML with Json.NET. The name of the
' first property then decides the path: message for a server error, requestedBy for a signed
' result. After the constructor that takes a string returns, message is never empty.
Imports System.Xml
Imports Newtonsoft.Json

Public Class ServerResponse

    ''' <summary>
    ''' Fields filled on the requestedBy path hold the text of the like-named XML element, and
    ''' otherwise stay Nothing.
    ''' </summary>
    Public requestedBy, signedBy, sdcDateTime, invoiceCounter, invoiceCounterExtension, invoiceNumber, verificationUrl, verificationQRCode, _
        journal, totalCounter, transactionTypeCounter, totalAmount, encryptedInternalData, signature, taxItems, _
        businessName, locationName, address, tin, district, taxGroupRevision, mrc As String


    Public message As String = ""

    Public explain As String = ""


    ''' <summary>
    ''' Both are set only when the input is not one of the sentinel strings.
    ''' </summary>
    Public fullJSONResponse As String
    Public fullXMLNResponse As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal sJSONfromServer As String)
        If sJSONfromServer = "error" Then
            message = "10"
            explain = "No internet connection."
        ElseIf sJSONfromServer = "error 1" Then
            message = "11"
            explain = "Wrong CertificateCN."
        ElseIf sJSONfromServer = "error 2" Then
            message = "12"
            explain = "Wrong CertificatePAC."
        Else
            Dim xmldoc As XmlDocument
            fullJSONResponse = sJSONfromServer

            ' Wrapping gives the XML a single root element, so {"message":"x"} becomes
            ' <root><message>x</message></root> and ChildNodes(0).ChildNodes(0) below is the first
            ' JSON property. Input that is not valid JSON throws from JsonConvert.
            Dim xml As String = "{ 'root': " & sJSONfromServer & "}"

            xmldoc = New XmlDocument()
            xmldoc.LoadXml(JsonConvert.DeserializeXmlNode(xml).OuterXml)

            fullXMLNResponse = xmldoc.OuterXml

            '//if ERROR
            If xmldoc.ChildNodes(0).ChildNodes(0).Name = "message" Then

                ' The error text becomes message, and the whole XML goes into explain.
                message = xmldoc.GetElementsByTagName("message")(0).InnerText
                explain = xmldoc.OuterXml
            End If

            If xmldoc.ChildNodes(0).ChildNodes(0).Name = "requestedBy" Then
                message = "OK"
                ' Each lookup takes the first element with that tag anywhere in the document. A
                ' missing tag makes InnerText throw NullReferenceException out of the constructor.
                requestedBy = xmldoc.GetElementsByTagName("requestedBy")(0).InnerText
                signedBy = xmldoc.GetElementsByTagName("signedBy")(0).InnerText
                sdcDateTime = xmldoc.GetElementsByTagName("sdcDateTime")(0).InnerText
                invoiceCounter = xmldoc.GetElementsByTagName("invoiceCounter")(0).InnerText
                invoiceCounterExtension = xmldoc.GetElementsByTagName("invoiceCounterExtension")(0).InnerText
                invoiceNumber = xmldoc.GetElementsByTagName("invoiceNumber")(0).InnerText
                verificationUrl = xmldoc.GetElementsByTagName("verificationUrl")(0).InnerText

                totalCounter = xmldoc.GetElementsByTagName("totalCounter")(0).InnerText
                transactionTypeCounter = xmldoc.GetElementsByTagName("transactionTypeCounter")(0).InnerText
                totalAmount = xmldoc.GetElementsByTagName("totalAmount")(0).InnerText
                encryptedInternalData = xmldoc.GetElementsByTagName("encryptedInternalData")(0).InnerText
                signature = xmldoc.GetElementsByTagName("signature")(0).InnerText
                taxItems = xmldoc.GetElementsByTagName("taxItems")(0).InnerText
                businessName = xmldoc.GetElementsByTagName("businessName")(0).InnerText
                locationName = xmldoc.GetElementsByTagName("locationName")(0).InnerText
                address = xmldoc.GetElementsByTagName("address")(0).InnerText
                tin = xmldoc.GetElementsByTagName("tin")(0).InnerText
                district = xmldoc.GetElementsByTagName("district")(0).InnerText
                taxGroupRevision = xmldoc.GetElementsByTagName("taxGroupRevision")(0).InnerText
                mrc = xmldoc.GetElementsByTagName("mrc")(0).InnerText
                If sCurVersion = "DEMO MODE" Then
                End If

                Try
                    If journal = "" Then
                    End If
                Catch ex As Exception

                End Try


                Try
                    If verificationQRCode = "" Then
                    End If
                Catch ex As Exception

                End Try
            End If

            ' If neither branch matched, or the message element was empty, the reply is reported
            ' as code 10 with the raw input as explain.
            If message.ToString <> "" Then

            Else
                message = "10"
                explain = sJSONfromServer
            End If
        End If
    End Sub


End Class
