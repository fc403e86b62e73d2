' Stand-in for the Gma.QrCodeNet QR library: the members the program calls. The encoding is handed
' on to the QRCoder package; the renderer draws the module matrix with GDI+.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports QRCoder

Namespace Gma.QrCodeNet.Encoding

    Public Enum ErrorCorrectionLevel
        L
        M
        Q
        H
    End Enum

    Public Class BitMatrix
        Private ReadOnly modules As Boolean(,)

        Public Sub New(ByVal modules As Boolean(,))
            Me.modules = modules
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return modules.GetLength(0)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal x As Integer, ByVal y As Integer) As Boolean
            Get
                Return modules(x, y)
            End Get
        End Property
    End Class

    Public Class QrCode
        Public Property Matrix As BitMatrix
    End Class

    Public Class QrEncoder
        Private ReadOnly level As ErrorCorrectionLevel

        Public Sub New(ByVal level As ErrorCorrectionLevel)
            Me.level = level
        End Sub

        Public Function Encode(ByVal content As String) As QrCode
            Dim data As QRCodeData = New QRCodeGenerator().CreateQrCode(content, CType([Enum].Parse(GetType(QRCodeGenerator.ECCLevel), level.ToString()), QRCodeGenerator.ECCLevel))
            ' QRCoder's matrix carries a quiet zone of four modules on each side; the matrix here
            ' holds the code alone.
            Dim size As Integer = data.ModuleMatrix.Count - 8
            Dim modules(size - 1, size - 1) As Boolean
            For y As Integer = 0 To size - 1
                For x As Integer = 0 To size - 1
                    modules(x, y) = data.ModuleMatrix(y + 4)(x + 4)
                Next
            Next
            Return New QrCode With {.Matrix = New BitMatrix(modules)}
        End Function
    End Class
End Namespace

Namespace Gma.QrCodeNet.Encoding.Windows.Render

    Public Enum QuietZoneModules
        Zero = 0
        Two = 2
        Four = 4
    End Enum

    Public Class FixedModuleSize
        Public ReadOnly Property ModuleSize As Integer
        Public ReadOnly Property QuietZone As QuietZoneModules

        Public Sub New(ByVal moduleSize As Integer, ByVal quietZone As QuietZoneModules)
            Me.ModuleSize = moduleSize
            Me.QuietZone = quietZone
        End Sub
    End Class

    Public Class GraphicsRenderer
        Private ReadOnly size As FixedModuleSize
        Private ReadOnly dark As Brush
        Private ReadOnly light As Brush

        Public Sub New(ByVal size As FixedModuleSize, ByVal dark As Brush, ByVal light As Brush)
            Me.size = size
            Me.dark = dark
            Me.light = light
        End Sub

        Public Sub WriteToStream(ByVal matrix As BitMatrix, ByVal format As ImageFormat, ByVal stream As Stream)
            Dim m As Integer = size.ModuleSize
            Dim q As Integer = CInt(size.QuietZone)
            Dim pixels As Integer = (matrix.Width + 2 * q) * m
            Using bmp As New Bitmap(pixels, pixels)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.FillRectangle(light, 0, 0, pixels, pixels)
                    For y As Integer = 0 To matrix.Width - 1
                        For x As Integer = 0 To matrix.Width - 1
                            If matrix(x, y) Then g.FillRectangle(dark, (x + q) * m, (y + q) * m, m, m)
                        Next
                    Next
                End Using
                bmp.Save(stream, format)
            End Using
        End Sub
    End Class
End Namespace
