Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Printing to the receipt printer that the setting XPOS names: a CUPS queue whose far end is the
''' printer's stand-in (ProgramHost.Printed), or an FP600 printer on a serial pair.
''' </summary>
Public Class PrintTests

    ' Waits for the printer to receive jobs since a moment that together hold each of the parts.
    Private Shared Function Printed(ByVal since As Date, ParamArray parts() As String) As Boolean
        Return ProgramHost.WaitFor(Function()
                                       Dim jobs As String() = ProgramHost.PrintJobs(since)
                                       Return parts.All(Function(p) jobs.Any(Function(j) j.Contains(p)))
                                   End Function, 30)
    End Function

    ' P1: a signed invoice's receipt goes out through PrintDocument (PostScript, its text in the
    ' receipt font, and its QR code as a picture) and, with _MODE 1, as ESC/POS rasters and a cut.
    <Fact>
    Public Sub ReceiptIsPrinted()
        Dim program As ProgramHost = ProgramHost.Ready()
        program.SetRegistered(True)
        Try
            Dim since As Date = Now
            Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Post("/api/v3/invoices", InvoiceTests.Sale))
            Assert.True(Printed(since, "%!PS", "/FontName /DejaVuSansMono", "/ImageType 1"))

            program.SetField("iPrintLaser", 0)
            since = Now
            Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Post("/api/v3/invoices", InvoiceTests.Sale))
            Assert.True(Printed(since, Chr(&H1D) & "L" & Chr(0) & Chr(0), Chr(&H1D) & "V0"))
            Assert.True(ProgramHost.PrintJobs(since).Count(Function(j) j.StartsWith(Chr(&H1D) & "v0")) >= 3)
        Finally
            program.SetField("iPrintLaser", 1)
            program.SetRegistered(False)
        End Try
    End Sub

    ' Posts a text as the point of sale does: answered {"response":"OK"}, and the printer receives
    ' jobs holding the parts.
    Private Shared Sub TextIsPrinted(ByVal path As String, ByVal text As String, ParamArray parts() As String)
        ProgramHost.Ready()
        Dim since As Date = Now
        Assert.Equal("{""response"":""OK""}", ProgramHost.Body(ProgramHost.Post(path, "{""text"":""" & text & """}")))
        Assert.True(Printed(since, parts))
    End Sub

    ' H12: free text with its @1@ (bold) markers is drawn as a picture and printed.
    <Fact>
    Public Sub FreeTextIsPrinted()
        TextIsPrinted("/api/v3/freetext", "@1@Naslov@1@ tekst Ћирилица", "%!PS", "/ImageType 1")
    End Sub

    ' H13: non-fiscal text, its last character the flag, is printed in the receipt font.
    <Fact>
    Public Sub NonFiscalTextIsPrinted()
        TextIsPrinted("/api/v3/nonfiscal", "Nefiskalni tekst1", "%!PS", "/FontName /DejaVuSansMono")
    End Sub

    ' H14: the Datecs free text with a QR code goes out as ESC/POS: reset, the text and the QR code
    ' as rasters, the cut; the Datecs settings path answers 200.
    <Fact>
    Public Sub DatecsTextWithQrIsPrinted()
        ProgramHost.Ready()
        Dim since As Date = Now
        Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Post("/api/datecs/post_free_text", "{""text"":""Datecs tekst"",""qr"":""https://example.com/q?x=1""}"))
        Assert.True(Printed(since, Chr(27) & "@", Chr(&H1D) & "V0"))
        Assert.Equal(2, ProgramHost.PrintJobs(since).Count(Function(j) j.StartsWith(Chr(&H1D) & "v0")))
        Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Post("/api/datecs/post_settings", "{}"))
    End Sub

    ' The FP600 route (_MODE 0): the receipt's lines go out on Port2 as command 42 frames and its
    ' verification URL as command 84 frames, read on the far end of a serial pair.
    <Fact>
    Public Sub ReceiptGoesToFp600()
        Dim program As ProgramHost = ProgramHost.Ready()
        Using pair As New SerialPair()
            program.SetRegistered(True)
            program.SetField("iPrintLaser", 0)
            program.SetField("_MODE", 0)
            program.SetField("_PORT2", pair.Near)
            Try
                Assert.StartsWith("HTTP/1.1 200 OK", ProgramHost.Post("/api/v3/invoices", InvoiceTests.Sale))
                Assert.True(ProgramHost.WaitFor(Function() pair.Commands().Contains("45;"), 90))
                Dim commands As String() = pair.Commands()
                Assert.Contains(commands, Function(c) c.StartsWith("42;") AndAlso c.Contains("ПФР"))
                Assert.Contains("84;@", commands)
                Assert.Contains(commands, Function(c) c.StartsWith("84;#"))
                Assert.Contains("84;Q*4", commands)
            Finally
                program.SetField("_MODE", 1)
                program.SetField("iPrintLaser", 1)
                program.SetRegistered(False)
            End Try
        End Using
    End Sub
End Class

''' <summary>
''' A serial pair from socat: the program opens Near as its port; what it writes is read on the far
''' end, and a test may write there what the device answers.
''' </summary>
Public Class SerialPair
    Implements IDisposable

    Public ReadOnly Near As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Far As String = Near & "-far"
    Private ReadOnly Socat As Process
    Private ReadOnly FarEnd As FileStream
    Private ReadOnly Received As New MemoryStream()

    Public Sub New()
        Socat = Process.Start("socat", "pty,raw,echo=0,link=" & Near & " pty,raw,echo=0,link=" & Far)
        ProgramHost.WaitFor(Function() File.Exists(Near) AndAlso File.Exists(Far), 5)
        FarEnd = New FileStream(Far, FileMode.Open, FileAccess.ReadWrite)
        Dim reader As New Threading.Thread(Sub()
                                               Dim buffer(4095) As Byte
                                               Try
                                                   Do
                                                       Dim n As Integer = FarEnd.Read(buffer, 0, buffer.Length)
                                                       If n = 0 Then Exit Do
                                                       SyncLock Received
                                                           Received.Write(buffer, 0, n)
                                                       End SyncLock
                                                   Loop
                                               Catch ex As Exception
                                               End Try
                                           End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    ' What the far end received.
    Public Function Bytes() As Byte()
        SyncLock Received
            Return Received.ToArray()
        End SyncLock
    End Function

    ' What the far end received, as code page 1251 text.
    Public Function Text() As String
        Return Encoding.GetEncoding(1251).GetString(Bytes())
    End Function

    ' The FP600 frames received (01 LEN SEQ CMD DATA 05 BCC 03), each as "command;data".
    Public Function Commands() As String()
        Return Text().Split(Chr(1)).Where(Function(f) f.IndexOf(Chr(5)) >= 3).Select(Function(f) AscW(f(2)) & ";" & f.Substring(3, f.IndexOf(Chr(5)) - 3)).ToArray()
    End Function

    Public Sub Write(ByVal bytes() As Byte)
        FarEnd.Write(bytes, 0, bytes.Length)
        FarEnd.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Socat.Kill()
        FarEnd.Dispose()
    End Sub
End Class
