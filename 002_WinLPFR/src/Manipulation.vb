Imports System.IO
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render

''' <summary>
''' Module-wide state ties these routines together: the omit flags that ValidateField sets are read
''' by ResponseFromPOSRequest, the PIN stored by VerifyPINfromPOS gates signing, and
''' ExecuteESDCCommands refreshes the tax-rate caches that both validation and tax calculation use.
''' </summary>
Module Manipulation
    ''' <summary>
    ''' Set to True by ValidateField when the single referentDocumentNumber element trims to an
    ''' empty string, and reset to False at the start of every ValidateField call.
    ''' </summary>
    Public bToremoverefDocNumber As Boolean = False
    ''' <summary>
    ''' Set to True by ValidateField when the single referentDocumentDT element trims to an empty
    ''' string, and reset to False at the start of every ValidateField call.
    ''' </summary>
    Public bToremoverefDocDT As Boolean = False

    ''' <summary>
    ''' Checks a four-character PIN against the secure element and returns a four-digit status
    ''' string. On acceptance it stores the PIN in _PIN, closes any open frmCertPWD window, replaces
    ''' the reader and card monitors and refreshes SE_VERSION. Every path where the length check or
    ''' the card rejects the PIN clears _PIN, so ResponseFromPOSRequest refuses to sign until a
    ''' later call succeeds.
    ''' </summary>
    Public Function VerifyPINfromPOS(ByVal sPIN As String, Optional bToShowAlerts As Boolean = False)
        ' Empty or wrong-length input is rejected before the card is touched, e.g. "12345" (five
        ' characters) returns "1300" without calling VerifyPin.
        If sPIN = "" Or sPIN.Length <> 4 Then
            _PIN = ""
            Return "1300"
        End If
        Dim oESDC As New ESDCFixture
        ' VerifyPin answers with a byte array; the code treats a first byte of 0 as acceptance,
        ' and a two-byte answer carries a detail byte in its second position that is mapped
        ' further down.
        Dim test As Byte() = oESDC.VerifyPin(sPIN, False)
        oESDC.Dispose()
        If test(0) = &H0 Then
            _PIN = sPIN

            ' When ProveriAPDUExportCertificate returns True, the whole process ends with exit
            ' code 1 right after the PIN was accepted.
            If oESDC.ProveriAPDUExportCertificate() Then
                Environment.Exit(1)
            End If

            ' On the tray's thread, which opens and closes the windows that OpenForms lists.
            frmAlert.UiThread.Send(Sub(state)
                                       ' OpenForms is looked up by the form name "frmCertPWD", so
                                       ' only that window is closed; when none is open nothing
                                       ' happens.
                                       If Application.OpenForms.OfType(Of frmCertPWD)().Any Then
                                           Application.OpenForms("frmCertPWD").Close()
                                       End If
                                   End Sub, Nothing)

            ' Each accepted PIN replaces both monitor instances, so no ReaderMonitor or
            ' CardsMonitor from before this PIN check is kept.
            _ReaderMonitor = Nothing
            _CardsMonitor = Nothing

            _ReaderMonitor = New ReaderMonitor()
            _CardsMonitor = New CardsMonitor()

            Dim sVrati As String = ""
            ' RecreateMe must answer "2" for the PIN step to finish with "0100"; any other answer
            ' returns "2200" even though _PIN has already been stored above.
            sVrati = oESDC.RecreateMe()
            oESDC.Dispose()

            If sVrati = "2" Then
                ' Only the construction of DBCreator with False matters here; the instance is not
                ' kept.
                Dim ForceUpdate As New DBCreator(False)

                ' The success alert is queued only when the caller passed bToShowAlerts as True.
                If bToShowAlerts Then oAlerts.Enqueue(New AlertBase("ESDC Socket PIN", frmAlert.enmType.eProvera, "POS je obezbedio validan PIN" & vbCrLf & "SE je verifikovan.", Color.Yellow, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))

                Dim oESDCNew As New ESDCFixture
                ' Every '0' character is stripped from the version text before it is stored in
                ' SE_VERSION, wherever it occurs in the string.
                SE_VERSION = oESDCNew.SecureElemntVersionOnTimer().Replace("0", "")
                oESDCNew.Dispose()

                Return "0100"
            Else
                Return "2200"
            End If
        Else
            ' A first byte of 0x62 returns "1300" and leaves the main parameters in place, unlike
            ' the failure paths below, which also call setMainParamsToNothing.
            If test(0) = &H62 Then
                _PIN = ""
                Return "1300"
            End If
            _PIN = ""
            setMainParamsToNothing()
            ' A two-byte answer is mapped by its second byte, and only when oSEAlerts has that
            ' byte as a key: 0x02 gives "2100", 0x10 "2110", 0x07 "2210". ResponseFromPOSRequest
            ' pairs the same codes with the texts Pin Not OK, Card Locked and SE Locked. Any other
            ' byte or answer length gives "2200".
            If test.Length = 2 Then
                If oSEAlerts.ContainsKey(test(1)) Then
                    Select Case test(1)
                        Case &H2
                            Return "2100"
                        Case &H10
                            Return "2110"
                        Case &H7
                            Return "2210"
                        Case Else
                            Return "2200"
                    End Select
                Else
                    Return "2200"
                End If
            Else
                Return "2200"
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks a POS invoice request in JSON form and returns every problem found as a run of ",
    ''' code name" entries, e.g. ",2800 invoiceType,2805 invoice.items[0].quantity"; an empty string
    ''' means no check added an entry. Spaces inside a returned name are written as '#', so each
    ''' entry stays one code and one name separated by a single space. It also sets
    ''' bToremoverefDocNumber, bToremoverefDocDT, iomitQRCodeGen and iomitTextualRepresentation,
    ''' which ResponseFromPOSRequest and other code read later.
    ''' </summary>
    Public Function ValidateField(ByVal sXML As String) As String
        bToremoverefDocNumber = False
        bToremoverefDocDT = False
        ' Input with fewer than two non-blank characters cannot hold even "{}", so it stops here
        ' with the single entry ", 2806 root".
        If sXML.Trim.Length < 2 Then
            Return ", 2806 " & "root".Replace(" ", "#")
        End If

        Dim postaviMiNazivEL As JToken
        Try
            ' The parsed tree goes through JsonHelper.RemoveEmptyChildren and is written back as
            ' indented text; text that does not parse ends with one 2806 entry.
            postaviMiNazivEL = JsonHelper.RemoveEmptyChildren(JToken.Parse(sXML))
            sXML = postaviMiNazivEL.ToString(Newtonsoft.Json.Formatting.Indented)
        Catch ex As Exception
            Return ", 2806 " & "Invalid Data Format".Replace(" ", "#")
        End Try

        Dim xmlDOC As New XmlDocument
        ' DefaultSettings is process-wide in Json.NET: from here on, every JsonConvert call
        ' without explicit settings parses floats as Decimal, until ResponseFromPOSRequest
        ' replaces the settings with an object that sets only Formatting.
        JsonConvert.DefaultSettings = Function() New JsonSerializerSettings With {
            .FloatParseHandling = FloatParseHandling.Decimal
        }
        ' All CR and LF characters are removed; the indentation spaces stay, which JSON parsing
        ' ignores.
        sXML = sXML.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "")
        Try
            ' Wrapping the request in a 'root' property gives the XML a single document element.
            ' Json.NET turns each JSON array into repeated sibling elements, so a payment array of
            ' three objects becomes three <payment> elements and a labels array becomes repeated
            ' <labels> children, which is what all the Count checks below rely on.
            xmlDOC.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & sXML.Replace(vbCrLf, "") & "}").OuterXml)
        Catch ex As Newtonsoft.Json.JsonReaderException
            ' A reader error returns the JSON path of the bad token without the 'root.' prefix
            ' added by the wrapper, e.g. 'root.items[0].quantity' becomes 'items[0].quantity'.
            Return ", 2806 " & CType(ex, Newtonsoft.Json.JsonReaderException).Path.Replace("root.", "")
        End Try

        Dim sSadrzajem As String = xmlDOC.InnerXml
        ' The lazy pattern matches each tag from '<' to the next '>' and lowercases only that
        ' text, so element names become lowercase while values keep their case; this is why every
        ' lookup below uses lowercase names such as "invoiceType".ToLower.
        Dim output As String = System.Text.RegularExpressions.Regex.Replace(sSadrzajem, "<(.|\n)*?>", Function(m As System.Text.RegularExpressions.Match) m.Value.ToLower)

        xmlDOC = New XmlDocument
        xmlDOC.LoadXml(output)

        Dim srtJSON As Newtonsoft.Json.Linq.JObject
        Try
            ' Text that parses but does not cast to JObject also ends here with a single 2806
            ' entry.
            srtJSON = CType(JsonConvert.DeserializeObject(sXML), Newtonsoft.Json.Linq.JObject)
        Catch ex As Exception
            Return ", 2806 " & "Invalid Data Format".Replace(" ", "#")
        End Try

        Dim sVrati As String = ""

        'cashier
        Dim oEX As XmlNodeList = xmlDOC.GetElementsByTagName("cashier")
        ' cashier is optional: absent or empty passes, more than 50 characters adds 2804, and more
        ' than one element adds 2808.
        If oEX.Count = 1 Then
            If oEX(0).InnerText = "" Then
            Else
                If oEX(0).InnerText.Length > 50 Then
                    sVrati &= ",2804 cashier"
                End If
            End If
        Else
            If oEX.Count = 0 Then
            Else
                sVrati &= ",2808 cashier"
            End If
        End If
        'extension invoice type
        Dim bCopy As Boolean = False
        ' bCopy records whether a referent document is required further down; a numeric
        ' invoiceType of 2 or the text 'copy' sets it here, and the transactionType check can set
        ' it next.
        oEX = xmlDOC.GetElementsByTagName("invoiceType".ToLower)
        If oEX.Count = 1 Then
            ' A numeric invoiceType must lie in 0..5, e.g. 7 adds 2804; a text value is matched in
            ' lowercase against the values of oInvoiceType. A missing element adds 2800 and a
            ' repeated one 2808.
            If IsNumeric(oEX(0).InnerText) Then
                If CType(oEX(0).InnerText, Integer) < 0 Or CType(oEX(0).InnerText, Integer) > 5 Then
                    sVrati &= ",2804 invoiceType"
                Else
                    If oEX(0).InnerText.ToString = "2" Or oEX(0).InnerText = "copy" Then bCopy = True
                End If
            Else
                If Not oInvoiceType.ContainsValue(oEX(0).InnerText.ToLower) Then
                    sVrati &= ",2804 invoiceType"
                Else
                    If oEX(0).InnerText.ToLower = "copy" Then bCopy = True
                End If
            End If

        Else
            If oEX.Count = 0 Then
                sVrati &= ",2800 invoiceType"
            Else
                sVrati &= ",2808 invoiceType"
            End If
        End If

        oEX = xmlDOC.GetElementsByTagName("transactionType".ToLower)
        If oEX.Count = 1 Then
            ' A numeric transactionType other than 0, or a text one other than 'sale', also sets
            ' bCopy unless invoiceType already did. An out-of-range number adds 2804, while an
            ' unknown text adds 2805.
            If IsNumeric(oEX(0).InnerText) Then
                If CType(oEX(0).InnerText, Integer) < 0 Or CType(oEX(0).InnerText, Integer) > 5 Then
                    sVrati &= ",2804 transactionType"
                Else
                    If Not bCopy Then bCopy = CType(oEX(0).InnerText, Integer) <> 0
                End If
            Else
                If Not oTransactionTypeFull.ContainsValue(oEX(0).InnerText.ToLower) Then
                    sVrati &= ",2805 transactionType"
                Else
                    If Not bCopy Then bCopy = oEX(0).InnerText.ToLower <> "sale"
                End If
            End If

        Else
            If oEX.Count = 0 Then
                sVrati &= ",2800 transactionType"
            Else
                sVrati &= ",2808 transactionType"
            End If
        End If
        Dim dTotalAmount As Decimal = 0
        '   #PAYMENT
        oEX = xmlDOC.GetElementsByTagName("payment")
        If oEX.Count = 0 Then
            sVrati &= ",2800 paymentType"
        Else
            If oEX.Count > 11111111 Then
                sVrati &= ",2808 payment"
            Else
                For i = 0 To oEX.Count - 1

                    ' amount must occur exactly once in each payment: none adds 2800, several add
                    ' 2808, and a single value must pass IsNumeric or 2805 is added.
                    If oEX(i).SelectNodes("amount").Count = 0 Then
                        sVrati &= ",2800 payment[" & i & "].amount"

                    End If
                    If oEX(i).SelectNodes("amount").Count > 1 Then
                        sVrati &= ",2808 payment[" & i & "].amount"

                    End If
                    If oEX(i).SelectNodes("amount").Count = 1 Then
                        If Not IsNumeric(oEX(i)("amount").InnerText) Then
                            sVrati &= ",2805 payment[" & i & "].amount"
                        Else
                            ' Two separate limits apply: the result of NumberOfDecimalPlaces with
                            ' False may not exceed 3 and the result with True may not exceed 14.
                            ' Both breaches add 2801, so one amount can add two entries.
                            If NumberOfDecimalPlaces(oEX(i)("amount".ToLower).InnerText, False) > 3 Then
                                sVrati &= ",2801 payment[" & i & "].amount"
                            End If
                            If NumberOfDecimalPlaces(oEX(i)("amount".ToLower).InnerText, True) > 14 Then
                                sVrati &= ",2801 payment[" & i & "].amount"
                            End If
                            ' Payment amounts are added into dTotalAmount; a value that fails the
                            ' Double conversion is left out of the sum without an entry.
                            Try
                                dTotalAmount = dTotalAmount + CType((oEX(i)("amount".ToLower).InnerText), Double)
                            Catch ex As Exception

                            End Try


                        End If
                    End If


                    If oEX(i).SelectNodes("paymentType".ToLower).Count = 0 Then
                        sVrati &= ",2800 payment[" & i & "].paymentType"
                    End If
                    If oEX(i).SelectNodes("paymentType".ToLower).Count > 1 Then
                        sVrati &= ",2808 payment[" & i & "].paymentType"
                    End If
                    If oEX(i).SelectNodes("paymentType".ToLower).Count = 1 Then
                        ' A numeric paymentType must be a key of oPaymentType, a text one a
                        ' lowercase key of oPaymentTyper; either miss adds 2805, and a missing or
                        ' repeated paymentType adds 2800 or 2808.
                        If IsNumeric(oEX(i)("paymentType".ToLower).InnerText) Then
                            If Not oPaymentType.ContainsKey(CType(oEX(i)("paymentType".ToLower).InnerText, Integer)) Then
                                sVrati &= ",2805 payment[" & i & "].paymentType"
                            End If
                        Else
                            If Not oPaymentTyper.ContainsKey(oEX(i)("paymentType".ToLower).InnerText.ToLower) Then
                                sVrati &= ",2805 payment[" & i & "].paymentType"
                            End If
                        End If
                    End If

                Next
            End If
        End If

        'Refend doc number
        oEX = xmlDOC.GetElementsByTagName("referentDocumentNumber".ToLower)
        ' A single referentDocumentNumber longer than 50 trimmed characters adds 2805. A value
        ' that splits on '-' into exactly three parts, such as 'AB-CD-12', passes even when a part
        ' is empty; a blank value only sets bToremoverefDocNumber, and any other value adds 2805.
        If oEX.Count = 1 Then
            If oEX(0).InnerText.Trim.Length > 50 Then
                sVrati &= ",2805 referentDocumentNumber"
            End If
            If oEX(0).InnerText.Trim.Split("-").Length = 3 Then
                If oEX(0).InnerText.Trim.Split("-")(0) = "" Or oEX(0).InnerText.Trim.Split("-")(1) = "" Or oEX(0).InnerText.Trim.Split("-")(2).Trim = "" Then
                Else
                End If
            Else
                If oEX(0).InnerText.Trim = "" Then
                    bToremoverefDocNumber = True
                Else
                    sVrati &= ",2805 referentDocumentNumber"
                End If
                If oEX(0).InnerText.Trim = "asdafa" Then
                    sVrati &= ",2805 referentDocumentNumber"
                Else
                End If

            End If
        Else
            ' A repeated element adds 2808; a missing one is required only when bCopy is set, e.g.
            ' transactionType 1 without a referent number adds '2800 referentDocumentNumber'.
            If oEX.Count > 1 Then
                sVrati &= ",2808 referentDocumentNumber"
            ElseIf oEX.Count = 0 And bCopy Then
                sVrati &= ",2800 referentDocumentNumber"
            End If
        End If

        oEX = xmlDOC.GetElementsByTagName("referentDocumentDT".ToLower)
        ' A blank referentDocumentDT sets bToremoverefDocDT. A missing one is required under
        ' bCopy, but its 2800 entry is suppressed when any referentDocumentNumber entry has
        ' already been added, so that case is reported once.
        If oEX.Count = 1 Then
            If oEX(0).InnerText.Trim = "" Then bToremoverefDocDT = True
        Else
            If oEX.Count > 1 Then
            Else
                If oEX.Count = 0 And bCopy Then
                    If sVrati.Contains("referentDocumentNumber") Then

                    Else
                        sVrati &= ",2800 referentDocumentDT"
                    End If

                End If

            End If
        End If
        '   #ITEMS 
        oEX = xmlDOC.GetElementsByTagName("items")
        ' dTotalItemTotalAmount sums the items' totalAmount values the same way dTotalAmount sums
        ' the payment amounts.
        Dim dTotalItemTotalAmount As Decimal = 0
        If oEX.Count = 0 Then
            sVrati &= ",2800 items"
        Else
            ' Each <items> element is one invoice line; its errors are named invoice.items[i],
            ' where i counts items elements across the whole document.
            For i = 0 To oEX.Count - 1
                ' #items
                If oEX(i).SelectNodes("gtin").Count = 1 Then
                    ' gtin is optional; a non-empty value must have 8 to 14 characters, e.g. a
                    ' 7-character code adds 2805, and more than one gtin adds 2808.
                    If oEX(i).SelectNodes("gtin")(0).InnerText = "" Then
                    Else
                        If oEX(i).SelectNodes("gtin")(0).InnerText.Length < 8 Or oEX(i).SelectNodes("gtin")(0).InnerText.Length > 14 Then
                            sVrati &= ",2805 invoice.items[" & i & "].gtin"
                        End If
                    End If
                Else
                    If oEX(i).SelectNodes("gtin").Count > 0 Then
                        sVrati &= ",2808 invoice.items[" & i & "].gtin"
                    End If

                End If

                ' #items quantity
                If oEX(i).SelectNodes("quantity").Count = 0 Then
                    sVrati &= ",2800 invoice.items[" & i & "].quantity"
                Else
                    ' A single quantity must be numeric and greater than zero, e.g. 0 or -2 adds
                    ' 2805. Too many places by NumberOfDecimalPlaces adds 2803 here rather than
                    ' the 2801 used for amounts, and the 14-digit limit still adds 2801; no
                    ' quantity adds 2800 and several add 2808.
                    If oEX(i).SelectNodes("quantity").Count = 1 Then
                        If Not IsNumeric(oEX(i)("quantity").InnerText) Then
                            sVrati &= ",2805 invoice.items[" & i & "].quantity"
                        Else
                            If NumberOfDecimalPlaces(oEX(i)("quantity".ToLower).InnerText, False) > 3 Then
                                sVrati &= ",2803 invoice.items[" & i & "].quantity"
                            End If
                            If NumberOfDecimalPlaces(oEX(i)("quantity".ToLower).InnerText, True) > 14 Then
                                sVrati &= ",2801 invoice.items[" & i & "].quantity"
                            End If
                            If CType((oEX(i)("quantity").InnerText), Double) <= 0 Then
                                sVrati &= ",2805 invoice.items[" & i & "].quantity"
                            End If
                        End If
                    Else
                        sVrati &= ",2808 invoice.items[" & i & "].quantity"
                    End If
                End If


                'unitPrice
                If oEX(i).SelectNodes("unitPrice".ToLower).Count = 0 Then
                    sVrati &= ",2800 invoice.items[" & i & "].unitPrice"
                Else
                    ' unitPrice allows at most two places by NumberOfDecimalPlaces, one fewer than
                    ' amounts and quantities, and has no sign check.
                    If oEX(i).SelectNodes("unitPrice".ToLower).Count = 1 Then
                        If Not IsNumeric(oEX(i)("unitPrice".ToLower).InnerText) Then
                            sVrati &= ",2805 invoice.items[" & i & "].unitPrice"
                        Else
                            If NumberOfDecimalPlaces(oEX(i)("unitPrice".ToLower).InnerText, False) > 2 Then
                                sVrati &= ",2801 invoice.items[" & i & "].unitPrice"
                            End If
                            If NumberOfDecimalPlaces(oEX(i)("unitPrice".ToLower).InnerText, True) > 14 Then
                                sVrati &= ",2801 invoice.items[" & i & "].unitPrice"
                            End If
                        End If
                    Else
                        sVrati &= ",2808 invoice.items[" & i & "].unitPrice"
                    End If
                End If
                'totalAmount

                If oEX(i).SelectNodes("totalAmount".ToLower).Count = 0 Then
                    sVrati &= ",2800 invoice.items[" & i & "].totalAmount"
                Else
                    ' totalAmount follows the payment amount rules (three places, fourteen digits)
                    ' and is summed into dTotalItemTotalAmount, skipping a value that fails
                    ' conversion.
                    If oEX(i).SelectNodes("totalAmount".ToLower).Count = 1 Then
                        If Not IsNumeric(oEX(i)("totalAmount".ToLower).InnerText) Then
                            sVrati &= ",2805 invoice.items[" & i & "].totalAmount"
                        Else
                            If NumberOfDecimalPlaces(oEX(i)("totalAmount".ToLower).InnerText, False) > 3 Then
                                sVrati &= ",2801 invoice.items[" & i & "].totalAmount"

                            End If
                            If NumberOfDecimalPlaces(oEX(i)("totalAmount".ToLower).InnerText, True) > 14 Then
                                sVrati &= ",2801 invoice.items[" & i & "].totalAmount"

                            End If
                            Try
                                dTotalItemTotalAmount = dTotalItemTotalAmount + CType((oEX(i)("totalAmount".ToLower).InnerText), Double)
                            Catch ex As Exception

                            End Try

                        End If
                    Else
                        sVrati &= ",2808 invoice.items[" & i & "].totalAmount"
                    End If
                End If

                'items name
                If oEX(i).SelectNodes("name").Count = 0 Then
                    sVrati &= ",2805 invoice.items[" & i & "].name"
                Else
                    ' A missing name adds 2805 rather than the 2800 used elsewhere; a blank one
                    ' adds both 2805 and 2803, since its trimmed length is 0; more than 2048
                    ' characters adds 2803.
                    If oEX(i).SelectNodes("name").Count > 1 Then
                        sVrati &= ",2808 invoice.items[" & i & "].name"
                    Else
                        If oEX(i)("name".ToLower).InnerText.Trim = "" Then
                            sVrati &= ",2805 invoice.items[" & i & "].name"
                        End If
                        If oEX(i)("name".ToLower).InnerText.Trim.Length < 1 Or oEX(i)("name".ToLower).InnerText.Trim.Length > 2048 Then
                            sVrati &= ",2803 invoice.items[" & i & "].name"
                        End If
                    End If
                End If
                'Labels 
                Dim bLabela = False
                ' iCount numbers only the labels children, so the index in '2310
                ' invoice.items[0].labels[1]' is the position within the labels array, not among
                ' all child elements of the item.
                Dim iCount As Integer = 0
                For j = 0 To oEX(i).ChildNodes.Count - 1
                    If oEX(i).ChildNodes(j).Name = "labels" Then
                        bLabela = True
                        ' Labels are compared in uppercase against the keys of oTaxRatesPortal,
                        ' the same cache ResponseFromPOSRequest uses for tax rates, so an unknown
                        ' label is reported here before any signing.
                        If Not oTaxRatesPortal.ContainsKey(oEX(i).ChildNodes(j).InnerText.ToUpper) Then
                            sVrati &= ",2310 invoice.items[" & i & "].labels[" & iCount & "]"
                        End If
                        iCount += 1
                    End If
                Next

                ' An item without a single labels child adds 2800 for its labels.
                If bLabela = False Then
                    sVrati &= ",2800 invoice.items[" & i & "].labels"
                End If
            Next
        End If

        ' Both omit flags are reset on each call that gets past the parsing steps, so a request
        ' without options leaves them at 0 rather than at the previous request's values.
        iomitTextualRepresentation = 0
        iomitQRCodeGen = 0

        oEX = xmlDOC.GetElementsByTagName("options")
        ' With one options element, two layouts are read. If its text is blank, the flags are
        ' looked up anywhere in the document; otherwise they are read as its direct children,
        ' where a repeated flag adds 2808. In both cases a flag must be numeric 0 or 1: 2 adds
        ' 2804 and 'yes' adds 2805, and a valid value is stored, e.g. '1' sets iomitQRCodeGen to
        ' 1. Several options elements add 2808.
        If oEX.Count = 1 Then
            If oEX(0).InnerText.Trim = "" Then
                Dim oOptBool As XmlNodeList = xmlDOC.GetElementsByTagName("omitQRCodeGen".ToLower)
                If oOptBool.Count = 1 Then

                    If IsNumeric(oOptBool(0).InnerText) Then
                        ' The string is compared with numbers through late-bound conversion, so
                        ' the text '1' passes as 1 and is then assigned to the Integer flag.
                        If oOptBool(0).InnerText > 1 Or oOptBool(0).InnerText < 0 Then
                            sVrati &= ",2804 invoice.options.omitQRCodeGen"
                        Else
                            iomitQRCodeGen = oOptBool(0).InnerText
                        End If
                    Else
                        sVrati &= ",2805 invoice.options.omitQRCodeGen"
                    End If
                End If
                oOptBool = xmlDOC.GetElementsByTagName("omitTextualRepresentation".ToLower)
                If oOptBool.Count = 1 Then
                    If IsNumeric(oOptBool(0).InnerText) Then
                        If oOptBool(0).InnerText > 1 Or oOptBool(0).InnerText < 0 Then
                            sVrati &= ",2804 invoice.options.omitTextualRepresentation"
                        Else
                            iomitTextualRepresentation = oOptBool(0).InnerText
                        End If
                    Else
                        sVrati &= ",2805 invoice.options.omitTextualRepresentation"
                    End If

                End If
            Else
                If oEX(0).SelectNodes("omitQRCodeGen".ToLower).Count > 1 Then
                    sVrati &= ",2808 invoice.options.omitQRCodeGen"
                Else
                    If oEX(0).SelectNodes("omitQRCodeGen".ToLower).Count = 1 Then
                        If IsNumeric(oEX(0)("omitQRCodeGen".ToLower).InnerText) Then
                            If oEX(0)("omitQRCodeGen".ToLower).InnerText > 1 Or oEX(0)("omitQRCodeGen".ToLower).InnerText < 0 Then
                                sVrati &= ",2804 invoice.options.omitQRCodeGen"
                            Else
                                iomitQRCodeGen = oEX(0)("omitQRCodeGen".ToLower).InnerText
                            End If
                        Else
                            sVrati &= ",2805 invoice.options.omitQRCodeGen"
                        End If

                    End If
                End If
                If oEX(0).SelectNodes("omitTextualRepresentation".ToLower).Count > 1 Then
                    sVrati &= ",2808 invoice.options.omitTextualRepresentation"
                Else
                    If oEX(0).SelectNodes("omitTextualRepresentation".ToLower).Count = 1 Then
                        If IsNumeric(oEX(0)("omitTextualRepresentation".ToLower).InnerText) Then
                            If oEX(0)("omitTextualRepresentation".ToLower).InnerText > 1 Or oEX(0)("omitTextualRepresentation".ToLower).InnerText < 0 Then
                                sVrati &= ",2804 invoice.options.omitTextualRepresentation"
                            Else
                                iomitTextualRepresentation = oEX(0)("omitTextualRepresentation".ToLower).InnerText
                            End If
                        Else
                            sVrati &= ",2805 invoice.options.omitTextualRepresentation"
                        End If

                    End If
                End If

            End If
        Else
            If oEX.Count > 1 Then
                sVrati &= ",2808 invoice.options"
            End If
        End If

        ' invoiceNumber is optional; when present it may appear once and hold at most 60
        ' characters after trimming.
        oEX = xmlDOC.GetElementsByTagName("invoiceNumber".ToLower)
        If oEX.Count > 1 Then
            sVrati &= ",2808 invoiceNumber"
        Else
            If oEX.Count = 1 Then
                If xmlDOC.GetElementsByTagName("invoiceNumber".ToLower)(0).InnerText.Trim.Length > 60 Then
                    sVrati &= ",2805 invoiceNumber"
                End If
            End If
        End If
        'buyerId
        'buyerCostCenterId
        Dim bbuyerId As Boolean = False
        ' bbuyerId becomes True only for a single buyerId of at most 20 trimmed characters, blank
        ' included; buyerCostCenterId below is accepted only in that case.
        oEX = xmlDOC.GetElementsByTagName("buyerId".ToLower)
        If oEX.Count = 0 Then
        Else
            If oEX.Count > 1 Then
                sVrati &= ",2808 buyerId"
            Else
                If oEX(0).InnerText.Trim.Length > 20 Then
                    sVrati &= ",2805 buyerId"
                Else
                    bbuyerId = True
                    If oEX(0).InnerText.Trim = "" Then
                    Else
                        bbuyerId = True
                    End If
                End If
            End If
        End If

        ' A buyerCostCenterId without a valid buyerId adds '2805 buyerId', naming the buyer field
        ' rather than the cost-center field. With a valid buyer, it may appear once and hold at
        ' most 50 untrimmed characters, otherwise 2808 or 2801.
        oEX = xmlDOC.GetElementsByTagName("buyerCostCenterId".ToLower)
        If oEX.Count = 0 Then
        Else
            If bbuyerId Then
                If oEX.Count > 1 Then
                    sVrati &= ",2808 buyerCostCenterId"
                Else
                    If oEX(0).InnerText.Length > 50 Then
                        sVrati &= ",2801 buyerCostCenterId"
                    Else
                        If oEX(0).InnerText.Trim = "  " Then
                        End If
                    End If
                End If

            Else
                sVrati &= ",2805 buyerId"
            End If
        End If
        '# dateAndTimeOfIssue
        oEX = xmlDOC.GetElementsByTagName("dateAndTimeOfIssue".ToLower)
        ' dateAndTimeOfIssue is optional; a single value must pass IsDate, which reads dates in
        ' the current culture's formats, and a repeated element adds 2808.
        If oEX.Count = 0 Then
        Else
            If oEX.Count > 1 Then
                sVrati &= ",2808 dateAndTimeOfIssue"
            Else
                If IsDate(oEX(0).InnerText) Then
                    Dim sss As New SQLLManipulation
                    Dim dDat As Date = sss.GetLastDateESDC()
                    If CType(oEX(0).InnerText, Date) > Now Then
                    Else
                    End If
                Else
                    sVrati &= ",2805 dateAndTimeOfIssue"
                End If
            End If
        End If
        If (dTotalItemTotalAmount > dTotalAmount) And ((dTotalItemTotalAmount - dTotalAmount) > dKorekcijaRacuna) Then
        End If
        ' Entries come back in check order; a request with no problems returns an empty string.
        Return sVrati

    End Function

    ''' <summary>
    ''' Signs one POS request and returns the fiscal response JSON, or an error string: ',2100
    ''' Pin#Not#OK' without a stored PIN, a secure-element code, the 9924 entry when
    ''' ProveraESDC_putanje fails, or '1999' when anything inside the main Try throws. Along the way
    ''' it writes QR_ESDC.gif and an encrypted record of request and response. Elements such as
    ''' transactionType, invoiceType and each item's totalAmount are read without checks, and the
    ''' omit flags ValidateField set decide what is removed from the returned JSON.
    ''' </summary>
    Public Function ResponseFromPOSRequest(ByVal sPOSRequest As String, Optional ByVal iNumber As Integer = 0) As String
        ' RUNTIMER is cleared and the thread waits 500 ms; when RUNESDC is set, BW.CancelAsync
        ' only requests cancellation of the worker, and the further 300 ms sleep is the only wait
        ' for it here.
        RUNTIMER = False
        System.Threading.Thread.Sleep(500)
        If RUNESDC Then
            BW.CancelAsync()
            System.Threading.Thread.Sleep(300)
        End If


        Dim masterLast As New SQLLManipulation
        ' masterLast is kept for the end of the method, where it registers the encrypted record
        ' through AddNeposlat.
        Dim dtLast As Date = masterLast.GetLastDateESDC()

        Dim oESDC As ESDCFixture = Nothing
        ' A PIN must already be stored by VerifyPINfromPOS; without one an alert is queued and the
        ' request stops with the 2100 entry.
        If _PIN = "" Then
            oAlerts.Enqueue(New AlertBase("PIN", frmAlert.enmType.ePIN, "Morate uneti validan PIN.", Color.Red, "", frmAlert.enmTipSlike.eNone, frmAlert.enmActionAfther.eMedium))
            Return ",2100 Pin#Not#OK"
        Else
            oESDC = New ESDCFixture(1)
            ' RecreateMe must answer "2" to continue; an answer starting with "0" becomes ',2220
            ' SE#Communication#Failed', and any other answer goes back to the caller unchanged.
            ' This oESDC instance is used later for SignInvoice and ExportTaxCorePublicKey.
            Dim sVrati As String = oESDC.RecreateMe()
            If sVrati = "2" Then
            Else
                If sVrati.StartsWith("0") Then
                    Return ",2220 SE#Communication#Failed"
                Else
                    Return sVrati
                End If
            End If
        End If

        ' ProveraESDC_putanje(False) must succeed before signing; otherwise the 9924 entry with
        ' its text from oCustomErrors is returned.
        If ProveraESDC_putanje(False) = False Then Return ",9924 " & oCustomErrors(9924)

        ' This progress marker is written before the Try, so if LOG/w.txt cannot be appended to,
        ' the exception reaches the caller instead of ending in '1999'.
        System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww" & "1")

        Try

            ' The request template file must exist in the application folder, otherwise the read
            ' throws and the request ends with '1999'.
            Dim sXMLUNEMPTY As String = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "/InvoiceFiscalizationRequest.txt")

            ' sPOSREquestCopy keeps the caller's JSON as sent, since sPOSRequest is wrapped next;
            ' the copy later becomes the 'request' part of the encrypted record.
            Dim sPOSREquestCopy As String = sPOSRequest

            ' Same 'root' wrapping as in ValidateField, so JSON arrays become repeated elements
            ' such as several <items> and <labels>.
            sPOSRequest = "{'root': " & sPOSRequest & "}"

            Dim oDocPRINTAJ As New XmlDocument
            If sPOSRequest <> "" Then
                oDocPRINTAJ.LoadXml(JsonConvert.DeserializeXmlNode(sPOSRequest).OuterXml)
            Else
            End If

            Dim sSadrzajem As String = oDocPRINTAJ.InnerXml
            ' Tags are lowercased exactly as in ValidateField, so every lookup below uses
            ' lowercase element names while values keep their case.
            Dim output As String = System.Text.RegularExpressions.Regex.Replace(sSadrzajem, "<(.|\n)*?>", Function(m As System.Text.RegularExpressions.Match) m.Value.ToLower)

            oDocPRINTAJ = New XmlDocument
            oDocPRINTAJ.LoadXml(output)
            Logger.Log("a1")

            Dim dInvoiceTotalAmount As Decimal = 0

            Dim sTaxItems As String = ""

            ' ooTaxItems accumulates tax per label across all items; oTotalTax accumulates the
            ' rounded tax per category ID from oTaxCategoryCategoryId and is handed to
            ' SignInvoice.
            Dim ooTaxItems As New SortedList(Of String, Decimal)
            Dim sTotalTaxItems As String = ""
            Dim dTotalTax As Decimal = 0
            Dim sOneTaxItems As String = ""

            Dim oTotalTax As New SortedList(Of Integer, Decimal)

            Dim iTransactionType As Integer = 0
            Dim iInvoiceType As Integer = 0
            ' Both type fields accept either a number or a name; names are lowercased and turned
            ' into numbers through oTransactionTypeFullR and oInvoiceTypeR. The numbers drive the
            ' minus sign, the journal header and banners, and two bytes of the verification URL.
            If IsNumeric((oDocPRINTAJ.GetElementsByTagName("transactionType".ToLower))(0).InnerText) Then
                iTransactionType = CType((oDocPRINTAJ.GetElementsByTagName("transactionType".ToLower))(0).InnerText, Integer)
            Else
                iTransactionType = oTransactionTypeFullR(CType((oDocPRINTAJ.GetElementsByTagName("transactionType".ToLower))(0).InnerText, String).ToLower)
            End If


            If IsNumeric((oDocPRINTAJ.GetElementsByTagName("invoiceType".ToLower))(0).InnerText) Then
                iInvoiceType = CType((oDocPRINTAJ.GetElementsByTagName("invoiceType".ToLower))(0).InnerText, Integer)
            Else
                iInvoiceType = oInvoiceTypeR(CType((oDocPRINTAJ.GetElementsByTagName("invoiceType".ToLower))(0).InnerText, String).ToLower)
            End If
            Logger.Log("a2")
            Dim sMinusZaRefund As String = ""
            ' Transaction type 1 prints each item total with a leading '-' in the journal; the
            ' amounts passed to SignInvoice stay as sent.
            If iTransactionType = 1 Then sMinusZaRefund = "-"
            Dim sinvoiceNumber As String = ""
            Dim srefdoc As String = ""
            Dim srefDT As String = ""
            Dim scashier As String = ""
            Dim sdateAndTimeOfIssue As String = ""
            ' Optional header values are taken only when exactly one element exists; otherwise
            ' they stay empty and their journal lines are left out.
            If oDocPRINTAJ.GetElementsByTagName("referentDocumentNumber".ToLower).Count = 1 Then
                srefdoc = oDocPRINTAJ.GetElementsByTagName("referentDocumentNumber".ToLower)(0).InnerText
            End If
            If oDocPRINTAJ.GetElementsByTagName("InvoiceNumber".ToLower).Count = 1 Then
                sinvoiceNumber = oDocPRINTAJ.GetElementsByTagName("InvoiceNumber".ToLower)(0).InnerText.Trim
            End If

            If oDocPRINTAJ.GetElementsByTagName("referentDocumentDT".ToLower).Count = 1 Then
                srefDT = oDocPRINTAJ.GetElementsByTagName("referentDocumentDT".ToLower)(0).InnerText.Trim
            End If
            If oDocPRINTAJ.GetElementsByTagName("Cashier".ToLower).Count = 1 Then
                scashier = oDocPRINTAJ.GetElementsByTagName("Cashier".ToLower)(0).InnerText.Trim
            End If
            If oDocPRINTAJ.GetElementsByTagName("dateAndTimeOfIssue".ToLower).Count = 1 Then
                sdateAndTimeOfIssue = oDocPRINTAJ.GetElementsByTagName("dateAndTimeOfIssue".ToLower)(0).InnerText
            End If

            Dim sItemsJournalText As String = ""

            Dim bReturn As Boolean = False
            Dim j As Integer = 0


            ' Per item, the total is added to dInvoiceTotalAmount before any fixed-amount tax is
            ' taken off it, so the invoice total is always the sum of the item totals as sent.
            For i = 0 To oDocPRINTAJ.GetElementsByTagName("items".ToLower).Count - 1

                dInvoiceTotalAmount = dInvoiceTotalAmount + CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, Double)
                Dim dDecimalStopedCeo As Decimal = CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, Double)
                Dim iLabelClas As New List(Of Integer)
                Dim oStopaOtvorena As New SortedList(Of String, Decimal)
                Dim oStopaOtvorenaPriznata As New SortedList(Of String, Decimal)


                Dim sPrintStopaNames As String = ""

                ' Each labels child is looked up in oTaxRatesPortalElse, whose value has the form
                ' 'categoryName#categoryType'; the part after '#' goes into iLabelClas. The same
                ' label twice on one item makes SortedList.Add throw, which ends the request with
                ' '1999'.
                For j = 0 To oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectNodes("labels").Count - 1
                    Dim sTaStopa As String = oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectNodes("labels")(j).InnerText.ToUpper
                    sPrintStopaNames &= ", " & sTaStopa
                    iLabelClas.Add(CType((oTaxRatesPortalElse(sTaStopa).Split("#")(1)), Integer))
                    oStopaOtvorena.Add(sTaStopa, 0)
                    oStopaOtvorenaPriznata.Add(sTaStopa, 0)
                Next


                Dim sJednica As String = ""
                If oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectNodes("unit".ToLower).Count = 1 Then
                    sJednica = oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectNodes("unit".ToLower)(0).InnerText

                End If

                Dim ssGTIN As String = ""
                If oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectNodes("gtin".ToLower).Count = 1 Then
                    ssGTIN = oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectNodes("gtin".ToLower)(0).InnerText

                End If
                Logger.Log("a3")
                ' The first journal text is the gtin when present, the escaped name, the labels in
                ' brackets and '/unit' when given, e.g. '12345678 Milk (A, B) /l'; Substring(1)
                ' drops the leading comma of ', A, B'. SplitLine is called with 40 and each
                ' returned piece is padded right to 40 columns.
                Dim sVrstaArtikla As String = IIf(ssGTIN.Trim = "", "", ssGTIN & " ") & FormatJSON(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("name").InnerText) & " (" & sPrintStopaNames.Substring(1).Trim & ")" & IIf(sJednica <> "", " /" & sJednica, "")

                Dim listaString As List(Of String) = SplitLine(sVrstaArtikla, 40)

                Dim ssatr As String = ""

                For Each strX In listaString
                    ssatr &= strX.PadRight(40) & vbCrLf
                Next
                sItemsJournalText &= ssatr

                ' The second journal line right-aligns unit price in 13, quantity in 11 and total
                ' in 16 columns, 40 in all, each formatted by SetNumebrFormatSR.
                sItemsJournalText &= CType(SetNumebrFormatSR(CDec(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("unitprice".ToLower).InnerText)).PadLeft(13) & SetNumebrFormatSR(CDec(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText)).PadLeft(11) & (sMinusZaRefund & SetNumebrFormatSR(CDec(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText))).PadLeft(16) & vbCrLf, String)


                ' Category type 2 is a fixed amount per unit: the label's rate times the quantity
                ' is recorded as its tax and subtracted from the item's totalAmount in the XML
                ' itself, so the percentage taxes below work on the reduced amount. E.g. total
                ' 130, quantity 2, fixed rate 5 gives tax 10 and a remaining 120.
                If iLabelClas.Contains(2) Then
                    For Each strStopa In oStopaOtvorena.Keys
                        If oTaxRatesPortalElse(strStopa).Split("#")(1) = 2 Then
                            oStopaOtvorenaPriznata(strStopa) = oStopaOtvorenaPriznata(strStopa) + oTaxRatesPortal(strStopa) * CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, Double)
                            oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText = CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, Double) - oTaxRatesPortal(strStopa) * CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, Double)
                        End If
                    Next
                End If
                Logger.Log("a4")
                ' With any type 1 label, each type 1 tax is total / (1 + sum of type 1 rates /
                ' 100) × rate / 100, and each type 0 tax is that same base × rate / (100 + sum of
                ' type 0 rates). E.g. total 110 with one type 1 label at 10 gives 110 / 1.1 × 0.1
                ' = 10.
                If iLabelClas.Contains(1) Then
                    For Each strStopa In oStopaOtvorena.Keys


                        If oTaxRatesPortalElse(strStopa).Split("#")(1) = 1 Then
                            oStopaOtvorenaPriznata(strStopa) = oStopaOtvorenaPriznata(strStopa) + (CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, Double) / (1 + (SumOnTaxes(oStopaOtvorena, 1) / 100)) * (oTaxRatesPortal(strStopa) / 100))
                        Else
                            If oTaxRatesPortalElse(strStopa).Split("#")(1) = 0 Then
                                oStopaOtvorenaPriznata(strStopa) = oStopaOtvorenaPriznata(strStopa) + (CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, Double) / (1 + (SumOnTaxes(oStopaOtvorena, 1) / 100)) * (oTaxRatesPortal(strStopa) / (100 + SumOnTaxes(oStopaOtvorena, 0))))
                            End If

                        End If
                    Next
                Else
                    Logger.Log("a5")
                    ' Without type 1 labels, every label that is not type 2 takes total × rate /
                    ' (100 + sum of type 0 rates), the tax contained in a gross amount: total 120
                    ' with one type 0 label at 20 gives 120 × 20 / 120 = 20.
                    If iLabelClas.Contains(0) Then
                        For Each strStopa In oStopaOtvorena.Keys

                            If Not oTaxRatesPortalElse(strStopa).Split("#")(1) = 2 Then
                                oStopaOtvorenaPriznata(strStopa) = oStopaOtvorenaPriznata(strStopa) + (CType(oDocPRINTAJ.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, Double) * oTaxRatesPortal(strStopa) / (100 + SumOnTaxes(oStopaOtvorena, 0)))
                            End If

                        Next
                    End If

                End If
                Logger.Log("a6")
                ' The item's results are added per label into ooTaxItems, so two items with label
                ' A carrying 20 and 10 of tax give A = 30.
                For Each strSadaju In oStopaOtvorenaPriznata.Keys
                    If ooTaxItems.ContainsKey(strSadaju) Then
                        ooTaxItems(strSadaju) = ooTaxItems(strSadaju) + oStopaOtvorenaPriznata(strSadaju)
                    Else
                        ooTaxItems.Add(strSadaju, oStopaOtvorenaPriznata(strSadaju))
                    End If
                Next
            Next

            sItemsJournalText = sItemsJournalText
            Dim s_final As String = ""

            Logger.Log("a7")
            ' Each label becomes one taxItems object: the amount rounded to 4 places away from
            ' zero (3.33335 becomes 3.3334), the rate with two decimals, and categoryType and
            ' categoryName from the two halves of the oTaxRatesPortalElse value. dTotalTax and
            ' oTotalTax add the same rounded amounts, so the signed total tax equals the sum of
            ' the listed amounts.
            For Each sTaxLabel In ooTaxItems.Keys
                s_final = s_final & "{'label':'" & sTaxLabel & "','amount':" & CType(Math.Round(CType(ooTaxItems(sTaxLabel), Decimal), 4, MidpointRounding.AwayFromZero), String) & ",'rate':" & FormatNumber(oTaxRatesPortal(sTaxLabel), 2) & ",'categoryType':" & oTaxRatesPortalElse(sTaxLabel).Split("#")(1) & ",'categoryName':'" & oTaxRatesPortalElse(sTaxLabel).Split("#")(0) & "'},"
                dTotalTax = dTotalTax + Math.Round(CType(ooTaxItems(sTaxLabel), Decimal), 4, MidpointRounding.AwayFromZero)
                If oTotalTax.ContainsKey(oTaxCategoryCategoryId(sTaxLabel)) = False Then
                    oTotalTax.Add(oTaxCategoryCategoryId(sTaxLabel), Math.Round(CType(ooTaxItems(sTaxLabel), Decimal), 4, MidpointRounding.AwayFromZero))
                Else

                    oTotalTax(oTaxCategoryCategoryId(sTaxLabel)) = oTotalTax(oTaxCategoryCategoryId(sTaxLabel)) + Math.Round(CType(ooTaxItems(sTaxLabel), Decimal), 4, MidpointRounding.AwayFromZero)


                End If
                ' Fixed-amount labels (type 2) print their rate without '%'; each tax row holds
                ' the label, the category name filling the rest of 16 columns, the rate in 11 and
                ' the tax in 13.
                Dim sPro As String = "%"
                If oTaxRatesPortalElse(sTaxLabel).Split("#")(1) = 2 Then sPro = ""
                sOneTaxItems = sOneTaxItems & sTaxLabel & MyPadLeft(oTaxRatesPortalElse(sTaxLabel).Split("#")(0), 16 - sTaxLabel.Length) & MyPadLeft(SetNumebrFormatSR(CDec(FormatNumber(oTaxRatesPortal(sTaxLabel), -1))) & sPro, 11) & MyPadLeft(SetNumebrFormatSR(CDec(FormatNumber(ooTaxItems(sTaxLabel), -1))), 13) & vbCrLf
            Next
            Logger.Log("a8")
            ' The trailing comma of the last object is cut off; with no tax labels at all the
            ' Substring length is -1, which throws and ends the request with '1999'.
            s_final = "'taxItems':[" & s_final.Substring(0, s_final.Length - 1) & "],".Replace("'", """")

            s_final = s_final.Replace("'", """")
            Dim dtNow As DateTime = Now()
            ' myUnixtime is the current UTC time in milliseconds since the Unix epoch; it is
            ' passed to SignInvoice and written into the verification URL bytes.
            Dim dtUtc As DateTime = DateTime.UtcNow.AddHours(0)
            Logger.Log("a9")
            Dim myUnixtime As Long = (dtUtc - New DateTime(1970, 1, 1, 0, 0, 0)).TotalMilliseconds
            Console.WriteLine("WIN:  " & dtNow.ToString())
            Console.WriteLine("UNIX: " & myUnixtime)
            Dim localTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
            localTime.AddMilliseconds(myUnixtime)
            ' verifikacija turns the same instant into local time by adding only the whole-hour
            ' part of the current offset. ToString("o") on this unspecified-kind value carries no
            ' zone suffix; the sdcDateTime line appends '+' for a positive offset, '-' otherwise,
            ' and FormatHoursAndMinutes of the offset in minutes. E.g. 10:00 UTC with offset 2
            ' gives 12:00 and the text for 120 minutes.
            Dim localOffset As Integer = DateTimeOffset.Now.Offset.Hours
            Dim verifikacija As String = localTime.AddMilliseconds(myUnixtime).AddHours(localOffset).ToString("o")
            Logger.Log("a10")
            System.Diagnostics.Debug.Print(dtUtc.ToString("o"))

            ' Buyer ID and cost center are read only when exactly one element exists; the buyer ID
            ' goes into SignInvoice, the URL bytes and the journal.
            Dim sKupacID = ""
            If oDocPRINTAJ.GetElementsByTagName("buyerId".ToLower).Count = 1 Then
                sKupacID = oDocPRINTAJ.GetElementsByTagName("buyerId".ToLower)(0).InnerText
            End If

            Dim sKupacOpc = ""
            If oDocPRINTAJ.GetElementsByTagName("buyerCostCenterId".ToLower).Count = 1 Then
                sKupacOpc = oDocPRINTAJ.GetElementsByTagName("buyerCostCenterId".ToLower)(0).InnerText
            End If

            Logger.Log("a11")
            Logger.Log(myUnixtime)
            Logger.Log(dInvoiceTotalAmount)
            Logger.Log(dTotalTax)
            ' SignInvoice gets the UTC milliseconds, the invoice total, the rounded total tax,
            ' buyer ID, both type numbers and the per-category tax list. Its byte array is read
            ' below: two bytes mean an error code, otherwise bytes 57 to 64 hold two counters and
            ' the bytes from offset 65 hold the signed data.
            Dim bb = oESDC.SignInvoice(myUnixtime, dInvoiceTotalAmount, dTotalTax, sKupacID, iInvoiceType, iTransactionType, oTotalTax)
            Logger.Log("a12")
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww" & "2")


            ' Two-byte answers are mapped by their second byte as in VerifyPINfromPOS, with 128
            ' added as its own 2220 text; these entries start with a comma and two spaces. A
            ' one-byte answer of 99 returns the plain 2220 entry.
            If bb.Length = 2 Then
                If oSEAlerts.ContainsKey(bb(1)) Then
                    Select Case bb(1)
                        Case &H2
                            Return ",  2100 " & "Pin Not OK".Replace(" ", "#")
                        Case &H10
                            Return ",  2110 " & "Card Locked".Replace(" ", "#")
                        Case &H7
                            Return ",  2210 " & "SE Locked".Replace(" ", "#")
                        Case 128
                            Return ",  2220 " & "Pogresno unet format broja(overflow)".Replace(" ", "#")
                        Case Else
                            Return ",  2220 " & "SE Communication Failed".Replace(" ", "#")
                    End Select
                Else
                    Return ",  2220 " & "SE Communication Failed".Replace(" ", "#")
                End If
            ElseIf bb.Length = 1 And bb(0) = 99 Then
                Return ",2220 SE#Communication#Failed"

            ElseIf bb.Length = 1 And bb(0) = 99 Then
                Return ",1300 " & "Smart Card is not present".Replace(" ", "#")
            End If

            Dim dCashierPay As Decimal = 0
            Dim dCashierCash As Decimal = 0
            Dim dTotalCardPayment As Decimal = 0
            ' Each payment type is turned into a name (numbers through oPaymentType) and then into
            ' its printed label through oPaymentTypeSR plus ':'. Each amount is added to
            ' dCashierCash or dCashierPay according to the comparison of that label with 'cash' on
            ' the next lines.
            For i = 0 To oDocPRINTAJ.GetElementsByTagName("payment".ToLower).Count - 1

                Dim snn As String = ""
                If IsNumeric(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText) Then
                    snn = CType(oPaymentType(CType(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText, Integer)), String)
                Else
                    snn = oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText.ToLower
                End If

                snn = oPaymentTypeSR(snn) & ":"
                If snn.ToLower = "cash" Then
                    dCashierCash += oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText
                Else
                    dCashierPay += oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText
                End If
                ' Payments whose label begins with the Cyrillic prefix 'ава' are counted in the
                ' totals above but neither printed nor added to dTotalCardPayment.
                If snn.ToLower.StartsWith("ава") Then
                    Continue For
                End If
                ' Each printed payment row right-aligns the amount, formatted to two decimals, in
                ' the columns left of 40 after the label.
                sTotalTaxItems = sTotalTaxItems & snn & MyPadLeft(SetNumebrFormatSR(CDec(FormatNumber(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText, 2))), 40 - snn.Length) & vbCrLf
                dTotalCardPayment = dTotalCardPayment + CType(FormatNumber(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText, 2), Double)
            Next
            Dim dAvances As Decimal = 0
            Dim dAvanceVAT As Decimal = 0
            Dim sRefDepDocNumber As String = ""
            Dim sRefDepDocDT As String = ""
            ' Deposit rows are produced only when referentDepositDocumentNumber is non-blank and
            ' avans_1.txt exists in the application folder; then every payment whose type starts
            ' with 'depos' adds its amount and contained tax. The tax uses the rate of the label
            ' given on that payment, amount / (1 + r / 100) × r / 100, e.g. 120 at 20 gives 20.
            If oDocPRINTAJ.GetElementsByTagName("referentDepositDocumentNumber".ToLower).Count = 1 Then
                sRefDepDocNumber = CType(oDocPRINTAJ.GetElementsByTagName("referentDepositDocumentNumber".ToLower)(0).InnerText, String)
            End If
            If sRefDepDocNumber.Trim <> "" And System.IO.File.Exists(My.Application.Info.DirectoryPath & "/avans_1.txt") Then
                For i = 0 To oDocPRINTAJ.GetElementsByTagName("payment".ToLower).Count - 1
                    Dim snn As String = ""
                    If IsNumeric(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText) Then
                        snn = CType(oPaymentType(CType(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText, Integer)), String)
                    Else
                        snn = oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText
                    End If

                    If snn.ToLower.StartsWith("depos") Then
                        Dim dAmountAvans As Decimal = CType(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText, Double)
                        dAvances = dAvances + dAmountAvans
                        Dim dStopaTemp As Decimal = CType(oTaxRatesPortal(oDocPRINTAJ.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("labels").InnerText), Double)

                        dAvanceVAT = dAvanceVAT + ((dAmountAvans / (1 + (dStopaTemp / 100))) * (dStopaTemp / 100))

                    End If
                Next

                ' The two deposit rows follow the payment rows; MyPadLeftOverflowPFR moves an
                ' amount that is too wide for its column onto a line of its own.
                sTotalTaxItems = sTotalTaxItems & "Плаћено авансом:" & MyPadLeftOverflowPFR(SetNumebrFormatSR(CDec(FormatNumber(dAvances, 2))), 24) & vbCrLf
                sTotalTaxItems = sTotalTaxItems & "ПДВ на аванс:" & MyPadLeftOverflowPFR(SetNumebrFormatSR(CDec(FormatNumber(dAvanceVAT, 2))), 27) & vbCrLf
            End If

            ' Both counters are read as 4-byte big-endian integers by way of their hex text: bytes
            ' 00 00 01 2C become '0000012C' and then 300. iCounter comes from the four bytes at
            ' offset 61, iTotalCounter from those at offset 57.
            Dim iCounter As Integer = Convert.ToInt32(BitConverter.ToString(SubArray(bb, 61, 4), 0).Replace("-", ""), 16)
            Dim iTotalCounter As Integer = Convert.ToInt32(BitConverter.ToString(SubArray(bb, 57, 4), 0).Replace("-", ""), 16)

            ' Joining the two type numbers as text gives the key, e.g. invoice type 0 and
            ' transaction type 1 give "01"; the same key selects the journal header and banners
            ' below.
            Dim TransactionCounter As String = oExtenzijaRacuna(iInvoiceType & iTransactionType)

            ' verificationQR is everything from offset 65 to the end of the signer's answer; it is
            ' appended to the URL bytes.
            Dim verificationQR = SubArray(bb, 65, bb.Length - 65)

            Dim s As String = ""

            Dim sJournal As String = ""

            j = 0

            Dim ispustiIzNormalnog As Boolean = False

            ' The response template is processed line by line, and only a line starting with a
            ' known placeholder tag produces output; every other line is dropped. Trim also
            ' removes the line feed left after splitting CRLF text on CR. Replaced lines start
            ' with a quote, so no later StartsWith check in the same pass matches them again.
            Dim sSF As String = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "/InvoiceFiscalizationResponse.txt")

            For k_1 = 0 To sSF.Split(vbCr).Length - 1

                Dim ssJSONINSERT = sSF.Split(vbCr)(k_1).Trim
                System.Console.WriteLine(ssJSONINSERT)
                ' j is reset per line: the verificationUrl block uses it as a write offset, and
                ' the verificationQRCode and journal blocks set it to 1, which keeps their values
                ' out of sJournal.
                ispustiIzNormalnog = False
                j = 0
                If ssJSONINSERT.StartsWith("<requestedBy>") Then
                    ssJSONINSERT = """requestedBy"":""" & ESDC_UID & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<signedBy>") Then
                    ssJSONINSERT = """signedBy"":""" & ESDC_UID & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<sdcDateTime>") Then
                    ssJSONINSERT = """sdcDateTime"":""" & verifikacija & IIf(localOffset > 0, "+", "-") & FormatHoursAndMinutes(System.Math.Abs(localOffset * 60)) & ""","
                    System.Console.WriteLine("SDC:  " & verifikacija & IIf(localOffset > 0, "+", "-") & FormatHoursAndMinutes(System.Math.Abs(localOffset * 60)))
                    ispustiIzNormalnog = True
                End If

                If ssJSONINSERT.StartsWith("<invoiceCounter>") Then
                    ' invoiceCounter is written as total counter, '/', counter and the
                    ' oExtenzijaRacuna text, e.g. 300/120 followed by that text.
                    ssJSONINSERT = """invoiceCounter"":""" & iTotalCounter & "/" & iCounter & TransactionCounter & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<invoiceCounterExtension>") Then
                    ssJSONINSERT = """invoiceCounterExtension"":""" & TransactionCounter & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<invoiceNumber>") Then
                    ' The invoice number is ESDC_UID twice and the counter, joined by '-'; the
                    ' same text names the encrypted file written at the end and appears in the
                    ' journal.
                    ssJSONINSERT = """invoiceNumber"":""" & ESDC_UID & "-" & ESDC_UID & "-" & iCounter & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<taxGroupRevision>") Then

                    ' taxGroupRevision is read from the database for every request.
                    ssJSONINSERT = """taxGroupRevision"":" & (New SQLLManipulation).TaxGroupRevision() & ","

                    ispustiIzNormalnog = True
                End If

                If ssJSONINSERT.StartsWith("<verificationUrl>") Then

                    ' bUrl is a 2001-byte buffer (VB sizes arrays by upper bound) that collects,
                    ' in order: the byte 3; ESDC_UID as ASCII in two 8-byte slots; iCounter and
                    ' iTotalCounter as 4 bytes each in BitConverter's machine byte order; the
                    ' invoice total ×10000 as an 8-byte Long; the 8 bytes
                    ' ConvertUInt64To8ByteBigEndianArray gives for myUnixtime; one byte each for
                    ' invoice type, transaction type and buyer ID length; the buyer ID as ASCII;
                    ' then verificationQR.
                    Dim bUrl(2000) As Byte

                    Dim b1(0) As Byte
                    b1(0) = &H3
                    b1.CopyTo(bUrl, j)
                    j += 1
                    b1 = System.Text.ASCIIEncoding.ASCII.GetBytes(ESDC_UID)

                    b1.CopyTo(bUrl, j)
                    j += 8
                    b1.CopyTo(bUrl, j)
                    j += 8

                    b1 = BitConverter.GetBytes(iCounter)
                    b1.CopyTo(bUrl, j)
                    j += 4
                    b1 = BitConverter.GetBytes(iTotalCounter)
                    b1.CopyTo(bUrl, j)
                    j += 4

                    Dim b2(7) As Byte
                    ' The total is stored as a whole number of ten-thousandths, e.g. 123.45
                    ' becomes 1234500; CType to Long rounds any finer fraction.
                    b1 = BitConverter.GetBytes(CType(dInvoiceTotalAmount * 10000, Long))
                    b1.CopyTo(b2, 0)
                    b2.CopyTo(bUrl, j)
                    j += 8

                    ' A separate ESDCFixture(1) is created only for this byte conversion and
                    ' disposed right after.
                    Dim ob1 = New ESDCFixture(1)

                    b1 = ob1.ConvertUInt64To8ByteBigEndianArray(CType(myUnixtime, UInt64))
                    b1.CopyTo(bUrl, j)
                    ob1.Dispose()
                    j += 8

                    Dim bArray(0) As Byte
                    bArray(0) = CType(iInvoiceType, Byte)
                    bArray.CopyTo(bUrl, j)
                    j += 1
                    bArray(0) = CType(iTransactionType, Byte)
                    bArray.CopyTo(bUrl, j)
                    j += 1

                    ' The length byte holds the buyer ID's character count and is followed by its
                    ' ASCII bytes, so an empty ID writes a single 0.
                    bArray(0) = CType(sKupacID.Length, Byte)
                    bArray.CopyTo(bUrl, j)
                    j += 1
                    bArray = System.Text.ASCIIEncoding.ASCII.GetBytes(sKupacID)
                    bArray.CopyTo(bUrl, j)
                    j += bArray.Length

                    verificationQR.CopyTo(bUrl, j)

                    ' The MD5 hash of every byte written so far is appended, and the buffer is cut
                    ' to exactly data plus 16 hash bytes before Base64 and URL escaping.
                    Dim md5 As New MD5CryptoServiceProvider
                    bArray = md5.ComputeHash(SubArray(bUrl, 0, j + verificationQR.Length))
                    bArray.CopyTo(bUrl, j + verificationQR.Length)
                    bUrl = SubArray(bUrl, 0, j + verificationQR.Length + bArray.Length)
                    ssJSONINSERT = System.Convert.ToBase64String(bUrl)
                    ssJSONINSERT = Uri.EscapeDataString(ssJSONINSERT)
                    ' The QR code encodes UpdateVerificationURL followed by the escaped Base64
                    ' text at error correction level L, 4 pixels per module and no quiet zone, and
                    ' is saved as QR_ESDC.gif. The verificationQRCode line reads that file, so in
                    ' the template <verificationUrl> must come before <verificationQRCode>.
                    Dim qrEncoder = New QrEncoder(ErrorCorrectionLevel.L)
                    Dim qrCode = qrEncoder.Encode(UpdateVerificationURL & ssJSONINSERT)
                    Dim rendererSize = New FixedModuleSize(4, QuietZoneModules.Zero)
                    Dim renderer = New GraphicsRenderer(rendererSize, Brushes.Black, Brushes.White)

                    ' The previous GIF is deleted first; File.Delete does nothing when the file
                    ' does not exist.
                    File.Delete(My.Application.Info.DirectoryPath & "/QR_ESDC.gif")
                    Using stream = New FileStream(My.Application.Info.DirectoryPath & "/QR_ESDC.gif", FileMode.Create, FileAccess.ReadWrite)
                        renderer.WriteToStream(qrCode.Matrix, Imaging.ImageFormat.Gif, stream)
                    End Using

                    ssJSONINSERT = """verificationUrl"":""" & UpdateVerificationURL & ssJSONINSERT & ""","

                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<verificationQRCode>") Then

                    ssJSONINSERT = """verificationQRCode"":""" & Manipulation.ImageToBase64(My.Application.Info.DirectoryPath & "/QR_ESDC.gif") & ""","
                    ispustiIzNormalnog = True

                    j = 1

                End If
                If ssJSONINSERT.StartsWith("<journal>") Then
                    Dim Zaglavlje_stampe As String = ""
                    ' The journal is the printable receipt: 40-column text built from the
                    ' certificate fields, buyer and reference details, the item lines built
                    ' earlier, totals, payments, tax rows and the signing data, with its line
                    ' breaks finally written as the escape \r\n so it fits in one JSON string.
                    Zaglavlje_stampe = oZaglavljeRacuna((iInvoiceType & iTransactionType.ToString))
                    j = 1

                    ' Type keys "00", "01", "40" and "41" get the first pair of banner texts,
                    ' every other key the second pair; sRefund opens the journal and sPocetak
                    ' closes it.
                    Dim sRefund As String = IIf(((iInvoiceType & iTransactionType) = "00") Or ((iInvoiceType & iTransactionType) = "01") Or ((iInvoiceType & iTransactionType) = "41") Or ((iInvoiceType & iTransactionType) = "40"), PadCentar(" ФИСКАЛНИ РАЧУН ", 40, "="), PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", 40, "="))

                    Dim sPocetak As String = IIf(((iInvoiceType & iTransactionType) = "00") Or ((iInvoiceType & iTransactionType) = "01") Or ((iInvoiceType & iTransactionType) = "41") Or ((iInvoiceType & iTransactionType) = "40"), PadCentar(" КРАЈ ФИСКАЛНОГ РАЧУНА ", 40, "="), PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", 40, "="))

                    Dim sSlobodno As String = ""

                    sSlobodno &= sRefund & vbCrLf

                    ' MyPadCeneter centers each certificate field in 40 columns and wraps a longer
                    ' value over several centered lines, each ending in a line break.
                    sSlobodno &= MyPadCeneter(ESDC_PIB, 40)
                    sSlobodno &= MyPadCeneter(ESDC_cert_O, 40)
                    sSlobodno &= MyPadCeneter(ESDC_cert_OU, 40)
                    sSlobodno &= MyPadCeneter(ESDC_cert_Adresa, 40)
                    sSlobodno &= MyPadCeneter(ESDC_cert_Opstina, 40)

                    ' Labels are padded to a fixed width and values right-aligned in the rest of
                    ' the 40 columns; MyPadLeft cuts longer values, e.g. a 35-character buyer ID
                    ' keeps its first 31 characters.
                    sSlobodno &= ("Касир:").PadRight(8) & MyPadLeft(scashier, 32) & vbCrLf


                    If sKupacID <> "" Then
                        sSlobodno &= ("ИД купца:").PadRight(9) & MyPadLeft(sKupacID, 31) & vbCrLf
                    End If
                    If sKupacOpc <> "" Then
                        sSlobodno &= ("Опционо поље купца:").PadRight(19) & MyPadLeft(sKupacOpc, 21) & vbCrLf
                    End If

                    If sinvoiceNumber <> "" Then
                        sSlobodno &= ("Есир број:").PadRight(10) & MyPadLeft(FormatJSON(sinvoiceNumber), 30) & vbCrLf
                    End If

                    If srefdoc <> "" Then
                        sSlobodno &= ("Реф. број:").PadRight(10) & MyPadLeft(srefdoc, 30) & vbCrLf
                    End If
                    If srefDT <> "" Then
                        ' A reference time that parses as a date is reprinted as dd.MM.yyyy
                        ' HH:mm:ss, anything else is printed as sent; the issue time is printed
                        ' only when it converts, and a failing conversion drops its line.
                        If IsDate(srefDT) Then
                            sSlobodno &= ("Реф. време:").PadRight(11) & MyPadLeft(CType(srefDT, Date).AddHours(0).ToString("dd.MM.yyyy HH:mm:ss"), 29) & vbCrLf
                        Else
                            sSlobodno &= ("Реф. време:").PadRight(11) & MyPadLeft(srefDT, 29) & vbCrLf
                        End If
                    End If
                    If sdateAndTimeOfIssue <> "" Then
                        Try
                            sSlobodno &= ("Есир време:").PadRight(11) & MyPadLeft(CType(sdateAndTimeOfIssue, Date).AddHours(0).ToString("dd.MM.yyyy HH:mm:ss"), 29) & vbCrLf
                        Catch ex As Exception

                        End Try
                    End If
                    sSlobodno = sSlobodno & Zaglavlje_stampe & vbCrLf
                    sSlobodno &= "                Артикли                 " & vbCrLf
                    sSlobodno &= "========================================" & vbCrLf
                    sSlobodno &= "Назив   Цена         Кол.         Укупно" & vbCrLf
                    sSlobodno &= sItemsJournalText

                    sSlobodno &= "----------------------------------------" & vbCrLf
                    ' Keys "01" and "11" use the first total label, all others the second; an
                    ' amount too wide for its column moves to its own line.
                    If ((iInvoiceType & iTransactionType) = "01") Or ((iInvoiceType & iTransactionType) = "11") Then
                        sSlobodno &= ("Укупна рефундација:").PadRight(19) & MyPadLeftOverflowPFR(SetNumebrFormatSR(CDec(FormatNumber(dInvoiceTotalAmount, -1))), 21) & vbCrLf
                    Else
                        sSlobodno &= ("Укупан износ:").PadRight(13) & MyPadLeftOverflowPFR(SetNumebrFormatSR(CDec(FormatNumber(dInvoiceTotalAmount, -1))), 27) & vbCrLf
                    End If

                    sSlobodno &= sTotalTaxItems


                    ' The change row appears only for these eight type keys. If the printed
                    ' payments exceed the total, a row is added only while dCashierCash is above
                    ' 0, showing dCashierCash when dCashierPay alone covers the total and
                    ' otherwise the printed payments minus the total; if they do not exceed it,
                    ' the row shows 0,00.
                    If ((iInvoiceType & iTransactionType) = "00") Or ((iInvoiceType & iTransactionType) = "01") Or ((iInvoiceType & iTransactionType) = "10") Or ((iInvoiceType & iTransactionType) = "20") Or ((iInvoiceType & iTransactionType) = "30") Or ((iInvoiceType & iTransactionType) = "11") Or ((iInvoiceType & iTransactionType) = "21") Or ((iInvoiceType & iTransactionType) = "31") Then
                        If dTotalCardPayment > CType(FormatNumber(dInvoiceTotalAmount, -1), Double) Then
                            If dCashierCash > 0 Then

                                If dCashierPay >= dInvoiceTotalAmount Then
                                    sSlobodno &= ("Повраћај:").PadRight(9) & MyPadLeftOverflowPFR(SetNumebrFormatSR(CDec(FormatNumber(dCashierCash, -1))), 31) & vbCrLf
                                Else
                                    sSlobodno &= ("Повраћај:").PadRight(9) & MyPadLeftOverflowPFR(SetNumebrFormatSR(CDec(FormatNumber(dTotalCardPayment - dInvoiceTotalAmount, -1))), 31) & vbCrLf
                                End If
                            End If
                        Else
                            sSlobodno &= ("Повраћај:").PadRight(9) & MyPadLeftOverflowPFR("0,00", 31) & vbCrLf
                        End If
                    End If
                    sSlobodno &= "========================================" & vbCrLf
                    sSlobodno &= IIf(((iInvoiceType & iTransactionType) = "00") Or ((iInvoiceType & iTransactionType) = "01") Or ((iInvoiceType & iTransactionType) = "41") Or ((iInvoiceType & iTransactionType) = "40"), PadCentar(" ФИСКАЛНИ РАЧУН ", 40, " "), PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", 40, " ")) & vbCrLf
                    sSlobodno &= "========================================" & vbCrLf

                    sSlobodno &= "Ознака       Име      Стопа        Порез" & vbCrLf
                    sSlobodno &= sOneTaxItems
                    sSlobodno &= "----------------------------------------" & vbCrLf
                    ' The tax total uses FormatNumber and PadLeft directly, while the other
                    ' amounts go through SetNumebrFormatSR.
                    sSlobodno &= "Укупан износ пореза:" & FormatNumber(dTotalTax, -1).ToString.PadLeft(20) & vbCrLf
                    sSlobodno &= "========================================" & vbCrLf
                    ' The signing time, invoice number and counter rows repeat the values written
                    ' into the JSON fields, so receipt text and response agree.
                    sSlobodno &= ("ПФР време:") & CType(verifikacija, Date).ToString("dd.MM.yyyy HH:mm:ss").PadLeft(30) & vbCrLf
                    sSlobodno &= ("ПФР број рачуна:") & (ESDC_UID & "-" & ESDC_UID & "-" & iCounter).PadLeft(24) & vbCrLf
                    sSlobodno &= ("Бројач рачуна:") & (iTotalCounter & "/" & iCounter & TransactionCounter).PadLeft(26) & vbCrLf
                    sSlobodno &= "========================================" & vbCrLf
                    sSlobodno &= sPocetak & vbCrLf

                    ' Replacing real CRLF pairs with the literal characters \r\n keeps the journal
                    ' inside one JSON string, which the parser later turns back into line breaks.
                    sSlobodno = sSlobodno.Replace(vbCrLf, "\r\n")

                    ssJSONINSERT = """journal"":""" & sSlobodno & ""","

                    ispustiIzNormalnog = True
                End If

                If ssJSONINSERT.StartsWith("<totalCounter>") Then
                    ssJSONINSERT = """totalCounter"":" & iCounter & ","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<transactionTypeCounter>") Then
                    ssJSONINSERT = """transactionTypeCounter"":" & iTotalCounter & ","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<totalAmount>") Then
                    ssJSONINSERT = """totalAmount"":" & dInvoiceTotalAmount & ","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<encryptedInternalData>") Then
                    ' The signed block starts at offset 65: answers longer than 600 bytes carry
                    ' 512 bytes of internal data followed by the 256-byte signature at 577 (65 +
                    ' 512); shorter answers carry 256 bytes and the signature at 321 (65 + 256).
                    ssJSONINSERT = """encryptedInternalData"":""" & Convert.ToBase64String(SubArray(bb, 65, CInt(IIf(bb.Length > 600, 512, 256)))) & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<signature>") Then
                    ssJSONINSERT = """signature"": """ & Convert.ToBase64String(SubArray(bb, CInt(IIf(bb.Length > 600, 577, 321)), 256)) & ""","
                    ispustiIzNormalnog = True
                End If

                If ssJSONINSERT.StartsWith("<taxItems>") Then
                    ' s_final already holds the whole taxItems property, including its trailing
                    ' comma.
                    ssJSONINSERT = s_final
                    ispustiIzNormalnog = True
                End If

                ' Business, location, address, tin and district come from the same global
                ' certificate fields printed at the top of the journal.
                If ssJSONINSERT.StartsWith("<businessName>") Then
                    ssJSONINSERT = """businessName"":""" & ESDC_cert_O & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<locationName>") Then
                    ssJSONINSERT = """locationName"":""" & ESDC_cert_OU & ""","
                    ispustiIzNormalnog = True
                End If
                If ssJSONINSERT.StartsWith("<address>") Then
                    ispustiIzNormalnog = True
                    ssJSONINSERT = """address"":""" & ESDC_cert_Adresa & ""","
                End If

                If ssJSONINSERT.StartsWith("<tin>") Then
                    ispustiIzNormalnog = True
                    ssJSONINSERT = """tin"":""" & ESDC_PIB & ""","
                End If
                If ssJSONINSERT.StartsWith("<district>") Then
                    ispustiIzNormalnog = True
                    ssJSONINSERT = """district"":""" & ESDC_cert_Opstina & ""","
                End If
                If ssJSONINSERT.StartsWith("<messages>") Then
                    ispustiIzNormalnog = True
                    ' The messages field is written as 'Success' whenever the template contains it
                    ' and signing got this far.
                    ssJSONINSERT = """messages"":""Success"","
                End If
                If ssJSONINSERT.StartsWith("<mrc>") Then
                    ' mrc is a fixed prefix followed by SerialNumber as five digits, e.g. 42 gives
                    ' "00042".
                    ssJSONINSERT = """mrc"":""34-0001-VELTEVIKWINLPFR" & SerialNumber.ToString("00000") & ""","
                    ispustiIzNormalnog = True
                End If

                If (ssJSONINSERT.StartsWith("<invoiceNumber>") And sinvoiceNumber <> "") Then
                    ssJSONINSERT = """invoiceNumber"":""" & sinvoiceNumber & ""","
                    ispustiIzNormalnog = True
                End If
                If (ssJSONINSERT.StartsWith("<referentdocumentnumber>") And srefdoc <> "") Then
                    ssJSONINSERT = """referentdocumentnumber"":""" & srefdoc & ""","
                    ispustiIzNormalnog = True
                End If
                If (ssJSONINSERT.StartsWith("<referentdocumentdt>") And srefDT <> "") Then
                    ssJSONINSERT = """referentdocumentdt"":""" & srefDT & ""","
                    ispustiIzNormalnog = True
                End If

                ' Only replaced lines are appended to s; each ends with a comma, which is cut from
                ' the last one when the braces are added.
                If ispustiIzNormalnog Then s &= ssJSONINSERT
                If ispustiIzNormalnog And j = 0 Then
                    sJournal &= ssJSONINSERT
                End If
            Next
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww" & "5")
            s = "{" & IIf(s.EndsWith(","), s.Substring(0, s.Length - 1), s) & "}"

            Dim sVratiString As String = s

            Dim jObj As JObject = Nothing
            Try
                ' jObj is the copy that goes into the encrypted record; its verificationQRCode
                ' property is removed, and a failure in that removal is ignored here.
                jObj = CType(JsonConvert.DeserializeObject(sVratiString), JObject)

                jObj.SelectToken("verificationQRCode").Parent.Remove()
            Catch ex As Exception

            End Try

            Try
            Catch ex As Exception
            End Try

            Try
            Catch ex As Exception
            End Try
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww" & "65")

            ' When the request names a deposit document, every payment whose JSON text contains
            ' 'deposit' is removed from the stored copy of the request; the key is matched
            ' case-insensitively through dict, but removal happens on jObj1 itself.
            If sPOSREquestCopy.Contains("referentDepositDocumentNumber") Then

                Dim jObj1 As JObject = CType(JsonConvert.DeserializeObject(sPOSREquestCopy), JObject)

                Dim dict = New Dictionary(Of String, JToken)(jObj1.ToObject(Of IDictionary(Of String, JToken))(), StringComparer.CurrentCultureIgnoreCase)

                For Each key As String In dict.Keys
                    If key.ToLower = "payment".ToLower Then
                        Dim delListAVANS As New List(Of JObject)
                        Dim oPaymentArray = CType(jObj1.SelectToken(key), JArray)


                        For i = 0 To oPaymentArray.Count - 1

                            If jObj1.SelectToken(key)(i).ToString.ToLower.Contains("deposit") Then
                                delListAVANS.Add(CType(jObj1.SelectToken(key)(i), JObject))
                            End If

                        Next
                        If delListAVANS.Count > 0 Then

                            ' Matches are collected first and removed afterwards, because removing
                            ' during the index loop would shift the remaining array elements.
                            For Each dd In delListAVANS
                                dd.Remove()
                            Next

                        End If
                    End If
                Next
                sPOSREquestCopy = jObj1.ToString
            End If

            Dim sJSONRequest = sPOSREquestCopy
            Dim sJSONResult = jObj.ToString
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww" & "55")
            ' The stored record is one JSON object holding the request (minus deposit payments)
            ' and the result without the QR image.
            Dim sALLRequest = "{'request':" & sJSONRequest & ",'result': " & sJSONResult & " }"

            Dim sAESKey As String = sJSONResult.Substring(8, sJSONResult.Substring(8).Length - 1)
            ' AesManaged creates a random key and IV on first use; the whole record is encrypted
            ' in CBC mode, and FlushFinalBlock writes the padded last block before the stream is
            ' read.
            Dim aes = New AesManaged()

            aes.Mode = CipherMode.CBC

            Dim encryptor1 = aes.CreateEncryptor()
            Dim toEncrypt1 As Byte() = Nothing
            Using encryptStream = New MemoryStream()
                Using cryptStream = New CryptoStream(encryptStream, encryptor1, CryptoStreamMode.Write)
                    Using writer = New StreamWriter(cryptStream)
                        writer.Write(sALLRequest)
                        writer.Flush()
                        cryptStream.FlushFinalBlock()
                    End Using
                End Using

                toEncrypt1 = encryptStream.ToArray()
            End Using

            Dim sPayload As String = System.Convert.ToBase64String(toEncrypt1, Base64FormattingOptions.None)

            ' The exported key is read as a 256-byte modulus followed by a 3-byte exponent, giving
            ' a 2048-bit RSA key; the AES key and IV are each encrypted with it using PKCS#1 v1.5
            ' padding (fOAEP False).
            Dim cert = oESDC.ExportTaxCorePublicKey()


            Dim ackp = New RSAParameters()
            Dim Exponent = SubArray(cert, 256, 3)
            Dim Modulus = SubArray(cert, 0, 256)

            ackp.Exponent = Exponent
            ackp.Modulus = Modulus
            Dim rSa2 = New RSACryptoServiceProvider()

            rSa2.ImportParameters(ackp)

            Dim s1 As String = System.Convert.ToBase64String(rSa2.Encrypt(aes.Key, False))

            Dim s2t As String = System.Convert.ToBase64String(rSa2.Encrypt(aes.IV, False))


            ' The file holds key, iv and payload as Base64 in double-quoted JSON, written in ASCII
            ' under _ESDC_putanja_do_fajlova\ESDC_UID and named like the invoice number;
            ' AddNeposlat then registers the same path.
            Dim sSAFRA = ("{'key': '" & s1 & "' , 'iv': '" & s2t & "' , 'payload': '" & sPayload & "'}").Replace("'", """")

            System.IO.File.WriteAllText(_ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\" & ESDC_UID & "-" & ESDC_UID & "-" & iCounter & ".json", sSAFRA, System.Text.Encoding.ASCII)
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "/LOG/w.txt", "wwwwwwwwwwwwww" & "6")
            masterLast.AddNeposlat(_ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\" & ESDC_UID & "-" & ESDC_UID & "-" & iCounter & ".json")

            ' The process-wide Json.NET settings are replaced by an object that sets only
            ' Formatting, so the Decimal float handling from ValidateField no longer applies to
            ' later default calls until ValidateField runs again.
            JsonConvert.DefaultSettings = Function() New JsonSerializerSettings With {
                    .Formatting = Newtonsoft.Json.Formatting.None
                }

            ' The result is parsed again from sVratiString, so it still has verificationQRCode;
            ' journal and QR code are removed only when the matching omit flag is not 0, and the
            ' CRLF breaks of the indented output are dropped from the returned text.
            jObj = CType(JsonConvert.DeserializeObject(sVratiString), JObject)

            If iomitTextualRepresentation = 0 Then
            Else
                jObj.SelectToken("journal").Parent.Remove()
            End If
            If iomitQRCodeGen = 0 Then
            Else
                jObj.SelectToken("verificationQRCode").Parent.Remove()
            End If


            Return jObj.ToString.Replace(vbCrLf, "")
        Catch ex As Exception
            ' Any exception in the signing and building steps, including after SignInvoice has
            ' run, is logged by its message and the caller gets '1999'.
            Logger.Log(ex.Message)
        End Try

        Return "1999"

    End Function

    ''' <summary>
    ''' Handles an ESDC response string: an empty one is replaced by a made-up status 32 message,
    ''' tags are lowercased as in the request, and only status '4' stores request and response as
    ''' XML through AddToWebSaobracaj and returns sOutResponse. Every other status queues an error
    ''' alert with the raw text, and the function ends without a Return, so it yields Nothing.
    ''' </summary>
    Public Function DealWithESDCResponse(ByVal sResp As String, ByVal sPOSRequest As String, ByVal sOutResponse As String, ByVal ESDCNumber As String, ByVal sdcVreme As String) As String
        If sResp = "" Then sResp = "{'commands':'No response from server.', 'status':'32'}".Replace("'", """")
        Dim oDOC As New XmlDocument

        oDOC.LoadXml(JsonConvert.DeserializeXmlNode("{ 'root': " & sResp & "}").OuterXml)
        Dim sSadrzajem As String = oDOC.InnerXml
        Dim output As String = System.Text.RegularExpressions.Regex.Replace(sSadrzajem, "<(.|\n)*?>", Function(m As System.Text.RegularExpressions.Match) m.Value.ToLower)

        oDOC = New XmlDocument
        oDOC.LoadXml(output)
        ' A response without a status element makes this lookup throw to the caller.
        Dim status As String = oDOC.GetElementsByTagName("status")(0).InnerText
        If status = "4" Then
            Try

            Catch ex As Exception

            End Try
            Dim omainSQL As New SQLLManipulation
            ' Request and response JSON are both stored as XML under a 'root' element, together
            ' with ESDCNumber, the value 1 and sdcVreme.
            omainSQL.AddToWebSaobracaj(JsonConvert.DeserializeXmlNode("{'root': " & sPOSRequest & "}").OuterXml, JsonConvert.DeserializeXmlNode("{'root': " & sOutResponse & "}").OuterXml, ESDCNumber, 1, sdcVreme, "", "")
            Return sOutResponse
        End If

        oAlerts.Enqueue(New AlertBase("ESDC AuditReceipts", frmAlert.enmType.eError, sResp, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
    End Function

    ''' <summary>
    ''' Fits a value into a first column of iLen characters and wraps longer text at spaces onto
    ''' lines of xiPrintLineLength, each line ending in a line break. When it fits, MiddleLeft pads
    ''' on the left and MiddleRight on the right; any other alignment goes through the wrapping
    ''' path. E.g. 'ab cd' with iLen 3 and line length 10 gives 'ab ' and then 'cd' padded to 10.
    ''' </summary>
    Public Function MyPadLeftOverflow(ByVal xVal As String, ByVal iLen As Integer, ByVal xiPrintLineLength As Integer, Optional ByVal iAlignment As ContentAlignment = ContentAlignment.MiddleRight)

        If xVal.Length <= iLen Then
            If iAlignment = ContentAlignment.MiddleLeft Then

                Return xVal.PadLeft(iLen) & vbCrLf
            ElseIf iAlignment = ContentAlignment.MiddleRight Then
                Return xVal.PadRight(iLen) & vbCrLf
            End If

        End If
        xVal = xVal.Replace(vbCrLf, "")

        Dim ss As String = ""
        Dim ik As Integer = 0
        Dim ift As Boolean = True
        For i = 0 To xVal.Split(" ").Length - 1
            ' A word stays on the current line if the counted length plus one space plus the word
            ' fits the limit, which is iLen on the first line and xiPrintLineLength after the
            ' first break; a '#' marks each break in ss.
            If ik + 1 + xVal.Split(" ")(i).Length > IIf(ift, iLen, xiPrintLineLength) Then
                ik = xVal.Split(" ")(i).Length
                ss = ss & "#" & xVal.Split(" ")(i)
                ift = False

            Else
                ik = ik + 1 + xVal.Split(" ")(i).Length
                ss = ss & " " & xVal.Split(" ")(i)
            End If
        Next
        xVal = ""

        For i = 0 To ss.Split("#").Length - 1
            If iAlignment = ContentAlignment.MiddleRight Then xVal &= ss.Split("#")(i).Trim.PadRight(iLen) & vbCrLf
            If iAlignment = ContentAlignment.MiddleLeft Then xVal &= ss.Split("#")(i).Trim.PadLeft(iLen) & vbCrLf
            iLen = xiPrintLineLength

        Next
        Return xVal
    End Function

    ''' <summary>
    ''' Centers str in totalWidth with paddingChar. dif / 2 is a Double, and the Integer assignment
    ''' rounds halves to even, so an odd gap may put the extra character on either side: length 10
    ''' in width 15 gives 2 left and 3 right, in width 17 gives 4 left and 3 right. A 16-character
    ''' title in 40 columns gets 12 on each side.
    ''' </summary>
    Public Function PadCentar(ByVal str As String, totalWidth As Integer, Optional paddingChar As Char = " "c) As String

        Dim dif As Integer = totalWidth - str.Length
        Dim start As Integer = dif / 2 + str.Length
        Return str.PadLeft(start, paddingChar).PadRight(totalWidth, paddingChar)

    End Function

    ''' <summary>
    ''' Centers xVal in width columns using integer division, so an odd gap puts the extra space on
    ''' the right, and adds a line break. Longer text is wrapped at spaces, and each piece is
    ''' centered and ended with its own line break; pieces keep the spaces that joined the words.
    ''' </summary>
    Public Function MyPadCeneter(ByVal xVal As String, ByVal width As Integer)
        Dim padchar As Char = " "
        If xVal.Length <= width Then
            Dim difference = width - xVal.Length
            Return xVal.PadLeft(xVal.Length + difference \ 2, padchar).PadRight(width, padchar) & vbCrLf

        End If

        xVal = xVal.Replace(vbCrLf, "")
        Dim ss As String = ""
        Dim ik As Integer = 0
        Dim ift As Boolean = True
        Dim sList As New List(Of String)
        For i = 0 To xVal.Split(" ").Length - 1
            If ss.Length + 1 + xVal.Split(" ")(i).Length > width Then
                Dim dif = width - ss.Length
                sList.Add(ss.PadLeft(ss.Length + dif \ 2, padchar).PadRight(width, padchar))
                ss = xVal.Split(" ")(i) & " "
            Else
                ss = ss & " " & xVal.Split(" ")(i)
            End If
        Next
        Dim idif1 = width - ss.Length
        sList.Add(ss.PadLeft(ss.Length + idif1 \ 2, padchar).PadRight(width, padchar))
        xVal = ""

        For Each xx As String In sList

            xVal &= xx & vbCrLf
        Next
        Return xVal

    End Function

    ''' <summary>
    ''' Right-aligns xVal in iLen columns; a longer value is replaced by iLen spaces, a line break
    ''' and the value right-aligned to the full iPrintLineLength, with no trailing line break. E.g.
    ''' a 12-character amount in 10 columns moves to its own line.
    ''' </summary>
    Public Function MyPadLeftOverflowPFR(ByVal xVal As String, ByVal iLen As Integer)
        If xVal.Length <= iLen Then
            Return xVal.PadLeft(iLen)
        Else
            Return Space(iLen) & vbCrLf & xVal.PadLeft(iPrintLineLength)
        End If

    End Function

    ''' <summary>
    ''' Right-aligns sVal in exactly iLen columns, keeping only the first iLen characters of a
    ''' longer value, e.g. 'ABCDEFG' with 5 gives 'ABCDE'; Nothing is treated as empty and yields
    ''' iLen spaces.
    ''' </summary>
    Public Function MyPadLeft(ByVal sVal As String, ByVal iLen As Integer)
        If sVal Is vbNullString Then sVal = ""
        If sVal.Length > iLen Then sVal = sVal.Substring(0, iLen)
        Return sVal.PadLeft(iLen)
    End Function

    ''' <summary>
    ''' Left-aligns sVal in exactly iLen columns, cutting a longer value to its first iLen
    ''' characters; unlike MyPadLeft it has no guard for Nothing.
    ''' </summary>
    Public Function MyPadRight(ByVal sVal As String, ByVal iLen As Integer)
        If sVal.Length > iLen Then sVal = sVal.Substring(0, iLen)
        Return sVal.PadRight(iLen)
    End Function

    ''' <summary>
    ''' Reads the stored ESDC_mod_rada setting and returns it as a one-byte array: Training 3, Copy
    ''' 2, Pro Forma 1, Normal 0. Matching is exact and case-sensitive, so any other text, including
    ''' 'normal', returns Nothing.
    ''' </summary>
    Public Function ESDC_mod_rada() As Byte()

        Dim sOD As String = New SQLLManipulation().GetPredefinisanoSingle("ESDC_mod_rada")
        Select Case sOD
            Case "Training"
                Return New Byte() {&H3}
            Case "Copy"
                Return New Byte() {&H2}
            Case "Pro Forma"
                Return New Byte() {&H1}
            Case "Normal"
                Return New Byte() {&H0}
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The cached token is kept as 'token#expiry' in E_SDC_TaxCoreAuthenticationToken. A token
    ''' whose expiry is still ahead of Now is returned directly; an expired or malformed entry
    ''' triggers MakeHttpRequest on E_SDC_TaxCoreURL, after which the global is read again and an
    ''' empty string is returned if it still lacks two parts. An expiry part that does not convert
    ''' to a date throws.
    ''' </summary>
    Public Function Get_TaxCoreAuthenticationToken() As String
        If E_SDC_TaxCoreAuthenticationToken.Split("#").Length = 2 Then
            If Now < CType(E_SDC_TaxCoreAuthenticationToken.Split("#")(1), Date) Then
                Return E_SDC_TaxCoreAuthenticationToken.Split("#")(0)
            Else

                MakeHttpRequest(E_SDC_TaxCoreURL, False)
                If E_SDC_TaxCoreAuthenticationToken.Split("#").Length = 2 Then
                    Return E_SDC_TaxCoreAuthenticationToken.Split("#")(0)
                Else
                    Return ""
                End If
            End If
        Else
            MakeHttpRequest(E_SDC_TaxCoreURL, False)
            If E_SDC_TaxCoreAuthenticationToken.Split("#").Length = 2 Then
                Return E_SDC_TaxCoreAuthenticationToken.Split("#")(0)
            Else
                Return ""
            End If
        End If

    End Function

    ''' <summary>
    ''' Reads the public key of the default container of the Base Smart Card provider and returns
    ''' the raw DER bytes of the first certificate in the current user's personal store that has a
    ''' private key and the same public key, or Nothing when none matches. Before the search, the
    ''' PIN in _PIN is set as KeyPassword with NoPrompt for the Enhanced RSA and AES provider.
    ''' </summary>
    Public Function GetDefaultCertificateStoredOnTheCard() As Byte()

        Dim yubiParams = New CspParameters(&H1, "Microsoft Base Smart Card Crypto Provider")
        Dim yubiRSA = New RSACryptoServiceProvider(yubiParams)
        ' ToXmlString(False) exports only modulus and exponent, so the comparison below matches
        ' certificates by public key alone.
        Dim expectedPublicKey = yubiRSA.ToXmlString(False)

        yubiParams = New CspParameters(&H1, "Microsoft Enhanced RSA and AES Cryptographic Provider")
        yubiParams.KeyPassword = GetSecurePin(_PIN)
        yubiParams.Flags = CspProviderFlags.NoPrompt
        yubiParams.CryptoKeySecurity = New CryptoKeySecurity

        Dim yubiParams1 = New CspParameters(&H1, "Microsoft Base Smart Card Crypto Provider", " ", New CryptoKeySecurity, CType("0000", IntPtr))


        yubiRSA = New RSACryptoServiceProvider(yubiParams)
        Dim userStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        ' OpenExistingOnly makes Open throw instead of creating the store when it does not exist.
        userStore.Open(OpenFlags.OpenExistingOnly)

        For Each certificate In userStore.Certificates

            If certificate.PublicKey.Key.ToXmlString(False) = expectedPublicKey AndAlso certificate.HasPrivateKey Then
                ' Public key of certificate equals public key of retrieved key pair.                
                Dim rsaPrivateKey = TryCast(certificate.PublicKey.Key, RSACryptoServiceProvider)
                If rsaPrivateKey.CspKeyContainerInfo.HardwareDevice Then

                    Return certificate.GetRawCertData()
                End If
                If rsaPrivateKey IsNot Nothing Then
                    Dim ssl = rsaPrivateKey.ExportParameters(False)
                    Dim s1 = ssl.Exponent

                    Dim ss2l = ssl.Modulus

                End If

                If certificate.PrivateKey Is yubiRSA Then

                    Console.WriteLine("")

                End If


                Return certificate.GetRawCertData()
            End If

        Next
        Return Nothing

    End Function


    ''' <summary>
    ''' Returns the first certificate in the current user's personal store whose private key lives
    ''' in a CSP container reporting both HardwareDevice and Removable, or Nothing. Unlike the other
    ''' lookups it does not compare public keys, and the Finally closes the store on every path,
    ''' including the early return.
    ''' </summary>
    Public Function GetDefaultCertificateStoredOnTheCard_cert() As X509Certificate2
        Dim yubiParams As New CspParameters(1, "Microsoft Base Smart Card Crypto Provider")
        Dim yubiRSA As New RSACryptoServiceProvider(yubiParams)

        Dim expectedPublicKey As String = CStr(yubiRSA.ToXmlString(False))

        Dim certFound As X509Certificate2 = Nothing
        Dim userStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Try
            userStore.Open(OpenFlags.OpenExistingOnly)

            For Each certificate In userStore.Certificates
                If certificate.HasPrivateKey Then
                    Dim rsaPrivateKey As RSACryptoServiceProvider = CType(certificate.PrivateKey, RSACryptoServiceProvider)
                    If rsaPrivateKey Is Nothing Then Continue For
                    If rsaPrivateKey.CspKeyContainerInfo.HardwareDevice And rsaPrivateKey.CspKeyContainerInfo.Removable Then
                        certFound = certificate
                        Exit For
                    End If
                End If
            Next
            Return certFound
        Finally
            userStore.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the certificate with a private key whose public key matches the default smart card
    ''' container, or Nothing; the match rule is the same as in
    ''' GetDefaultCertificateStoredOnTheCard, without the raw-byte export.
    ''' </summary>
    Public Function GetDefaultCertificateStoredOnTheCard_new() As X509Certificate2

        Dim yubiParams = New CspParameters(1, "Microsoft Base Smart Card Crypto Provider")
        Dim yubiRSA = New RSACryptoServiceProvider(yubiParams)
        Dim expectedPublicKey = CStr(yubiRSA.ToXmlString(False))


        Dim userStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        userStore.Open(OpenFlags.OpenExistingOnly)

        For Each certificate In userStore.Certificates

            If certificate.PublicKey.Key.ToXmlString(False) = expectedPublicKey AndAlso certificate.HasPrivateKey Then
                Return certificate
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Binds a PIN to the certificate's private key: it acquires a silent context on the key's
    ''' container and provider, sets the key-exchange PIN as ASCII bytes, then attaches that
    ''' provider handle to the certificate context. The calls must run in this order, since the
    ''' second and third use the handle the first fills in. A Nothing certificate throws
    ''' ArgumentNullException.
    ''' </summary>
    Public Sub SetPinForPrivateKey(ByVal certificate As X509Certificate2, ByVal pin As String)

        If certificate Is Nothing Then
            Throw New ArgumentNullException(NameOf(certificate))

        End If

        Dim privateKey = CType(certificate.PrivateKey, RSACryptoServiceProvider)
        Dim certificateHandle = IntPtr.Zero

        Dim pinBytes = Encoding.ASCII.GetBytes(pin)

        SafeNativeMethods.Execute(Function()
                                      Return SafeNativeMethods.CryptAcquireContext(certificateHandle, privateKey.CspKeyContainerInfo.KeyContainerName, privateKey.CspKeyContainerInfo.ProviderName, privateKey.CspKeyContainerInfo.ProviderType, SafeNativeMethods.CryptContextFlags.Silent)
                                  End Function)

        SafeNativeMethods.Execute(Function()
                                      Return SafeNativeMethods.CryptSetProvParam(certificateHandle, SafeNativeMethods.CryptParameter.KeyExchangePin, pinBytes, 0)
                                  End Function)

        SafeNativeMethods.Execute(Function()
                                      Return SafeNativeMethods.CertSetCertificateContextProperty(certificate.Handle, SafeNativeMethods.CertificateProperty.CryptoProviderHandle, 0, certificateHandle)

                                  End Function)
    End Sub

    ''' <summary>
    ''' Copies the PIN characters one by one into a new SecureString, the type
    ''' CspParameters.KeyPassword takes; an empty PIN gives an empty SecureString, and the result is
    ''' not made read-only.
    ''' </summary>
    Public Function GetSecurePin(ByVal PinCode As String) As SecureString
        Dim onew As New SecureString
        Dim ss() As Char = PinCode.ToCharArray
        For Each nnew As Char In ss
            onew.AppendChar(nnew)
        Next

        Return onew
    End Function

    ''' <summary>
    ''' Applies a batch of server commands given as JSON text and reports each recorded one back
    ''' through NotifyCommandProcessed. The text is saved first; each command is then dispatched by
    ''' its numeric type: settings commands upsert rows in Predefinisano, EndProofOfAudit moves
    ''' finished audit files to History, and UpdateTaxRates rebuilds the tax-rate table and caches.
    ''' Returns False when the text cannot be converted or has no 'type' element, otherwise True
    ''' after writing .result files and queuing a summary alert.
    ''' </summary>
    Public Function ExecuteESDCCommands(ByVal s As String, ByVal bFromFile As String, ByVal bFormAudit As Boolean) As Boolean

        If Directory.Exists(My.Application.Info.DirectoryPath & "/" & ESDC_UID) = True Then
        Else
            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "/" & ESDC_UID)
        End If

        ' s is placed inside a JSON array under 'root' before conversion; a conversion error is
        ' shown as an alert and returns False.
        Dim sComma As String = "{'root': [" & s & "]}"
        Dim commands As New XmlDocument
        Dim XElementor As XmlNodeList
        Try
            commands.LoadXml(JsonConvert.DeserializeXmlNode(sComma).OuterXml)
            XElementor = commands.GetElementsByTagName("type")
            If XElementor.Count = 0 Then
                Return False
            Else
                If s <> "" Then
                    ' The raw command text is written as UTF-16 both to the application's UID
                    ' folder and to the ESDC files folder, only when it is non-empty.
                    File.WriteAllText(My.Application.Info.DirectoryPath & "/" & ESDC_UID & "/" & ESDC_UID & ".commands", s, System.Text.Encoding.Unicode)
                    File.WriteAllText(_ESDC_putanja_do_fajlova & "/" & ESDC_UID & ".commands", s, System.Text.Encoding.Unicode)

                End If

            End If
        Catch ex As Exception
            oAlerts.Enqueue(New AlertBase("ESDC GetCommands", frmAlert.enmType.eError, ex.Message, Color.Red, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))
            Return False
        End Try

        Dim dCommandIdSuccess As New SortedList(Of String, Boolean)
        Dim dCommandIdName As New SortedList(Of String, Integer)

        ' The i-th 'type' element is paired with the i-th 'uid', 'payload' and 'commandId'
        ' elements in document order, so every command is expected to carry each of these fields
        ' once. The type text is converted to ESDCServerCommandsType through its number.
        For i = 0 To XElementor.Count - 1
            Select Case CType(XElementor(i).InnerText, ESDCServerCommandsType)
                Case ESDCServerCommandsType.EnviromentParameters
                    ' A command addressed to another UID is skipped without a success entry, so it
                    ' is not reported back.
                    If commands.GetElementsByTagName("uid")(i).InnerText <> ESDC_UID Then Continue For

                    Dim LiteCommand As New SQLiteConnection(LigtPath)
                    LiteCommand.Open()
                    Dim dataSet As DataSet = New DataSet()

                    If (LiteCommand.State = ConnectionState.Open) Then

                        Dim LiteCommandInsert As SQLiteCommand = New SQLiteCommand()

                        With LiteCommandInsert


                            .Connection = LiteCommand
                            .CommandType = CommandType.Text
                            ' INSERT OR REPLACE overwrites an existing row when Key conflicts with
                            ' a unique constraint, otherwise it adds a new row with this payload.
                            .CommandText = "Insert or replace into Predefinisano (Key,Value ) values(@Key,@Value)"

                            .Parameters.AddWithValue("@Key", "EnvironmentParameters")
                            .Parameters.AddWithValue("@Value", commands.GetElementsByTagName("payload")(i).InnerText)

                            .ExecuteScalar()
                            .Dispose()
                        End With
                        LiteCommand.Close()
                    End If
                    ' dCommandIdSuccess and dCommandIdName are keyed by commandId; the same
                    ' commandId twice makes SortedList.Add throw.
                    dCommandIdSuccess.Add(commands.GetElementsByTagName("commandId")(i).InnerText, True)
                    dCommandIdName.Add(commands.GetElementsByTagName("commandId")(i).InnerText, CType(XElementor(i).InnerText, Integer))

                Case ESDCServerCommandsType.ForwardDirective

                    ' RUNESDC is raised around the card call and lowered afterwards;
                    ' ForwardDirective records no success entry, so it is not reported through
                    ' NotifyCommandProcessed.
                    RUNESDC = True
                    Dim oESDC As New ESDCFixture(1)
                    Try
                        Dim test As Byte() = oESDC.ForwardDirective(commands.GetElementsByTagName("payload")(i).InnerText)
                        oESDC.Dispose()
                    Catch ex As Exception

                    End Try
                    RUNESDC = False
                Case ESDCServerCommandsType.EndProofOfAudit
                    RUNESDC = True
                    Dim oESDC As New ESDCFixture(1)
                    ' retu starts as {99}, so an exception from EndAudit counts as a failure just
                    ' like any non-zero first byte.
                    Dim retu As Byte() = New Byte() {99}
                    Try
                        retu = oESDC.EndAudit(commands.GetElementsByTagName("payload")(i).InnerText)
                        oESDC.Dispose()
                    Catch ex As Exception

                    End Try
                    RUNESDC = False
                    ' On success, each audit file listed by GetAudits that is not in the list from
                    ' PostojiUNeposlato is moved from the ESDC files folder to the local History
                    ' folder; a failed move is skipped.
                    If retu(0) = &H0 Then
                        dCommandIdSuccess.Add(commands.GetElementsByTagName("commandId")(i).InnerText, True)

                        If Directory.Exists(My.Application.Info.DirectoryPath & "\" & ESDC_UID & "\History\") = True Then
                        Else
                            Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\" & ESDC_UID & "\History\")
                        End If
                        Dim sqleM As New SQLLManipulation
                        Dim oDtPostojiSQL As DataTable = sqleM.GetAudits
                        Dim osPostojiUNeposlato As List(Of String) = sqleM.PostojiUNeposlato("")

                        If oDtPostojiSQL.Rows.Count > 0 Then

                            Dim PutanjaJe As String = _ESDC_putanja_do_fajlova & "\" & ESDC_UID & "\"

                            For Each dr As DataRow In oDtPostojiSQL.Rows

                                If osPostojiUNeposlato.Contains(dr(0)) Then
                                Else


                                    Try
                                        File.Move(PutanjaJe & dr(0), My.Application.Info.DirectoryPath & "\" & ESDC_UID & "\History\" & dr(0))
                                    Catch ex As Exception

                                    End Try
                                End If

                            Next

                        Else
                        End If

                    Else
                        dCommandIdSuccess.Add(commands.GetElementsByTagName("commandId")(i).InnerText, False)

                    End If
                    dCommandIdName.Add(commands.GetElementsByTagName("commandId")(i).InnerText, CType(XElementor(i).InnerText, Integer))
                    Debug.Print("")
                ' TaxCorePublicKey only records its type number; with no success entry it is not
                ' reported.
                Case ESDCServerCommandsType.TaxCorePublicKey
                    Debug.Print("")
                    dCommandIdName.Add(commands.GetElementsByTagName("commandId")(i).InnerText, CType(XElementor(i).InnerText, Integer))
                Case ESDCServerCommandsType.UpdateNTPServiceUrl
                    Debug.Print("")
                    If commands.GetElementsByTagName("uid")(i).InnerText <> ESDC_UID Then Continue For

                    Dim LiteCommand As New SQLiteConnection(LigtPath)
                    LiteCommand.Open()
                    Dim dataSet As DataSet = New DataSet()

                    If (LiteCommand.State = ConnectionState.Open) Then

                        Dim LiteCommandInsert As SQLiteCommand = New SQLiteCommand()

                        With LiteCommandInsert


                            .Connection = LiteCommand
                            .CommandType = CommandType.Text
                            .CommandText = "Insert or replace into Predefinisano (Key,Value ) values(@Key,@Value)"

                            .Parameters.AddWithValue("@Key", "UpdateNTPServiceUrl")
                            .Parameters.AddWithValue("@Value", commands.GetElementsByTagName("payload")(i).InnerText)

                            .ExecuteScalar()
                            .Dispose()
                        End With
                        LiteCommand.Close()
                    End If
                    dCommandIdSuccess.Add(commands.GetElementsByTagName("commandId")(i).InnerText, True)
                    dCommandIdName.Add(commands.GetElementsByTagName("commandId")(i).InnerText, CType(XElementor(i).InnerText, Integer))

                ' UpdatePAC records nothing, so it is neither stored nor reported.
                Case ESDCServerCommandsType.UpdatePAC
                    Debug.Print("")

                Case ESDCServerCommandsType.UpdateVerificationURL
                    Debug.Print("")
                    If commands.GetElementsByTagName("uid")(i).InnerText <> ESDC_UID Then Continue For

                    Dim LiteCommand As New SQLiteConnection(LigtPath)
                    LiteCommand.Open()
                    Dim dataSet As DataSet = New DataSet()

                    If (LiteCommand.State = ConnectionState.Open) Then

                        Dim LiteCommandInsert As SQLiteCommand = New SQLiteCommand()

                        With LiteCommandInsert


                            .Connection = LiteCommand
                            .CommandType = CommandType.Text
                            .CommandText = "Insert or replace into Predefinisano (Key,Value ) values(@Key,@Value)"

                            .Parameters.AddWithValue("@Key", "UpdateVerificationURL")
                            .Parameters.AddWithValue("@Value", commands.GetElementsByTagName("payload")(i).InnerText)

                            .ExecuteScalar()
                            .Dispose()
                        End With
                        LiteCommand.Close()
                    End If
                    ' Besides the stored row, the UpdateVerificationURL global is replaced at
                    ' once, so the next QR code built in ResponseFromPOSRequest uses the new
                    ' prefix.
                    UpdateVerificationURL = commands.GetElementsByTagName("payload")(i).InnerText
                    dCommandIdSuccess.Add(commands.GetElementsByTagName("commandId")(i).InnerText, True)
                    dCommandIdName.Add(commands.GetElementsByTagName("commandId")(i).InnerText, CType(XElementor(i).InnerText, Integer))

                Case ESDCServerCommandsType.UpdateTaxRates
                    Dim sECDCJSON As String = commands.GetElementsByTagName("payload")(i).InnerText
                    Dim oDocESDC As New XmlDocument
                    Dim bToSave As Boolean = False
                    ' Wrapping the payload as root.person makes each group of a payload array one
                    ' <person> element under root, which is what the ChildNodes loop below walks.
                    oDocESDC.LoadXml(JsonConvert.DeserializeXmlNode("{'root': {'person':" & sECDCJSON & "}}").OuterXml)
                    Dim sToappendJson As String = ""
                    ' The whole tax update runs only when the command's uid equals ESDC_UID;
                    ' otherwise the command is neither stored nor reported.
                    If commands.GetElementsByTagName("uid")(i).InnerText = ESDC_UID Then
                        Dim oDatell As DataTable = New DataTable
                        ' oDatell gets one row per tax rate of every group already valid: label,
                        ' rate, category name, category type, a fixed RateID of 1, the category
                        ' orderId as CategoryID, the group's validFrom and its groupId.
                        oDatell.Columns.Add("Eng", GetType(String))
                        oDatell.Columns.Add("Pcnt", GetType(String))
                        oDatell.Columns.Add("Name", GetType(String))
                        oDatell.Columns.Add("Type", GetType(String))

                        oDatell.Columns.Add("RateID", GetType(String))
                        oDatell.Columns.Add("CategoryID", GetType(String))

                        oDatell.Columns.Add("Date", GetType(Date))
                        oDatell.Columns.Add("groupId", GetType(Integer))

                        Dim sEng As New SortedList(Of String, Integer)
                        For Each oNode As XmlNode In oDocESDC.ChildNodes(0).ChildNodes

                            Dim sStringQ1 As String = JsonConvert.SerializeXmlNode(oNode).Substring(10)
                            sStringQ1 = sStringQ1.Substring(0, sStringQ1.Length - 1)
                            sToappendJson = "," & sStringQ1 & sToappendJson

                            Dim dDate As Date = Now.AddYears(-5)

                            Dim bSAKT As Boolean = False
                            ' A group whose groupId text is 'q1' is skipped; a group whose
                            ' validFrom is still ahead adds no rows, so it cannot become current.
                            If oNode.SelectSingleNode("groupId").InnerText = "q1" Then Continue For

                            If Not oNode.SelectSingleNode("taxCategories") Is Nothing Then
                                For Each oNodeCategory As XmlNode In oNode.SelectNodes("taxCategories")
                                    For k = 0 To oNodeCategory.SelectNodes("taxRates").Count - 1


                                        If Now > CType(oNode.SelectSingleNode("validFrom").InnerText, Date) Then
                                            Dim oNewRow As DataRow

                                            oNewRow = oDatell.NewRow

                                            Dim iType As Integer = 1
                                            oNewRow(0) = oNodeCategory.SelectNodes("taxRates")(k).SelectSingleNode("label").InnerText
                                            oNewRow(1) = oNodeCategory.SelectNodes("taxRates")(k).SelectSingleNode("rate").InnerText
                                            oNewRow(2) = oNodeCategory.SelectSingleNode("name").InnerText
                                            oNewRow(3) = oNodeCategory.SelectSingleNode("categoryType").InnerText
                                            oNewRow(4) = iType
                                            oNewRow(5) = oNodeCategory.SelectSingleNode("orderId").InnerText
                                            oNewRow(6) = CType(oNode.SelectSingleNode("validFrom").InnerText, Date)
                                            oNewRow(7) = oNode.SelectSingleNode("groupId").InnerText
                                            oDatell.Rows.Add(oNewRow)
                                        End If

                                    Next
                                Next
                            End If


                        Next

                        For i7 = 0 To oDatell.Rows.Count - 1
                            For ij = 0 To oDatell.Columns.Count - 1
                                Debug.Print(oDatell(i7)(ij) & vbTab)
                            Next
                            Debug.Print(vbCrLf)
                        Next

                        Dim IAZduzinaJSONToDelete As Integer = 0

                        ' Rows are sorted newest validFrom first, ties by highest groupId, and
                        ' filtered to dates before now; the groupId of the first row picks the
                        ' current group. E.g. group 5 valid since last year and group 6 valid
                        ' since last month: group 6 wins. With no valid group, Rows(0) throws.
                        Dim dv1 As DataView = oDatell.DefaultView
                        dv1.Sort = "[Date] Desc,[groupId] DESC"
                        dv1.RowFilter = "[Date]<'" & Now & "'"

                        Dim iizames As Integer = CType(dv1.ToTable.Rows(0).Item(7), Integer)

                        Dim sddmasterSQL As New SQLLManipulation
                        ' After DeleteTaxRates, only the current group's rates are inserted into
                        ' TaxRatesEng, one row per label; sEng skips a label that appears again in
                        ' that group.
                        sddmasterSQL.DeleteTaxRates()

                        For Each dfdaAT As DataRow In dv1.ToTable.Rows

                            If Not sEng.ContainsKey(CType(dfdaAT("Eng"), String)) And (dfdaAT(7) = iizames) Then

                                If CDate(dfdaAT(6)) < Now Then
                                    sEng.Add(dfdaAT("Eng"), 0)

                                    Dim LiteCommand As New SQLiteConnection(LigtPath)
                                    LiteCommand.Open()
                                    Dim dataSet As DataSet = New DataSet()

                                    If (LiteCommand.State = ConnectionState.Open) Then

                                        Dim LiteCommandInsert As SQLiteCommand = New SQLiteCommand()

                                        With LiteCommandInsert


                                            .Connection = LiteCommand
                                            .CommandType = CommandType.Text
                                            .CommandText = "Insert or replace into TaxRatesEng(Eng,Pcnt,Name,Type,RateID,CategoryID,groupID ) values(@Eng,@Pcnt,@Name,@Type,@RateID,@CategoryID,@groupID)"

                                            .Parameters.AddWithValue("@Eng", dfdaAT(0))
                                            .Parameters.AddWithValue("@Pcnt", dfdaAT(1))
                                            .Parameters.AddWithValue("@Name", dfdaAT(2))
                                            .Parameters.AddWithValue("@Type", dfdaAT(3))
                                            .Parameters.AddWithValue("@RateID", dfdaAT(4))
                                            .Parameters.AddWithValue("@CategoryID", dfdaAT(5))
                                            .Parameters.AddWithValue("@groupID", dfdaAT(7))

                                            .ExecuteScalar()
                                            .Dispose()
                                        End With
                                        LiteCommand.Close()
                                    End If

                                End If
                            End If
                        Next

                        ' When any row was built, the four caches are cleared and replaced from
                        ' the database, so validation and tax calculation use the new rates right
                        ' away.
                        If oDatell.Rows.Count > 0 Then
                            Dim sqleM As New SQLLManipulation
                            oTaxRates.Clear()
                            oTaxRates = sqleM.GetTaxRates
                            oTaxRatesPortal.Clear()
                            oTaxRatesPortal = sqleM.GetTaxRatesPortal
                            oTaxRatesPortalElse.Clear()
                            oTaxRatesPortalElse = sqleM.GetTaxRatesPortalElse
                            oTaxCategoryCategoryId.Clear()
                            oTaxCategoryCategoryId = sqleM.GetTaxRatesPortalCategoryID
                        End If


                        ' sToappendJson ends up as the current group under currentTaxRates and
                        ' every other group under allTaxRates; with no other group, allTaxRates
                        ' lists just the current one. It is stored under ESDC_TAX_RATES_JSON with
                        ' single quotes turned into double quotes.
                        Dim sCurentTaxRates As String = "'currentTaxRates':"
                        Dim sALLTaxRates As String = ""
                        Dim sTekucaGrupa As String


                        Try
                            Dim srtJSON As Newtonsoft.Json.Linq.JObject = CType(JsonConvert.DeserializeObject("{'root': {'person':" & sECDCJSON & "}}"), Newtonsoft.Json.Linq.JObject)

                            Dim oTaxGroups = srtJSON.SelectToken("root.person").ToList

                            For i1 = 0 To oTaxGroups.Count - 1

                                If CType(srtJSON.SelectToken("root.person").ToList.Item(i1).SelectToken("groupId").ToString, Double) = iizames Then
                                    sCurentTaxRates &= srtJSON.SelectToken("root.person").ToList.Item(i1).ToString
                                    sTekucaGrupa = srtJSON.SelectToken("root.person").ToList.Item(i1).ToString
                                Else
                                    sALLTaxRates &= "," & srtJSON.SelectToken("root.person").ToList.Item(i1).ToString
                                End If
                            Next

                            If sALLTaxRates = "" Then
                                sALLTaxRates = "'allTaxRates':[" & sTekucaGrupa & "]"

                            Else
                                sALLTaxRates = "'allTaxRates':[" & sALLTaxRates.Substring(1) & "]"
                            End If
                        Catch ex As Exception

                        End Try
                        sToappendJson = sCurentTaxRates & "," & sALLTaxRates
                        dCommandIdSuccess.Add(commands.GetElementsByTagName("commandId")(i).InnerText, True)
                        dCommandIdName.Add(commands.GetElementsByTagName("commandId")(i).InnerText, CType(XElementor(i).InnerText, Integer))

                        If sToappendJson <> "" Then

                            Dim LiteCommand As New SQLiteConnection(LigtPath)
                            LiteCommand.Open()
                            Dim dataSet As DataSet = New DataSet()

                            If (LiteCommand.State = ConnectionState.Open) Then

                                Dim LiteCommandInsert As SQLiteCommand = New SQLiteCommand()

                                With LiteCommandInsert


                                    .Connection = LiteCommand
                                    .CommandType = CommandType.Text
                                    .CommandText = "Insert or replace into Predefinisano (Key,Value,Opis ) values(@Key,@Value,@Opis)"

                                    .Parameters.AddWithValue("@Key", "ESDC_TAX_RATES_JSON")
                                    .Parameters.AddWithValue("@Value", sToappendJson.Replace("'", """"))
                                    .Parameters.AddWithValue("@Opis", Now.ToString)

                                    .ExecuteScalar()
                                    .Dispose()
                                End With
                                LiteCommand.Close()
                            End If
                            ' Converting Now through its string form drops fractions of a second,
                            ' the same precision as the Opis value written above.
                            ESDC_TAX_RATES_JSON_DATE = CType(Now.ToString, Date)
                        End If

                    End If

                Case Else

                    Continue For
            End Select

        Next


        ' The tax caches are reloaded once more after every batch, whatever commands it held.
        Dim MASSQL As New SQLLManipulation
        oTaxRatesPortal.Clear()
        oTaxRatesPortal = MASSQL.GetTaxRatesPortal
        oTaxRatesPortalElse.Clear()
        oTaxRatesPortalElse = MASSQL.GetTaxRatesPortalElse
        oTaxCategoryCategoryId.Clear()
        oTaxCategoryCategoryId = MASSQL.GetTaxRatesPortalCategoryID

        Dim sdd As String = ""
        Dim iSuccees As Integer = 0
        ' Each recorded command is reported with its success flag through NotifyCommandProcessed
        ' on an ESDCFixture(4); the answer is logged with the command ID, type number, flag and
        ' time, separated by tabs.
        Dim omainEndeProofOfAudit As New ESDCFixture(4)
        For Each sCommandId In dCommandIdSuccess.Keys

            sdd = sdd & sCommandId & vbTab & CType(dCommandIdName(sCommandId), String) & vbTab & dCommandIdSuccess(sCommandId) & vbTab & omainEndeProofOfAudit.NotifyCommandProcessed(sCommandId, dCommandIdSuccess(sCommandId)) & vbTab & Now.ToString()
            If dCommandIdSuccess(sCommandId) = True Then iSuccees += 1
        Next

        omainEndeProofOfAudit.Dispose()

        ' The log and the original command text are saved as UTF-16: a tick-stamped .result file
        ' in the application's UID folder and a fixed-name .result file in the ESDC files folder,
        ' which each batch overwrites.
        File.WriteAllText(My.Application.Info.DirectoryPath & "/" & ESDC_UID & "/" & Now.Ticks & ".result", sdd & vbCrLf & s, System.Text.Encoding.Unicode)
        File.WriteAllText(_ESDC_putanja_do_fajlova & "/" & ESDC_UID & "/" & ESDC_UID & ".result", sdd & vbCrLf & s, System.Text.Encoding.Unicode)

        ' The alert shows the number of recorded commands, then the number that succeeded, e.g.
        ' "3/2".
        oAlerts.Enqueue(New AlertBase("ESDC GetCommands", frmAlert.enmType.eSuccess, "ESDC Parametri sistema verifikovani! " & dCommandIdSuccess.Count & "/" & iSuccees, Color.YellowGreen, "", frmAlert.enmTipSlike.eExplain, frmAlert.enmActionAfther.eMedium))

        Return True

    End Function

    ''' <summary>
    ''' Runs NIST.bat from the application folder without a window and waits for it to exit before
    ''' reading its standard output.
    ''' </summary>
    Public Sub ProveraVremena()

        Dim psi As New ProcessStartInfo(My.Application.Info.DirectoryPath & "/NIST.bat") With {
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .Verb = "runas"
        }
        Dim proc = Process.Start(psi)
        proc.WaitForExit()
        Dim output = proc.StandardOutput.ReadToEnd().TrimEnd
    End Sub

    ' convert image to base64 string
    Public Function ImageToBase64(ByVal path As String) As String
        ' Using disposes the image right after encoding, which releases the file lock
        ' Image.FromFile holds, so the next File.Delete of QR_ESDC.gif is not blocked; the image
        ' is saved again as GIF before Base64 encoding.
        Using bm As Image = Image.FromFile(path)
            Using ms As New MemoryStream()
                bm.Save(ms, Imaging.ImageFormat.Gif)
                Dim byteImage As Byte() = ms.ToArray()
                Dim base64String As String = Convert.ToBase64String(byteImage)
                Return base64String
            End Using
        End Using
    End Function

    ' Convert base64 string to image
    Public Function Base64ToImage(ByVal base64String As String) As Image
        Dim imageBytes As Byte() = Convert.FromBase64String(base64String)
        ' The MemoryStream is left open because GDI+ needs the source stream for as long as the
        ' image is in use.
        Dim ms As New MemoryStream(imageBytes, 0, imageBytes.Length)
        ms.Write(imageBytes, 0, imageBytes.Length)
        Dim image As Image = image.FromStream(ms, True)
        Return image
    End Function

    ''' <summary>
    ''' Hashes the text's bytes in Encoding.Default with MD5 and returns 32 lowercase hex
    ''' characters, e.g. 'abc' gives 900150983cd24fb0d6963f7d28e17f72.
    ''' </summary>
    Public Function StringToMD5(ByVal s As String)
        Dim sb As New StringBuilder()
        Dim byteInput As Byte() = Encoding.Default.GetBytes(s)
        byteInput = MD5.Create().ComputeHash(byteInput)
        For i As Integer = 0 To byteInput.Length - 1
            sb.Append(byteInput(i).ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Adds up the oTaxRatesPortal rates of the labels that are keys of oLabele, ignoring its
    ''' values. With the default -1 it sums every label except category type 2, otherwise only
    ''' labels of the given type. E.g. label A at 20 (type 0) and B at 10 (type 1): type 0 gives 20,
    ''' -1 gives 30.
    ''' </summary>
    Public Function SumOnTaxes(ByVal oLabele As SortedList(Of String, Decimal), Optional ByVal iTaxType As Integer = -1) As Decimal
        Dim dReturn As Decimal = 0

        If iTaxType = -1 Then
            For Each slabb As String In oLabele.Keys
                If Not (CType(oTaxRatesPortalElse(slabb).Split("#")(1), Double) = 2) Then dReturn = dReturn + oTaxRatesPortal(slabb)
            Next
            Return dReturn
        Else
            For Each slabb As String In oLabele.Keys
                If CType(oTaxRatesPortalElse(slabb).Split("#")(1), Double) = iTaxType Then dReturn = dReturn + oTaxRatesPortal(slabb)
            Next
            Return dReturn
        End If

    End Function

    ''' <summary>
    ''' Loads a certificate from raw bytes by writing them to a uniquely named temp file and
    ''' constructing X509Certificate2 from that path; the outer Finally deletes the file even when
    ''' loading throws, and the current user's store is opened read-only and closed again.
    ''' </summary>
    Public Function GetCertificateFromBytes(cert As Byte()) As X509Certificate2
        Dim tempPath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Try
            File.WriteAllBytes(tempPath, cert)
            Dim store = New X509Store(StoreLocation.CurrentUser)
            Try
                store.Open(OpenFlags.[ReadOnly])
                Dim certs = store.Certificates
                Return New X509Certificate2(tempPath)
            Finally
                store.Close()
            End Try
        Finally
            File.Delete(tempPath)
        End Try
    End Function


End Module
