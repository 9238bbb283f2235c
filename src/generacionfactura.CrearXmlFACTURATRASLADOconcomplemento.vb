' Builds a transfer voucher (type T, currency XXX, zero amounts) with a version 3.1 waybill
' complement from the transport order Forden. It serializes the voucher, seals it with the
' configured certificate and private key, sends it to the stamping service and saves the stamped
' XML. It then reads that XML, or the locally sealed copy, back into plain values and three
' DataTables for a Crystal report exported to PDF, along with a QR image. The steps run in a fixed
' order and share files on disk named from "cfdi" plus RFC, Serie and Folio in the XML, BIT, QR
' and PDF folders. An already stamped file in the XML folder skips building and stamping. Later
' steps read only what earlier steps wrote to disk.
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanleVio.facturaloplus
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Zeion.Helpers

Partial Public Class generacionfactura
    Partial Public Class clscfd
        ''' <summary>
        ''' This function builds, seals and stamps a transfer voucher with its waybill complement
        ''' for Forden, or reuses the stamped XML if it is already on disk. It then renders the QR
        ''' code and PDF, and returns the same comprobantesDAT with NombreXML, NombrePDF and (when Vemitir) Timbre
        ''' set. Any failure is logged to APL.BITPath and rethrown.
        ''' </summary>
        Public Shared Function CrearXmlFACTURATRASLADOconcomplemento(ByVal comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ByVal ticket As Boolean = False, Optional ByVal Forden As Nyx.Entities.OrdenTransporte = Nothing)
            Try
                ' These settings decide where files go. XMLPath holds the stamped XML returned by
                ' the service. BITPath holds intermediate files: the standalone complement, the
                ' locally sealed XML and the .bit logs. Every name ends in RFC, Serie and Folio,
                ' so one voucher always maps to the same files, and a rerun reuses or overwrites
                ' them.
                Dim origrutaxml As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
                ' This line uses Path.Combine, while the later save and reads build the same
                ' XMLPath name by plain concatenation. Both name the same file only when the
                ' setting ends with a directory separator, and the reuse check below depends on
                ' that.
                Dim rutacomp = Path.Combine(origrutaxml, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                Dim origrutaxmlA As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim cadenaOriginal As String
                ' An existing stamped file skips building, sealing and stamping, so a second call
                ' for the same RFC, Serie and Folio renders from the first stamped result. On that
                ' path cadenaOriginal stays Nothing and is rebuilt further down.
                If File.Exists(rutacomp) Then
                    Dim xmldoccomprobanteorig = New XmlDocument()
                    ' Loading only proves the file parses; the document is discarded, and a
                    ' malformed file throws into the Catch.
                    xmldoccomprobanteorig.Load(rutacomp)
                Else

                    Dim comprobanteCfdi As Comprobante
                    comprobanteCfdi = New Comprobante()
                    With comprobanteCfdi
                        ' Version comes from configuration and is reused later as the report's
                        ' titversion, so both stay in step. The date is written to whole seconds
                        ' with a literal T and no offset, which drops any fraction of a second.
                        .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                        Dim dfecha As Date = comprobantesDAT.Fecha
                        .Fecha = (dfecha.ToString("yyyy-MM-ddTHH:mm:ss"))
                        .Serie = comprobantesDAT.Serie

                        .Folio = comprobantesDAT.Folio
                        ' With the Specified flags set to False, the XML serializer omits
                        ' FormaPago and MetodoPago, and further down Descuento, even though
                        ' Descuento is given a value.
                        .FormaPagoSpecified = False
                        .LugarExpedicion = 97000
                        .MetodoPagoSpecified = False
                        .Descuento = "0.00"
                        ' The currency is XXX and the type is T; every amount set below, per
                        ' concept and in SubTotal and Total, is zero.
                        .Moneda = c_Moneda.XXX
                        .TipoCambio = "1.00"
                        .TipoDeComprobante = c_TipoDeComprobante.T
                        .Emisor = New ComprobanteEmisor() With {
                            .Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(),
                            .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString(),
                            .RegimenFiscal = "601"
                        }
                        ' When the customer RFC is the literal XAXX010101000, the receptor gets
                        ' the issuer's own RFC and company name from configuration with regime
                        ' 601. Any other RFC is used as is, with the customer's business name and
                        ' regime 616. Usage S01 and DomicilioFiscalReceptor 97000 are the same in
                        ' both cases.
                        If comprobantesDAT.RFC = "XAXX010101000" Then
                            .Receptor = New ComprobanteReceptor() With {
                            .Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(),
                            .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString(),
                            .UsoCFDI = c_UsoCFDI.S01,
                            .RegimenFiscalReceptor = "601",
                            .DomicilioFiscalReceptor = "97000"
                             }
                        Else
                            .Receptor = New ComprobanteReceptor() With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial,
                            .UsoCFDI = c_UsoCFDI.S01,
                            .RegimenFiscalReceptor = "616",
                            .DomicilioFiscalReceptor = "97000"
                             }
                        End If
                        ' The code creates one concept per delivery in Forden.Entregas, whatever
                        ' its Tipo. Forden is optional but is used without a check, so leaving it
                        ' Nothing throws here and the Catch logs the error and rethrows. With zero
                        ' deliveries the upper bound is -1, which gives an empty array.
                        .Conceptos = New ComprobanteConcepto(Forden.Entregas.Count - 1) {}
                        Dim i = 0
                        Dim iva16 As Decimal = 0
                        Dim ivagralo As Decimal = 0

                        ' The index i moves in step with the enumeration. Each concept copies
                        ' quantity, product key and description from its delivery and uses unit
                        ' H87, which the report later shows as PIEZA.
                        For Each orden As Nyx.Entities.EntregaOrigen In Forden.Entregas
                            .Conceptos(i) = New ComprobanteConcepto()
                            .Conceptos(i).Cantidad = orden.Cantidad
                            .Conceptos(i).ClaveProdServ = orden.CveProdServ
                            .Conceptos(i).Descripcion = orden.Descripcion
                            .Conceptos(i).ClaveUnidad = "H87"
                            .Conceptos(i).DescuentoSpecified = False
                            .Conceptos(i).ValorUnitario = 0.0
                            .Conceptos(i).Importe = 0.0

                            i = i + 1
                        Next
                        ' SubTotal and Total are zero, matching the zero ValorUnitario and Importe
                        ' of every concept.
                        .DescuentoSpecified = False
                        .SubTotal = 0.0
                        Dim im = CDec(FormatCurrency(ivagralo, 2, TriState.True, TriState.True, TriState.UseDefault))

                        Dim ivaredondeado = Math.Round(ivagralo, 2, MidpointRounding.AwayFromZero)
                        Dim tot = Math.Round(iva16, 2, MidpointRounding.AwayFromZero)
                        .Total = 0.0
                        Dim tsub = CDec(FormatCurrency(ivaredondeado + tot, 2, TriState.True, TriState.True, TriState.UseDefault))

                    End With

                    ' The waybill complement is built as a separate object, written to its own
                    ' file and then grafted into the voucher, so it must be complete before that
                    ' step. kmstotal adds up the destination distances for TotalDistRec.
                    Dim cartaPorteCfdi As CartaPorte
                    cartaPorteCfdi = New CartaPorte()
                    Dim kmstotal As Double = 0.0
                    With cartaPorteCfdi
                        .Version = "3.1"
                        .TranspInternac = CartaPorteTranspInternac.No
                        ' The flag is set up front so the serializer writes TotalDistRec, whose
                        ' value is assigned only at the end of whichever branch runs.
                        .TotalDistRecSpecified = True

                        Dim guidccp As System.Guid
                        guidccp = System.Guid.NewGuid()

                        ' IdCCP is a fresh GUID string with its first three characters replaced by
                        ' CCC, e.g. 3f2504e0-4f89-... becomes CCC504e0-4f89-.... Replace acts on
                        ' every occurrence of those three characters, so a repeat later in the
                        ' GUID changes too. Each generation run makes a new value.
                        .IdCCP = guidccp.ToString().Replace(guidccp.ToString().Substring(0, 3), "CCC")
                        ' If any delivery has a Tipo other than DISPONIBLE, locations pair origin
                        ' and destination branches, and the goods are the non-DISPONIBLE
                        ' deliveries. Otherwise, locations pair the origin branch with each
                        ' delivery's own address, and the goods are the DISPONIBLE deliveries. A
                        ' mixed order takes the first branch, so its DISPONIBLE deliveries appear
                        ' as concepts but not as goods.
                        If Forden.Entregas.Where(Function(x) x.Tipo <> Nyx.Entities.TipoEntrega.DISPONIBLE).Count > 0 Then
                            Dim count = 0
                            ' Counting the groups first sizes the location array. Because of the
                            ' Key fields, groups compare by origin and destination branch Id:
                            ' deliveries A to X, A to X and A to Y give two groups.
                            For Each entregas In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.SucursalDestino.Id})
                                count = count + 1
                            Next

                            ' Each group needs two locations, origin then destination. With 2
                            ' groups the upper bound is (2*2)-1 = 3, which gives four slots.
                            .Ubicaciones = New CartaPorteUbicacion((count * 2) - 1) {}
                            Dim countfact = 0
                            Dim conttras = 0
                            Dim contfac = 0
                            ' The same grouping is enumerated again. countfact advances by two per
                            ' group, so group k fills slot 2k with its origin and slot 2k+1 with
                            ' its destination.
                            For Each entregas In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.SucursalDestino.Id})
                                ' Departure and arrival both take Forden.FechaSalida; nothing here
                                ' adds travel time.
                                Dim fechasalida As New Date
                                fechasalida = (Forden.FechaSalida)
                                Dim sfechasalida As Date = fechasalida
                                Dim fechallega As New Date
                                fechallega = (Forden.FechaSalida)
                                Dim sfechallega As Date = fechallega
                                .Ubicaciones(countfact) = New CartaPorteUbicacion()
                                .Ubicaciones(countfact).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Origen
                                ' PadLeft pads to six characters with zeros but never truncates:
                                ' "4521" becomes "OR004521", while "1234567" becomes "OR1234567".
                                ' This ID, like the address fields below, comes from the group's
                                ' first delivery.
                                .Ubicaciones(countfact).IDUbicacion = "OR" + entregas(conttras).SucursalOrigen.Direccion.UbicacionSat.PadLeft(6, "0")
                                .Ubicaciones(countfact).RFCRemitenteDestinatario = "AAA010101AAA"
                                .Ubicaciones(countfact).NombreRemitenteDestinatario = "Comercial Ficticia SA"
                                ' Formatting to text and parsing back with CDate keeps the time
                                ' only to whole seconds.
                                .Ubicaciones(countfact).FechaHoraSalidaLlegada = CDate(sfechasalida.ToString("yyyy-MM-ddTHH:mm:ss"))
                                .Ubicaciones(countfact).Domicilio = New CartaPorteUbicacionDomicilio()
                                .Ubicaciones(countfact).Domicilio.Calle = entregas(conttras).SucursalOrigen.Domicilio
                                .Ubicaciones(countfact).Domicilio.CodigoPostal = entregas(conttras).SucursalOrigen.Direccion.CodigoPostal
                                .Ubicaciones(countfact).Domicilio.Colonia = entregas(conttras).SucursalOrigen.Direccion.UbicacionSat
                                .Ubicaciones(countfact).Domicilio.Estado = entregas(conttras).SucursalOrigen.Direccion.EstadoSat
                                ' Localidad is set only when LocalidadSat is non-empty. A Nothing
                                ' value also compares equal to "" in Visual Basic, so the element
                                ' is left out in both cases.
                                If entregas(conttras).SucursalOrigen.Direccion.LocalidadSat <> "" Then
                                    .Ubicaciones(countfact).Domicilio.Localidad = entregas(conttras).SucursalOrigen.Direccion.LocalidadSat
                                End If
                                .Ubicaciones(countfact).Domicilio.Municipio = entregas(conttras).SucursalOrigen.Direccion.Municipiosat
                                ' NumeroExterior takes the whole Domicilio text cut to 45
                                ' characters: a 60-character address keeps its first 45, and
                                ' shorter text is copied whole. Domicilio must not be Nothing,
                                ' because its Length is read.
                                If entregas(conttras).SucursalOrigen.Domicilio.Length > 45 Then

                                    .Ubicaciones(countfact).Domicilio.NumeroExterior = entregas(conttras).SucursalOrigen.Domicilio.Substring(0, 45)
                                Else
                                    .Ubicaciones(countfact).Domicilio.NumeroExterior = entregas(conttras).SucursalOrigen.Domicilio
                                End If

                                .Ubicaciones(countfact).Domicilio.Pais = "MEX"

                                .Ubicaciones(countfact + 1) = New CartaPorteUbicacion()
                                .Ubicaciones(countfact + 1).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Destino
                                ' The destination ID uses the destination branch's UbicacionSat
                                ' with the same zero padding, e.g. 812 becomes DE000812.
                                Dim locsat = entregas(conttras).SucursalDestino.Direccion.UbicacionSat
                                .Ubicaciones(countfact + 1).IDUbicacion = "DE" + locsat.PadLeft(6, "0")
                                ' Destinations carry the fixed RFC XAXX010101000 and the
                                ' destination branch name; origins carry fixed RFC and name
                                ' literals.
                                .Ubicaciones(countfact + 1).RFCRemitenteDestinatario = "XAXX010101000"
                                .Ubicaciones(countfact + 1).NombreRemitenteDestinatario = entregas(conttras).SucursalDestino.Nombre

                                .Ubicaciones(countfact + 1).FechaHoraSalidaLlegada = CDate(sfechallega.ToString("yyyy-MM-ddTHH:mm:ss"))
                                .Ubicaciones(countfact + 1).DistanciaRecorridaSpecified = True
                                ' Only destinations carry a distance. Each group's first delivery
                                ' supplies KmCalculado, and the sum over all groups becomes
                                ' TotalDistRec, e.g. 12.5 and 7.5 give 20.
                                .Ubicaciones(countfact + 1).DistanciaRecorrida = entregas(conttras).KmCalculado
                                kmstotal = kmstotal + entregas(conttras).KmCalculado
                                .Ubicaciones(countfact + 1).Domicilio = New CartaPorteUbicacionDomicilio()
                                .Ubicaciones(countfact + 1).Domicilio.Calle = entregas(conttras).SucursalDestino.Domicilio
                                .Ubicaciones(countfact + 1).Domicilio.CodigoPostal = entregas(conttras).SucursalDestino.Direccion.CodigoPostal
                                .Ubicaciones(countfact + 1).Domicilio.Colonia = entregas(conttras).SucursalDestino.Direccion.UbicacionSat
                                .Ubicaciones(countfact + 1).Domicilio.Estado = entregas(conttras).SucursalDestino.Direccion.EstadoSat
                                If entregas(conttras).SucursalDestino.Direccion.LocalidadSat <> "" Then
                                    .Ubicaciones(countfact + 1).Domicilio.Localidad = entregas(conttras).SucursalDestino.Direccion.LocalidadSat
                                End If
                                .Ubicaciones(countfact + 1).Domicilio.Municipio = entregas(conttras).SucursalDestino.Direccion.Municipiosat
                                If entregas(conttras).SucursalDestino.Domicilio.Length > 45 Then

                                    .Ubicaciones(countfact + 1).Domicilio.NumeroExterior = entregas(conttras).SucursalDestino.Domicilio.Substring(0, 45)
                                Else
                                    .Ubicaciones(countfact + 1).Domicilio.NumeroExterior = entregas(conttras).SucursalDestino.Domicilio

                                End If

                                .Ubicaciones(countfact + 1).Domicilio.Pais = "MEX"
                                contfac = contfac + 1
                                countfact = countfact + 2

                            Next

                            ' NumTotalMercancias counts the non-DISPONIBLE deliveries, and the
                            ' loop below fills Mercancia entries in that order from index 0. The
                            ' array itself is sized by the full delivery count.
                            .Mercancias = New CartaPorteMercancias()
                            .Mercancias.NumTotalMercancias = Forden.Entregas.Where(Function(x) x.Tipo <> Nyx.Entities.TipoEntrega.DISPONIBLE).Count
                            .Mercancias.UnidadPeso = "KGM"
                            Dim pesoenkg As Double = 0.0
                            .Mercancias.Mercancia = New CartaPorteMercanciasMercancia(Forden.Entregas.Count - 1) {}
                            Dim cont2 = 0
                            For Each detorden As Nyx.Entities.EntregaOrigen In Forden.Entregas.Where(Function(x) x.Tipo <> Nyx.Entities.TipoEntrega.DISPONIBLE)

                                .Mercancias.Mercancia(cont2) = New CartaPorteMercanciasMercancia()
                                .Mercancias.Mercancia(cont2).Descripcion = detorden.Descripcion
                                .Mercancias.Mercancia(cont2).ClaveUnidad = "H87"
                                .Mercancias.Mercancia(cont2).Unidad = "Pieza"
                                .Mercancias.Mercancia(cont2).Cantidad = detorden.Cantidad
                                .Mercancias.Mercancia(cont2).BienesTransp = detorden.CveProdServ
                                .Mercancias.Mercancia(cont2).PesoEnKg = detorden.Pesoenkg
                                ' PesoBrutoTotal is the plain sum of each delivery's Pesoenkg, not
                                ' multiplied by Cantidad: weights 2.5 and 4 give 6.5 whatever the
                                ' quantities.
                                pesoenkg = pesoenkg + detorden.Pesoenkg
                                .Mercancias.Mercancia(cont2).Dimensiones = detorden.Dimensiones
                                .Mercancias.Mercancia(cont2).MaterialPeligroso = CartaPorteMercanciasMercanciaMaterialPeligroso.No
                                ' The goods value is unit cost times quantity, e.g. costo 150 and
                                ' Cantidad 3 give 450. It is tagged MXN even though the voucher
                                ' currency is XXX.
                                .Mercancias.Mercancia(cont2).ValorMercancia = detorden.costo * detorden.Cantidad
                                .Mercancias.Mercancia(cont2).MonedaSpecified = True
                                .Mercancias.Mercancia(cont2).Moneda = "MXN"
                                cont2 = cont2 + 1

                            Next

                            .Mercancias.PesoBrutoTotal = pesoenkg

                            .Mercancias.Autotransporte = New CartaPorteMercanciasAutotransporte()
                            ' The permit type, permit text, configuration C2 and gross vehicle
                            ' weight 1200 are fixed here; the other branch uses TPAF02 and 500.
                            ' Model year and plate come from Forden.Vehiculo.
                            .Mercancias.Autotransporte.PermSCT = "TPXX00"
                            .Mercancias.Autotransporte.NumPermisoSCT = "Permiso no contemplado en el catálogo"
                            .Mercancias.Autotransporte.IdentificacionVehicular = New CartaPorteMercanciasAutotransporteIdentificacionVehicular()
                            .Mercancias.Autotransporte.IdentificacionVehicular.AnioModeloVM = Forden.Vehiculo.Modelo
                            .Mercancias.Autotransporte.IdentificacionVehicular.ConfigVehicular = c_ConfigAutotransporte.C2
                            .Mercancias.Autotransporte.IdentificacionVehicular.PlacaVM = Forden.Vehiculo.Cveidvehicular
                            .Mercancias.Autotransporte.IdentificacionVehicular.PesoBrutoVehicular = 1200
                            .Mercancias.Autotransporte.Seguros = New CartaPorteMercanciasAutotransporteSeguros()
                            ' The civil liability insurer and policy always come from the vehicle.
                            ' The cargo insurer and policy are copied only when AseguraCarga is
                            ' non-empty, and PrimaSeguro is always copied from the order.
                            .Mercancias.Autotransporte.Seguros.AseguraRespCivil = Forden.Vehiculo.AseguraRespCivil
                            .Mercancias.Autotransporte.Seguros.PolizaRespCivil = Forden.Vehiculo.PolizaRespCivil
                            If Forden.AseguraCarga <> "" Then
                                .Mercancias.Autotransporte.Seguros.AseguraCarga = Forden.AseguraCarga
                                .Mercancias.Autotransporte.Seguros.PolizaCarga = Forden.PolizaCarga
                            End If

                            .Mercancias.Autotransporte.Seguros.PrimaSeguro = Forden.PrimaSeguro

                            ' There is exactly one transport figure, of type Item01, filled from
                            ' Forden.Chofer. All three fields are read from it, so a missing
                            ' driver throws into the Catch.
                            .FiguraTransporte = New CartaPorteTiposFigura(0) {}
                            .FiguraTransporte(0) = New CartaPorteTiposFigura()
                            .FiguraTransporte(0).TipoFigura = c_FiguraTransporte.Item01
                            .FiguraTransporte(0).RFCFigura = Forden.Chofer.Rfc
                            .FiguraTransporte(0).NumLicencia = Forden.Chofer.Numlicencia
                            .FiguraTransporte(0).NombreFigura = Forden.Chofer.Nombre

                            .TotalDistRec = kmstotal
                        Else
                            ' The dates are taken once for all groups in this branch, and both
                            ' again equal FechaSalida.
                            Dim fechasalida As New Date
                            fechasalida = (Forden.FechaSalida)
                            Dim sfechasalida As Date = fechasalida
                            Dim fechallega As New Date
                            fechallega = (Forden.FechaSalida)
                            Dim sfechallega As Date = fechallega

                            Dim count = 0
                            ' This grouping uses the delivery's Direccion Id instead of a
                            ' destination branch. Two deliveries from the same origin to the same
                            ' customer address share one destination location.
                            For Each entregas In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.Direccion.Id})
                                count = count + 1
                            Next

                            .Ubicaciones = New CartaPorteUbicacion((count * 2) - 1) {}

                            Dim contfac = 0
                            Dim contstras = 0
                            For Each entregas In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.Direccion.Id})
                                .Ubicaciones(contfac) = New CartaPorteUbicacion()
                                .Ubicaciones(contfac).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Origen
                                ' As in the other branch, this ID and the fields below come from
                                ' the group's first delivery.
                                .Ubicaciones(contfac).IDUbicacion = "OR" + entregas(contstras).SucursalOrigen.Direccion.UbicacionSat.PadLeft(6, "0")
                                .Ubicaciones(contfac).RFCRemitenteDestinatario = "AAA010101AAA"
                                .Ubicaciones(contfac).NombreRemitenteDestinatario = "COMFIC"
                                .Ubicaciones(contfac).FechaHoraSalidaLlegada = CDate(sfechasalida.ToString("yyyy-MM-ddTHH:mm:ss"))
                                .Ubicaciones(contfac).Domicilio = New CartaPorteUbicacionDomicilio()
                                .Ubicaciones(contfac).Domicilio.Calle = entregas(contstras).SucursalOrigen.Domicilio
                                .Ubicaciones(contfac).Domicilio.CodigoPostal = entregas(contstras).SucursalOrigen.Direccion.CodigoPostal
                                .Ubicaciones(contfac).Domicilio.Colonia = entregas(contstras).SucursalOrigen.Direccion.UbicacionSat
                                .Ubicaciones(contfac).Domicilio.Estado = entregas(contstras).SucursalOrigen.Direccion.EstadoSat
                                If entregas(contstras).SucursalOrigen.Direccion.LocalidadSat <> "" Then
                                    .Ubicaciones(contfac).Domicilio.Localidad = entregas(contstras).SucursalOrigen.Direccion.LocalidadSat
                                End If
                                .Ubicaciones(contfac).Domicilio.Municipio = entregas(contstras).SucursalOrigen.Direccion.Municipiosat
                                If entregas(contstras).SucursalOrigen.Domicilio.Length > 45 Then

                                    .Ubicaciones(contfac).Domicilio.NumeroExterior = entregas(contstras).SucursalOrigen.Domicilio.Substring(0, 45)
                                Else
                                    .Ubicaciones(contfac).Domicilio.NumeroExterior = entregas(contstras).SucursalOrigen.Domicilio
                                End If

                                .Ubicaciones(contfac).Domicilio.Pais = "MEX"
                                ' contfac moves on after the origin and again after the
                                ' destination, so each pair stays adjacent, as in the other
                                ' branch.
                                contfac = contfac + 1

                                .Ubicaciones(contfac) = New CartaPorteUbicacion()
                                .Ubicaciones(contfac).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Destino
                                ' Destination data comes from the delivery's address. Indicaciones
                                ' serves as the street and, cut to 45 characters, as
                                ' NumeroExterior; the name is the customer's RazonSocial.
                                Dim locsat = entregas(contstras).Direccion.UbicacionSat
                                .Ubicaciones(contfac).IDUbicacion = "DE" + locsat.PadLeft(6, "0")
                                .Ubicaciones(contfac).RFCRemitenteDestinatario = "XAXX010101000"
                                .Ubicaciones(contfac).NombreRemitenteDestinatario = entregas(contstras).Cliente.RazonSocial
                                .Ubicaciones(contfac).FechaHoraSalidaLlegada = CDate(sfechallega.ToString("yyyy-MM-ddTHH:mm:ss"))
                                .Ubicaciones(contfac).DistanciaRecorridaSpecified = True
                                .Ubicaciones(contfac).DistanciaRecorrida = entregas(contstras).KmCalculado
                                kmstotal = kmstotal + entregas(contstras).KmCalculado
                                .Ubicaciones(contfac).Domicilio = New CartaPorteUbicacionDomicilio()
                                .Ubicaciones(contfac).Domicilio.Calle = entregas(contstras).Direccion.Indicaciones
                                .Ubicaciones(contfac).Domicilio.CodigoPostal = entregas(contstras).Direccion.CodigoPostal
                                .Ubicaciones(contfac).Domicilio.Colonia = entregas(contstras).Direccion.UbicacionSat
                                .Ubicaciones(contfac).Domicilio.Estado = entregas(contstras).Direccion.EstadoSat
                                If entregas(contstras).Direccion.LocalidadSat <> "" Then
                                    .Ubicaciones(contfac).Domicilio.Localidad = entregas(contstras).Direccion.LocalidadSat
                                End If
                                .Ubicaciones(contfac).Domicilio.Municipio = entregas(contstras).Direccion.Municipiosat
                                If entregas(contstras).Direccion.Indicaciones.Length > 45 Then

                                    .Ubicaciones(contfac).Domicilio.NumeroExterior = entregas(contstras).Direccion.Indicaciones.Substring(0, 45)
                                Else
                                    .Ubicaciones(contfac).Domicilio.NumeroExterior = entregas(contstras).Direccion.Indicaciones
                                End If

                                .Ubicaciones(contfac).Domicilio.Pais = "MEX"
                                contfac = contfac + 1

                            Next

                            .Mercancias = New CartaPorteMercancias()
                            ' Here the goods array is sized by the DISPONIBLE count, and
                            ' NumTotalMercancias matches it. Cantidad is fixed to 1, while
                            ' ValorMercancia still multiplies costo by the delivery's Cantidad:
                            ' costo 80 and Cantidad 2 give quantity 1 with value 160.
                            .Mercancias.NumTotalMercancias = Forden.Entregas.Where(Function(x) x.Tipo = Nyx.Entities.TipoEntrega.DISPONIBLE).Count
                            .Mercancias.UnidadPeso = "KGM"
                            Dim pesoenkg As Double = 0.0
                            .Mercancias.Mercancia = New CartaPorteMercanciasMercancia(Forden.Entregas.Where(Function(x) x.Tipo = Nyx.Entities.TipoEntrega.DISPONIBLE).Count - 1) {}
                            Dim cont2 = 0
                            For Each detorden As Nyx.Entities.EntregaOrigen In Forden.Entregas.Where(Function(x) x.Tipo = Nyx.Entities.TipoEntrega.DISPONIBLE)

                                .Mercancias.Mercancia(cont2) = New CartaPorteMercanciasMercancia()
                                .Mercancias.Mercancia(cont2).Descripcion = detorden.Descripcion
                                .Mercancias.Mercancia(cont2).ClaveUnidad = "H87"
                                .Mercancias.Mercancia(cont2).Unidad = "Pieza"
                                .Mercancias.Mercancia(cont2).Cantidad = 1
                                .Mercancias.Mercancia(cont2).BienesTransp = detorden.CveProdServ
                                .Mercancias.Mercancia(cont2).PesoEnKg = detorden.Pesoenkg
                                pesoenkg = pesoenkg + detorden.Pesoenkg
                                .Mercancias.Mercancia(cont2).Dimensiones = detorden.Dimensiones
                                .Mercancias.Mercancia(cont2).MaterialPeligroso = CartaPorteMercanciasMercanciaMaterialPeligroso.No
                                .Mercancias.Mercancia(cont2).ValorMercancia = detorden.costo * detorden.Cantidad
                                .Mercancias.Mercancia(cont2).MonedaSpecified = True
                                .Mercancias.Mercancia(cont2).Moneda = "MXN"
                                cont2 = cont2 + 1

                            Next

                            .Mercancias.PesoBrutoTotal = pesoenkg
                            .Mercancias.Autotransporte = New CartaPorteMercanciasAutotransporte()
                            ' This branch fixes permit TPAF02 and vehicle weight 500, in place of
                            ' the other branch's TPXX00 and 1200.
                            .Mercancias.Autotransporte.PermSCT = "TPAF02"
                            .Mercancias.Autotransporte.NumPermisoSCT = "Permiso no contemplado en el catálogo"
                            .Mercancias.Autotransporte.IdentificacionVehicular = New CartaPorteMercanciasAutotransporteIdentificacionVehicular()
                            .Mercancias.Autotransporte.IdentificacionVehicular.AnioModeloVM = Forden.Vehiculo.Modelo
                            .Mercancias.Autotransporte.IdentificacionVehicular.ConfigVehicular = c_ConfigAutotransporte.C2
                            .Mercancias.Autotransporte.IdentificacionVehicular.PlacaVM = Forden.Vehiculo.Cveidvehicular
                            .Mercancias.Autotransporte.IdentificacionVehicular.PesoBrutoVehicular = 500
                            .Mercancias.Autotransporte.Seguros = New CartaPorteMercanciasAutotransporteSeguros()
                            .Mercancias.Autotransporte.Seguros.AseguraRespCivil = Forden.Vehiculo.AseguraRespCivil
                            .Mercancias.Autotransporte.Seguros.PolizaRespCivil = Forden.Vehiculo.PolizaRespCivil
                            .Mercancias.Autotransporte.Seguros.PrimaSeguro = Forden.PrimaSeguro
                            If Forden.AseguraCarga <> "" Then
                                .Mercancias.Autotransporte.Seguros.AseguraCarga = Forden.AseguraCarga
                                .Mercancias.Autotransporte.Seguros.PolizaCarga = Forden.PolizaCarga
                            End If

                            .FiguraTransporte = New CartaPorteTiposFigura(0) {}
                            .FiguraTransporte(0) = New CartaPorteTiposFigura()
                            .FiguraTransporte(0).TipoFigura = c_FiguraTransporte.Item01
                            .FiguraTransporte(0).RFCFigura = Forden.Chofer.Rfc
                            .FiguraTransporte(0).NumLicencia = Forden.Chofer.Numlicencia
                            .FiguraTransporte(0).NombreFigura = Forden.Chofer.Nombre

                            .TotalDistRec = kmstotal

                        End If


                    End With

                    ' The complement goes through its own file. CreaXMLCartaporte writes it to
                    ' BITPath as a cfdicartap file, which is parsed back. A deep copy of its root
                    ' element then becomes the only element of Complemento.Any, so the voucher
                    ' serializer emits the complement as written.
                    Dim origrutaxmlcp As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                    Dim rutacartaporte = Path.Combine(origrutaxmlcp, "cfdicartap" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                    CreaXMLCartaporte(cartaPorteCfdi, rutacartaporte, True)
                    Dim xmldoccartaporte = New XmlDocument()
                    xmldoccartaporte.Load(rutacartaporte)
                    comprobanteCfdi.Complemento = New ComprobanteComplemento() With {
                        .Any = New XmlElement() {
                            TryCast(xmldoccartaporte.ImportNode(xmldoccartaporte.DocumentElement, True), XmlElement)}
                }

                    origrutaxmlA = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                    ' ruta and rutaparacadena name the same BITPath file, so each CreaXML call
                    ' below overwrites the previous one. Only the last write, after the seal, is
                    ' what gets sent for stamping.
                    Dim ruta = Path.Combine(origrutaxmlA, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                    CreaXML(comprobanteCfdi, ruta, True)


                    Dim cert = New X509Certificate2()
                    Dim pathCert As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString()

                    ' carga el certificado del archivo cert en formato binario
                    Dim binCert = ReadFile(pathCert)
                    ' obtiene el certificado como Objeto X509Certificate2
                    cert = New X509Certificate2(binCert)
                    ' Certificado holds the public certificate from CertFile as Base64 of its raw
                    ' bytes, and NoCertificado comes from configuration. Both are set before the
                    ' write from which the original string is derived.
                    comprobanteCfdi.Certificado = Convert.ToBase64String(cert.GetRawCertData())

                    comprobanteCfdi.NoCertificado = ResourceHelper.GetAppSetting("APL.CertNumber").ToString()

                    Dim rutaparacadena = Path.Combine(origrutaxmlA, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                    CreaXML(comprobanteCfdi, rutaparacadena, True)

                    Dim rutaxslt As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()

                    ' The XSLT produces the original string from the file just written, so every
                    ' field it covers must already be final. The seal is the only value added
                    ' after this point.
                    cadenaOriginal = GetCadenaOriginal(rutaparacadena, rutaxslt)


                    '---------------------Obtiene el sello----------------------------------

                    Dim pathPFX As String = ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                    Dim pfxPassword As String = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
                    ' The Exportable flag lets ExportParameters(True) return the private key;
                    ' without it the export throws. The key parameters are copied into a new
                    ' in-memory RSACryptoServiceProvider, which does the signing.
                    Dim certificado = New X509Certificate2(pathPFX, pfxPassword, X509KeyStorageFlags.Exportable)
                    Dim RSAKey As RSACryptoServiceProvider = CType(certificado.PrivateKey, RSACryptoServiceProvider)

                    Dim privateKey = New RSACryptoServiceProvider()
                    privateKey.ImportParameters(RSAKey.ExportParameters(True))

                    ' SignData hashes the UTF-8 bytes of the original string with SHA-256 and
                    ' signs them with PKCS#1 v1.5 padding. Its Base64 form becomes Sello, so any
                    ' change to the text or its encoding changes the seal.
                    Dim sign = privateKey.SignData(System.Text.Encoding.UTF8.GetBytes(cadenaOriginal), "SHA256")
                    Dim sellodigital = Convert.ToBase64String(sign)


                    comprobanteCfdi.Sello = sellodigital

                    'Creas y sellas el xml

                    CreaXML(comprobanteCfdi, rutaparacadena, True)

                    ' The sealed file is reopened, and the root element gets an xsi:schemaLocation
                    ' that pairs the CFDI 4 and CartaPorte 3.1 namespaces with their schemas. The
                    ' cartaporte31 prefix is declared on the root too, and the file is then saved
                    ' over the same path.
                    Dim xmlDoc As XmlDocument = New XmlDocument()
                    xmlDoc.Load(rutaparacadena)

                    Dim pfdiAttribute As XmlAttribute = xmlDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")



                    pfdiAttribute.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd http://www.sat.gob.mx/CartaPorte31 http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte31.xsd"
                    xmlDoc.DocumentElement.SetAttribute("xmlns:cartaporte31", "http://www.sat.gob.mx/CartaPorte31")



                    xmlDoc.DocumentElement.SetAttributeNode(pfdiAttribute)
                    xmlDoc.Save(rutaparacadena)

                    ' The token comes from configuration, and the whole sealed document is sent as
                    ' text through InnerXml. The service's response carries a message and, in
                    ' data, the stamped XML.
                    Dim tokenfacturalo = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
                    Dim WFacLoPLus As New ServicioTimbradoWSPortTypeClient
                    Dim respuestatimbre As New RespuestaTimbrado

                    Dim origrutaxml2 As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
                    respuestatimbre = WFacLoPLus.timbrar(tokenfacturalo, xmlDoc.InnerXml)

                    ' The response message is written to a cfdierror .bit file in BITPath before
                    ' data is parsed. A failed stamp therefore leaves its message on disk even
                    ' when the next LoadXml throws.
                    Dim sw = New StreamWriter(origrutaxmlA + "cfdierror" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".bit", False, Encoding.UTF8)

                    sw.Write(ResourceHelper.GetAppSetting("APL.PFXFile").ToString())
                    sw.Write(respuestatimbre.message)
                    sw.Close()

                    Dim docComprobante = New XmlDocument()
                    ' LoadXml throws when data is not well-formed XML. Control then jumps to the
                    ' Catch before anything is saved to XMLPath, so a later call will not find a
                    ' stamped file and will build and stamp again.
                    docComprobante.LoadXml(respuestatimbre.data)

                    ' The existence check at the top looks for this saved file on later calls;
                    ' this path is joined by concatenation.
                    docComprobante.Save(origrutaxml2 + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                End If


                Dim xmldocfac = New XmlDocument()
                Dim origrutaxml9 As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()

                xmldocfac.Load(origrutaxml9 + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                ' On the reuse path cadenaOriginal is still Nothing, and the = operator in Visual
                ' Basic treats Nothing as equal to "". So the original string is rebuilt with the
                ' same XSLT from the stamped file.
                If cadenaOriginal = "" Then
                    Dim rutaxslt As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()

                    cadenaOriginal = GetCadenaOriginal(origrutaxml9 + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml", rutaxslt)
                End If
                Dim document As New XmlDocument
                ' Vemitir chooses what the report reads: the stamped XML in XMLPath, or the
                ' locally sealed copy in BITPath, which has no TimbreFiscalDigital. The generation
                ' step above sends the voucher for stamping whatever Vemitir is.
                If Vemitir = True Then
                    document.Load(origrutaxml9 + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                Else

                    document.Load(origrutaxmlA + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                End If



                ' GetElementsByTagName matches the qualified name, so these lookups find only
                ' elements written with the cfdi prefix. Values are read through VarXml by
                ' attribute name, and each loop keeps those of the last match.
                Dim comprobantecollc3 As XmlNodeList = document.GetElementsByTagName("cfdi:Comprobante")

                Dim tipodecomprobante As String = ""
                Dim serie As String = ""
                Dim folio As String = ""
                Dim fecha As String = ""
                Dim sello As String = ""
                Dim nocertificado As String = ""

                Dim subtotal As String = ""
                Dim total As String = ""
                Dim moneda As String = ""
                Dim condicionespago As String = ""
                Dim metodopago As String = ""
                Dim usocfdi As String = ""
                Dim strfmapago As String = ""
                Dim lugarexpedicion As String = ""
                Dim descuento As String = ""
                Dim childnode1 As XmlElement

                If comprobantecollc3.Count > 0 Then

                    For Each childnode1 In comprobantecollc3
                        tipodecomprobante = VarXml(childnode1, "TipoDeComprobante")
                        serie = VarXml(childnode1, "Serie")
                        folio = VarXml(childnode1, "Folio")
                        fecha = VarXml(childnode1, "Fecha")
                        sello = VarXml(childnode1, "Sello")
                        nocertificado = VarXml(childnode1, "NoCertificado")

                        subtotal = VarXml(childnode1, "SubTotal")
                        descuento = VarXml(childnode1, "Descuento")
                        total = VarXml(childnode1, "Total")
                        moneda = VarXml(childnode1, "Moneda")
                        condicionespago = VarXml(childnode1, "condicionesDePago")
                        strfmapago = VarXml(childnode1, "FormaPago")
                        metodopago = VarXml(childnode1, "MetodoPago")
                        usocfdi = VarXml(childnode1, "UsoCFDI")
                        lugarexpedicion = VarXml(childnode1, "LugarExpedicion")

                    Next
                End If
                comprobantecollc3 = document.GetElementsByTagName("cfdi:Emisor")
                Dim rfce = ""
                Dim rfcnombre = ""
                Dim regimenfiscal As String = ""
                If comprobantecollc3.Count > 0 Then

                    For Each childnode1 In comprobantecollc3
                        rfce = VarXml(childnode1, "Rfc")
                        rfcnombre = VarXml(childnode1, "Nombre")
                        regimenfiscal = VarXml(childnode1, "RegimenFiscal")


                    Next
                End If
                Dim rfcc = ""
                Dim nombrec = ""
                ' usocfdi is read again from the receptor and overwrites the value from the
                ' Comprobante lookup, so the receptor's value reaches the report.
                comprobantecollc3 = document.GetElementsByTagName("cfdi:Receptor")
                If comprobantecollc3.Count > 0 Then

                    For Each childnode1 In comprobantecollc3
                        rfcc = VarXml(childnode1, "Rfc")
                        nombrec = VarXml(childnode1, "Nombre")
                        usocfdi = VarXml(childnode1, "UsoCFDI")


                    Next
                End If
                Dim ivagra = ""

                ' A voucher built above has no cfdi:Impuestos element, so ivagra stays empty and
                ' Val turns it into 0 on the report.
                comprobantecollc3 = document.GetElementsByTagName("cfdi:Impuestos")
                If comprobantecollc3.Count > 0 Then

                    For Each childnode1 In comprobantecollc3
                        ivagra = VarXml(childnode1, "TotalImpuestosTrasladados")


                    Next
                End If
                Dim uuid As String = ""
                Dim fechacertificado As String = ""
                Dim nocertsat As String = ""
                Dim sellosat As String = ""
                Dim selloemisor As String = ""


                ' Only the first Complemento's children are scanned. TimbreFiscalDigital appears
                ' only in the XML returned by the stamping service, so with the BITPath copy the
                ' UUID, dates and seals stay empty. Like with no wildcard characters compares the
                ' whole name.
                comprobantecollc3 = document.GetElementsByTagName("cfdi:Complemento")
                If comprobantecollc3.Count > 0 Then
                    For Each childnode1 In comprobantecollc3.Item(0)
                        If childnode1.LocalName Like "TimbreFiscalDigital" Then
                            uuid = VarXml(childnode1, "UUID")
                            fechacertificado = VarXml(childnode1, "FechaTimbrado")
                            nocertsat = VarXml(childnode1, "NoCertificadoSAT")
                            selloemisor = VarXml(childnode1, "SelloCFD")
                            sellosat = VarXml(childnode1, "SelloSAT")
                        End If
                    Next
                End If

                Dim codrelacion As String = ""
                Dim uuidrelacionado As String = ""

                comprobantecollc3 = document.GetElementsByTagName("cfdi:CfdiRelacionados")
                If comprobantecollc3.Count > 0 Then

                    For Each childnode1 In comprobantecollc3
                        codrelacion = VarXml(childnode1, "TipoRelacion")
                        For Each cfdicol In comprobantecollc3.Item(0)
                            If cfdicol.LocalName Like "CfdiRelacionado" Then
                                uuidrelacionado = VarXml(cfdicol, "UUID")
                            End If
                        Next
                    Next
                End If


                Dim ClaveProdser As String = ""
                Dim cantidad As String = ""
                Dim ClaveUnidad As String = ""
                Dim Descripcion As String = ""
                Dim ValorUnitario As String = ""
                Dim Importe As String = ""
                Dim Descuento2 As String = ""
                Dim Base As String = ""
                Dim Impuesto As String = ""
                Dim TipoFactor As String = ""
                Dim TasaOCuota As String = ""
                Dim iImporte As String = ""

                ' Binding is by name, so these column names and the DataTable1 to DataTable3 names
                ' set later must match the fields the .rpt files expect. Rows.Add fills the
                ' columns by position, in the order they are added here.
                Dim table1 As New DataTable
                Dim tipounidad = ""
                table1.Columns.Add("ClaveProdser", Type.[GetType]("System.String"))
                table1.Columns.Add("cantidad", Type.[GetType]("System.String"))
                table1.Columns.Add("ClaveUnidad", Type.[GetType]("System.String"))
                table1.Columns.Add("Descripcion", Type.[GetType]("System.String"))
                table1.Columns.Add("ValorUnitario", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("Importe", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("Descuento", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("Base", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("Impuesto", Type.[GetType]("System.String"))
                table1.Columns.Add("TipoFactor", Type.[GetType]("System.String"))
                table1.Columns.Add("TasaOCuota", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("iImporte", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("ImportecDesc", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("porDes", Type.[GetType]("System.Decimal"))
                table1.Columns.Add("nombreunidad", Type.[GetType]("System.String"))

                Dim table2 As New DataTable
                table2.Columns.Add("TipoUbicacion", Type.[GetType]("System.String"))
                table2.Columns.Add("IDUbicacion", Type.[GetType]("System.String"))
                table2.Columns.Add("RFCRemitenteDestinatario", Type.[GetType]("System.String"))
                table2.Columns.Add("NombreRemitenteDestinatario", Type.[GetType]("System.String"))
                table2.Columns.Add("FechaHoraSalidaLlegada", Type.[GetType]("System.String"))
                table2.Columns.Add("Calle", Type.[GetType]("System.String"))
                table2.Columns.Add("NumeroExterior", Type.[GetType]("System.String"))
                table2.Columns.Add("Colonia", Type.[GetType]("System.String"))
                table2.Columns.Add("Localidad", Type.[GetType]("System.String"))
                table2.Columns.Add("Municipio", Type.[GetType]("System.String"))
                table2.Columns.Add("Estado", Type.[GetType]("System.String"))
                table2.Columns.Add("Pais", Type.[GetType]("System.String"))
                table2.Columns.Add("CodigoPostal", Type.[GetType]("System.String"))

                Dim table3 As New DataTable
                table3.Columns.Add("BienesTransp", Type.[GetType]("System.String"))
                table3.Columns.Add("ClaveUnidad", Type.[GetType]("System.String"))
                table3.Columns.Add("Descripcion", Type.[GetType]("System.String"))
                table3.Columns.Add("Cantidad", Type.[GetType]("System.String"))
                table3.Columns.Add("Unidad", Type.[GetType]("System.String"))
                table3.Columns.Add("Dimensiones", Type.[GetType]("System.String"))
                table3.Columns.Add("PesoEnKg", Type.[GetType]("System.String"))

                comprobantecollc3 = document.GetElementsByTagName("cfdi:Conceptos")

                If comprobantecollc3.Count > 0 Then

                    For Each childnode1 In comprobantecollc3
                        ' Each child of the first Conceptos element becomes one row. Base,
                        ' Impuesto, TipoFactor, TasaOCuota and iImporte are never assigned in this
                        ' method, so the row gets 0 or empty text in those columns.
                        If childnode1.LocalName Like "Conceptos" Then
                            Dim contMer1 = 0
                            For Each conc In comprobantecollc3.Item(0)
                                ClaveProdser = VarXml(conc, "ClaveProdServ")
                                cantidad = VarXml(conc, "Cantidad")
                                ClaveUnidad = VarXml(conc, "ClaveUnidad")
                                Descripcion = VarXml(conc, "Descripcion")
                                ValorUnitario = VarXml(conc, "ValorUnitario")
                                Importe = VarXml(conc, "Importe")
                                Descuento2 = VarXml(conc, "Descuento")
                                contMer1 = contMer1 + 1
                                If ClaveUnidad = "H87" Then
                                    tipounidad = "PIEZA"
                                Else
                                    tipounidad = "SERVICIO"
                                End If
                                ' ImportecDesc is Importe minus the concept's discount, e.g. 0 - 0
                                ' = 0 for the concepts built above, and porDes is always 0.
                                ' ValorUnitario and Importe go through Convert.ToDecimal and must
                                ' be present, while Val turns missing optional attributes into 0.
                                table1.Rows.Add(ClaveProdser, cantidad, ClaveUnidad, Descripcion, Convert.ToDecimal(ValorUnitario), Convert.ToDecimal(Importe), Convert.ToDecimal(Val(Descuento2)), Convert.ToDecimal(Val(Base)), Val(Impuesto), TipoFactor, Convert.ToDecimal(Val(TasaOCuota)), Convert.ToDecimal(Val(iImporte)), Convert.ToDecimal(Importe) - Convert.ToDecimal(Val(Descuento2)), 0, tipounidad)


                            Next

                        End If
                    Next
                End If

                Dim Tipoubicacion As String = ""
                Dim IDUbicacion As String = ""
                Dim RFCRemitenteDestinatario As String = ""
                Dim NombreRemitenteDestinatario As String = ""
                Dim FechaHoraSalidaLlegada As String = ""
                Dim TotalDistRec As String = ""
                Dim Calle As String = ""
                Dim NumeroExterior As String = ""
                Dim Colonia As String = ""
                Dim Localidad As String = ""
                Dim Municipio As String = ""
                Dim Estado As String = ""
                Dim Pais As String = ""
                Dim CodigoPostal As String = ""
                Dim permSCT As String = ""
                Dim NumPermisoSCT As String = ""
                Dim Configvehicular As String = ""
                Dim AnioModeloVM As String = ""
                Dim PlacaVM As String = ""
                Dim aseguraRespCivil As String = ""
                Dim polizaRespCivil As String = ""
                Dim primaSeguro As String = ""
                Dim aseguraCarga As String = ""
                Dim polizaCarga As String = ""
                Dim rfcFigura As String = ""
                Dim numLicencia As String = ""
                Dim nombreFigura As String = ""
                Dim BienesTransp As String = ""
                Dim claveunidadmerc As String = ""
                Dim Descripcionmerc As String = ""
                Dim Cantidadmerc As String = ""
                Dim Unidad As String = ""
                Dim Dimensionesmerc As String = ""
                Dim PesoEnKgmerc As String = ""
                Dim PesoBrutoTotal As String = ""
                Dim UnidadPesoCartaPorte As String = ""
                Dim NumTotalMercancias As String = ""

                comprobantecollc3 = document.GetElementsByTagName("cfdi:Complemento")
                If comprobantecollc3.Count > 0 Then
                    For Each childnode1 In comprobantecollc3.Item(0)

                        If childnode1.LocalName Like "CartaPorte" Then
                            Dim conttrasladocaporte = 0
                            TotalDistRec = VarXml(childnode1, "TotalDistRec")
                            Dim contentregas = 0

                            ' Locations are found by position. The first child of Complemento,
                            ' then its first child, is taken as the Ubicaciones list, which holds
                            ' when CartaPorte comes first in Complemento and Ubicaciones first in
                            ' CartaPorte, as the complement built above is laid out. Each
                            ' Ubicacion adds one table2 row.
                            For Each childred1 In comprobantecollc3.Item(0).ChildNodes(0).ChildNodes(contentregas)
                                Tipoubicacion = VarXml(childred1, "TipoUbicacion")
                                IDUbicacion = VarXml(childred1, "IDUbicacion")
                                RFCRemitenteDestinatario = VarXml(childred1, "RFCRemitenteDestinatario")
                                NombreRemitenteDestinatario = VarXml(childred1, "NombreRemitenteDestinatario")
                                FechaHoraSalidaLlegada = VarXml(childred1, "FechaHoraSalidaLlegada")

                                Dim childr As XmlNode
                                Dim child2 As XmlNode
                                childr = comprobantecollc3.Item(0).ChildNodes(conttrasladocaporte).ChildNodes(contentregas)
                                child2 = comprobantecollc3.Item(0).ChildNodes(conttrasladocaporte).ChildNodes(contentregas).ChildNodes(0).ChildNodes(0)

                                ' The inner loop reads the address from each child of the
                                ' location, which is its Domicilio. The address variables are not
                                ' reset between locations.
                                For Each child3 In childred1
                                    Calle = VarXml(child3, "Calle")
                                    NumeroExterior = VarXml(child3, "NumeroExterior")
                                    Colonia = VarXml(child3, "Colonia")
                                    Localidad = VarXml(child3, "Localidad")
                                    Municipio = VarXml(child3, "Municipio")
                                    Estado = VarXml(child3, "Estado")
                                    Pais = VarXml(child3, "Pais")
                                    CodigoPostal = VarXml(child3, "CodigoPostal")
                                Next

                                table2.Rows.Add(Tipoubicacion, IDUbicacion, RFCRemitenteDestinatario, NombreRemitenteDestinatario, FechaHoraSalidaLlegada, Calle, NumeroExterior, Colonia, Localidad, Municipio, Estado, Pais, CodigoPostal)

                            Next
                        End If
                    Next

                End If


                comprobantecollc3 = document.GetElementsByTagName("cfdi:Complemento")

                If comprobantecollc3.Count > 0 Then
                    ' A second, name-based walk of CartaPorte gathers goods and vehicle data. Each
                    ' Mercancia adds a table3 row, and Autotransporte with its
                    ' IdentificacionVehicular and Seguros fills single report values. The last
                    ' TiposFigura under FiguraTransporte supplies the driver values.
                    For Each child In comprobantecollc3.Item(0)
                        If child.LocalName Like "CartaPorte" Then
                            For Each chilnode In child

                                If chilnode.LocalName Like "Mercancias" Then
                                    PesoBrutoTotal = VarXml(chilnode, "PesoBrutoTotal")
                                    UnidadPesoCartaPorte = VarXml(chilnode, "UnidadPeso")
                                    NumTotalMercancias = VarXml(chilnode, "NumTotalMercancias")

                                    For Each childmerc1 In chilnode

                                        If childmerc1.LocalName Like "Mercancia" Then
                                            BienesTransp = VarXml(childmerc1, "BienesTransp")
                                            claveunidadmerc = VarXml(childmerc1, "ClaveUnidad")
                                            Descripcionmerc = VarXml(childmerc1, "Descripcion")
                                            Cantidadmerc = VarXml(childmerc1, "Cantidad")
                                            Unidad = VarXml(childmerc1, "Unidad")
                                            Dimensionesmerc = VarXml(childmerc1, "Dimensiones")
                                            PesoEnKgmerc = VarXml(childmerc1, "PesoEnKg")
                                            table3.Rows.Add(BienesTransp, claveunidadmerc, Descripcionmerc, Cantidadmerc, Unidad, Dimensionesmerc, PesoEnKgmerc)

                                        End If

                                        ' Autotransporte sits inside Mercancias, where the build
                                        ' step placed it, so it is found in the same loop as the
                                        ' goods.
                                        If childmerc1.LocalName Like "Autotransporte" Then
                                            permSCT = VarXml(childmerc1, "PermSCT")
                                            NumPermisoSCT = VarXml(childmerc1, "NumPermisoSCT")

                                            For Each childmerc2 In childmerc1
                                                If childmerc2.LocalName = "IdentificacionVehicular" Then
                                                    Configvehicular = VarXml(childmerc2, "ConfigVehicular")
                                                    AnioModeloVM = VarXml(childmerc2, "AnioModeloVM")
                                                    PlacaVM = VarXml(childmerc2, "PlacaVM")
                                                ElseIf childmerc2.LocalName = "Seguros" Then
                                                    aseguraRespCivil = VarXml(childmerc2, "AseguraRespCivil")
                                                    polizaRespCivil = VarXml(childmerc2, "PolizaRespCivil")
                                                    primaSeguro = VarXml(childmerc2, "PrimaSeguro")
                                                    aseguraCarga = VarXml(childmerc2, "AseguraCarga")
                                                    polizaCarga = VarXml(childmerc2, "PolizaCarga")
                                                End If
                                            Next

                                        End If
                                    Next

                                ElseIf chilnode.LocalName Like "FiguraTransporte" Then
                                    For Each childmerc3 In chilnode
                                        If childmerc3.LocalName Like "TiposFigura" Then
                                            rfcFigura = VarXml(childmerc3, "RFCFigura")
                                            numLicencia = VarXml(childmerc3, "NumLicencia")
                                            nombreFigura = VarXml(childmerc3, "NombreFigura")
                                        End If
                                    Next

                                End If
                            Next
                        End If


                    Next
                End If

                ' Both report files are read from RPTPath: facturacartaporte.rpt for stamped
                ' output and facturacartaportesintimbre.rpt when Vemitir is False.
                Dim rpt As New ReportDocument()
                Dim rutareportes As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
                If Vemitir = True Then
                    rpt.Load(rutareportes + "facturacartaporte.rpt")
                Else
                    rpt.Load(rutareportes + "facturacartaportesintimbre.rpt")
                End If


                Dim ds As New DataSet
                Dim dt As New DataTable
                ' Copies are added because a DataTable can belong to only one DataSet. The names
                ' DataTable1 to DataTable3 are the ones the report binds to.
                dt = table1.Copy
                dt.TableName = "DataTable1"
                ds.Tables.Add(dt)

                Dim dt1 As New DataTable
                dt1 = table2.Copy
                dt1.TableName = "DataTable2"
                ds.Tables.Add(dt1)

                Dim dt2 As New DataTable
                dt2 = table3.Copy
                dt2.TableName = "DataTable3"
                ds.Tables.Add(dt2)


                rpt.SetDataSource(ds)

                ' The same data set is handed to the first two subreports by index, so the report
                ' must contain at least two subreports or Subreports(1) throws.
                rpt.Subreports(0).SetDataSource(ds)
                rpt.Subreports(1).SetDataSource(ds)


                rpt.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                rpt.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                rpt.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                rpt.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString)
                rpt.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString)
                rpt.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)
                rpt.SetParameterValue("titnombreexpide", "")
                rpt.SetParameterValue("titdireccionexpide", "")
                rpt.SetParameterValue("titciudadexpide", "")
                rpt.SetParameterValue("titestadoexpide", "")
                rpt.SetParameterValue("titcpexpide", "")
                rpt.SetParameterValue("titcodigoexpedicion", lugarexpedicion)
                rpt.SetParameterValue("tittipodocumento", "Traslado")
                rpt.SetParameterValue("titnumfacturaserie", serie)
                rpt.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                rpt.SetParameterValue("titfecha", fecha)
                rpt.SetParameterValue("titcodcomprobante", tipodecomprobante)
                rpt.SetParameterValue("secnombrecliente", nombrec)
                rpt.SetParameterValue("secrfc", rfcc)
                ' The recipient address lines come from comprobantesDAT.Direccion, not from the
                ' XML, so Direccion and its Ciudad and Estado must be set.
                rpt.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion) 'de la sumin o del cli
                rpt.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rpt.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rpt.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                rpt.SetParameterValue("seccodusocfdi", usocfdi)
                rpt.SetParameterValue("titcodrelacion", "")
                rpt.SetParameterValue("titnamerelacion", "")
                rpt.SetParameterValue("tituuid", "")
                rpt.SetParameterValue("titfacturarelacionada", "")


                ' The usage name follows the same rule as the receptor: the literal RFC gets Sin
                ' Obligacion Fiscal, and any other RFC uses NombreUsoCFDI.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    rpt.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal")
                Else
                    rpt.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If

                rpt.SetParameterValue("seccodformapago", strfmapago)
                rpt.SetParameterValue("secmoneda", moneda)

                rpt.SetParameterValue("cformapago", comprobantesDAT.FormaPago)

                ' The total text from the XML is passed to Numalet.ToCardinal, and the result is
                ' prefixed with Son.
                rpt.SetParameterValue("pieletras", "Son " + Numalet.ToCardinal(total))

                rpt.SetParameterValue("piefechaemision", fecha)

                rpt.SetParameterValue("pienocertificado", nocertificado)
                rpt.SetParameterValue("piefoliofiscal", uuid)
                rpt.SetParameterValue("piefechadecertificado", fechacertificado)
                rpt.SetParameterValue("pienocertificadosat", nocertsat)
                rpt.SetParameterValue("piecodmetododepago", metodopago)
                rpt.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                rpt.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                rpt.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                rpt.SetParameterValue("piecadenaorigina", cadenaOriginal)
                rpt.SetParameterValue("pieselloemisor", selloemisor)
                rpt.SetParameterValue("piesellosat", sellosat)

                rpt.SetParameterValue("pieSubtotal", subtotal)
                ' Val reads a leading number with a period as the decimal separator and gives 0
                ' for empty text: Val("0.00") and Val("") are both 0.
                rpt.SetParameterValue("Piedescuento", Val(descuento))
                rpt.SetParameterValue("pieiva", Val(ivagra))
                rpt.SetParameterValue("pietotal", total)

                rpt.SetParameterValue("foliofac", folio)
                rpt.SetParameterValue("Observaciones", "")
                rpt.SetParameterValue("folioped", "")
                rpt.SetParameterValue("fechaped", "")
                ' TasaOCuota keeps its empty starting value, because nothing in this method
                ' assigns it.
                rpt.SetParameterValue("ivagra", TasaOCuota)

                rpt.SetParameterValue("Leyenda1", "Traslado")

                ' Str puts a leading space before a non-negative number, so IdVenta 125 gives
                ' Docto followed by one space and 125.
                rpt.SetParameterValue("leyenda2", "Docto" + Str(comprobantesDAT.IdVenta)) 'numero de docto

                ' The parameter named TPAF02 receives whichever permit type the XML holds, TPXX00
                ' or TPAF02.
                rpt.SetParameterValue("TPAF02", permSCT)
                rpt.SetParameterValue("NumPermisoSCT", NumPermisoSCT)
                rpt.SetParameterValue("Configvehicular", Configvehicular)
                rpt.SetParameterValue("PlacaVM", PlacaVM)
                rpt.SetParameterValue("AnioModeloVM", AnioModeloVM)
                rpt.SetParameterValue("AseguraRespCivil", aseguraRespCivil)
                rpt.SetParameterValue("PolizaRespCivil", polizaRespCivil)
                rpt.SetParameterValue("AseguraCarga", aseguraCarga)
                rpt.SetParameterValue("PolizaCarga", polizaCarga)
                rpt.SetParameterValue("PrimaSeguro", primaSeguro)
                rpt.SetParameterValue("RFCFigura", rfcFigura)
                rpt.SetParameterValue("NumLicencia", numLicencia)
                rpt.SetParameterValue("NombreFigura", nombreFigura)
                ' leyenda3 is the PDFFormByKey setting followed by the Base64 of the UTF-8 text
                ' rfcc:serie, e.g. rfcc ABC and serie F give ABC:F and then QUJDOkY=.
                Dim key = ResourceHelper.GetAppSetting("CFD.PDFFormByKey").ToString
                Dim cadenaacod = rfcc + ":" + serie

                Dim cadenabytes As Byte()
                cadenabytes = System.Text.Encoding.UTF8.GetBytes(cadenaacod)
                Dim rfc1 As String = Convert.ToBase64String(cadenabytes)
                Dim ruta1 = key + rfc1
                rpt.SetParameterValue("leyenda3", ruta1)

                Dim qr = New QrEncoder(ErrorCorrectionLevel.H)
                ' The QR text is a verification query. id is the UUID, re is the issuer RFC from
                ' configuration, rr is the receptor RFC, tt is the total passed through Val, Str
                ' and Trim, and fe is the last eight characters of the seal. A total of 1500.50
                ' becomes 1500.5, and an unstamped copy leaves id empty.
                Dim cadenaqr = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?" + "id=" + uuid + "&re=" + ResourceHelper.GetAppSetting("Facturacion.RFC").ToString + "&rr=" + rfcc + "&tt=" + Trim(Str(Val(total))) + "&fe=" + Trim(Right(sello, 8))

                Dim qrCodigo As QrCode = qr.Encode(cadenaqr)
                Dim rutaqr = ResourceHelper.GetAppSetting("APL.QRPath").ToString
                Dim nameimg = rutaqr + "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".png"

                ' Graphics render using all module sizes for output

                Dim renderer = New GraphicsRenderer(
                    New FixedModuleSize(5, QuietZoneModules.Two),
                    System.Drawing.Brushes.Black, System.Drawing.Brushes.White)
                ' Each module is drawn 5 pixels wide, black on white, with a quiet zone two
                ' modules wide. FileMode.Create overwrites an earlier PNG of the same name, and
                ' the report loads the image from that path.
                Using stream = New FileStream(nameimg, FileMode.Create)

                    renderer.WriteToStream(qrCodigo.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)

                End Using

                rpt.SetParameterValue("picturepath", nameimg)
                Dim origrutaxmlpdf As String = ResourceHelper.GetAppSetting("APL.PDFPath").ToString

                ' Guid of the child document
                Dim guidchild As System.Guid
                guidchild = System.Guid.NewGuid()
                ' rutafacpdf is the full path used for the export, while facpdf is only the file
                ' name stored on comprobantesDAT. APL.PDFPath must end with a separator, because
                ' the two parts are joined by concatenation.
                Dim rutafacpdf = origrutaxmlpdf + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".pdf"
                Dim facpdf = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".pdf"


                rpt.ExportToDisk(ExportFormatType.PortableDocFormat, rutafacpdf)

                ' Close and Dispose release the report engine's resources once the PDF is on disk.
                rpt.Close()
                rpt.Dispose()

                Dim tbfacpdf As New DataTable

                tbfacpdf.Columns.Add("folio", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("serie", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("folioserie", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("fechafactura", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("uuidd", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("subtotal", Type.[GetType]("System.Decimal"))
                tbfacpdf.Columns.Add("Descuento", Type.[GetType]("System.Decimal"))
                tbfacpdf.Columns.Add("iva", Type.[GetType]("System.Decimal"))
                tbfacpdf.Columns.Add("total", Type.[GetType]("System.Decimal"))
                tbfacpdf.Columns.Add("filexml", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("filepdf", Type.[GetType]("System.String"))

                tbfacpdf.Columns.Add("MONEDA", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("TIPODECAMBIO", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("METODODEPAGO", Type.[GetType]("System.String"))

                tbfacpdf.Columns.Add("cMoneda", Type.[GetType]("System.String"))
                tbfacpdf.Columns.Add("cMETODODEPAGO", Type.[GetType]("System.String"))

                Dim nombrexmlfac = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString() + ".xml"

                tbfacpdf.Rows.Add(folio, serie, serie + folio.ToString(), fechacertificado, uuid, Val(subtotal), Val(Descuento2), Val(ivagra), Val(total), nombrexmlfac, facpdf, moneda, "1.0", metodopago, "MXN", "")

                ' Timbre is set only when Vemitir is True. It takes the UUID and FechaTimbrado
                ' read from the stamped XML and links them to comprobantesDAT.Id.
                If Vemitir = True Then
                    comprobantesDAT.Timbre = New Nyx.Entities.Timbre() With {
                            .UUID = uuid,
                                .Fecha = fechacertificado,
                                .IdComprobante = comprobantesDAT.Id
                                }
                End If

                ' NombreXML and NombrePDF are bare file names without folders. The same instance
                ' that was passed in is returned, now carrying them.
                comprobantesDAT.NombreXML = nombrexmlfac
                comprobantesDAT.NombrePDF = facpdf

                Return comprobantesDAT


            Catch ex As Exception
                ' Any failure, such as a missing Forden or a response that does not parse, writes
                ' the exception message to a .bit file in BITPath named like the voucher,
                ' replacing any earlier one. Callers then get a plain Exception with the same
                ' message, without the original exception type or stack trace.
                Dim origrutaxml3 As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim sw = New StreamWriter(origrutaxml3 + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".bit", False, Encoding.UTF8)

                sw.Write(ResourceHelper.GetAppSetting("APL.PFXFile").ToString())
                sw.Write(ex.Message)
                sw.Close()
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

End Class
