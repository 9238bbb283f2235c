''' <summary>
''' Payment receipts (CrearXmlpagos, CrearXmlpagosvarios) and credit notes (CrearXmlnotacreditoWelronor,
''' ...NCQUEBRANTO, ...NCANTICIPO) as FACTURAdatos reaches them: stamped XML and PDF text.
''' </summary>
<Collection("Servicios")>
Public Class PagosYNotasPruebas
    Private Const Pago20 As String = "http://www.sat.gob.mx/Pagos20"
    Private Const Cfdi As String = "http://www.sat.gob.mx/cfd/4"

    Private Shared Function Dir(cp As String) As Direccion
        Return New Direccion With {.Descripcion = "AV. JUAREZ 100", .Indicaciones = "CALLE 5", .CodigoPostal = cp,
            .Ciudad = New Ciudad With {.Nombre = "GUADALAJARA"}, .Estado = New Estado With {.Nombre = "JALISCO"}}
    End Function

    Private Shared Function Pago(id As UInteger, idComprobante As UInteger, importe As Decimal, Optional tipo As TipoPago = TipoPago.CREDITO) As Pago
        Return New Pago With {.Id = id, .IdComprobante = idComprobante, .Importe = importe, .Tipo = tipo,
            .IdMetodoPago = 1, .FechaPago = New Date(2025, 4, 3, 10, 30, 0)}
    End Function

    ''' <summary>A stamped invoice to relate: serie F, the folio, total and the payments recorded on it.</summary>
    Private Shared Function Factura(folio As Integer, importe As Decimal, ParamArray pagos() As Pago) As EmisionComprobante
        Dim f As New EmisionComprobante With {.Id = CUInt(folio), .Serie = "F", .Folio = folio, .Importe = importe,
            .MetodoPago = "1", .FormaPagoEnum = FormaPago.TransferenciaElectronica, .FormaPago = "03 Transferencia",
            .MetodoPagoNombre = "PPD Pago en parcialidades",
            .Timbre = New Timbre With {.UUID = Guid.NewGuid().ToString().ToUpper()}}
        f.Pagos.AddRange(pagos)
        Return f
    End Function

    ''' <summary>A document of the given type for a customer with its own RFC (so each test writes its own files).</summary>
    Private Shared Function Documento(tipo As TipoComprobante, rfc As String, serie As String, folio As Integer) As EmisionComprobante
        Return New EmisionComprobante With {.Id = 500, .Tipo = tipo, .Serie = serie, .Folio = folio, .Fecha = New Date(2025, 4, 3, 12, 0, 0),
            .RFC = rfc, .RazonSocial = "Cliente de Prueba", .Regimenfiscal = "612", .UsoCFDI = UsoCFDI.G03,
            .FormaPagoEnum = FormaPago.TransferenciaElectronica, .MetodoPago = "0", .PorcentajeImpuesto = 0.16D,
            .FacturacionDir = Dir("44100"), .Direccion = Dir("6700"), .FormaCredito = New FormaCredito With {.Nombre = "Credito"},
            .Observaciones = "", .IdVenta = 1}
    End Function

    Private Shared Function Xml(ruta As String) As XmlDocument
        Dim d As New XmlDocument()
        d.Load(ruta)
        Return d
    End Function

    Private Shared Function Nodos(d As XmlDocument, ns As String, nombre As String) As List(Of XmlElement)
        Return d.GetElementsByTagName(nombre, ns).Cast(Of XmlElement)().ToList()
    End Function

    ''' <summary>The named attributes of each element, as amounts.</summary>
    Private Shared Function Importes(elementos As IEnumerable(Of XmlElement), ParamArray atributos() As String) As Decimal()
        Return elementos.SelectMany(Function(e) atributos.Select(Function(a) Decimal.Parse(e.GetAttribute(a), Globalization.CultureInfo.InvariantCulture))).ToArray()
    End Function

    ''' <summary>The customer's name and RFC each in its own report field; the QR holds the SAT verification text.</summary>
    Private Shared Sub ClienteYQr(r As EmisionComprobante, d As XmlDocument, pdf As String, tt As String)
        Dim receptor = Nodos(d, Cfdi, "Receptor")(0)
        Assert.Contains("secnombrecliente: " & receptor.GetAttribute("Nombre"), pdf)
        Assert.Contains("secrfc: " & receptor.GetAttribute("Rfc"), pdf)
        Assert.Equal(Entorno.Verificacion(r.Timbre.UUID, Nodos(d, Cfdi, "Emisor")(0).GetAttribute("Rfc"), receptor.GetAttribute("Rfc"), tt,
            Nodos(d, Cfdi, "Comprobante")(0).GetAttribute("Sello")), Entorno.TextoQr("qr/" & Path.ChangeExtension(r.NombrePDF, "png")))
    End Sub

    <Fact>
    Public Sub FacturadatosPagoConDosFacturasTimbraUnDoctoRelacionadoPorFactura()
        Dim recibo = Documento(TipoComprobante.Pago, "PVAR800101AB1", "P", 9101)
        recibo.Importe = 1500D
        Dim p1 = Pago(71, 500, 1000D), p2 = Pago(72, 500, 500D)
        recibo.Pagos.AddRange({p1, p2})
        ' F-901: 3000 less the earlier 1000 leaves 2000, this 1000 is the 2nd instalment and leaves 1000.
        ' F-902: 500.50 paid with 500, within 0.9 of the balance, is settled. Each invoice's payments hold
        ' this receipt's (IdComprobante 500), which CrearXmlpagosvarios looks up.
        recibo.Relacionado.Add(Factura(901, 3000D, Pago(60, 400, 1000D), p1))
        recibo.Relacionado.Add(Factura(902, 500.5D, p2))

        Dim r = generacionfactura.clscfd.FACTURAdatos(recibo)

        Dim d = Xml("xml/" & r.NombreXML)
        Assert.Equal("P", Nodos(d, Cfdi, "Comprobante")(0).GetAttribute("TipoDeComprobante"))
        Assert.Equal(r.Timbre.UUID, Nodos(d, "http://www.sat.gob.mx/TimbreFiscalDigital", "TimbreFiscalDigital")(0).GetAttribute("UUID"))
        Dim doctos = Nodos(d, Pago20, "DoctoRelacionado")
        Assert.Equal({recibo.Relacionado(0).Timbre.UUID, recibo.Relacionado(1).Timbre.UUID}, doctos.Select(Function(x) x.GetAttribute("IdDocumento")))
        Assert.Equal({"2", "1"}, doctos.Select(Function(x) x.GetAttribute("NumParcialidad")))
        Assert.Equal({2000D, 500D}, Importes(doctos, "ImpSaldoAnt"))
        Assert.Equal({1000D, 500D}, Importes(doctos, "ImpPagado"))
        Assert.Equal({1000D, 0D}, Importes(doctos, "ImpSaldoInsoluto"))
        Dim totales = Nodos(d, Pago20, "Totales")(0)
        Assert.Equal({1500D, 1293.1D, 206.89D}, Importes({totales}, "MontoTotalPagos", "TotalTrasladosBaseIVA16", "TotalTrasladosImpuestoIVA16"))
        Dim pdf = Entorno.TextoPdf("pdf/" & r.NombrePDF)
        Assert.Contains("Report: pagos2cfdi40.rpt", pdf)
        Assert.Contains("Table DataTable1_1: 2 rows", pdf)
        ClienteYQr(r, d, pdf, "0")
    End Sub

    ''' <summary>Ultracredito payments of one invoice: earlier types 3, 4, 7 count (not 1, nor later ones); this is the 1160.00.</summary>
    Private Shared Function ReciboUltracredito(rfc As String, folio As Integer) As EmisionComprobante
        Dim recibo = Documento(TipoComprobante.Pago, rfc, "P", folio)
        recibo.EsUltracredito = True
        recibo.Pagos.AddRange({Pago(10, 400, 1000D, TipoPago.CREDITO), Pago(11, 401, 800D, TipoPago.ANTICIPO),
            Pago(12, 402, 300D, TipoPago.TRANSFERENCIA), Pago(13, 403, 200D, TipoPago.DOTPROPIO),
            Pago(20, 500, 1160D), Pago(21, 404, 999D)})
        recibo.Relacionado.Add(Factura(903, 12000D))
        Return recibo
    End Function

    <Fact>
    Public Sub FacturadatosPagoUltracreditoTimbraElReciboConSuEstadoDeCuenta()
        Dim recibo = ReciboUltracredito("PUNO800101AB1", 9201)

        Dim r = generacionfactura.clscfd.FACTURAdatos(recibo)

        Dim d = Xml("xml/" & r.NombreXML)
        Assert.Equal(r.Timbre.UUID, Nodos(d, "http://www.sat.gob.mx/TimbreFiscalDigital", "TimbreFiscalDigital")(0).GetAttribute("UUID"))
        Dim docto = Nodos(d, Pago20, "DoctoRelacionado").Single()
        Assert.Equal(recibo.Relacionado(0).Timbre.UUID, docto.GetAttribute("IdDocumento"))
        Assert.Equal("4", docto.GetAttribute("NumParcialidad"))
        Assert.Equal({10000D, 1160D, 8840D}, Importes({docto}, "ImpSaldoAnt", "ImpPagado", "ImpSaldoInsoluto"))
        Assert.Equal({1160D, 1000D, 160D}, Importes(Nodos(d, Pago20, "Totales"), "MontoTotalPagos", "TotalTrasladosBaseIVA16", "TotalTrasladosImpuestoIVA16"))
        Dim pdf = Entorno.TextoPdf("pdf/" & r.NombrePDF)
        Assert.Contains("Report: pagosedocuentacfdi40.rpt", pdf)
        Assert.Contains("piefoliofiscal: " & r.Timbre.UUID, pdf)
        Assert.Contains("Solicitud: SOL-0001", pdf)
        Assert.Contains("Subreport 0 Table Pagoedocuentaopcion2: 6 rows", pdf)
        Assert.Contains("piemensualidad: 2", pdf)
        Assert.Contains("pieletras: mil ciento sesenta pesos 00/100 M.N.", pdf)
        ClienteYQr(r, d, pdf, "0")
    End Sub

    ''' <summary>A credit note on invoice F-904 (stamped, PPD) with the given series, relation type and observations.</summary>
    Private Shared Function Nota(rfc As String, serie As String, folio As Integer, tipoRelacion As Integer, observaciones As String) As EmisionComprobante
        Dim nc = Documento(TipoComprobante.NotaCredito, rfc, serie, folio)
        nc.TipoRelacion = tipoRelacion
        nc.Observaciones = observaciones
        nc.Importe = 348D
        nc.Relacionado.Add(Factura(904, 5000D))
        nc.Conceptos.Add(New Concepto With {.Cantidad = 2, .ImporteTotal = 232D, .CveProdServ = "52141501", .CveUnidad = "H87", .Descripcion = "Devolucion refrigerador"})
        nc.Conceptos.Add(New Concepto With {.Cantidad = 1, .ImporteTotal = 116D, .CveProdServ = "52141502", .CveUnidad = "H87", .Descripcion = "Devolucion horno"})
        Return nc
    End Function

    <Theory>
    <InlineData("NQ", "03", "Notadecredito.rpt")>
    <InlineData("NT", "07", "Notadecredito.rpt")>
    <InlineData("NC", "03", "Notadecreditocfdi40.rpt")>
    Public Sub FacturadatosNotaCreditoTimbraUnEgresoRelacionadoALaFactura(serie As String, relacion As String, reporte As String)
        Dim nc = Nota("NCRE800101AB1", serie, 9301, 2, "")

        Dim r = generacionfactura.clscfd.FACTURAdatos(nc)

        Dim d = Xml("xml/" & r.NombreXML)
        Dim comp = Nodos(d, Cfdi, "Comprobante")(0)
        Assert.Equal("E", comp.GetAttribute("TipoDeComprobante"))
        Assert.Equal({300D, 348D}, Importes({comp}, "SubTotal", "Total"))
        Assert.Equal(r.Timbre.UUID, Nodos(d, "http://www.sat.gob.mx/TimbreFiscalDigital", "TimbreFiscalDigital")(0).GetAttribute("UUID"))
        Assert.Equal(relacion, Nodos(d, Cfdi, "CfdiRelacionados")(0).GetAttribute("TipoRelacion"))
        Assert.Equal(nc.Relacionado(0).Timbre.UUID, Nodos(d, Cfdi, "CfdiRelacionado")(0).GetAttribute("UUID"))
        Dim conceptos = Nodos(d, Cfdi, "Concepto")
        Assert.Equal({"Devolucion refrigerador", "Devolucion horno"}, conceptos.Select(Function(c) c.GetAttribute("Descripcion")))
        Assert.Equal({"02", "02"}, conceptos.Select(Function(c) c.GetAttribute("ObjetoImp")))
        Dim pdf = Entorno.TextoPdf("pdf/" & r.NombrePDF)
        Assert.Contains("Report: " & reporte, pdf)
        Assert.Contains("piefoliofiscal: " & r.Timbre.UUID, pdf)
        Assert.Contains("tituuid: " & nc.Relacionado(0).Timbre.UUID, pdf)
        Assert.Contains("pietotal: 348.00", pdf)
        ClienteYQr(r, d, pdf, "348")
    End Sub

    <Fact>
    Public Sub CrearXmlpagosSinUltracreditoCuentaTambienLosPagosTipo1Y2EnElSaldoAnterior()
        Dim recibo = ReciboUltracredito("PDOS800101AB1", 9202)
        recibo.EsUltracredito = False

        Dim r = generacionfactura.clscfd.CrearXmlpagos(recibo, False)

        Assert.Null(r.Timbre)
        Dim docto = Nodos(Xml("bit/" & r.NombreXML), Pago20, "DoctoRelacionado").Single()
        Assert.Equal("5", docto.GetAttribute("NumParcialidad"))
        Assert.Equal({9700D, 1160D, 8540D}, Importes({docto}, "ImpSaldoAnt", "ImpPagado", "ImpSaldoInsoluto"))
        Dim pdf = Entorno.TextoPdf("pdf/" & r.NombrePDF)
        Assert.Contains("Report: pagosedocuentacfdi40stimbre.rpt", pdf)
        Assert.Contains("piemensualidad: 0", pdf)
    End Sub

    <Theory>
    <InlineData("NQ", "AP 15", 2, "Anticipo del Bien o Servicio", "03")>
    <InlineData("NT", "AP 15", 2, "Anticipo del Bien o Servicio", "07")>
    <InlineData("NC", "AP 15", 2, "Anticipo del Bien o Servicio", "03")>
    <InlineData("NQ", "", 0, "BONIFICACION QUEBRANTO", "01")>
    <InlineData("NT", "", 0, "Aplicacion de anticipo", "07")>
    <InlineData("NC", "", 0, "BONIFICACION", "01")>
    Public Sub NotaCreditoAnticipoOTipoRelacion0DaUnSoloConceptoPorElImporte(serie As String, observaciones As String, tipoRelacion As Integer, descripcion As String, relacion As String)
        Dim nc = Nota("NCON800101AB1", serie, 9310 + tipoRelacion, tipoRelacion, observaciones)

        Dim d = Xml("xml/" & generacionfactura.clscfd.FACTURAdatos(nc).NombreXML)

        Dim concepto = Nodos(d, Cfdi, "Concepto").Single()
        Assert.Equal({descripcion, "02"}, {concepto.GetAttribute("Descripcion"), concepto.GetAttribute("ObjetoImp")})
        Assert.Equal({300D}, Importes({concepto}, "Importe"))
        Assert.Equal({300D, 348D}, Importes(Nodos(d, Cfdi, "Comprobante"), "SubTotal", "Total"))
        Assert.Equal(relacion, Nodos(d, Cfdi, "CfdiRelacionados")(0).GetAttribute("TipoRelacion"))
    End Sub
End Class
