Imports System.Net.Sockets

''' <summary>
''' Shared set-up of every test: the working folder is the output folder (as App.config expects),
''' the culture is es-MX, and the stamping and SMTP stand-ins run for the whole session.
''' </summary>
Public Class Entorno
    Implements IDisposable

    Public Const ApiKey As String = "apikey-pruebas-local"
    Public Const UsuarioSmtp As String = "facturas@empresa.example"
    Public Const ClaveSmtp As String = "clave-smtp"
    Public Shared ReadOnly Carpeta As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    Private ReadOnly procesos As New List(Of Process)

    Public Sub New()
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("es-MX")
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Environment.CurrentDirectory = Carpeta
        For Each sub_ In {"bit", "xml", "pdf", "qr", "correo"}
            Directory.CreateDirectory(sub_)
        Next
        Dim raiz = Carpeta
        Do Until File.Exists(Path.Combine(raiz, "LanleVio.sln"))
            raiz = Path.GetDirectoryName(raiz.TrimEnd("/"c))
        Loop
        Dim stubs = Path.Combine(raiz, "stubs")
        Iniciar(8093, Path.Combine(stubs, "ServiciosLocales/bin/Debug/net48/ServiciosLocales.exe"),
                $"8093 {ApiKey} ""{Carpeta}xslt/cadenaoriginal.xslt"" ""{Carpeta}certs/pac.pfx""")
        Iniciar(587, Path.Combine(stubs, "SmtpLocal/bin/Debug/net48/SmtpLocal.exe"),
                $"""{Carpeta}correo"" {UsuarioSmtp} {ClaveSmtp} ""{Carpeta}certs/smtp.pfx"" 12345678a")
        Net.ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
    End Sub

    ''' <summary>Starts a stand-in unless something already listens on its port.</summary>
    Private Sub Iniciar(puerto As Integer, exe As String, argumentos As String)
        If Escucha(puerto) Then Return
        procesos.Add(Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {argumentos}") With {.UseShellExecute = False, .RedirectStandardOutput = True}))
        Dim limite = DateTime.Now.AddSeconds(30)
        Do Until Escucha(puerto)
            If DateTime.Now > limite Then Throw New TimeoutException(exe)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    Private Shared Function Escucha(puerto As Integer) As Boolean
        Try
            Using c As New TcpClient("127.0.0.1", puerto)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In procesos
            p.Kill()
        Next
    End Sub

    ''' <summary>The text of a PDF written by the report stand-in, one line per entry.</summary>
    Public Shared Function TextoPdf(ruta As String) As String
        Using doc = UglyToad.PdfPig.PdfDocument.Open(ruta)
            Return UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor.ContentOrderTextExtractor.GetText(doc.GetPage(1))
        End Using
    End Function

    ''' <summary>The SAT verification text a stamped document's QR carries; fe is the seal's last 8 characters.</summary>
    Public Shared Function Verificacion(uuid As String, emisor As String, receptor As String, total As String, sello As String) As String
        Return $"https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id={uuid}&re={emisor}&rr={receptor}&tt={total}&fe={Right(sello, 8)}"
    End Function

    ''' <summary>The text that a QR image written by a job encodes.</summary>
    Public Shared Function TextoQr(ruta As String) As String
        Using imagen As New Drawing.Bitmap(ruta)
            ' The image is the code alone with a two-module margin: read it as a pure barcode.
            Dim lector As New ZXing.BarcodeReader()
            lector.Options.PureBarcode = True
            Return lector.Decode(imagen).Text
        End Using
    End Function
End Class

<CollectionDefinition("Servicios")>
Public Class ColeccionServicios
    Implements ICollectionFixture(Of Entorno)
End Class
