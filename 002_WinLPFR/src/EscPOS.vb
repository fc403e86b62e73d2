Imports System.Runtime.InteropServices

''' <summary>
''' Raw ESC/POS output to the receipt printer named PrinterName: on Windows through the spooler's
''' raw data type, elsewhere through the CUPS queue of that name (lp -o raw).
''' </summary>
Public Module EscPOS

    ' The setting XPOS, read at start; MainPrint sets it again before its receipt.
    Public PrinterName As String = _XPOS

    ''' <summary>
    ''' Sequential layout with Unicode strings matches the native DOC_INFO_1 order that
    ''' StartDocPrinter takes at level 1: document name, output file (Nothing sends the job to the
    ''' printer) and data type. The "RAW" data type makes the spooler pass the bytes on unchanged,
    ''' so the ESC/POS commands reach the printer as they are.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Class DOCINFO
        Public pDocName As String = "RAW"
        Public pOutputFile As String = Nothing
        Public pDataType As String = "RAW"
    End Class

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error read the code of a failed OpenPrinter, which
    ''' PrintBytes turns into a Win32Exception.
    ''' </summary>
    <DllImport("winspool.drv", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function OpenPrinter(ByVal pPrinterName As String, ByRef phPrinter As IntPtr, ByVal pDefault As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal level As Integer, <[In]> ByVal di As DOCINFO) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)>
    Private Function WritePrinter(ByVal hPrinter As IntPtr, ByVal pBytes As Byte(), ByVal dwCount As Integer, ByRef dwWritten As Integer) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)>
    Private Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)>
    Private Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' PrintBytes chooses the path by platform. Win32NT goes through the spooler, and every other
    ''' platform pipes the bytes into lp. ClosePrinter sits in Finally, so the handle is released
    ''' even when a later call throws.
    ''' </summary>
    Public Sub PrintBytes(ByVal bytes As Byte())
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            Dim hPrinter As IntPtr
            If Not OpenPrinter(PrinterName, hPrinter, IntPtr.Zero) Then Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
            Try
                Dim iWritten As Integer
                StartDocPrinter(hPrinter, 1, New DOCINFO)
                WritePrinter(hPrinter, bytes, bytes.Length, iWritten)
                EndDocPrinter(hPrinter)
            Finally
                ClosePrinter(hPrinter)
            End Try
        Else
            ' The queue name is quoted so names with spaces survive. Closing standard input ends
            ' the data that lp receives, and WaitForExit then blocks until lp has handed over the
            ' job.
            Dim oInfo As New ProcessStartInfo("lp", "-d """ & PrinterName & """ -o raw") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            Using oLp As Process = Process.Start(oInfo)
                oLp.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
                oLp.StandardInput.Close()
                oLp.WaitForExit()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' The image as an ESC/POS raster (GS v 0): one bit a pixel, dark pixels printed.
    ''' </summary>
    Public Sub PrintImage(ByVal oImage As Bitmap)
        ' Rows are padded to whole bytes. A width of 100 gives (100 + 7) \ 8 = 13 bytes, and the
        ' last 4 bits of each row stay zero.
        Dim iBytesPerRow As Integer = (oImage.Width + 7) \ 8
        ' The GS v 0 header is followed by mode 0, then the row width in bytes and the height in
        ' dots, each as a low byte and a high byte. For example, 300 bytes is sent as 44, 1.
        Dim oData As New List(Of Byte) From {&H1D, &H76, &H30, 0, CByte(iBytesPerRow Mod 256), CByte(iBytesPerRow \ 256), CByte(oImage.Height Mod 256), CByte(oImage.Height \ 256)}
        For y As Integer = 0 To oImage.Height - 1
            For xByte As Integer = 0 To iBytesPerRow - 1
                Dim b As Byte = 0
                For bit As Integer = 0 To 7
                    Dim x As Integer = xByte * 8 + bit
                    ' The leftmost pixel of each group goes to bit 7. A pixel is printed only when
                    ' it is mostly opaque and darker than mid brightness, so transparent pixels
                    ' stay blank whatever their colour.
                    If x < oImage.Width AndAlso oImage.GetPixel(x, y).A > 127 AndAlso oImage.GetPixel(x, y).GetBrightness() < 0.5 Then b = b Or CByte(&H80 >> bit)
                Next
                oData.Add(b)
            Next
        Next
        PrintBytes(oData.ToArray())
    End Sub
End Module

Public Enum enumPrintMode
    eFP600 = 0
    eESCPOS = 1
End Enum
