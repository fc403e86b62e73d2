' Builds a receipt from a pair of XML documents, a request and its response, and prints it. The
' pair comes either from the local SQLite table RequestsWeb, looked up by ESDC number, or from the
' two strings passed in. MainPrint reads the transaction and invoice types into p1 and p2. It then
' lays out the items, payments, advance amounts and tax lines in fixed columns for the receipt
' width held in iLen (32, 36, 40 or 48 characters). The text is stored in the shared fields sDeo1
' (everything up to the QR code) and sDeo2 (the closing part), and a QR image is taken from the
' response or generated from the verification URL. Depending on _interno, iPrintLaser and _MODE,
' it then stops, hands off to PrintToXPOS, draws the text into bitmaps for an ESC/POS printer, or
' sends it line by line over a serial port.
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.IO.Ports
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text
Partial Module Main
    Partial Class MyPrint
        ''' <summary>
        ''' When iNumber is non-empty the request and response are read from SQLite and sReq/sResp
        ''' are ignored; otherwise sReq and sResp must both hold well-formed XML. The method reads
        ''' shared settings (iLen, _XPOS, _MODE, _interno, iPrintLaser, the serial port settings)
        ''' and writes sDeo1, sDeo2, qrCodeSlika and m_lSequence. Every exception, from missing tags
        ''' to printer errors, ends in the empty Catch at the bottom. So a failure before printing
        ''' starts prints nothing, and a failure during printing stops output at that point.
        ''' </summary>
        Public Sub MainPrint(ByVal iNumber As String, Optional ByVal sReq As String = "", Optional ByVal sResp As String = "")
            Try


                ' xmlDoc holds the request (items, payments, buyer data) and xmlDoc1 holds the
                ' response (seller data, tax items, counters, verification URL and QR code).
                Dim xmlDoc As New XmlDocument
                Dim xmlDoc1 As New XmlDocument


                If iNumber <> "" Then
                    ' A new connection is opened for every call from LigtPath, and it is closed
                    ' only inside the Open branch below.
                    Dim oSQLLiteConnection As New SQLite.SQLiteConnection(LigtPath)
                    oSQLLiteConnection.Open()
                    Dim ds As New DataSet
                    If (oSQLLiteConnection.State = ConnectionState.Open) Then
                        Dim selectSQL = New SQLite.SQLiteCommand
                        Dim myCmd = selectSQL
                        myCmd.Connection = oSQLLiteConnection
                        myCmd.CommandType = CommandType.Text
                        myCmd.CommandText = "Select Request,Response from RequestsWeb where ESDCNumber=@ESDCNumber"
                        ' The ESDC number is passed as a parameter, not concatenated into the SQL
                        ' text.
                        myCmd.Parameters.AddWithValue("@ESDCNumber", iNumber)
                        Dim sqlAdapter = New SQLite.SQLiteDataAdapter(selectSQL)
                        ' Only the first returned row is used further down. Its column 0 is the
                        ' request XML and column 1 is the response XML.
                        sqlAdapter.Fill(ds, "StrucneSpreme")
                        sqlAdapter.Dispose()
                        selectSQL.Dispose()
                        oSQLLiteConnection.Close()
                    End If
                    ' No stored row for this number means there is nothing to print, so the method
                    ' returns without touching sDeo1/sDeo2. If the connection never opened, ds has
                    ' no table, ds.Tables(0) throws, and the outer Catch gives the same silent
                    ' result.
                    If ds.Tables(0).Rows.Count = 0 Then
                        Return
                    End If
                    ' The regex lowercases everything between '<' and '>' (tag names and
                    ' attributes) while leaving element text as it was. For example,
                    ' "<InvoiceType>Normal</InvoiceType>" becomes
                    ' "<invoicetype>Normal</invoicetype>". This is why every tag lookup below
                    ' passes a lowercased name.
                    xmlDoc.LoadXml(Regex.Replace(ds.Tables(0).Rows(0)(0), "<(.|\n)*?>", Function(m) m.Value.ToLower))
                    xmlDoc1.LoadXml(Regex.Replace(ds.Tables(0).Rows(0)(1), "<(.|\n)*?>", Function(m) m.Value.ToLower))

                Else
                    ' The same tag lowercasing is applied to caller-supplied XML, so both sources
                    ' are queried identically.
                    xmlDoc.LoadXml(Regex.Replace(sReq, "<(.|\n)*?>", Function(m) m.Value.ToLower))
                    xmlDoc1.LoadXml(Regex.Replace(sResp, "<(.|\n)*?>", Function(m) m.Value.ToLower))
                End If

                Dim p1 As Integer = 0
                Dim p2 As Integer = 0
                ' transactionType may arrive as a number or as a name. A name is lowercased and
                ' mapped through oTransactionTypeFullR. A missing element makes (0) return Nothing
                ' and throws, which aborts the whole receipt.
                If IsNumeric(xmlDoc.GetElementsByTagName("transactionType".ToLower)(0).InnerText) Then p1 = CType(xmlDoc.GetElementsByTagName("transactionType".ToLower)(0).InnerText, Integer) Else p1 = oTransactionTypeFullR(xmlDoc.GetElementsByTagName("transactionType".ToLower)(0).InnerText.ToLower)

                ' invoiceType is resolved the same way, through oInvoiceTypeR. p2 and p1 are later
                ' concatenated as text into a key, such as "01" for invoice type 0 with
                ' transaction type 1.
                If IsNumeric(xmlDoc.GetElementsByTagName("invoiceType".ToLower)(0).InnerText) Then p2 = CType(xmlDoc.GetElementsByTagName("invoiceType".ToLower)(0).InnerText, Integer) Else p2 = oInvoiceTypeR(xmlDoc.GetElementsByTagName("invoiceType".ToLower)(0).InnerText.ToLower)
                Dim sMinus = ""
                ' Transaction type 1 puts a leading minus on every item total printed below.
                If p1 = 1 Then sMinus = "-"

                Dim sPFRNumber As String = ""
                Dim sReferentDocumentNumber As String = ""
                Dim sReferentDocumentDT As String = ""
                Dim sesirNumber As String = ""
                Dim sBuyerID As String = ""
                Dim sBuyerCostCenterID As String = ""
                Dim esirDateString As String = ""


                ' These optional request fields are taken only when the tag appears exactly once.
                ' With zero or several occurrences they stay empty and their receipt lines are
                ' left out.
                If xmlDoc.GetElementsByTagName("esirNumber".ToLower).Count = 1 Then sesirNumber = xmlDoc.GetElementsByTagName("esirNumber".ToLower)(0).InnerText.Trim()
                If xmlDoc.GetElementsByTagName("referentDocumentNumber".ToLower).Count = 1 Then sReferentDocumentNumber = xmlDoc.GetElementsByTagName("referentDocumentNumber".ToLower)(0).InnerText.Trim()
                If xmlDoc.GetElementsByTagName("InvoiceNumber".ToLower).Count = 1 Then sPFRNumber = xmlDoc.GetElementsByTagName("InvoiceNumber".ToLower)(0).InnerText.Trim()
                If xmlDoc.GetElementsByTagName("referentDocumentDT".ToLower).Count = 1 Then sReferentDocumentDT = xmlDoc.GetElementsByTagName("referentDocumentDT".ToLower)(0).InnerText.Trim()

                If xmlDoc.GetElementsByTagName("dateAndTimeOfIssue".ToLower).Count = 1 Then esirDateString = xmlDoc.GetElementsByTagName("dateAndTimeOfIssue".ToLower)(0).InnerText.Trim()

                If xmlDoc.GetElementsByTagName("buyerid".ToLower).Count = 1 Then sBuyerID = xmlDoc.GetElementsByTagName("buyerid".ToLower)(0).InnerText.Trim()
                ' Unlike the fields above, the cost-center value is not trimmed, so surrounding
                ' whitespace is printed as received.
                If xmlDoc.GetElementsByTagName("buyercostcenterid".ToLower).Count = 1 Then sBuyerCostCenterID = xmlDoc.GetElementsByTagName("buyercostcenterid".ToLower)(0).InnerText

                Dim sReferentDepositDocumentNumber = ""
                Dim sReferentDepositDocumentDT As String = ""
                ' A non-empty referent deposit number switches on the advance-payment block after
                ' the payments and the last-advance footer in sDeo2.
                If xmlDoc.GetElementsByTagName("referentDepositDocumentNumber".ToLower).Count = 1 Then sReferentDepositDocumentNumber = xmlDoc.GetElementsByTagName("referentDepositDocumentNumber".ToLower)(0).InnerText
                If xmlDoc.GetElementsByTagName("referentDepositDocumentDT".ToLower).Count = 1 Then sReferentDepositDocumentDT = xmlDoc.GetElementsByTagName("referentDepositDocumentDT".ToLower)(0).InnerText

                ' The seller fields come from the response and are mandatory. A missing tag throws
                ' and nothing is printed.
                Dim tin = xmlDoc1.GetElementsByTagName("tin")(0).InnerText
                Dim businessName = xmlDoc1.GetElementsByTagName("businessName".ToLower())(0).InnerText
                Dim locationName = xmlDoc1.GetElementsByTagName("locationName".ToLower())(0).InnerText
                Dim address = xmlDoc1.GetElementsByTagName("address".ToLower())(0).InnerText
                Dim district = xmlDoc1.GetElementsByTagName("district")(0).InnerText
                'Cashier
                Dim cashier = ""
                ' The cashier uses the first Cashier tag if there is at least one, rather than
                ' requiring exactly one like the other optional fields.
                If xmlDoc.GetElementsByTagName("Cashier".ToLower).Count <> 0 Then cashier = xmlDoc.GetElementsByTagName("Cashier".ToLower)(0).InnerText


                Dim price As Decimal = New Decimal(0)
                Dim articalName As String = ""
                Dim articalsWork As String = ""


                Dim articalTotalPrice As Decimal
                ' Each item produces a description line followed by a price/quantity/total line.
                ' The four width blocks below share one scheme and differ only in column widths.
                For i = 0 To xmlDoc.GetElementsByTagName("items".ToLower).Count - 1

                    Dim lb As String = ""
                    ' The total relies on implicit string-to-Decimal conversion, which follows the
                    ' current culture's number format. The resulting sum is the amount printed as
                    ' the receipt total and used for the change calculation.
                    price += xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText
                    'newAmount
                    articalTotalPrice = CDbl(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText)
                    ' Labels are joined with a leading separator. Labels A and B give ", A, B",
                    ' which Substring(1).Trim() later turns into "A, B".
                    For j = 0 To xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectNodes("labels").Count - 1
                        Dim labels = xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectNodes("labels")(j).InnerText.ToUpper()
                        lb += ", " + labels
                    Next
                    Dim unitCode = ""
                    ' Unit and GTIN are shown only when the item carries exactly one such child.
                    If xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectNodes("unit".ToLower).Count = 1 Then
                        unitCode = xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectNodes("unit".ToLower)(0).InnerText
                    End If

                    Dim gtin As String = ""
                    If xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectNodes("gtin".ToLower).Count = 1 Then

                        gtin = xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectNodes("gtin".ToLower)(0).InnerText
                    End If


                    ' For a 32-column receipt the price line is unit price (10) + quantity (8) +
                    ' total (14) = 32 characters. The "#" and "!" placeholders mark where an
                    ' overlong column forces a line break.
                    If iLen = 32 Then


                        ' The description line holds the optional GTIN, the name, the labels in
                        ' parentheses and the optional "/unit". MyPadLeftOverflow lays it out over
                        ' the iLen width.
                        articalsWork &= MyPadLeftOverflow(IIf(gtin.Trim() = "", "", gtin + " ") & xmlDoc.GetElementsByTagName("items".ToLower())(i).SelectSingleNode("name").InnerText & " (" & lb.Substring(1).Trim() & ")" & IIf(unitCode <> "", " /" + unitCode, ""), iLen, iLen, ContentAlignment.MiddleRight)
                        Dim iFontX = 0

                        ' If the formatted unit price does not fit in 10 characters, it ends with
                        ' a line break. iFontX then indents the quantity by 10 spaces on the next
                        ' line so the remaining columns still line up.
                        Dim sCena As String = SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("unitprice".ToLower).InnerText)).PadLeft(10)
                        If sCena.Length > 10 Then
                            sCena = sCena + vbCrLf
                            iFontX = 10
                        End If
                        ' Replace below runs over the whole accumulated articalsWork. This is
                        ' correct only because each earlier item's "#" and "!" were already
                        ' replaced, so only the current item still contains placeholders.
                        articalsWork &= sCena & "#" & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).PadLeft(8) & "!" & (sMinus & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText))).PadLeft(14) & vbCrLf

                        ' The overflow test uses the plain FormatNumber text, while the indent is
                        ' computed from the SetNumebrFormatSR version.
                        If FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3).Length > 8 Then

                            ' An overlong quantity goes onto its own line, right-aligned to column
                            ' 18 (10 + 8). For a 9-character quantity, that is a line break plus 9
                            ' spaces.
                            articalsWork = articalsWork.Replace("#", vbCrLf + Space(18 - SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("#", Space(iFontX))
                        End If

                        ' An overlong total moves to its own line, indented so that it ends near
                        ' the right edge. Otherwise the marker is simply removed.
                        If FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3).Length > 14 Then

                            articalsWork = articalsWork.Replace("!", vbCrLf + Space(33 - SetNumebrFormatSR(FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("!", "")
                        End If

                    End If

                    ' For 36 columns the widths are 13 + 9 + 14 = 36, and an overlong quantity is
                    ' aligned to column 22 (13 + 9).
                    If iLen = 36 Then


                        articalsWork &= MyPadLeftOverflow(IIf(gtin.Trim() = "", "", gtin + " ") & xmlDoc.GetElementsByTagName("items".ToLower())(i).SelectSingleNode("name").InnerText & " (" & lb.Substring(1).Trim() & ")" & IIf(unitCode <> "", " /" + unitCode, ""), iLen, iLen, ContentAlignment.MiddleRight)
                        Dim iFontX = 0

                        Dim sCena As String = SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("unitprice".ToLower).InnerText)).PadLeft(13)
                        If sCena.Length > 13 Then
                            sCena = sCena + vbCrLf
                            iFontX = 13
                        End If
                        articalsWork &= sCena & "#" & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).PadLeft(9) & "!" & (sMinus & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText))).PadLeft(14) & vbCrLf

                        If FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3).Length > 9 Then

                            articalsWork = articalsWork.Replace("#", vbCrLf + Space(22 - SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("#", Space(iFontX))
                        End If

                        If FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3).Length > 14 Then

                            articalsWork = articalsWork.Replace("!", vbCrLf + Space(37 - SetNumebrFormatSR(FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("!", "")
                        End If


                    End If
                    ' For 40 columns the widths are 12 + 12 + 16 = 40, and an overlong quantity is
                    ' aligned to column 24.
                    If iLen = 40 Then


                        articalsWork &= MyPadLeftOverflow(IIf(gtin.Trim() = "", "", gtin + " ") & xmlDoc.GetElementsByTagName("items".ToLower())(i).SelectSingleNode("name").InnerText & " (" & lb.Substring(1).Trim() & ")" & IIf(unitCode <> "", " /" + unitCode, ""), iLen, iLen, ContentAlignment.MiddleRight)
                        Dim iFontX = 0

                        Dim sCena As String = SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("unitprice".ToLower).InnerText)).PadLeft(12)
                        If sCena.Length > 12 Then
                            sCena = sCena + vbCrLf
                            iFontX = 12
                        End If
                        articalsWork &= sCena & "#" & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).PadLeft(12) & "!" & (sMinus & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText))).PadLeft(16) & vbCrLf

                        If FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3).Length > 12 Then

                            articalsWork = articalsWork.Replace("#", vbCrLf + Space(24 - SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("#", Space(iFontX))
                        End If

                        If FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3).Length > 16 Then

                            articalsWork = articalsWork.Replace("!", vbCrLf + Space(41 - SetNumebrFormatSR(FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("!", "")
                        End If


                    End If


                    ' For 48 columns the widths are 16 + 13 + 19 = 48, and an overlong quantity is
                    ' aligned to column 29.
                    If iLen = 48 Then


                        articalsWork &= MyPadLeftOverflow(IIf(gtin.Trim() = "", "", gtin + " ") & xmlDoc.GetElementsByTagName("items".ToLower())(i).SelectSingleNode("name").InnerText & " (" & lb.Substring(1).Trim() & ")" & IIf(unitCode <> "", " /" + unitCode, ""), iLen, iLen, ContentAlignment.MiddleRight)
                        Dim iFontX = 0

                        Dim sCena As String = SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("unitprice".ToLower).InnerText)).PadLeft(16)
                        If sCena.Length > 16 Then
                            sCena = sCena + vbCrLf
                            iFontX = 16
                        End If
                        articalsWork &= sCena & "#" & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).PadLeft(13) & "!" & (sMinus & SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText))).PadLeft(19) & vbCrLf

                        If FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3).Length > 13 Then

                            articalsWork = articalsWork.Replace("#", vbCrLf + Space(29 - SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("quantity".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("#", Space(iFontX))
                        End If

                        If FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3).Length > 19 Then

                            articalsWork = articalsWork.Replace("!", vbCrLf + Space(48 - SetNumebrFormatSR(FormatNumber(sMinus + xmlDoc.GetElementsByTagName("items".ToLower)(i).SelectSingleNode("totalAmount".ToLower).InnerText, 3)).Length))
                        Else
                            articalsWork = articalsWork.Replace("!", "")
                        End If


                    End If

                Next

                ' articalPaymentTypeAmount sums only the payments that are printed.
                ' articalPaymentTypeAmount1 sums cash and articalPaymentTypeAmount2 sums every
                ' other type, including the payments skipped below.
                Dim articalPaymentType As String = ""
                Dim articalPaymentTypeAmount As Decimal = 0
                Dim articalPaymentTypeAmount1 As Decimal = 0
                Dim articalPaymentTypeAmount2 As Decimal = 0

                For i = 0 To xmlDoc.GetElementsByTagName("payment".ToLower).Count - 1
                    Dim sPaymentType As String = ""
                    ' A numeric payment type is mapped to its name through oPaymentType, and a
                    ' textual type is used as given.
                    If IsNumeric(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText) Then sPaymentType = oPaymentType(CType(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText, Integer)) Else sPaymentType = xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText

                    ' The cash/non-cash split is made before the skip check, so skipped payments
                    ' still count towards these two sums.
                    If sPaymentType.ToLower = "cash" Then articalPaymentTypeAmount1 += xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText Else articalPaymentTypeAmount2 += xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText


                    ' The type name is replaced by its Serbian label from oPaymentTypeSR, and a
                    ' colon is appended for the printed line.
                    sPaymentType = oPaymentTypeSR(sPaymentType.ToLower) + ":"
                    ' Payments whose label starts with "ава" are neither printed here nor added to
                    ' articalPaymentTypeAmount.
                    If sPaymentType.ToLower.StartsWith("ава") Then
                        Continue For
                    End If


                    ' The amount is right-aligned in whatever width the label leaves. With iLen 40
                    ' and a 10-character label, it fills 30 columns.
                    articalPaymentType &= sPaymentType & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText, 2)), iLen - sPaymentType.Length) & vbCrLf
                    ' The amount is rounded to 2 decimals through FormatNumber, and that string is
                    ' added back as a Decimal.
                    articalPaymentTypeAmount += FormatNumber(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText, 2)
                Next

                Dim articalPaymentTypeAmountPaid As Decimal = 0
                Dim articalPDVPaid As Decimal = 0
                ' This block runs only for receipts that reference a deposit document. It prints
                ' the sum already paid in advance and the tax contained in it.
                If sReferentDepositDocumentNumber.Trim() <> "" Then

                    For i = 0 To xmlDoc.GetElementsByTagName("payment".ToLower).Count - 1
                        Dim sPaymentType As String = ""
                        If IsNumeric(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText) Then sPaymentType = oPaymentType(CType(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText, Integer)) Else sPaymentType = xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("paymenttype").InnerText
                        ' The match is made on the raw type name, before the Serbian mapping, so
                        ' any type beginning with "depos" is counted.
                        If sPaymentType.ToLower.StartsWith("depos") Then
                            Dim iValTemp As Decimal = CDbl(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("amount").InnerText)
                            articalPaymentTypeAmountPaid = articalPaymentTypeAmountPaid + iValTemp
                            ' The tax rate comes from the payment's own labels through
                            ' oTaxRatesPortal and is converted to Decimal.
                            Dim iPDV = CType(oTaxRatesPortal(xmlDoc.GetElementsByTagName("payment".ToLower)(i).SelectSingleNode("labels").InnerText), Decimal)
                            ' This takes the tax contained in a gross amount. For 120 at a 20%
                            ' rate, 120 / 1.2 × 0.2 = 20.
                            articalPDVPaid = articalPDVPaid + ((iValTemp / (1 + (iPDV / 100))) * (iPDV / 100))
                        End If
                    Next
                    ' The subtracted widths, 16 and 13, are the lengths of the two labels, so the
                    ' amounts end at the right edge.
                    articalPaymentType &= "Плаћено авансом:" & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(articalPaymentTypeAmountPaid, 2)), iLen - 16) & vbCrLf
                    articalPaymentType &= "ПДВ на аванс:" & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(articalPDVPaid, 2)), iLen - 13) & vbCrLf
                End If

                Dim articalPDV As String = ""
                Dim articalPDVAmountTotal As Decimal = 0

                ' Tax lines come from the response's taxitems. Each one shows its label, category
                ' name, rate and amount.
                For i = 0 To xmlDoc1.GetElementsByTagName("taxitems".ToLower).Count - 1
                    Dim labels = xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("label").InnerText
                    Dim sProcenat = "%"
                    ' oTaxRatesPortalElse returns a '#'-separated string. When its second field
                    ' equals 2, the rate is printed without a percent sign.
                    If CType(oTaxRatesPortalElse(labels).Split("#"c)(1), Double) = 2 Then sProcenat = ""

                    ' At 32 columns: the label, then the category name filling up to 12 columns,
                    ' the rate in 7, and the amount in 13 (12 + 7 + 13 = 32).
                    If iLen = 32 Then articalPDV &= MyPadRight(labels, labels.Length) & MyPadLeft(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("categoryname").InnerText, 12 - labels.Length) & MyPadLeft(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("rate").InnerText)) & sProcenat, 7) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("amount").InnerText)), 13) & vbCrLf


                    ' At 36 columns the split is 14 + 9 + 13 = 36.
                    If iLen = 36 Then articalPDV &= MyPadRight(labels, labels.Length) & MyPadLeft(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("categoryname").InnerText, 14 - labels.Length) & MyPadLeft(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("rate").InnerText)) & sProcenat, 9) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("amount").InnerText)), 13) & vbCrLf
                    ' At 40 columns the split is 16 + 11 + 13 = 40.
                    If iLen = 40 Then articalPDV &= MyPadRight(labels, labels.Length) & MyPadLeft(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("categoryname").InnerText, 16 - labels.Length) & MyPadLeft(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("rate").InnerText)) & sProcenat, 11) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("amount").InnerText)), 13) & vbCrLf
                    ' At 48 columns the split is 17 + 11 + 20 = 48.
                    If iLen = 48 Then articalPDV &= labels & MyPadLeft(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("categoryname").InnerText, 17 - labels.Length) & MyPadLeft(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("rate").InnerText)) & sProcenat, 11) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("amount").InnerText)), 20) & vbCrLf
                    ' Each tax amount is rounded to cents, with halves away from zero, before
                    ' summing; 0.125 becomes 0.13. The printed total is the sum of these rounded
                    ' values.
                    articalPDVAmountTotal += Math.Round(CDbl(xmlDoc1.GetElementsByTagName("taxitems".ToLower)(i).SelectSingleNode("amount").InnerText), 2, MidpointRounding.AwayFromZero)

                Next


                ' The ESC/POS printer name must be set before any EscPOS output in the bitmap
                ' path.
                EscPOS.PrinterName = _XPOS

                Dim _sCRLF = ""
                Dim _TypeBuyer As String = ""
                ' The heading is looked up by the p2&p1 key, stripped of '-' and centred with '-'
                ' fill. For invoice type 1 and transaction type 0 the key is "10".
                _TypeBuyer = PadCentar(oZaglavljeRacuna(p2.ToString() + p1.ToString()).Replace("-", ""), iLen, "-"c)

                ' Only keys "00", "01", "40" and "41" get the fiscal banner. Every other
                ' combination is marked as not a fiscal receipt.
                Dim SetCustomer As String = IIf(p2.ToString() + p1.ToString = "00" Or p2.ToString() + p1.ToString = "01" Or p2.ToString() + p1.ToString = "41" Or p2.ToString() + p1.ToString = "40", PadCentar(" ФИСКАЛНИ РАЧУН ", iLen, "="c), PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", iLen, "="c))


                ' This is the matching closing banner. It goes into sDeo2, after the QR code.
                Dim SetCustomerID As String = IIf(p2.ToString() + p1.ToString = "00" Or p2.ToString() + p1.ToString = "01" Or p2.ToString() + p1.ToString = "41" Or p2.ToString() + p1.ToString = "40", PadCentar(" КРАЈ ФИСКАЛНОГ РАЧУНА ", iLen, "="c), PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", iLen, "="c))
                Dim sDeo1Text = ""

                ' The header order is banner, seller TIN, business name, location, address,
                ' district, then cashier. MyPadCeneter lines are not followed by an added vbCrLf.
                sDeo1Text &= SetCustomer + vbCrLf
                sDeo1Text &= MyPadCeneter(tin, iLen)
                sDeo1Text &= MyPadCeneter(businessName, iLen)
                sDeo1Text &= MyPadCeneter(locationName, iLen)
                sDeo1Text &= MyPadCeneter(address, iLen)
                sDeo1Text &= MyPadCeneter(district, iLen)
                ' "Касир:" is padded to 8 columns and the cashier name is right-aligned in the
                ' remaining iLen − 8.
                sDeo1Text &= "Касир:".PadRight(8) & MyPadLeft(cashier, iLen - 8) & vbCrLf

                ' The buyer ID and cost-center lines appear only when the request carried them.
                ' The value starts after the label and may wrap within iLen.
                If sBuyerID <> "" Then sDeo1Text &= "ИД купца:".PadRight(9) & MyPadLeftOverflow(sBuyerID, iLen - 9, iLen, ContentAlignment.MiddleLeft)
                If sBuyerCostCenterID <> "" Then sDeo1Text &= "Опционо поље купца:".PadRight(19) & MyPadLeftOverflow(sBuyerCostCenterID, iLen - 19, iLen, ContentAlignment.MiddleLeft)
                If sPFRNumber <> "" Then sDeo1Text &= "Есир број:".PadRight(10) & MyPadLeftOverflow(sPFRNumber, iLen - 10, iLen, ContentAlignment.MiddleLeft)
                If esirDateString <> "" Then

                    If IsDate(esirDateString) = True Then
                        ' A parseable ESIR time is reformatted as dd.MM.yyyy HH:mm:ss, and
                        ' AddHours(0) leaves it unshifted. Unparseable text is printed exactly as
                        ' received.
                        sDeo1Text &= "Есир време:".PadRight(11) & MyPadLeftOverflow(CType(esirDateString, Date).AddHours(0).ToString("dd.MM.yyyy HH:mm:ss"), iLen - 11, iLen, ContentAlignment.MiddleLeft)
                    Else
                        sDeo1Text &= "Есир време:".PadRight(11) & MyPadLeftOverflow(esirDateString, iLen - 11, iLen, ContentAlignment.MiddleLeft)
                    End If

                End If


                ' Referent document number and time are printed only for documents that reference
                ' another one, with the same date handling as the ESIR time.
                If sReferentDocumentNumber <> "" Then sDeo1Text &= "Реф. број:".PadRight(10) & MyPadLeftOverflowPFR(sReferentDocumentNumber, iLen - 10) & vbCrLf
                If sReferentDocumentDT <> "" Then

                    If IsDate(sReferentDocumentDT) = True Then
                        sDeo1Text &= "Реф. време:".PadRight(11) & MyPadLeftOverflow(CType(sReferentDocumentDT, Date).AddHours(0).ToString("dd.MM.yyyy HH:mm:ss"), iLen - 11, iLen, ContentAlignment.MiddleLeft)
                    Else
                        sDeo1Text &= "Реф. време:".PadRight(11) & MyPadLeftOverflow(sReferentDocumentDT, iLen - 11, iLen, ContentAlignment.MiddleLeft)
                    End If

                End If

                ' The invoice-type heading opens the item section, followed by a centred section
                ' title and a '=' rule.
                sDeo1Text &= _TypeBuyer + vbCrLf
                sDeo1Text &= PadCentar("Артикли", iLen, " "c) + vbCrLf
                sDeo1Text &= PadCentar("", iLen, "="c) + vbCrLf


                ' sArtikliHeader supplies the column titles that match the item columns laid out
                ' above.
                sDeo1Text &= sArtikliHeader() + vbCrLf
                sDeo1Text &= articalsWork
                sDeo1Text &= PadCentar("", iLen, "-"c) + vbCrLf


                ' Keys "01" and "11" (transaction type 1) print the total under the refund label.
                ' All other keys use the plain total label.
                If p2.ToString() + p1.ToString = "01" Or p2.ToString() + p1.ToString = "11" Then
                    ' FormatNumber with −1 uses the default number of decimal places before the
                    ' Serbian number formatting is applied.
                    sDeo1Text &= "Укупна рефундација:".PadRight(19) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(price, -1)), iLen - 19) & vbCrLf
                Else
                    sDeo1Text &= "Укупан износ:".PadRight(13) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(price, -1)), iLen - 13) & vbCrLf
                End If

                sDeo1Text &= articalPaymentType


                ' The change line is printed only for these eight type combinations.
                If p2.ToString() + p1.ToString = "00" Or p2.ToString() + p1.ToString = "01" Or p2.ToString() + p1.ToString = "10" Or p2.ToString() + p1.ToString = "20" Or p2.ToString() + p1.ToString = "30" Or
                 p2.ToString() + p1.ToString = "11" Or p2.ToString() + p1.ToString = "21" Or p2.ToString() + p1.ToString = "31" Then
                    ' Change is considered only when the printed payments exceed the item total.
                    ' Overpayment without any cash prints no change line at all.
                    If articalPaymentTypeAmount > FormatNumber(CType(price, Decimal)) Then


                        If articalPaymentTypeAmount1 > 0 Then

                            ' If non-cash payments alone cover the total, the whole cash amount is
                            ' returned. Price 100, card 100 and cash 50 gives change 50; price 100
                            ' with cash 150 only gives 150 − 100 = 50.
                            If articalPaymentTypeAmount2 >= price Then
                                sDeo1Text &= "Повраћај:".PadRight(9) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(articalPaymentTypeAmount1, -1)), iLen - 9) & vbCrLf
                            Else


                                sDeo1Text &= "Повраћај:".PadRight(9) & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(articalPaymentTypeAmount - price, -1)), iLen - 9) & vbCrLf
                            End If

                        End If

                    Else
                        ' When nothing was overpaid, a fixed "0,00" is printed.
                        sDeo1Text &= "Повраћај:".PadRight(9) & MyPadLeftOverflowPFR("0,00", iLen - 9) & vbCrLf
                    End If
                End If

                sDeo1Text &= PadCentar("", iLen, "="c) + vbCrLf
                ' Non-fiscal receipts repeat the warning, centred with spaces, after the totals.
                ' This is the exact line that _sCRLF matches in the bitmap path.
                If (p2.ToString() + p1.ToString = "00" Or p2.ToString() + p1.ToString = "01" Or p2.ToString() + p1.ToString = "41" Or p2.ToString() + p1.ToString = "40") = False Then
                    _sCRLF = PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", iLen, " "c) + vbCrLf

                    sDeo1Text &= _sCRLF
                    sDeo1Text &= PadCentar("", iLen, "="c) + vbCrLf

                End If
                ' _sCRLF is recomputed as the space-filled banner. The bitmap path compares each
                ' trimmed text line against it to find the line to draw at double height.
                _sCRLF = IIf(p2.ToString() + p1.ToString = "00" Or p2.ToString() + p1.ToString = "01" Or p2.ToString() + p1.ToString = "41" Or p2.ToString() + p1.ToString = "40", PadCentar(" ФИСКАЛНИ РАЧУН ", iLen, " "c), PadCentar(" ОВО НИЈЕ ФИСКАЛНИ РАЧУН ", iLen, " "c)) & vbCrLf

                ' sPorezHeader gives the tax table's column titles, followed by the tax lines and
                ' the rounded tax total.
                sDeo1Text &= sPorezHeader() + vbCrLf

                sDeo1Text &= articalPDV
                sDeo1Text &= PadCentar("", iLen, "-"c) + vbCrLf
                ' "Укупан износ пореза:" is 20 characters, so the amount gets iLen − 20 columns.
                sDeo1Text &= "Укупан износ пореза:" & MyPadLeftOverflowPFR(SetNumebrFormatSR(FormatNumber(articalPDVAmountTotal, -1).ToString()), iLen - 20) & vbCrLf
                sDeo1Text &= PadCentar("", iLen, "="c) + vbCrLf
                ' The response's sdcdatetime is required. CDate throws on a missing or unparseable
                ' value, which aborts the receipt.
                sDeo1Text &= "ПФР време:" + CDate(xmlDoc1.GetElementsByTagName("sdcdatetime".ToLower)(0).InnerText).AddHours(0).ToString("dd.MM.yyyy HH:mm:ss").PadLeft(iLen - 10) + vbCrLf

                ' Invoice number and counter come from the response and close the main text block,
                ' before the QR code.
                sDeo1Text &= "ПФР број рачуна:" & MyPadLeftOverflowPFR(xmlDoc1.GetElementsByTagName("invoiceNumber".ToLower)(0).InnerText, iLen - 16) & vbCrLf
                sDeo1Text &= "Бројач рачуна:" + xmlDoc1.GetElementsByTagName("invoiceCounter".ToLower)(0).InnerText.PadLeft(iLen - 14) + vbCrLf
                sDeo1Text &= PadCentar("", iLen, "="c) + vbCrLf
                Dim stringi As String = ""

                ' The verification URL is passed to Split3 with 118. The resulting pieces are used
                ' only in serial mode, where they are sent one command each.
                Dim spliter As List(Of String) = Split3(xmlDoc1.GetElementsByTagName("verificationUrl".ToLower)(0).InnerText, 118)

                Dim slikica As Bitmap

                ' A QR image supplied by the response is preferred. Otherwise one is generated
                ' from the verification URL.
                If xmlDoc1.GetElementsByTagName("verificationQRCode".ToLower).Count = 1 Then

                    stringi = xmlDoc1.GetElementsByTagName("verificationQRCode".ToLower)(0).InnerText
                    ' The response carries the image as Base64. Invalid Base64 or image data
                    ' throws and aborts the receipt.
                    Dim bytes As Byte() = Convert.FromBase64String(stringi)
                    Dim ms As MemoryStream
                    Dim img As System.Drawing.Image
                    ms = New MemoryStream(bytes)
                    img = System.Drawing.Image.FromStream(ms)
                    ' qrCodeSlika receives a clone, so it stays independent of img and of the
                    ' stream it was read from.
                    qrCodeSlika = CType(img.Clone(), Bitmap)


                    ' For the supported widths the QR is copied onto a white canvas 120 pixels
                    ' wider and shifted right according to the receipt width.
                    If iLen > 12 Then
                        Dim bm1 = New Bitmap(img.Width + 120, img.Height)
                        Dim gr1 = Graphics.FromImage(bm1)
                        gr1.Clear(Color.White)
                        gr1.InterpolationMode = InterpolationMode.HighQualityBicubic
                        Dim iPomX = 0
                        ' The optional iPomXQR.txt file adds a horizontal pixel offset. An
                        ' unreadable value is ignored and leaves the offset at 0.
                        If System.IO.File.Exists(My.Application.Info.DirectoryPath + "/iPomXQR.txt") Then
                            Try
                                iPomX = CType(System.IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/iPomXQR.txt"), Integer)

                            Catch ex As Exception

                            End Try

                        End If
                        ' A wider receipt gets a larger offset: 5, 21, 42 or 78 pixels for 32, 36,
                        ' 40 or 48 columns.
                        If iLen = 32 Then gr1.DrawImage(img, New Drawing.Point(5 + iPomX, 0))
                        If iLen = 36 Then gr1.DrawImage(img, New Drawing.Point(21 + iPomX, 0))
                        If iLen = 40 Then gr1.DrawImage(img, New Drawing.Point(42 + iPomX, 0))
                        If iLen = 48 Then gr1.DrawImage(img, New Drawing.Point(78 + iPomX, 0))
                        slikica = bm1
                    Else
                        slikica = CType(img, Bitmap)

                    End If

                Else

                    ' Without a supplied image, the URL is encoded with QrCodeNet at
                    ' error-correction level L.
                    Dim textForEncoding As String = xmlDoc1.GetElementsByTagName("verificationUrl".ToLower)(0).InnerText
                    Dim qrEncoder As Gma.QrCodeNet.Encoding.QrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.L)
                    Dim qrCode As Gma.QrCodeNet.Encoding.QrCode = qrEncoder.Encode(textForEncoding)
                    ' Each QR module is 4 pixels, with no quiet zone, black on white.
                    Dim render As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(4, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Zero), Brushes.Black, Brushes.White)
                    Dim ms As MemoryStream = New MemoryStream()
                    ' The matrix is rendered as a GIF into memory and read back as an Image, so it
                    ' can be cloned and drawn like the supplied image.
                    render.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Gif, ms)
                    Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                    qrCodeSlika = CType(img.Clone(), Bitmap)

                    ' Apart from width 136, the generated code sits on a canvas 150 pixels wider,
                    ' with the same per-width offsets as above (0 for 32 columns).
                    If iLen <> 136 Then

                        Dim bm1 = New Bitmap(img.Width + 150, img.Height)
                        Dim gr1 = Graphics.FromImage(bm1)
                        gr1.Clear(Color.White)
                        gr1.InterpolationMode = InterpolationMode.HighQualityBicubic

                        If iLen = 32 Then gr1.DrawImage(img, New Drawing.Point(0, 0))
                        If iLen = 36 Then gr1.DrawImage(img, New Drawing.Point(21, 0))
                        If iLen = 40 Then gr1.DrawImage(img, New Drawing.Point(42, 0))
                        If iLen = 48 Then gr1.DrawImage(img, New Drawing.Point(78, 0))

                        slikica = bm1
                    Else

                        slikica = CType(img, Bitmap)

                    End If

                    ' The generated source image is disposed after its clone and padded copy are
                    ' made.
                    img.Dispose()

                End If
                ' On 32-column receipts the QR image is shrunk with DownSizeImage before printing.
                If iLen = 32 Then slikica = DownSizeImage(slikica)
                Dim sDeo2Text As String = ""

                ' Key "21" adds a buyer signature line before the closing banner.
                If p2.ToString() + p1.ToString = "21" Then
                    sDeo2Text &= "Потпис купца:".PadRight(13) + PadCentar("", iLen - 13, "_"c) + vbCrLf
                    sDeo2Text &= SetCustomerID + vbCrLf
                Else
                    sDeo2Text &= SetCustomerID + vbCrLf + vbCrLf
                End If

                ' sDeo1 is the text printed before the QR code and sDeo2 the text after it. These
                ' shared fields are also what remains available when _interno stops here.
                sDeo1 = sDeo1Text
                sDeo2 = sDeo2Text

                ' For receipts referencing a deposit, the last advance receipt's number and date
                ' are appended to the footer. The date must parse as a Date or the receipt is
                ' aborted.
                If sReferentDepositDocumentNumber.Trim() <> "" Then
                    sDeo2 &= MyPadCeneter("*Последњи авансни рачун", iLen) & vbCrLf
                    sDeo2 &= MyPadCeneter(sReferentDepositDocumentNumber + " " + CType(sReferentDepositDocumentDT, Date).ToString("dd.MM.yyyy"), iLen) & vbCrLf
                End If
                ' The bitmap path draws text at 19 points, or 17 points on 32-column receipts.
                Dim iFontSizeDeo1 As Integer = 19

                If iLen = 32 Then iFontSizeDeo1 = 17


                ' With _interno set, the receipt text and QR image are prepared but nothing is
                ' sent to a printer.
                If _interno = True Then Exit Sub
                ' iPrintLaser 0 selects the direct printers, chosen by _MODE. Any other value
                ' hands over to PrintToXPOS.
                If iPrintLaser = 0 Then
                    ' Mode 1 draws the text into bitmaps and prints them through EscPOS, in this
                    ' order: text body, QR, footer, cut.
                    If _MODE = 1 Then

                        Dim iSirinaS = 0
                        If iLen = 36 Then iSirinaS = 60

                        If iLen = 32 Then iSirinaS = 50
                        If iLen = 40 Then iSirinaS = 50


                        Dim NewFontFamily As Drawing.FontFamily

                        NewFontFamily = ReceiptFontFamily()
                        ' Each text row advances 30 pixels, or 29 pixels at 32 columns.
                        Dim iPomY = 30
                        If iLen = 32 Then iPomY = 29

                        Dim PomY2 As Integer = 0
                        ' For invoice types 1, 2 and 3 the non-fiscal banner line is drawn at
                        ' double height, so the bitmap reserves one extra row for it.
                        If p2 = 1 Or p2 = 2 Or p2 = 3 Then PomY2 = 1


                        ' The bitmap is 440 pixels wide, or 563 for 48 columns.
                        Dim iSirina = 440
                        If iLen = 48 Then iSirina = 563

                        Dim iPom = 0


                        ' The optional iPomX.txt value both shifts the text right and widens the
                        ' bitmap by the same amount. An unreadable value leaves it at 0.
                        If System.IO.File.Exists(My.Application.Info.DirectoryPath + "/iPomX.txt") Then
                            Try
                                iPom = CType(System.IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/iPomX.txt"), Integer)

                            Catch ex As Exception

                            End Try

                        End If
                        If iPom <> 0 Then iSirina = iSirina + iPom

                        ' Height is rows × row height − 10, with the stretched row counted twice.
                        ' For 50 rows at 30 pixels this gives 1490, or 49 × 30 + 60 − 10 = 1520
                        ' when PomY2 is 1.
                        Dim bmpReceipt As New Bitmap(iSirina, (((sDeo1.Split(vbCr).Length - PomY2) * iPomY) + (PomY2 * iPomY * 2) - 10))

                        Dim graphicsObj = Graphics.FromImage(bmpReceipt)
                        Dim iTricky = 0

                        graphicsObj.Clear(Color.White)
                        Dim sTrasform As Single = 0
                        Dim sTrasform2 As Single = 0

                        ' sScale.txt and sScaleQR.txt hold optional scale factors for the text and
                        ' QR images. 0, which is also the result when a file is missing or
                        ' unreadable, means print unscaled.
                        If System.IO.File.Exists(My.Application.Info.DirectoryPath + "/sScale.txt") Then
                            Try
                                sTrasform = CType(System.IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/sScale.txt"), Single)

                            Catch ex As Exception

                            End Try

                        End If

                        If System.IO.File.Exists(My.Application.Info.DirectoryPath + "/sScaleQR.txt") Then
                            Try
                                sTrasform2 = CType(System.IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/sScaleQR.txt"), Single)

                            Catch ex As Exception

                            End Try

                        End If

                        ' This matrix doubles vertical size and is used only for the non-fiscal
                        ' banner line.
                        Dim MyMatrixVertical As New Matrix
                        MyMatrixVertical.Scale(1.0F, 2.0F)

                        ' The first line, the opening banner, is drawn bold at the top. Each line
                        ' is one piece of sDeo1 split on carriage returns.
                        graphicsObj.DrawString(sDeo1.Split(vbCr)(0), New Drawing.Font(NewFontFamily, iFontSizeDeo1, FontStyle.Bold), Brushes.Black, iPom, 0)
                        graphicsObj.ResetTransform()
                        iTricky = iPomY
                        For i = 1 To sDeo1.Split(vbCr).Length - 1
                            ' Only the space-filled banner matching _sCRLF is stretched, and only
                            ' for invoice types 1–3.
                            If sDeo1.Split(vbCr)(i).Trim() = _sCRLF.Trim() And (p2 = 1 Or p2 = 2 Or p2 = 3) Then
                                graphicsObj.Transform = MyMatrixVertical
                                ' Under the doubling transform the y coordinate is halved, so the
                                ' text lands at iTricky − iPomY in bitmap pixels.
                                graphicsObj.DrawString(sDeo1.Split(vbCr)(i), New Drawing.Font(NewFontFamily, iFontSizeDeo1, FontStyle.Bold), Brushes.Black, iPom, (iTricky - iPomY) / 2)
                            Else

                                graphicsObj.DrawString(sDeo1.Split(vbCr)(i), New Drawing.Font(NewFontFamily, iFontSizeDeo1), Brushes.Black, iPom, iTricky)
                            End If

                            ' After the stretched line, the transform is reset and 20 extra pixels
                            ' are added so the next line clears the taller text.
                            If sDeo1.Split(vbCr)(i).Trim() = _sCRLF.Trim() And (p2 = 1 Or p2 = 2 Or p2 = 3) Then graphicsObj.ResetTransform() : iTricky = iTricky + 20
                            iTricky += iPomY
                        Next
                        ' This is the ESC/POS GS L command with both parameter bytes zero, which
                        ' sets the left margin to zero before the images are sent.
                        EscPOS.PrintBytes(System.Text.ASCIIEncoding.ASCII.GetBytes(Chr(29) + "L" + Chr(0) + Chr(0)))

                        ' The text body is printed first, scaled by sScale when set.
                        If sTrasform <> 0 Then

                            EscPOS.PrintImage(CType(ScaleImage(bmpReceipt, sTrasform), Bitmap))

                        Else
                            EscPOS.PrintImage(bmpReceipt)
                        End If

                        ' The QR image is printed between the text body and the footer, scaled by
                        ' sScaleQR when set.
                        If sTrasform2 <> 0 Then

                            EscPOS.PrintImage(CType(ScaleImage(slikica, sTrasform2), Bitmap))

                        Else
                            EscPOS.PrintImage(slikica)
                        End If

                        ' The footer is 260 pixels high when it holds the signature line (key
                        ' "21"), otherwise 180.
                        Dim bmpFooter As New Bitmap(iSirina, CInt(IIf(p2.ToString() + p1.ToString = "21", 260, 180)))
                        graphicsObj = Graphics.FromImage(bmpFooter)
                        iTricky = 0
                        graphicsObj.Clear(Color.White)

                        ' The loop stops one short because sDeo2 ends with a line break, leaving
                        ' an empty last piece. Lines are spaced iPomY apart, starting 10 pixels
                        ' down.
                        For i = 0 To sDeo2.Split(vbCr).Length - 2
                            graphicsObj.DrawString(sDeo2.Split(vbCr)(i), New Drawing.Font(NewFontFamily, iFontSizeDeo1), Brushes.Black, iPom, 10 + i * iPomY)

                        Next


                        If sTrasform <> 0 Then

                            EscPOS.PrintImage(CType(ScaleImage(bmpFooter, sTrasform), Bitmap))

                        Else
                            EscPOS.PrintImage(bmpFooter)
                        End If

                        ' This is the ESC/POS GS V command with '0', which cuts the paper after
                        ' the footer.
                        EscPOS.PrintBytes(System.Text.ASCIIEncoding.ASCII.GetBytes(ChrW(&H1D) + "V0"))


                    End If
                    ' Mode 0 sends the receipt as text commands over a serial port opened for this
                    ' receipt only.
                    If _MODE = 0 Then


                        ' The port uses the configured name and baud rate, with 8 data bits, no
                        ' parity, one stop bit and no handshake.
                        spFP600Printer = New SerialPort()
                        With spFP600Printer

                            .PortName = _PORT2
                            .BaudRate = _BaudRate2
                            .DataBits = 8
                            .Parity = Parity.None
                            .StopBits = StopBits.One
                            .Handshake = Handshake.None

                        End With
                        Try
                            ' A failed open is ignored. IsOpen then stays false and no commands
                            ' are sent.
                            spFP600Printer.Open()
                        Catch ex As Exception

                        End Try

                        If spFP600Printer.IsOpen Then
                            Try

                                ' Each line of sDeo1 is sent as a "42;" command through
                                ' UserCommandCustom with 62.
                                For i = 0 To sDeo1.Split(vbCr).Length - 1

                                    ' The sequence value counts up and wraps: 119 becomes 120, and
                                    ' 120 goes back to 32. Every command below advances it first.
                                    m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                    ' Splitting on carriage return leaves each line after the
                                    ' first starting with a line feed, which is stripped before
                                    ' sending.
                                    UserCommandCustom(62, generateCommandFull("42;" & IIf(sDeo1.Split(vbCr)(i).StartsWith(Chr(10)), sDeo1.Split(vbCr)(i).Substring(1), sDeo1.Split(vbCr)(i))))
                                Next

                                Threading.Thread.Sleep(50)
                                m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                ' The verification URL goes out as a "84;@" command, one "84;#"
                                ' command per Split3 piece, and a closing "84;Q*4", with pauses
                                ' around the group.
                                UserCommandCustom(62, generateCommandFull("84;@"))

                                For Each item In spliter
                                    m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                    Console.WriteLine(item)
                                    UserCommandCustom(62, generateCommandFull("84;" & "#" + item))
                                Next


                                Threading.Thread.Sleep(50)
                                m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                UserCommandCustom(62, generateCommandFull("84;" & "Q*4"))
                                Console.WriteLine("ende")
                                ' There is a 2-second pause after the URL commands before the
                                ' footer lines are sent.
                                Threading.Thread.Sleep(2000)


                                For i = 0 To sDeo2.Split(vbCr).Length - 1

                                    ' Footer lines whose trimmed text has one character or less
                                    ' are not sent.
                                    If sDeo2.Split(vbCr)(i).Trim().Length > 1 Then
                                        m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                        UserCommandCustom(62, generateCommandFull("42;" & IIf(sDeo2.Split(vbCr)(i).StartsWith(Chr(10)), sDeo2.Split(vbCr)(i).Substring(1), sDeo2.Split(vbCr)(i))))

                                        Threading.Thread.Sleep(50)
                                    End If
                                Next
                                Dim sQrCodeText = ""
                                ' The request may carry a caption and a value for a second code
                                ' printed after the footer.
                                If xmlDoc.GetElementsByTagName("qrcodeText".ToLower).Count = 1 Then
                                    sQrCodeText = xmlDoc.GetElementsByTagName("qrcodeText".ToLower)(0).InnerText
                                End If
                                Dim sQrCodeValaue As String = ""
                                If xmlDoc.GetElementsByTagName("qrcode".ToLower).Count = 1 Then
                                    sQrCodeValaue = xmlDoc.GetElementsByTagName("qrcode".ToLower)(0).InnerText
                                    ' An empty qrcode value falls back to the response's invoice
                                    ' number. A missing qrcode tag means no second code.
                                    If sQrCodeValaue.Trim() = "" Then sQrCodeValaue = xmlDoc1.GetElementsByTagName("invoiceNumber".ToLower)(0).InnerText
                                Else
                                    sQrCodeValaue = ""
                                End If

                                ' The caption is centred across iLen and sent as one "42;" line.
                                If sQrCodeText <> "" Then
                                    m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                    UserCommandCustom(62, generateCommandFull("42;" & MyPadCeneter(sQrCodeText, iLen)))
                                    Threading.Thread.Sleep(50)
                                End If
                                ' The second value is sent with the same "84;" command sequence as
                                ' the URL, but as a single piece and with longer pauses.
                                If sQrCodeValaue <> "" Then
                                    Threading.Thread.Sleep(2000)
                                    m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                    UserCommandCustom(62, generateCommandFull("84;@"))
                                    m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                    UserCommandCustom(62, generateCommandFull("84;" & "#" + sQrCodeValaue))
                                    Threading.Thread.Sleep(1000)
                                    m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                    UserCommandCustom(62, generateCommandFull("84;" & "Q*4"))
                                    Threading.Thread.Sleep(1500)
                                End If
                                m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                ' The receipt ends with "44;3" and "45;" commands, each followed
                                ' by a 150 ms pause.
                                UserCommandCustom(62, generateCommandFull("44;3"))
                                Threading.Thread.Sleep(150)

                                m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
                                UserCommandCustom(62, generateCommandFull("45;"))
                                Threading.Thread.Sleep(150)

                            Finally
                                ' The port is closed even when a command throws. The exception
                                ' itself still goes to the outer Catch.
                                spFP600Printer.Close()
                            End Try

                        End If

                    End If
                Else
                    ' Non-zero iPrintLaser delegates all output to PrintToXPOS, after sDeo1, sDeo2
                    ' and qrCodeSlika have been set.
                    PrintToXPOS()

                End If


            Catch ex As Exception
            End Try

        End Sub

    End Class

End Module
