' Stand-in for the QrCode.Net library (Gma.QrCodeNet.Encoding), which no package registry serves.
' Only the members the builders call are written: the encoding is done by QRCoder and the image is
' drawn with System.Drawing.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports QRCoder

Namespace Gma.QrCodeNet.Encoding

    Public Enum ErrorCorrectionLevel
        H
    End Enum

    ''' <summary>The dark (True) and light modules of a code, without any quiet zone.</summary>
    Public Class BitMatrix
        Private ReadOnly modulos As Boolean(,)

        Friend Sub New(modulos As Boolean(,))
            Me.modulos = modulos
        End Sub

        ''' <summary>Modules per side.</summary>
        Public ReadOnly Property Width As Integer
            Get
                Return modulos.GetLength(0)
            End Get
        End Property

        Default Public ReadOnly Property Item(x As Integer, y As Integer) As Boolean
            Get
                Return modulos(x, y)
            End Get
        End Property
    End Class

    Public Class QrCode
        Public Property Matrix As BitMatrix
    End Class

    Public Class QrEncoder
        Private ReadOnly nivel As ErrorCorrectionLevel

        Public Sub New(nivel As ErrorCorrectionLevel)
            Me.nivel = nivel
        End Sub

        Public Function Encode(texto As String) As QrCode
            Dim datos As QRCodeData = New QRCodeGenerator().CreateQrCode(texto, QRCodeGenerator.ECCLevel.H)
            ' QRCoder's matrix carries a 4-module quiet zone on every side: keep only the modules.
            Dim lado As Integer = datos.ModuleMatrix.Count - 8
            Dim modulos(lado - 1, lado - 1) As Boolean
            For y As Integer = 0 To lado - 1
                For x As Integer = 0 To lado - 1
                    modulos(x, y) = datos.ModuleMatrix(y + 4)(x + 4)
                Next
            Next
            Return New QrCode With {.Matrix = New BitMatrix(modulos)}
        End Function
    End Class

End Namespace

Namespace Gma.QrCodeNet.Encoding.Windows.Render

    Public Enum QuietZoneModules
        Two = 2
    End Enum

    Public Class FixedModuleSize
        Friend ReadOnly TamanoModulo As Integer
        Friend ReadOnly ZonaSilencio As Integer

        Public Sub New(tamanoModulo As Integer, zonaSilencio As QuietZoneModules)
            Me.TamanoModulo = tamanoModulo
            Me.ZonaSilencio = CInt(zonaSilencio)
        End Sub
    End Class

    Public Class GraphicsRenderer
        Private ReadOnly tamano As FixedModuleSize
        Private ReadOnly oscuro As Brush
        Private ReadOnly claro As Brush

        Public Sub New(tamano As FixedModuleSize, oscuro As Brush, claro As Brush)
            Me.tamano = tamano
            Me.oscuro = oscuro
            Me.claro = claro
        End Sub

        ''' <summary>
        ''' Draws the matrix with the quiet zone around it: (modules + 2 * quiet zone) * module size
        ''' pixels per side.
        ''' </summary>
        Public Sub WriteToStream(matrix As BitMatrix, formato As ImageFormat, stream As Stream)
            Dim m As Integer = tamano.TamanoModulo
            Dim borde As Integer = tamano.ZonaSilencio
            Dim lado As Integer = (matrix.Width + 2 * borde) * m
            Using imagen As New Bitmap(lado, lado)
                Using g As Graphics = Graphics.FromImage(imagen)
                    g.FillRectangle(claro, 0, 0, lado, lado)
                    For y As Integer = 0 To matrix.Width - 1
                        For x As Integer = 0 To matrix.Width - 1
                            If matrix(x, y) Then g.FillRectangle(oscuro, (x + borde) * m, (y + borde) * m, m, m)
                        Next
                    Next
                End Using
                imagen.Save(stream, formato)
            End Using
        End Sub
    End Class

End Namespace
