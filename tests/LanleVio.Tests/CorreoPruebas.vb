Imports System.Text.RegularExpressions

''' <summary>
''' The mail jobs sending through the SMTP stand-in (127.0.0.1:587, STARTTLS, AUTH): each test
''' reads the .eml it saved under correo/, found by a recipient address used once.
''' </summary>
<Collection("Servicios")>
Public Class CorreoPruebas
    Private Const De As String = "facturas@empresa.example"
    Private Const Host As String = "127.0.0.1"

    ''' <summary>
    ''' Each call builds a new address from a GUID in "N" form (32 hex digits, no hyphens).
    ''' Recibido's Single can then find exactly this test's mail, even though every test and every
    ''' earlier run save into the same correo folder.
    ''' </summary>
    Private Shared Function Destinatario() As String
        Return "c" & Guid.NewGuid().ToString("N") & "@cliente.example"
    End Function

    ''' <summary>Writes a small attachment file and gives its name.</summary>
    Private Shared Function Archivo(carpeta As String, nombre As String) As String
        ' The folder is joined by plain concatenation, so it must end with a separator. Only the
        ' bare name is returned, and that bare name is what the mail jobs receive as the
        ' attachment argument.
        File.WriteAllText(carpeta & nombre, "<adjunto/>")
        Return nombre
    End Function

    ''' <summary>Subject, decoded HTML body and attachment names of the one mail sent to para.</summary>
    Private Shared Function Recibido(para As String) As (Asunto As String, Cuerpo As String, Adjuntos As String())
        ' Reads every saved .eml and keeps the one whose To header line is exactly para followed
        ' by CRLF. Single throws on zero or several matches, so a send that went missing or was
        ' repeated fails the test here.
        Dim eml = Directory.GetFiles("correo", "*.eml").Select(AddressOf File.ReadAllText).Single(Function(t) t.Contains("To: " & para & vbCrLf))
        ' Captures the base64 body of the text/html part: the text after its headers and blank
        ' line, up to the first hyphen, where the MIME boundary line begins. Base64 never contains
        ' a hyphen, so the capture stops there. IgnoreCase lets header casing vary.
        Dim cuerpo = Regex.Match(eml, "text/html; charset=utf-8\r\ncontent-transfer-encoding: base64\r\n\r\n([^-]+)", RegexOptions.IgnoreCase).Groups(1).Value
        ' Multiline makes ^ and $ match at each line, and $ matches only before the \n, so the \r
        ' of the CRLF must be matched explicitly. Wrapped base64 lines are joined before decoding.
        ' Filename values lose optional quotes, and doubled backslashes become single ones.
        Return (Regex.Match(eml, "^Subject: (.*)\r$", RegexOptions.Multiline).Groups(1).Value,
                Text.Encoding.UTF8.GetString(Convert.FromBase64String(cuerpo.Replace(vbCrLf, ""))),
                Regex.Matches(eml, "filename=""?(.*?)""?\r$", RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) m.Groups(1).Value.Replace("\\", "\")).ToArray())
    End Function

    <Fact>
    Public Sub MandarcorreoEnviaLaFacturaConSusDatosYSusArchivos()
        Dim para = Destinatario()
        ' After the credentials come the PDF name, the XML name, then the customer, folio, date
        ' and amount shown in the body. True means the send completed.
        Assert.True(generacionfactura.clscfd.mandarcorreo(De, para, Host, Entorno.UsuarioSmtp, Entorno.ClaveSmtp,
            Archivo("pdf/", "correo-factura.pdf"), Archivo("xml/", "correo-factura.xml"), "Razón Cortés", "A-1001", "2024-05-03", 1234.5D))
        Dim m = Recibido(para)
        Assert.Equal("Nyx Taltavel | Cfdi", m.Asunto)
        Assert.Contains("correo Electrónico", m.Cuerpo)
        ' The amount 1234.5D appears as " 1234.5", with one leading space and no padding to two
        ' decimals.
        Assert.Contains("Razon Social .- </span>Razón Cortés<br/> <span style='color:black;font-weight:bold'>Factura.- </span>A-1001<br/> " &
                        "<span style='color:black;font-weight:bold'>fecha.- </span>2024-05-03<br/> " &
                        "<span style='color:black;font-weight:bold'>Importe.- </span> 1234.5<br/>", m.Cuerpo)
        ' Both names are bare, and their order is checked: the XML comes before the PDF.
        Assert.Equal({"correo-factura.xml", "correo-factura.pdf"}, m.Adjuntos)
    End Sub

    <Fact>
    Public Sub MandarcorreoordentEnviaLaOrdenDeTransporteConSusDatosYSusArchivos()
        Dim para = Destinatario()
        ' After the two file names come the order number, serie, date, driver and vehicle, each
        ' written as one labelled line of the body.
        Assert.True(generacionfactura.clscfd.mandarcorreooRDENT(De, para, Host, Entorno.UsuarioSmtp, Entorno.ClaveSmtp,
            Archivo("pdf/", "correo-orden.pdf"), Archivo("xml/", "correo-orden.xml"), "OT-55", "T", "2024-05-03", "Pedro Páez", "Camion 3"))
        Dim m = Recibido(para)
        ' The subject differs from the invoice mail's, even with the same sender.
        Assert.Equal("Nyx Distribucion | Cfdi", m.Asunto)
        Assert.Contains("Orden de Transporte .- </span>OT-55<br/> <span style='color:black;font-weight:bold'>Serie.- </span>T<br/> " &
                        "<span style='color:black;font-weight:bold'>Fecha.- </span>2024-05-03<br/> " &
                        "<span style='color:black;font-weight:bold'>Chofer.- </span>Pedro Páez<br/> " &
                        "<span style='color:black;font-weight:bold'>Vehiculo.- </span>Camion 3<br/>", m.Cuerpo)
        ' The attachment order matches the invoice mail: XML first, then PDF.
        Assert.Equal({"correo-orden.xml", "correo-orden.pdf"}, m.Adjuntos)
    End Sub

    <Fact>
    Public Sub MandarcorreosolicitudEnviaElPdfDeLaSolicitud()
        Dim para = Destinatario()
        ' This job takes a single PDF and no XML.
        Assert.True(generacionfactura.clscfd.mandarcorreoSolicitud(De, para, Host, Entorno.UsuarioSmtp, Entorno.ClaveSmtp, Archivo("pdf/", "correo-solicitud.pdf")))
        Dim m = Recibido(para)
        Assert.Equal("Nyx Taltavel", m.Asunto)
        ' The body is a full HTML document with its own title, not just a fragment.
        Assert.Contains("<title>DRATELIX</title>", m.Cuerpo)
        Assert.Contains("Envío de Pdf de la Solicitud Nota de Credito", m.Cuerpo)
        Assert.Equal({"correo-solicitud.pdf"}, m.Adjuntos)
    End Sub

    <Fact>
    Public Sub MandarcorreoordencompraEnviaElPdfDeSuCarpetaFija()
        ' Under Mono "c:\Logs\Nyx\OC77.pdf" is a file of that name in the working folder.
        Archivo("c:\Logs\Nyx\", "OC77.pdf")
        Dim para = Destinatario()
        ' Only the order number is passed; the job builds the attachment path itself. The name it
        ' reports is the whole backslash path that Archivo wrote in the working folder.
        Assert.True(generacionfactura.clscfd.MandarCorreoOrdenCompra(De, para, Host, Entorno.UsuarioSmtp, Entorno.ClaveSmtp, "OC77"))
        Dim m = Recibido(para)
        Assert.Equal("Departamento de Compras", m.Asunto)
        Assert.Contains("Envío de Pdf de la Compra realizada.", m.Cuerpo)
        Assert.Equal({"c:\Logs\Nyx\OC77.pdf"}, m.Adjuntos)
    End Sub

    <Fact>
    Public Sub UnaClaveSmtpRechazadaDaFalseEnMandarcorreoYUnaExcepcionEnMandarcorreosolicitud()
        ' Files of their own: Mono's MailMessage.Dispose leaves the attachment files open.
        Dim para = Destinatario()
        ' The same PDF file is reused for both rejected calls below.
        Dim pdf = Archivo("pdf/", "correo-rechazo.pdf")
        ' With a wrong password, mandarcorreo reports the failure by returning False rather than
        ' throwing.
        Assert.False(generacionfactura.clscfd.mandarcorreo(De, para, Host, Entorno.UsuarioSmtp, "otra-clave",
            pdf, Archivo("xml/", "correo-rechazo.xml"), "R", "A-1", "2024-05-03", 1D))
        ' Assert.Throws(Of Exception) requires the exact type Exception, not a subclass. The
        ' message starts with the server's 535 reply, the SMTP authentication-refused code.
        Dim ex = Assert.Throws(Of Exception)(Function() generacionfactura.clscfd.mandarcorreoSolicitud(De, para, Host, Entorno.UsuarioSmtp, "otra-clave", pdf))
        Assert.StartsWith("535", ex.Message)
        ' Neither rejected send may leave a saved mail for this recipient.
        Assert.DoesNotContain(Directory.GetFiles("correo", "*.eml"), Function(f) File.ReadAllText(f).Contains(para))
    End Sub
End Class
