Imports System.Security.Cryptography.X509Certificates
Imports LanleVio.generacionfactura

''' <summary>
''' Invoice and advance jobs as a caller runs them (through a dispatcher where one reaches the
''' builder, otherwise the builder itself) against the stamping stand-in, then the rules they rest on.
''' Each test reads what the job wrote: xml/ (stamped), bit/ (signed, unstamped), pdf/ and qr/.
''' </summary>
<Collection("Servicios")>
Public Class FacturasPruebas
    ''' <summary>
    ''' Namespace of the comprobante elements. Nodo and Conceptos search only within it, so the
    ''' stamp's elements, which live in another namespace, are never picked up by them.
    ''' </summary>
    Private Const Cfdi As String = "http://www.sat.gob.mx/cfd/4"
    ''' <summary>
    ''' The exact text expected both in the thrown exception and inside the .bit file when the seal
    ''' is refused.
    ''' </summary>
    Private Const SelloInvalido As String = "El sello del comprobante no corresponde a su cadena original y certificado"

    ''' <summary>The builders by name, called with (comprobante, Vemitir).</summary>
    Private Shared ReadOnly Constructores As New Dictionary(Of String, Func(Of EmisionComprobante, Boolean, Object)) From {
        {"FACTURA", Function(c, v) clscfd.CrearXmlFACTURA(c, v)},
        {"FACTURA33", Function(c, v) clscfd.CrearXmlFACTURA33(c, v)},
        {"MENOSANTICIPOS", Function(c, v) clscfd.CrearXmlFACTURAoriginalmenosanticipos(ConAnticipo(c), v)},
        {"PAGOCFDI", Function(c, v) clscfd.CrearXmlFACTURAPAGOCFDI(c, v)},
        {"PAGOCFDI33", Function(c, v) clscfd.CrearXmlFACTURAPAGOCFDI33(c, v)},
        {"ANTICIPO", Function(c, v) clscfd.CrearXmlFACTURAANTICIPO(c, v)},
        {"ANTICIPO33", Function(c, v) clscfd.CrearXmlFACTURAANTICIPO33(c, v)}}

    ''' <summary>An invoice of 174.00: concepts of 116 and 58, tax included at 16%.</summary>
    Friend Shared Function Factura(serie As String, Optional rfc As String = "COSC8001137NA") As EmisionComprobante
        ' Concept amounts include tax. The tests then expect 116/1.16 = 100 and 58/1.16 = 50 per
        ' line, subtotal 150, tax 24, total 174. The folio is fixed at 70, so file names differ
        ' only by RFC and serie; each test therefore passes its own serie.
        Dim c As New EmisionComprobante With {
            .Id = 7, .Tipo = TipoComprobante.Factura, .Serie = serie, .Folio = 70, .Fecha = New Date(2024, 5, 10, 9, 30, 0),
            .RFC = rfc, .RazonSocial = "Carlos Cortes Soto", .Regimenfiscal = "612", .UsoCFDI = UsoCFDI.G03,
            .FormaPagoEnum = FormaPago.Efectivo, .MetodoPago = "0", .PorcentajeImpuesto = 0.16D, .Importe = 174D,
            .FacturacionDir = New Direccion With {.Descripcion = "AV. JUAREZ 100", .CodigoPostal = "44100",
                .Ciudad = New Ciudad With {.Nombre = "GUADALAJARA"}, .Estado = New Estado With {.Nombre = "JALISCO"}},
            .Direccion = New Direccion With {.Descripcion = "CALLE 5", .Indicaciones = "CALLE 5 NUM 20", .CodigoPostal = "6700",
                .Ciudad = New Ciudad With {.Nombre = "ZAPOPAN"}, .Estado = New Estado With {.Nombre = "JALISCO"}},
            .FormaCredito = New FormaCredito With {.Nombre = "Contado"}}
        ' Cantidad 2 still yields Importe 100 in Comprobar, so ImporteTotal is the line total, not
        ' a unit price.
        c.Conceptos.Add(New Concepto With {.Cantidad = 2, .ImporteTotal = 116D, .CveProdServ = "52141501", .CveUnidad = "H87", .DescripcionCorta = "Refrigerador"})
        c.Conceptos.Add(New Concepto With {.Cantidad = 1, .ImporteTotal = 58D, .CveProdServ = "52141502", .CveUnidad = "H87", .DescripcionCorta = "Horno"})
        Return c
    End Function

    ''' <summary>Adds one applied advance invoiced as serie AN folio 5.</summary>
    Private Shared Function ConAnticipo(c As EmisionComprobante) As EmisionComprobante
        ' The advance's voucher carries only serie, folio and UUID. That UUID is the one checked
        ' in CfdiRelacionado.
        Dim a As New EmisionComprobante With {.Serie = "AN", .Folio = 5, .Timbre = New Timbre With {.UUID = "11111111-2222-3333-4444-555555555555"}}
        ' Replaces any Descuentos with a single 58 advance. The tests that check totals with it
        ' still expect 174.00.
        c.Descuentos = New List(Of Pago) From {New Pago With {.Id = 3, .Importe = 58D, .Comprobante = a}}
        Return c
    End Function

    ''' <summary>
    ''' Returns the root element; its owner document stays reachable through it.
    ''' </summary>
    Private Shared Function Cargar(ruta As String) As XmlElement
        Dim doc As New XmlDocument
        doc.Load(ruta)
        Return doc.DocumentElement
    End Function

    ''' <summary>The signed, unstamped file a job left under bit/.</summary>
    Private Shared Function SinTimbre(c As EmisionComprobante) As XmlElement
        ' Name pattern: cfdi + RFC + serie + folio. Every non-emitting test in this class reads
        ' that file to see what a builder wrote.
        Return Cargar($"bit/cfdi{c.RFC}{c.Serie}{c.Folio}.xml")
    End Function

    Private Shared Function Nodo(x As XmlElement, nombre As String) As XmlElement
        ' Last() picks the final match. For Traslado that is the document-level tax summary, which
        ' follows the per-concept taxes; for Concepto it is the last line. It throws when nothing
        ' matches.
        Return x.GetElementsByTagName(nombre, Cfdi).Cast(Of XmlElement).Last()
    End Function

    ''' <summary>Each concept as "Descripcion=Importe".</summary>
    Private Shared Function Conceptos(x As XmlElement) As String()
        ' Entries come in document order, so the comparisons also check concept order.
        Return x.GetElementsByTagName("Concepto", Cfdi).Cast(Of XmlElement).Select(Function(e) e.GetAttribute("Descripcion") & "=" & e.GetAttribute("Importe")).ToArray()
    End Function

    ''' <summary>
    ''' Checks a stamped job: Timbre from the stamped XML under xml/, totals of 174.00 (the tax
    ''' summary included), the concepts, the QR's verification text and the PDF's report, folio fiscal,
    ''' total and customer name and RFC.
    ''' </summary>
    Private Shared Function Comprobar(r As EmisionComprobante, conceptosEsperados As String(), reporte As String) As XmlElement
        Dim x = Cargar("xml/" & r.NombreXML)
        ' Takes the first TimbreFiscalDigital in the stamp's own namespace, which the Cfdi
        ' constant does not cover.
        Dim tfd = CType(x.GetElementsByTagName("TimbreFiscalDigital", "http://www.sat.gob.mx/TimbreFiscalDigital")(0), XmlElement)
        Assert.Equal(tfd.GetAttribute("UUID"), r.Timbre.UUID)
        ' Parsed with the thread culture, which the shared set-up sets to es-MX.
        Assert.Equal(Date.Parse(tfd.GetAttribute("FechaTimbrado")), r.Timbre.Fecha)
        Assert.Equal(Path.ChangeExtension(r.NombreXML, ".pdf"), r.NombrePDF)
        ' Subtotal 100 + 50 = 150; total 150 + 24 = 174.
        Assert.Equal({"150.00", "174.00"}, {x.GetAttribute("SubTotal"), x.GetAttribute("Total")})
        ' The rate is written with six decimals; 150 × 0.16 = 24.00.
        Assert.Equal({"0.160000", "24.00"}, {Nodo(x, "Traslado").GetAttribute("TasaOCuota"), Nodo(x, "Traslado").GetAttribute("Importe")})
        Assert.Equal(conceptosEsperados, Conceptos(x))
        Dim receptor = Nodo(x, "Receptor")
        ' The QR text must carry the issuer RFC XYZ010101AB1, the receptor RFC, the total as "174"
        ' without decimals, and the seal's last 8 characters.
        Assert.Equal(Entorno.Verificacion(r.Timbre.UUID, "XYZ010101AB1", receptor.GetAttribute("Rfc"), "174", x.GetAttribute("Sello")),
                     Entorno.TextoQr("qr/" & Path.ChangeExtension(r.NombreXML, ".png")))
        ' The extracted PDF text holds "key: value" lines.
        Dim pdf = Entorno.TextoPdf("pdf/" & r.NombrePDF)
        Assert.Contains("Report: " & reporte, pdf)
        Assert.Contains("piefoliofiscal: " & r.Timbre.UUID, pdf)
        Assert.Contains("pietotal: 174.00", pdf)
        ' The trailing vbLf forces a match on the whole value, so a longer name or RFC would not
        ' pass as a prefix.
        Assert.Contains("secnombrecliente: " & receptor.GetAttribute("Nombre") & vbLf, pdf)
        Assert.Contains("secrfc: " & receptor.GetAttribute("Rfc") & vbLf, pdf)
        Return x
    End Function

    <Fact>
    Public Sub FACTURAdatosTimbraLaFacturaConSusConceptos()
        ' Default arguments emit, so this call stamps. The file name is cfdi + COSC8001137NA + FA
        ' + 70.
        Dim r = clscfd.FACTURAdatos(Factura("FA"))
        Assert.Equal("cfdiCOSC8001137NAFA70.xml", r.NombreXML)
        Comprobar(r, {"Refrigerador=100.000000", "Horno=50.000000"}, "facturacfdi40.rpt")
    End Sub

    <Fact>
    Public Sub CrearXmlFACTURA33TimbraLaFactura()
        ' Called with one argument; its default Vemitir stamps, as Comprobar then requires.
        Dim r As EmisionComprobante = clscfd.CrearXmlFACTURA33(Factura("FB"))
        Comprobar(r, {"Refrigerador=100.000000", "Horno=50.000000"}, "factura.rpt")
    End Sub

    <Fact>
    Public Sub FACTURAdatosConAnticiposTimbraLaFacturaRelacionada()
        Dim c = ConAnticipo(Factura("FC"))
        ' An advance without its own voucher is not related.
        c.Descuentos.Insert(0, New Pago With {.Id = 4, .Importe = 10D})
        ' Because of the advances, the dispatcher prints the anticipos report, as the report name
        ' checked below shows.
        Dim r = clscfd.FACTURAdatos(c)
        Dim x = Comprobar(r, {"Refrigerador=100.000000", "Horno=50.000000"}, "factura-Anticiposcfdi40.rpt")
        Assert.Equal("07", Nodo(x, "CfdiRelacionados").GetAttribute("TipoRelacion"))
        ' Only the advance that has a Comprobante is related; the Id 4 advance inserted first adds
        ' no CfdiRelacionado.
        Assert.Equal({"11111111-2222-3333-4444-555555555555"}, x.GetElementsByTagName("CfdiRelacionado", Cfdi).Cast(Of XmlElement).Select(Function(e) e.GetAttribute("UUID")))
        Assert.Contains("Table DataTable1_1: 1 rows", Entorno.TextoPdf("pdf/" & r.NombrePDF))
    End Sub

    <Fact>
    Public Sub FACTURAdatosnotimbradosUltracreditoTimbraElPagoParcial()
        Dim c = Factura("FD")
        ' Through the unstamped dispatcher, the Ultracredito origin gives a single "Pago Parcial"
        ' line for the full 150.
        c.Origen = OrigenComprobante.Ultracredito
        Comprobar(clscfd.FACTURAdatosnotimbrados(c), {"Pago Parcial=150.000000"}, "factura-pagoparcialcfdi40.rpt")
    End Sub

    <Fact>
    Public Sub CrearXmlFACTURAPAGOCFDI33TimbraElPagoParcial()
        Comprobar(clscfd.CrearXmlFACTURAPAGOCFDI33(Factura("FE")), {"Pago Parcial=150.000000"}, "factura-pagoparcial.rpt")
    End Sub

    <Fact>
    Public Sub FACTURAdatosHERRAMIENTASTimbraElAnticipo()
        Dim c = Factura("FF")
        ' With the factureAnticipo type, the HERRAMIENTAS dispatcher writes one "Anticipo" line of
        ' 150.
        c.Tipo = TipoComprobante.factureAnticipo
        Comprobar(clscfd.FACTURAdatosHERRAMIENTAS(c), {"Anticipo=150.000000"}, "facturaAnticiponewcfdi40.rpt")
    End Sub

    <Fact>
    Public Sub CrearXmlFACTURAANTICIPO33TimbraElAnticipo()
        Comprobar(clscfd.CrearXmlFACTURAANTICIPO33(Factura("FG")), {"Anticipo=150.000000"}, "facturaAnticiponew.rpt")
    End Sub

    <Theory>
    <InlineData("FACTURA", "facturamarkwater.rpt")>
    <InlineData("FACTURA33", "facturamarkwater.rpt")>
    <InlineData("MENOSANTICIPOS", "factura-Anticiposmarkwater.rpt")>
    <InlineData("PAGOCFDI", "factura-pagoparcialcfdi40sintimbre.rpt")>
    <InlineData("PAGOCFDI33", "factura-pagoparcial.rpt")>
    <InlineData("ANTICIPO", "facturamarkwater.rpt")>
    <InlineData("ANTICIPO33", "facturamarkwater.rpt")>
    Public Sub SinEmitirImprimeElArchivoSinTimbrar(constructor As String, reporte As String)
        ' A serie built from the builder name keeps each case's files apart.
        Dim c = Factura("W" & constructor)
        ' Vemitir False: the builder signs and prints but does not stamp. It returns no Timbre and
        ' no NombreXML, and writes nothing under xml/, yet the .bit XML is sealed and a PDF is
        ' named.
        Dim r As EmisionComprobante = Constructores(constructor)(c, False)
        Assert.Null(r.Timbre)
        Assert.Null(r.NombreXML)
        Assert.False(File.Exists($"xml/cfdi{c.RFC}{c.Serie}70.xml"))
        Dim x = SinTimbre(c)
        Assert.NotEmpty(x.GetAttribute("Sello"))
        Assert.Empty(x.GetElementsByTagName("TimbreFiscalDigital", "http://www.sat.gob.mx/TimbreFiscalDigital"))
        Dim pdf = Entorno.TextoPdf("pdf/" & r.NombrePDF)
        Assert.Contains("Report: " & reporte, pdf)
        Assert.Contains("pietotal: 174.00", pdf)
    End Sub

    <Theory>
    <InlineData("FACTURA", "S01", "616", "44100")>
    <InlineData("MENOSANTICIPOS", "S01", "616", "44100")>
    <InlineData("PAGOCFDI", "S01", "616", "44100")>
    <InlineData("ANTICIPO", "S01", "616", "44100")>
    <InlineData("FACTURA33", "P01", "", "")>
    <InlineData("PAGOCFDI33", "P01", "", "")>
    <InlineData("ANTICIPO33", "P01", "", "")>
    Public Sub PublicoEnGeneralTomaUsoYDomicilioFijos(constructor As String, uso As String, regimen As String, domicilio As String)
        ' With the general-public RFC, the 4.0 builders are expected to write S01, regime 616 and
        ' domicile 44100 instead of G03 and 612. The 3.3 builders write P01 and no regime or
        ' domicile attributes, which GetAttribute reads as empty.
        Dim c = Factura("X" & constructor, "XAXX010101000")
        Constructores(constructor)(c, False)
        Dim receptor = Nodo(SinTimbre(c), "Receptor")
        Assert.Equal({"XAXX010101000", uso, regimen, domicilio},
                     {receptor.GetAttribute("Rfc"), receptor.GetAttribute("UsoCFDI"), receptor.GetAttribute("RegimenFiscalReceptor"), receptor.GetAttribute("DomicilioFiscalReceptor")})
    End Sub

    <Theory>
    <InlineData("FACTURA")>
    <InlineData("FACTURA33")>
    <InlineData("MENOSANTICIPOS")>
    Public Sub ConceptosSinImporteSeOmitenYLasClavesSiguenASuConcepto(constructor As String)
        Dim c = Factura("Z" & constructor)
        ' A zero-amount line is inserted first with its own keys. It must vanish, and the product
        ' keys must stay with their own concepts rather than shift by position.
        c.Conceptos.Insert(0, New Concepto With {.Cantidad = 1, .ImporteTotal = 0D, .CveProdServ = "01010101", .CveUnidad = "ACT", .DescripcionCorta = "Regalo"})
        Constructores(constructor)(c, False)
        Dim x = SinTimbre(c)
        Assert.Equal({"Refrigerador=100.000000", "Horno=50.000000"}, Conceptos(x))
        Assert.Equal({"52141501", "52141502"}, x.GetElementsByTagName("Concepto", Cfdi).Cast(Of XmlElement).Select(Function(e) e.GetAttribute("ClaveProdServ")))
        ' Dropping the zero line leaves the total at 174.00.
        Assert.Equal("174.00", x.GetAttribute("Total"))
    End Sub

    ''' <summary>
    ''' Ultracredito adds the interest (100, tax on top) as an administrative-expense line, except
    ''' for Orden (VentaLista) sales.
    ''' </summary>
    <Theory>
    <InlineData("FACTURA", 0, "290.00")>
    <InlineData("FACTURA", OrigenComprobante.Orden, "174.00")>
    <InlineData("FACTURA33", 0, "290.00")>
    <InlineData("FACTURA33", OrigenComprobante.VentaLista, "174.00")>
    Public Sub UltracreditoAgregaLaLineaDeIntereses(constructor As String, origen As OrigenComprobante, total As String)
        ' Adding CInt(origen) to the serie separates cases that share a builder.
        Dim c = Factura("U" & constructor & CInt(origen))
        ' Interest of 100 plus 16% tax adds 116: 174 + 116 = 290, with subtotal 250. Orden and
        ' VentaLista sales keep 174.
        c.EsUltracredito = True
        c.Intereses = 100D
        c.Origen = origen
        Constructores(constructor)(c, False)
        Dim x = SinTimbre(c)
        Dim esperados As New List(Of String) From {"Refrigerador=100.000000", "Horno=50.000000"}
        If total = "290.00" Then esperados.Add("Gastos administrativos de Credito=100.000000")
        Assert.Equal(esperados, Conceptos(x))
        Assert.Equal(total, x.GetAttribute("Total"))
        ' Nodo's Last() returns the interest line, since it is written after the two concepts.
        If total = "290.00" Then Assert.Equal("84101704", Nodo(x, "Concepto").GetAttribute("ClaveProdServ"))
    End Sub

    ''' <summary>
    ''' With another certificate in the config's certificate file the seal does not verify: the
    ''' stand-in refuses the stamp, the job writes the .bit file and throws the service's message.
    ''' </summary>
    <Theory>
    <InlineData("FACTURA")>
    <InlineData("FACTURA33")>
    <InlineData("MENOSANTICIPOS")>
    <InlineData("PAGOCFDI")>
    <InlineData("ANTICIPO")>
    Public Sub TimbreRechazadoEscribeElBitYLanza(constructor As String)
        Dim c = Factura("R" & constructor)
        ' The old .bit file is removed so the final check sees only this run's output.
        Dim bit = $"bit/cfdi{c.RFC}{c.Serie}70.bit"
        File.Delete(bit)
        ' The original certificate bytes are kept so Finally can restore them; the other tests
        ' need the real certificate.
        Dim cer = File.ReadAllBytes("certs/csd.cer")
        Try
            ' Writes pac.pfx's certificate in DER form over csd.cer, so the seal no longer matches
            ' the certificate sent with it.
            File.WriteAllBytes("certs/csd.cer", New X509Certificate2("certs/pac.pfx", "12345678a").RawData)
            ' ThrowsAny also accepts derived exception types. True makes the builder try to stamp.
            Dim ex = Assert.ThrowsAny(Of Exception)(Function() Constructores(constructor)(c, True))
            Assert.Equal(SelloInvalido, ex.Message)
        Finally
            File.WriteAllBytes("certs/csd.cer", cer)
        End Try
        ' The .bit file keeps the service's refusal message, and no stamped XML appears under
        ' xml/.
        Assert.Contains(SelloInvalido, File.ReadAllText(bit))
        Assert.False(File.Exists($"xml/cfdi{c.RFC}{c.Serie}70.xml"))
    End Sub

    ''' <summary>Each stamping operation of both service contracts goes out under its own SOAPAction.</summary>
    <Fact>
    Public Sub TimbrarTFDYTimbrarConSelloLlevanSuPropiaAccion()
        ' Both generated contracts, one per service endpoint, are checked the same way.
        For Each contrato In {GetType(facturaloplus.ServicioTimbradoWSPortType), GetType(facturalopluspruebas.ServicioTimbradoWSPortType)}
            Dim operaciones = ServiceModel.Description.ContractDescription.GetContract(contrato).Operations
            For Each nombre In {"timbrarTFD", "timbrarConSello"}
                ' Messages(0) is the request message; its Action is the SOAPAction header value
                ' sent with the call.
                Assert.Equal("urn:ServicioTimbradoWS#" & nombre, operaciones.Find(nombre).Messages(0).Action)
            Next
        Next
    End Sub

    <Fact>
    Public Sub LosDespachadoresRechazanElTipoDesconocido()
        Dim c = Factura("T")
        ' 99 is no defined member, so every dispatcher falls through to its refusal.
        c.Tipo = CType(99, TipoComprobante)
        Const Mensaje = "El tipo de comprobante especificado es inválido."
        ' All three dispatchers throw a plain Exception with this same message.
        Assert.Equal(Mensaje, Assert.Throws(Of Exception)(Function() clscfd.FACTURAdatos(c)).Message)
        Assert.Equal(Mensaje, Assert.Throws(Of Exception)(Function() clscfd.FACTURAdatosnotimbrados(c)).Message)
        Assert.Equal(Mensaje, Assert.Throws(Of Exception)(Function() clscfd.FACTURAdatosHERRAMIENTAS(c)).Message)
        ' Traslado is a defined type, yet the HERRAMIENTAS dispatcher refuses it as well.
        c.Tipo = TipoComprobante.Traslado
        Assert.Equal(Mensaje, Assert.Throws(Of Exception)(Function() clscfd.FACTURAdatosHERRAMIENTAS(c)).Message)
    End Sub

    ''' <summary>
    ''' FACTURAdatos and FACTURAdatosnotimbrados name a Tipo (and Origen) differently; both names
    ''' reach the same builder, seen by the concept it writes.
    ''' </summary>
    <Theory>
    <InlineData(TipoComprobante.Factura, 0, TipoComprobante.Factura, 0, "Horno")>
    <InlineData(TipoComprobante.Factura, OrigenComprobante.ImportadoCOI, TipoComprobante.Factura, OrigenComprobante.Ultracredito, "Pago Parcial")>
    <InlineData(TipoComprobante.Anticipo, 0, TipoComprobante.factureAnticipo, 0, "Anticipo")>
    Public Sub LosDosNombresDeUnTipoLleganAlMismoConstructor(tipo1 As TipoComprobante, origen1 As OrigenComprobante, tipo2 As TipoComprobante, origen2 As OrigenComprobante, descripcion As String)
        ' A serie made from both numbers keeps each row's files apart.
        Dim c1 = Factura("D" & CInt(tipo1) & CInt(origen1))
        c1.Tipo = tipo1
        c1.Origen = origen1
        ' False keeps both calls unstamped, so their .bit XML can be compared.
        clscfd.FACTURAdatos(c1, False)
        Dim c2 = Factura("N" & CInt(tipo2) & CInt(origen2))
        c2.Tipo = tipo2
        c2.Origen = origen2
        clscfd.FACTURAdatosnotimbrados(c2, False)
        ' Nodo reads the last concept: "Horno" for the plain invoice, or the single line the other
        ' builders write.
        Assert.Equal(descripcion, Nodo(SinTimbre(c1), "Concepto").GetAttribute("Descripcion"))
        Assert.Equal(descripcion, Nodo(SinTimbre(c2), "Concepto").GetAttribute("Descripcion"))
    End Sub

    <Fact>
    Public Sub FACTURAdatosConAnticiposSinEmitirNoConstruyeNada()
        Dim c = ConAnticipo(Factura("V"))
        ' With an advance and no emission, FACTURAdatos returns no PDF name and writes no .bit
        ' XML.
        Dim r = clscfd.FACTURAdatos(c, False)
        Assert.Null(r.NombrePDF)
        Assert.False(File.Exists($"bit/cfdi{c.RFC}V70.xml"))
    End Sub
End Class
