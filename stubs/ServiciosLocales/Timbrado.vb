' Stands in for the PAC (FacturaloPlus timbrar, cancelar2, consultarEstadoSAT; Timbox cancelar_cfdi):
' checks the CFDI 4.0 seal against the cadena original from the project's XSLT, adds the
' TimbreFiscalDigital sealed with the PAC's own key, and keeps each UUID in memory for the status
' query and the cancellations.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl

Module Timbrado
    Private Const Cfdi As String = "http://www.sat.gob.mx/cfd/4"
    Private Const Tfd As String = "http://www.sat.gob.mx/TimbreFiscalDigital"
    Private Const RfcProvCertif As String = "PAC010101AAA"

    Private Class Timbre
        Public Emisor As String
        Public Receptor As String
        Public Total As Decimal
        Public Cancelado As Boolean
    End Class

    Private ApiKey As String
    Private ReadOnly Xslt As New XslCompiledTransform()
    Private CertPac As X509Certificate2
    Private NoCertificadoSat As String
    ''' <summary>
    ''' Stamps live only in this dictionary, so a restart forgets them all: the status query then
    ''' answers No Encontrado and the cancellations 205, whereas the SAT keeps every stamped UUID.
    ''' </summary>
    Private ReadOnly Timbres As New Dictionary(Of String, Timbre)(StringComparer.OrdinalIgnoreCase)

    Sub Iniciar(clave As String, rutaXslt As String, rutaPfx As String, password As String)
        ApiKey = clave
        Xslt.Load(rutaXslt)
        CertPac = New X509Certificate2(rutaPfx, password, X509KeyStorageFlags.Exportable)
        ' SAT certificate numbers are the ASCII digits of the serial.
        Dim serie = CertPac.SerialNumber
        NoCertificadoSat = String.Concat(Enumerable.Range(0, serie.Length \ 2).Select(Function(i) ChrW(Convert.ToInt32(serie.Substring(i * 2, 2), 16))))
    End Sub

    Private Function Campos(ParamArray v() As String) As List(Of KeyValuePair(Of String, String))
        Return Enumerable.Range(0, v.Length \ 2).Select(Function(i) New KeyValuePair(Of String, String)(v(i * 2), v(i * 2 + 1))).ToList()
    End Function

    Private Function Numero(texto As String) As Decimal
        Dim d As Decimal
        Decimal.TryParse(texto, NumberStyles.Float, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    ' The stamp with those data, or Nothing. Totals are compared as amounts (1160 = 1160.00).
    Private Function Buscar(uuid As String, emisor As String, receptor As String, total As String) As Timbre
        Dim t As Timbre = Nothing
        If Not Timbres.TryGetValue(uuid, t) Then Return Nothing
        If t.Emisor <> emisor Then Return Nothing
        If receptor IsNot Nothing AndAlso (t.Receptor <> receptor OrElse Math.Round(t.Total, 2) <> Math.Round(Numero(total), 2)) Then Return Nothing
        Return t
    End Function

    Private Function CadenaOriginal(doc As XmlDocument) As String
        Dim sw As New StringWriter()
        Xslt.Transform(doc, Nothing, sw)
        Return sw.ToString()
    End Function

    Private Function Rfc(comprobante As XmlElement, nodo As String) As String
        Dim e = comprobante(nodo, Cfdi)
        Return If(e Is Nothing, "", e.GetAttribute("Rfc"))
    End Function

    Function Timbrar(apikey As String, xmlCfdi As String) As List(Of KeyValuePair(Of String, String))
        If apikey <> Timbrado.ApiKey Then Return Campos("code", "401", "message", "Apikey no válida", "data", "")
        Dim doc As New XmlDocument()
        Try
            doc.LoadXml(xmlCfdi)
        Catch ex As XmlException
            Return Campos("code", "301", "message", "XML mal formado: " & ex.Message, "data", "")
        End Try
        Dim comp = doc.DocumentElement
        If comp.LocalName <> "Comprobante" OrElse comp.NamespaceURI <> Cfdi Then
            Return Campos("code", "301", "message", "El documento no es un cfdi:Comprobante de " & Cfdi, "data", "")
        End If
        Dim sello = comp.GetAttribute("Sello")
        If sello = "" OrElse comp.GetAttribute("Certificado") = "" OrElse comp.GetAttribute("NoCertificado") = "" Then
            Return Campos("code", "302", "message", "El comprobante no tiene Sello, Certificado o NoCertificado", "data", "")
        End If
        Dim valido As Boolean
        Try
            ' Only the seal is checked, against the certificate the document itself carries.
            ' Unlike a real PAC, this stub does not validate the CFDI against the SAT schema and
            ' rules, and it does not check that the certificate is one the SAT issued for the
            ' issuer's RFC.
            Dim cer As New X509Certificate2(Convert.FromBase64String(comp.GetAttribute("Certificado")))
            Dim rsa = CType(cer.PublicKey.Key, RSA)
            valido = rsa.VerifyData(Encoding.UTF8.GetBytes(CadenaOriginal(doc)), Convert.FromBase64String(sello), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is CryptographicException
            valido = False
        End Try
        If Not valido Then Return Campos("code", "303", "message", "El sello del comprobante no corresponde a su cadena original y certificado", "data", "")

        Dim uuid = Guid.NewGuid().ToString().ToUpperInvariant()
        Dim fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
        Dim cadenaTfd = String.Join("|", "|", "1.1", uuid, fecha, RfcProvCertif, sello, NoCertificadoSat, "|")
        Dim selloSat = Convert.ToBase64String(CType(CertPac.PrivateKey, RSA).SignData(Encoding.UTF8.GetBytes(cadenaTfd), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
        Dim timbre = doc.CreateElement("tfd", "TimbreFiscalDigital", Tfd)
        timbre.SetAttribute("Version", "1.1")
        timbre.SetAttribute("UUID", uuid)
        timbre.SetAttribute("FechaTimbrado", fecha)
        timbre.SetAttribute("RfcProvCertif", RfcProvCertif)
        timbre.SetAttribute("SelloCFD", sello)
        timbre.SetAttribute("NoCertificadoSAT", NoCertificadoSat)
        timbre.SetAttribute("SelloSAT", selloSat)
        Dim complemento = comp("Complemento", Cfdi)
        If complemento Is Nothing Then complemento = CType(comp.AppendChild(doc.CreateElement(comp.Prefix, "Complemento", Cfdi)), XmlElement)
        complemento.AppendChild(timbre)
        Timbres(uuid) = New Timbre With {.Emisor = Rfc(comp, "Emisor"), .Receptor = Rfc(comp, "Receptor"), .Total = Numero(comp.GetAttribute("Total"))}
        Return Campos("code", "200", "message", "Comprobante timbrado", "data", doc.OuterXml)
    End Function

    Function Estado(uuid As String, emisor As String, receptor As String, total As String) As List(Of KeyValuePair(Of String, String))
        Dim t = Buscar(uuid, emisor, receptor, total)
        If t Is Nothing Then Return Campos("CodigoEstatus", "N - 602: Comprobante no encontrado.", "EsCancelable", "", "Estado", "No Encontrado", "EstatusCancelacion", "")
        ' EsCancelable is always Cancelable sin aceptación here, and Cancelar marks a stamp
        ' cancelled at once. The SAT decides this for each invoice: it can answer Cancelable con
        ' aceptación or No cancelable, and while a cancellation awaits the receiver's acceptance
        ' it reports it as En proceso.
        Return Campos("CodigoEstatus", "S - Comprobante obtenido satisfactoriamente.", "EsCancelable", "Cancelable sin aceptación",
                      "Estado", If(t.Cancelado, "Cancelado", "Vigente"), "EstatusCancelacion", If(t.Cancelado, "Cancelado sin aceptación", ""))
    End Function

    ' Cancels each stamp found and gives its EstatusUUID: 201 cancelled now, 202 already cancelled, 205 unknown.
    Private Function Cancelar(uuid As String, emisor As String, receptor As String, total As String) As String
        Dim t = Buscar(uuid, emisor, receptor, total)
        If t Is Nothing Then Return "205"
        If t.Cancelado Then Return "202"
        t.Cancelado = True
        Return "201"
    End Function

    Private Function Acuse(emisor As String, folios As IEnumerable(Of XElement)) As String
        Return New XElement("Acuse", New XAttribute("Fecha", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)),
                            New XAttribute("RfcEmisor", emisor), folios).ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function Folio(uuid As String, estatus As String) As XElement
        Return New XElement("Folios", New XElement("UUID", uuid), New XElement("EstatusUUID", estatus))
    End Function

    Function Cancelar2(apikey As String, uuid As String, emisor As String, receptor As String, total As String) As List(Of KeyValuePair(Of String, String))
        If apikey <> Timbrado.ApiKey Then Return Campos("code", "401", "message", "Apikey no válida", "data", "", "status", "error")
        Dim estatus = Cancelar(uuid, emisor, receptor, total)
        If estatus = "205" Then Return Campos("code", "205", "message", "UUID no encontrado o sus datos no corresponden", "data", "", "status", "error")
        Dim json = "{""acuse"": """ & Acuse(emisor, {Folio(uuid, estatus)}).Replace("\", "\\").Replace("""", "\""") & """}"
        Return Campos("code", estatus, "message", If(estatus = "201", "Comprobante cancelado", "El comprobante ya estaba cancelado"), "data", json, "status", "success")
    End Function

    Function CancelarTimbox(emisor As String, uuids As IEnumerable(Of String)) As List(Of KeyValuePair(Of String, String))
        Return Campos("acuse_cancelacion", Acuse(emisor, uuids.Select(Function(u) Folio(u, Cancelar(u, emisor, Nothing, Nothing))).ToList()))
    End Function
End Module
