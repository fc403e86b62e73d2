' Renders receipts to the POS printer named in _XPOS, either through a PrintDocument page handler
' or as raster images sent directly over ESC/POS. The receipt lives in shared fields: sDeo1 holds
' the text above the QR code, sDeo2 the text below it, and qrCodeSlika holds the QR bitmap. Each
' PrintToXPOS method sets the printer and margins, attaches its page handler and starts the job,
' and that handler lays out the fields. The paginating handler consumes sDeo1 as it prints, so the
' fields must be filled again before the next print. The header builders pick their strings by the
' receipt width in iLen.
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.ServiceModel
Imports System.ServiceProcess
Imports Newtonsoft
Imports WinLPFR.FiskalService
Imports WinLPFR.FiskalResponses
Imports System.Data.SQLite
Imports System.Net.Mail
Imports HillDotMatrix
Imports System.Drawing.Printing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Drawing2D
Imports PCSC
Imports PCSC.Iso7816
Imports System.DirectoryServices
Imports System.Threading
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Text
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Gma.QrCodeNet.Encoding
Imports System
Imports System.Drawing.Imaging
Imports System.Net.Http.Headers
Imports WinLPFR.fpdrvObj
Partial Module Main
    Partial Public Class MyPrint

        Private _interno As Boolean = False
        ''' <summary>
        ''' Stores the receipt width, journal text, QR payload and receipt type for later rendering.
        ''' iLen should be 32, 36, 40 or 48, the only widths the header builders know.
        ''' </summary>
        Public Sub New(iLen1 As Bitmap, iLen As Integer, sJournal As String, sQR As String, Optional _iTip As Integer = 0)
            SetTrayIcon(My.Resources.Myprint)

            Journal = sJournal
            QR = sQR
            iTip = _iTip
            Me.iLen = iLen
        End Sub
        ''' <summary>
        ''' Shared by all three print entry points; each one adds its own PrintPage handler to it
        ''' before calling Print.
        ''' </summary>
        Private WithEvents pdDoc As New PrintDocument

        ''' <summary>
        ''' Shrinks the canvas by 44 px in each dimension and fits the image inside it, keeping the
        ''' aspect ratio and centring it on white. Example: a 200×300 image gives a 156×256 canvas
        ''' and scale min(0.78, 0.853) = 0.78, so a 156×234 image is drawn at (0, 11). An image of
        ''' 44 px or less in either dimension gives a non-positive size, which the Bitmap
        ''' constructor rejects.
        ''' </summary>
        Public Function DownSizeImage(ByVal img As Bitmap) As Bitmap
            Dim formato As Integer = 44
            Dim largura As Single = img.Width - formato
            Dim altura As Single = img.Height - formato
            Dim brush As New SolidBrush(Color.White)
            Dim escala As Single = Math.Min(largura / img.Width, altura / img.Height)
            Dim bmp As New Bitmap(CInt(largura), CInt(altura))
            Dim Graph As Graphics = Graphics.FromImage(bmp)

            Dim novaLargura = CInt(img.Width * escala)
            Dim novaAltura = CInt(img.Height * escala)

            ' The fill uses the source size, which is larger than the canvas, so the whole canvas
            ' is white before the image is drawn.
            Graph.FillRectangle(brush, New RectangleF(0, 0, img.Width, img.Height))
            Graph.DrawImage(img, CInt((CInt(largura) - novaLargura) / 2), CInt((CInt(altura) - novaAltura) / 2), novaLargura, novaAltura)


            Return bmp
        End Function

        ''' <summary>
        ''' Cuts the string into consecutive chunks of chunkSize characters, and the last chunk
        ''' holds the remainder. For example, "abcdefg" with 3 gives "abc", "def", "g". An empty
        ''' string gives an empty list, and chunkSize must be positive for the loop step to advance.
        ''' </summary>
        Function Split3(originalString As String, ByVal chunkSize As Integer)
            Dim result As New List(Of String)

            For i As Integer = 0 To originalString.Length - 1 Step chunkSize


                If originalString.Length - i >= chunkSize Then
                    result.Add(originalString.Substring(i, chunkSize))
                Else
                    result.Add(originalString.Substring(i, originalString.Length - i))
                End If
            Next
            Return result
        End Function
        Private Shared Function Split2(ByVal str As String, ByVal chunkSize As Integer) As IEnumerable(Of String)
            ' Length / chunkSize rounded up, so length 10 with chunkSize 4 gives 3 chunks, the last
            ' one of 2.
            Return Enumerable.Range(0, CInt(Math.Ceiling(str.Length / chunkSize))) _
                .Select(Function(i) str.Substring(i * chunkSize, Math.Min(chunkSize, str.Length - i * chunkSize)))
        End Function
        ''' <summary>
        ''' Builds the same chunks one character at a time. pom counts down the room left in the
        ''' current chunk, and the chunk is flushed when pom reaches zero, before the next character
        ''' is added. The last partial chunk is flushed on the final character, and an empty input
        ''' gives an empty list.
        ''' </summary>
        Private Shared Function Split(ByVal input As String, ByVal chunkSize As Integer) As List(Of String)
            Dim s As New List(Of String)

            Dim pom As Integer = chunkSize
            Dim sp As String = String.Empty
            For i As Integer = 0 To input.Length - 1
                If Equals(pom, 0) Then
                    s.Add(sp)
                    sp = String.Empty
                    pom = chunkSize
                End If
                sp = sp & input(i)
                pom -= 1

                If (input.Length - 1) = i Then
                    s.Add(sp)
                End If
            Next
            Return s

        End Function
        ''' <summary>
        ''' Encodes the image in the format given by its RawFormat and returns the encoded bytes.
        ''' </summary>
        Function ImageToByteArray(images As Image) As Byte()
            Using mstream As New MemoryStream
                images.Save(mstream, images.RawFormat)
                Return mstream.ToArray
            End Using
        End Function
        ''' <summary>
        ''' Receipt body printed above the QR code. The paginating page handler removes what it has
        ''' printed, so printing leaves this field empty or shortened.
        ''' </summary>
        Public sDeo1 As String = ""
        ''' <summary>
        ''' Text printed below the QR code. The paginating handler draws it only on the page where
        ''' both the remaining sDeo1 and the QR fit.
        ''' </summary>
        Public sDeo2 As String = ""

        ''' <summary>
        ''' Item table header (name, price, quantity, total), padded to exactly iLen characters,
        ''' e.g. 5+1+4+5+4+7+6 = 32. Any width other than 32, 36, 40 or 48 returns Nothing.
        ''' </summary>
        Private Function sArtikliHeader() As String
            Dim s1 As String
            If iLen = 32 Then s1 = "Назив Цена     Кол.       Укупно"
            If iLen = 36 Then s1 = "Назив    Цена     Кол.        Укупно"
            If iLen = 40 Then s1 = "Назив   Цена         Кол.         Укупно"
            If iLen = 48 Then s1 = "Назив       Цена          Кол.            Укупно"
            Return s1
        End Function
        ''' <summary>
        ''' Tax table header (label, name, rate, tax), chosen by iLen in the same way; other widths
        ''' return Nothing.
        ''' </summary>
        Private Function sPorezHeader() As String
            Dim s1 As String
            If iLen = 32 Then s1 = "Ознака   Име  Стопа        Порез"
            If iLen = 36 Then s1 = "Ознака     Име    Стопа        Порез"
            If iLen = 40 Then s1 = "Ознака       Име      Стопа        Порез"
            If iLen = 48 Then s1 = "Ознака        Име      Стопа               Порез"
            Return s1

        End Function

        ''' <summary>
        ''' Receipt width in characters. It selects the header strings, and at 48 it selects the
        ''' wider 563 px bitmaps in the raster renderers.
        ''' </summary>
        Public iLen As Integer = 36
        ''' <summary>
        ''' Prints the prepared bitmap bm1 with a 20-unit left and top margin.
        ''' StandardPrintController prints without the progress dialog.
        ''' </summary>
        Public Sub PrintToXPOSFreeText()
            pdDoc.PrinterSettings.PrinterName = _XPOS

            Dim controller As PrintController = New StandardPrintController
            pdDoc.PrintController = controller
            pdDoc.DefaultPageSettings.Margins = New Margins(20, 0, 20, 20)
            pdDoc.PrinterSettings.DefaultPageSettings.Margins = New Margins(20, 0, 20, 20)
            AddHandler pdDoc.PrintPage, AddressOf pdDoc_PrintPage1
            pdDoc.Print()

        End Sub
        ''' <summary>
        ''' Goes through pdDoc_PrintPage2, which places scaled bitmaps from the page origin, hence
        ''' the zero margins.
        ''' </summary>
        Public Sub PrintToXPOSforVALVAREX()
            pdDoc.PrinterSettings.PrinterName = _XPOS

            Dim controller As PrintController = New StandardPrintController
            pdDoc.PrintController = controller
            pdDoc.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
            pdDoc.PrinterSettings.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)

            AddHandler pdDoc.PrintPage, AddressOf pdDoc_PrintPage2
            pdDoc.Print()

        End Sub

        ''' <summary>
        ''' Prints the paginated text receipt through pdDoc_PrintPage with zero margins.
        ''' </summary>
        Public Sub PrintToXPOS()
            pdDoc.PrinterSettings.PrinterName = _XPOS

            Dim controller As PrintController = New StandardPrintController
            pdDoc.PrintController = controller
            pdDoc.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
            pdDoc.PrinterSettings.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)

            AddHandler pdDoc.PrintPage, AddressOf pdDoc_PrintPage
            pdDoc.Print()

        End Sub
        ''' <summary>
        ''' Draws bm1 once at the left/top margin set by PrintToXPOSFreeText, (20, 20), and prints
        ''' no further pages.
        ''' </summary>
        Private Sub pdDoc_PrintPage1(sender As Object, e As PrintPageEventArgs)
            Dim marg1 As Integer = pdDoc.DefaultPageSettings.Margins.Left
            Dim marg2 As Integer = pdDoc.DefaultPageSettings.Margins.Top
            e.Graphics.DrawImage(bm1, marg1, marg2)
        End Sub
        ''' <summary>
        ''' Runs once per page for as long as HasMorePages is True. Non-fiscal text is drawn in one
        ''' piece. For fiscal receipts it measures how much of sDeo1 fits, prints that part line by
        ''' line and keeps the rest for the next page. Once all of sDeo1 fits, it checks whether the
        ''' QR code fits too, and either prints the QR and sDeo2 underneath or moves them to a fresh
        ''' page.
        ''' </summary>
        Private Sub pdDoc_PrintPage(sender As Object, e As PrintPageEventArgs)
            Dim fontFamily As FontFamily = ReceiptFontFamily()
            Dim printFont As New Font(fontFamily, 8)
            Dim fontBold As New Font(fontFamily, 8, FontStyle.Bold)

            ' larga is the pixel width of a full line of iPrintLineLength '=' characters and sizes
            ' and centres the QR. visina is one line height and is the step between drawn lines.
            Dim larga = TextRenderer.MeasureText(New String("="c, iPrintLineLength), printFont).Width
            Dim visina = TextRenderer.MeasureText(New String("="c, iPrintLineLength), printFont).Height
            Dim marg1 As Integer = pdDoc.DefaultPageSettings.Margins.Left
            Dim marg2 As Integer = pdDoc.DefaultPageSettings.Margins.Top

            Dim brojacstr As Integer = marg2


            If _nonfiscal = True Then
                e.Graphics.DrawString(sDeo1, printFont, Brushes.Black, marg1, marg2)
            Else
                Dim c As Integer = 0
                Dim l As Integer = 0
                ' c receives the number of characters of sDeo1 that fit in the margin bounds; a c
                ' below the text length means the page overflows.
                Dim s As SizeF = e.Graphics.MeasureString(sDeo1, printFont, e.MarginBounds.Size, StringFormat.GenericDefault, c, l)

                ' Makes the QR a square 80 px narrower than a text line. This repeats on every
                ' page, each time rebuilding from the already resized bitmap at the same size.
                qrCodeSlika = New Bitmap(qrCodeSlika, New Size(larga - 80, larga - 80))

                Dim lHeightText As Single = e.Graphics.MeasureString(sDeo1, printFont).Height


                'Ako ima prostora i nema prekida stranice

                If Not c < sDeo1.Length Then
                    ' Total height of the text plus the QR, compared with the printable height to
                    ' decide whether the QR still fits on this page.
                    Dim lDuzinaDoPreteka As Integer = CInt(e.Graphics.MeasureString(sDeo1, printFont, e.MarginBounds.Size, StringFormat.GenericDefault).Height) + qrCodeSlika.Height
                    If lDuzinaDoPreteka > e.MarginBounds.Size.Height Then  ' Nema mesta na strani - Prelazi na novu stranicu
                        ' The text fits but the QR does not, so all lines are printed, sDeo1 is
                        ' emptied and another page is requested. On that page c = 0 is not below
                        ' the length 0, so this branch runs again and the QR and sDeo2 are printed
                        ' at the top.
                        For lBrojac As Integer = 0 To CInt(sDeo1.Split(vbCrLf).Length) - 1
                            ' A line containing the "this is not a fiscal receipt" notice, found
                            ' after the sixth line, is drawn bold at double height; all other
                            ' lines are drawn normally.
                            If sDeo1.Split(vbCrLf)(lBrojac).Contains("ОВО НИЈЕ ФИСКАЛНИ РАЧУН") And lBrojac > 5 Then
                                'FIKSNI RACUN

                                Dim newMatrix As New System.Drawing.Drawing2D.Matrix()
                                ' The 1×2 scale doubles every Y coordinate, so drawing at marg2 /
                                ' 2 - 7.5 lands at marg2 - 15 on the page. The transform is reset
                                ' afterwards so that later lines are not stretched.
                                newMatrix.Scale(CType(1, Single), CType(2, Single))
                                e.Graphics.Transform = newMatrix
                                e.Graphics.DrawString(sDeo1.Split(vbCrLf)(lBrojac), fontBold, Brushes.Black, 0, marg2 / 2 - 7.5)
                                marg2 += visina + 10
                                e.Graphics.ResetTransform()
                            Else
                                e.Graphics.DrawString(sDeo1.Split(vbCrLf)(lBrojac), printFont, Brushes.Black, marg1, marg2)
                                marg2 += visina
                            End If

                        Next
                        sDeo1 = ""
                        e.HasMorePages = True

                    Else 'Ima mesta - stampaj sada
                        For lBrojac As Integer = 0 To CInt(sDeo1.Split(vbCrLf).Length) - 1
                            If sDeo1.Split(vbCrLf)(lBrojac).Contains("ОВО НИЈЕ ФИСКАЛНИ РАЧУН") And lBrojac > 5 Then
                                'FIKSNI RACUN

                                Dim newMatrix As New System.Drawing.Drawing2D.Matrix()
                                newMatrix.Scale(CType(1, Single), CType(2, Single))
                                e.Graphics.Transform = newMatrix
                                e.Graphics.DrawString(sDeo1.Split(vbCrLf)(lBrojac), fontBold, Brushes.Black, 0, marg2 / 2 - 7.5)
                                marg2 += visina + 10
                                e.Graphics.ResetTransform()
                            Else
                                e.Graphics.DrawString(sDeo1.Split(vbCrLf)(lBrojac), printFont, Brushes.Black, marg1, marg2)
                                marg2 += visina
                            End If
                        Next
                        ' The QR is centred within the line width larga, shifted 10 px left,
                        ' directly under the last line. sDeo2 starts 20 px below the QR.
                        e.Graphics.DrawImage(qrCodeSlika, CInt(marg1 + (larga - qrCodeSlika.Width) / 2 - 10), marg2)
                        e.Graphics.DrawString(sDeo2, printFont, Brushes.Black, marg1, marg2 + 20 + qrCodeSlika.Height)
                    End If

                Else 'Ima previsoko i sad moze split da bude sracunat  slova /linija koliko ide u red sad ga delim / splitujem stampam ga a preostatak prosledjujem sledecoj strani

                        ' Only the first c characters, the part that MeasureString reported as
                        ' fitting, are drawn here, with the same rule for the notice line.
                        For lBrojac As Integer = 0 To CInt(sDeo1.Substring(0, c).Split(vbCrLf).Length) - 1

                        If sDeo1.Substring(0, c).Split(vbCrLf)(lBrojac).Contains("ОВО НИЈЕ ФИСКАЛНИ РАЧУН") And lBrojac > 5 Then
                            'FIKSNI RACUN

                            Dim newMatrix As New System.Drawing.Drawing2D.Matrix()
                            newMatrix.Scale(CType(1, Single), CType(2, Single))
                            e.Graphics.Transform = newMatrix
                            e.Graphics.DrawString(sDeo1.Substring(0, c).Split(vbCrLf)(lBrojac), fontBold, Brushes.Black, marg1, marg2 / 2 - 7.5)
                            marg2 += visina + 10
                            e.Graphics.ResetTransform()
                        Else
                            e.Graphics.DrawString(sDeo1.Substring(0, c).Split(vbCrLf)(lBrojac), printFont, Brushes.Black, marg1, marg2)
                            marg2 += visina
                        End If
                        Next
                    ' The unprinted remainder becomes the new sDeo1, so the next PrintPage call
                    ' continues from it.
                    sDeo1 = sDeo1.Substring(c)
                    e.HasMorePages = True
                End If

            End If
        End Sub

        ''' <summary>
        ''' Draws the whole receipt on one page as raster images, since HasMorePages is never set.
        ''' sDeo1 is rendered into an offscreen bitmap in bold 17-pt text stretched 1.7× vertically,
        ''' then drawn through ScaleImage with SZ1. The QR follows through ScaleImage with SZ2 at x
        ''' = SZ3, and sDeo2 is rendered the same way below it.
        ''' </summary>
        Private Sub pdDoc_PrintPage2(sender As Object, e As PrintPageEventArgs)
            Dim SZ1 As Decimal = 0.4
            Dim SZ2 As Decimal = 0.3
            Dim SZ3 As Decimal = 10

            ' An optional lukset.txt beside the executable overrides the three factors, written as
            ' text scale#QR scale#QR x offset, e.g. 0.5#0.3#12. The values are parsed with the
            ' current culture, and a file with fewer than three parts throws.
            If IO.File.Exists(My.Application.Info.DirectoryPath + "/lukset.txt") Then
                SZ1 = CType(IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/lukset.txt").Split("#"c)(0), Decimal)
                SZ2 = CType(IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/lukset.txt").Split("#"c)(1), Decimal)
                SZ3 = CType(IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/lukset.txt").Split("#"c)(2), Decimal)

            End If

            Dim fontFamily As FontFamily = ReceiptFontFamily()

            Dim prinFont As New Font(fontFamily, 12 + 5, FontStyle.Bold)
            Dim prinFont1 As New Font(fontFamily, 10 + 2, FontStyle.Bold)


            ' visina is the unscaled row step; visinabitmape is the bitmap width.
            Dim visina As Integer = 25
            Dim visinabitmape As Integer = 200

            If iLen = 48 Then
                visinabitmape = 563

            End If

            ' Doubled, as the rows are drawn under a 1.7 Y scale.
            Dim bm As New Bitmap(visinabitmape, ((sDeo1.Split(vbCrLf).Length - 1) * visina + 100) * 2)
            Dim g As Graphics = Graphics.FromImage(bm)
            Dim brojacstr As Integer = 0

            g.Clear(Color.White)

            ' Rows start one step down, at y = 25 before the vertical stretch.
            brojacstr = visina
            Dim marg1 As Integer = 0

            Dim newMatrix1 As New System.Drawing.Drawing2D.Matrix()
            newMatrix1.Scale(CType(1, Single), CType(1.7, Single))

            g.Transform = newMatrix1
            For lBrojac As Integer = 0 To CInt(sDeo1.Split(vbCrLf).Length) - 1

                g.DrawString(sDeo1.Split(vbCrLf)(lBrojac), prinFont, Brushes.Black, marg1, brojacstr)
                brojacstr += visina

            Next
            e.Graphics.DrawImage(ScaleImage(bm, SZ1), 0, 0)
            If Not qrCodeSlika Is Nothing Then
                ' The QR is placed at y = brojacstr, the row counter after the loop; for example,
                ' 11 rows give 25 + 11 × 25 = 300.
                e.Graphics.DrawImage(ScaleImage(qrCodeSlika, SZ2), SZ3, brojacstr)
                brojacstr = brojacstr + ScaleImage(qrCodeSlika, SZ2).Height + 20
            End If
            If sDeo2 <> "" Then
                ' Sized at lines × 25 × 2, and its rows start at y = 0 rather than 25.
                Dim bm2 As New Bitmap(visinabitmape, (sDeo2.Split(vbCrLf).Length) * visina * 2)
                g = Graphics.FromImage(bm2)

                g.Clear(Color.White)
                g.Transform = newMatrix1
                For lBrojac As Integer = 0 To CInt(sDeo2.Split(vbCrLf).Length) - 1

                    g.DrawString(sDeo2.Split(vbCrLf)(lBrojac), prinFont, Brushes.Black, marg1, lBrojac * visina)

                Next

                e.Graphics.DrawImage(ScaleImage(bm2, SZ1), 0, brojacstr)

            End If

        End Sub

        ''' <summary>
        ''' Sends the same raster layout directly to the printer through EscPOS instead of a
        ''' PrintDocument. The order is reset and feed, left margin zero, the text image, the QR
        ''' image, the sDeo2 image, then a cut. The defaults differ from pdDoc_PrintPage2 (text
        ''' scale 0.85, regular 17-pt font, 1.6 vertical stretch), and lukset.txt overrides the
        ''' factors in the same way.
        ''' </summary>
        Private Sub LUKPRINTESCPOS()
            Dim SZ1 As Decimal = 0.85
            Dim SZ2 As Decimal = 0.3
            Dim SZ3 As Decimal = 10

            If IO.File.Exists(My.Application.Info.DirectoryPath + "/lukset.txt") Then
                SZ1 = CType(IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/lukset.txt").Split("#"c)(0), Decimal)
                SZ2 = CType(IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/lukset.txt").Split("#"c)(1), Decimal)
                SZ3 = CType(IO.File.ReadAllText(My.Application.Info.DirectoryPath + "/lukset.txt").Split("#"c)(2), Decimal)

            End If

            Dim stream As New System.IO.MemoryStream()
            Dim writer As New System.IO.BinaryWriter(stream)

            'INITIALIZATION
            writer.Write(Chr(27))
            writer.Write("@"c)

            'FOOTER
            writer.Write(Chr(&HA))
            writer.Write(Chr(&HA))

            writer.Flush()
            writer.Close()
            ' The reset and the two line feeds go out as their own transfer, before any image is
            ' sent.
            EscPOS.PrintBytes(stream.ToArray())

            Dim fontFamily As FontFamily = ReceiptFontFamily()
            Dim prinFont As New Font(fontFamily, 17)
            Dim prinFont1 As New Font(fontFamily, 17, FontStyle.Bold)



            Dim visina As Integer = 25

            Dim visinabitmape As Integer = 200

            If iLen = 48 Then
                visinabitmape = 563
            End If

            Dim bm As New Bitmap(visinabitmape, ((sDeo1.Split(vbCrLf).Length - 1) * visina + 100) * 2)
            Dim g As Graphics = Graphics.FromImage(bm)
            Dim brojacstr As Integer = 0

            g.Clear(Color.White)

            brojacstr = visina
            Dim marg1 As Integer = 0

            Dim newMatrix As New System.Drawing.Drawing2D.Matrix()
            newMatrix.Scale(CType(1, Single), CType(1.6, Single))

            g.Transform = newMatrix
            For lBrojac As Integer = 0 To CInt(sDeo1.Split(vbCrLf).Length) - 1

                g.DrawString(sDeo1.Split(vbCrLf)(lBrojac), prinFont, Brushes.Black, marg1, brojacstr)
                brojacstr += visina

            Next

            ' GS L with nL = nH = 0 sets the left margin to zero dots before the images are
            ' printed.
            EscPOS.PrintBytes(System.Text.Encoding.ASCII.GetBytes(Chr(29) & "L" & vbNullChar & vbNullChar))
            EscPOS.PrintImage(CType(ScaleImage(bm, SZ1), Bitmap))
            If Not qrCodeSlika Is Nothing Then

                EscPOS.PrintImage(CType(ScaleImage(qrCodeSlika, SZ2), Bitmap))
                brojacstr += qrCodeSlika.Height + 20


            End If
            If sDeo2 <> "" Then
                Dim bm2 As New Bitmap(visinabitmape, (sDeo2.Split(vbCrLf).Length) * visina * 2)
                g = Graphics.FromImage(bm2)

                g.Clear(Color.White)
                g.Transform = newMatrix
                For lBrojac As Integer = 0 To CInt(sDeo2.Split(vbCrLf).Length) - 1

                    g.DrawString(sDeo2.Split(vbCrLf)(lBrojac), prinFont, Brushes.Black, marg1, lBrojac * visina)


                Next

                EscPOS.PrintImage(CType(ScaleImage(bm2, SZ1), Bitmap))


            End If

            ' Waits 100 ms after the last image; GS V followed by '0' then requests a full paper
            ' cut.
            Threading.Thread.Sleep(100)
            EscPOS.PrintBytes(System.Text.Encoding.ASCII.GetBytes(Chr(29) & "V0"))
        End Sub


    End Class

End Module
