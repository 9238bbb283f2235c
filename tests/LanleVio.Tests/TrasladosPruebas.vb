Imports System.Xml.Linq

<Collection("Servicios")>
Public Class TrasladosPruebas
    Private Shared ReadOnly Cfdi As XNamespace = "http://www.sat.gob.mx/cfd/4"
    Private Shared ReadOnly Cp As XNamespace = "http://www.sat.gob.mx/CartaPorte31"
    Private Shared ReadOnly Tfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"
    Private Const Rfc As String = "COSC8001137NA"

    Private Shared Function Sucursal(id As UInteger, sat As String) As SucursalEntrega
        Return New SucursalEntrega With {.Id = id, .Nombre = "SUCURSAL " & id, .Domicilio = "CALLE " & id,
            .Direccion = New Direccion With {.Id = id, .UbicacionSat = sat, .CodigoPostal = "44" & sat.PadLeft(3, "0"c),
                .EstadoSat = "JAL", .LocalidadSat = "", .Municipiosat = "039"}}
    End Function

    ''' <summary>A delivery from branch "origen" to branch "destino" (Tipo 0) or, with domicilio, to customer address "destino".</summary>
    Private Shared Function Entrega(origen As UInteger, destino As UInteger, km As Decimal, descripcion As String, Optional domicilio As Boolean = False) As EntregaOrigen
        Return New EntregaOrigen With {.Tipo = If(domicilio, TipoEntrega.Domicilio, CType(0, TipoEntrega)),
            .Cantidad = 2, .costo = 150D, .CveProdServ = "52141501", .Descripcion = descripcion, .Dimensiones = "80/60/180cm",
            .Pesoenkg = 40, .KmCalculado = km, .SucursalOrigen = Sucursal(origen, CStr(origen)), .SucursalDestino = Sucursal(destino, CStr(destino)),
            .Direccion = New Direccion With {.Id = destino, .Indicaciones = "CALLE CLIENTE " & destino, .UbicacionSat = CStr(destino),
                .CodigoPostal = "45100", .EstadoSat = "JAL", .LocalidadSat = "", .Municipiosat = "120"},
            .Cliente = New Cliente With {.RazonSocial = "CLIENTE " & destino}}
    End Function

    Private Shared Function Orden(ParamArray entregas() As EntregaOrigen) As OrdenTransporte
        Dim o As New OrdenTransporte With {.FechaSalida = New Date(2024, 5, 10, 9, 30, 0), .PrimaSeguro = 100D,
            .Chofer = New Chofer With {.Rfc = "MOPL800101AB1", .Numlicencia = "LIC123", .Nombre = "LUIS MORA"},
            .Vehiculo = New Vehiculo With {.Modelo = 2020, .Cveidvehicular = "JAL1234", .AseguraRespCivil = "SEGUROS SA", .PolizaRespCivil = "POL1"}}
        o.Entregas.AddRange(entregas)
        Return o
    End Function

    Private Shared Function Comprobante(serie As String, folio As Integer) As EmisionComprobante
        Return New EmisionComprobante With {.Id = 7, .Tipo = TipoComprobante.FacturaTraslado, .Serie = serie, .Folio = folio,
            .Fecha = New Date(2024, 5, 10, 9, 0, 0), .RFC = Rfc, .RazonSocial = "Carlos Cortes Soto", .Regimenfiscal = "612",
            .UsoCFDI = UsoCFDI.G03, .Direccion = New Direccion With {.Descripcion = "CALLE 5 NUM 20", .CodigoPostal = "06700",
                .Ciudad = New Ciudad With {.Nombre = "ZAPOPAN"}, .Estado = New Estado With {.Nombre = "JALISCO"}}}
    End Function

    ''' <summary>Three branch transfers: two share origin 1 and destination 2, one goes from 1 to 3.</summary>
    Private Shared Function OrdenSucursales() As OrdenTransporte
        Return Orden(Entrega(1, 2, 12.5D, "REFRIGERADOR"), Entrega(1, 3, 30D, "ESTUFA"), Entrega(1, 2, 12.5D, "LAVADORA"))
    End Function

    ''' <summary>FACTURAdatos as the program calls it; a stamped file left by an earlier run is removed first unless reused.</summary>
    Private Shared Function Emitir(c As EmisionComprobante, idtipo As String, orden As OrdenTransporte, Optional reusar As Boolean = False) As EmisionComprobante
        If Not reusar Then File.Delete(Path.Combine("xml", "cfdi" & c.RFC & c.Serie & c.Folio & ".xml"))
        Return generacionfactura.clscfd.FACTURAdatos(c, True, False, orden, idtipo)
    End Function

    Private Shared Function Leer(carpeta As String, c As EmisionComprobante, Optional prefijo As String = "cfdi") As XDocument
        Return XDocument.Load(Path.Combine(carpeta, prefijo & c.RFC & c.Serie & c.Folio & ".xml"))
    End Function

    Private Shared Function Pdf(c As EmisionComprobante) As String
        Return Entorno.TextoPdf(Path.Combine("pdf", c.NombrePDF))
    End Function

    <Fact>
    Public Sub TrasladoTimbraUnConceptoEnCeroPorEntrega()
        Dim c = Emitir(Comprobante("TA", 1), "1", OrdenSucursales())
        Dim xml = Leer("xml", c)
        Assert.Equal("T", xml.Root.@TipoDeComprobante)
        Assert.Equal({"REFRIGERADOR", "ESTUFA", "LAVADORA"}, xml.Descendants(Cfdi + "Concepto").Select(Function(x) x.@Descripcion))
        Assert.All(xml.Descendants(Cfdi + "Concepto"), Sub(x) Assert.Equal(0D, CDec(x.@Importe)))
        Assert.Equal(xml.Descendants(Tfd + "TimbreFiscalDigital").Single().@UUID, c.Timbre.UUID)
        Dim texto = Pdf(c)
        Assert.Contains("facturacfdi40.rpt", texto)
        Assert.Contains("DataTable1: 3 rows", texto)
        Assert.Contains("secnombrecliente: Carlos Cortes Soto", texto)
        Assert.Equal(Verificacion(c.Timbre.UUID, xml, "0"), Entorno.TextoQr(Path.Combine("qr", "cfdi" & Rfc & "TA1.png")))
    End Sub

    <Fact>
    Public Sub Traslado2SellaEImprimeSinTimbrar()
        Dim c = Comprobante("TB", 1)
        c.Tipo = TipoComprobante.Traslado
        generacionfactura.clscfd.FACTURAdatosnotimbrados(c, True, True, OrdenSucursales())
        Dim xml = Leer("bit", c, "repcfdi")
        Assert.NotEmpty(xml.Root.@Sello)
        Assert.All(xml.Descendants(Cfdi + "Concepto"), Sub(x) Assert.Equal(300D, CDec(x.@Importe)))
        Assert.Empty(xml.Descendants(Tfd + "TimbreFiscalDigital"))
        Dim impuestos = xml.Root.Element(Cfdi + "Impuestos")
        Assert.Equal(CDec(impuestos.@TotalImpuestosTrasladados), CDec(impuestos.Descendants(Cfdi + "Traslado").Single().@Importe))
        Assert.All(xml.Descendants(Cfdi + "Traslado"), Sub(t) Assert.Equal(0.16D, CDec(t.@TasaOCuota)))
        Assert.Equal("repcfdi" & Rfc & "TB1.pdf", c.NombrePDF)
        Assert.Contains("DataTable1: 3 rows", Pdf(c))
        Assert.Contains("secnombrecliente: Carlos Cortes Soto", Pdf(c))
        Assert.Equal(Verificacion("", xml, "1044"), Entorno.TextoQr(Path.Combine("qr", "cfdi" & Rfc & "TB1.png")))
    End Sub

    <Fact>
    Public Sub ConComplementoTimbraLaCartaPorteAgrupada()
        Dim c = Emitir(Comprobante("TC", 1), "2", OrdenSucursales())
        Dim xml = Leer("xml", c)
        Dim timbre = xml.Descendants(Tfd + "TimbreFiscalDigital").Single()
        Assert.Equal(timbre.@UUID, c.Timbre.UUID)
        Assert.Equal(CDate(timbre.@FechaTimbrado), c.Timbre.Fecha)
        Dim carta = xml.Descendants(Cp + "CartaPorte").Single()
        Assert.Equal({"Origen", "Destino", "Origen", "Destino"}, carta.Descendants(Cp + "Ubicacion").Select(Function(u) u.@TipoUbicacion))
        Assert.Equal(42.5D, CDec(carta.@TotalDistRec))
        Assert.Equal(3, carta.Descendants(Cp + "Mercancia").Count())
        Dim texto = Pdf(c)
        Assert.Contains("Subreport 0 Table DataTable2: 4 rows", texto)
        Assert.Contains("Subreport 0 Table DataTable3: 3 rows", texto)
        Assert.Contains("secnombrecliente: Carlos Cortes Soto", texto)
    End Sub

    <Fact>
    Public Sub ConComplementoSinEmitirImprimeSinTimbre()
        File.Delete(Path.Combine("xml", "cfdi" & Rfc & "TG1.xml"))
        Dim c = generacionfactura.clscfd.CrearXmlFACTURATRASLADOconcomplemento(Comprobante("TG", 1), False, False, OrdenSucursales())
        Assert.Null(c.Timbre)
        Assert.Equal("cfdi" & Rfc & "TG1.xml", c.NombreXML)
        Assert.True(File.Exists(Path.Combine("pdf", c.NombrePDF)))
        ' Once stamped, a second call without emitting prints again from the files on disk.
        Assert.Null(generacionfactura.clscfd.CrearXmlFACTURATRASLADOconcomplemento(Comprobante("TG", 1), False, False, OrdenSucursales()).Timbre)
    End Sub

    <Fact>
    Public Sub IndividualTimbraLaCartaPorteAgrupada()
        Dim c = Emitir(Comprobante("TD", 1), "3", OrdenSucursales())
        Dim xml = Leer("xml", c)
        Assert.Equal(xml.Descendants(Tfd + "TimbreFiscalDigital").Single().@UUID, c.Timbre.UUID)
        Dim carta = xml.Descendants(Cp + "CartaPorte").Single()
        Dim ubicaciones = carta.Descendants(Cp + "Ubicacion").ToList()
        Assert.Equal({"Destino", "Origen", "Destino", "Origen"}, ubicaciones.Select(Function(u) u.@TipoUbicacion))
        Assert.All(ubicaciones, Sub(u) Assert.StartsWith(If(u.@TipoUbicacion = "Origen", "OR", "DE"), u.@IDUbicacion))
        Assert.Equal(42.5D, CDec(carta.@TotalDistRec))
        Assert.Equal(3, carta.Descendants(Cp + "Mercancia").Count())
        Dim texto = Pdf(c)
        Assert.Contains("Subreport 0 Table DataTable2: 4 rows", texto)
        Assert.Contains("Subreport 0 Table DataTable3: 3 rows", texto)
    End Sub

    <Theory>
    <InlineData("2", False, "TPAF02", 3)>
    <InlineData("3", False, "TPAF02", 3)>
    <InlineData("2", True, "TPXX00", 1)>
    <InlineData("3", True, "TPXX00", 1)>
    Public Sub CartaPorteADomicilioSoloSiTodasLasEntregasLoSon(idtipo As String, unaEntreSucursales As Boolean, permiso As String, mercancias As Integer)
        Dim c = Comprobante("TE" & idtipo & If(unaEntreSucursales, "S", "D"), 1)
        Emitir(c, idtipo, Orden(Entrega(1, 5, 10D, "REFRIGERADOR", Not unaEntreSucursales), Entrega(1, 5, 10D, "ESTUFA", True), Entrega(1, 6, 20D, "LAVADORA", True)))
        Dim carta = Leer("xml", c).Descendants(Cp + "CartaPorte").Single()
        Dim destinos = carta.Descendants(Cp + "Ubicacion").Where(Function(u) u.@TipoUbicacion = "Destino")
        Dim nombre = If(unaEntreSucursales, "SUCURSAL ", "CLIENTE ")
        Assert.Equal({nombre & 5, nombre & 6}, destinos.Select(Function(u) u.@NombreRemitenteDestinatario))
        Assert.Equal(30D, CDec(carta.@TotalDistRec))
        Assert.Equal(permiso, carta.Descendants(Cp + "Autotransporte").Single().@PermSCT)
        Assert.Equal(mercancias, carta.Descendants(Cp + "Mercancia").Count())
    End Sub

    <Theory>
    <InlineData("2", False)>
    <InlineData("3", False)>
    <InlineData("2", True)>
    <InlineData("3", True)>
    Public Sub CadaUbicacionLlevaElIdDeSuGrupoYElDestinoSuDistancia(idtipo As String, domicilio As Boolean)
        Dim c = Comprobante("TH" & idtipo & If(domicilio, "D", "S"), 1)
        Dim o = Orden(Entrega(1, 2, 10D, "REFRIGERADOR", domicilio), Entrega(1, 2, 10D, "ESTUFA", domicilio), Entrega(3, 4, 20D, "LAVADORA", domicilio))
        o.Entregas.ForEach(Sub(e) e.Pesoenkg = 2.5D)
        Emitir(c, idtipo, o)
        Dim carta = Leer("xml", c).Descendants(Cp + "CartaPorte").Single()
        Dim origenes = carta.Descendants(Cp + "Ubicacion").Where(Function(u) u.@TipoUbicacion = "Origen")
        Dim destinos = carta.Descendants(Cp + "Ubicacion").Where(Function(u) u.@TipoUbicacion = "Destino")
        Assert.Equal({"OR000001", "OR000003"}, origenes.Select(Function(u) u.@IDUbicacion))
        Assert.Equal({"DE000002", "DE000004"}, destinos.Select(Function(u) u.@IDUbicacion))
        Assert.Equal({10D, 20D}, destinos.Select(Function(u) CDec(u.@DistanciaRecorrida)))
        Assert.All(origenes, Sub(u) Assert.Null(u.@DistanciaRecorrida))
        Assert.Equal(7.5D, CDec(carta.Descendants(Cp + "Mercancias").Single().@PesoBrutoTotal))
    End Sub

    <Theory>
    <InlineData("2")>
    <InlineData("3")>
    Public Sub UnTimbradoExistenteSeReusaSinTimbrarOtraVez(idtipo As String)
        Dim primero = Emitir(Comprobante("TF" & idtipo, 1), idtipo, OrdenSucursales())
        Dim ruta = Path.Combine("xml", primero.NombreXML)
        Dim contenido = File.ReadAllText(ruta)
        Dim original = Cadena(Pdf(primero))
        File.Delete(Path.Combine("pdf", primero.NombrePDF))
        Dim segundo = Emitir(Comprobante("TF" & idtipo, 1), idtipo, Orden(Entrega(1, 2, 5D, "HORNO")), reusar:=True)
        Assert.Equal(primero.Timbre.UUID, segundo.Timbre.UUID)
        Assert.Equal(contenido, File.ReadAllText(ruta))
        Assert.Contains("DataTable1: 3 rows", Pdf(segundo))
        Assert.Equal(original, Cadena(Pdf(segundo)))
        Assert.DoesNotContain(primero.Timbre.UUID, original)
    End Sub

    ''' <summary>The SAT verification text a job's QR should carry for a document read back as xml.</summary>
    Private Shared Function Verificacion(uuid As String, xml As XDocument, total As String) As String
        Return Entorno.Verificacion(uuid, xml.Root.Element(Cfdi + "Emisor").@Rfc, Rfc, total, xml.Root.@Sello)
    End Function

    ''' <summary>The piecadenaorigina line of a printed PDF.</summary>
    Private Shared Function Cadena(texto As String) As String
        Return texto.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Single(Function(l) l.StartsWith("piecadenaorigina: ||"))
    End Function
End Class
