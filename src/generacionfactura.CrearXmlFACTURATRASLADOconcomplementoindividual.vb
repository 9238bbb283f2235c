' Builds, seals, stamps and prints a CFDI of type T with a Carta Porte complement for one
' transport order, skipping the build when the stamped XML for the same RFC, serie and folio
' already exists. To build, a Comprobante and a CartaPorte are filled from the EmisionComprobante
' and the OrdenTransporte. The Carta Porte is serialized and read back as the complement, then the
' comprobante is written, sealed with the PFX key and sent to the stamping web service. Both paths
' then read the stamped file back to fill a report, a QR image and a PDF.
Imports System.Xml
Imports System.Web.UI
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.IO
Imports System.Text
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Nyx.BO.Classes
Imports Nyx.BO
Imports Nyx.Entities
Imports Nyx.Services.Caja
Imports Nyx.Entities.Caja
Imports Nyx.Services.Distribucion
Imports Nyx.Entities.Distribucion
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports Zeion.Helpers
Imports System.Web
Imports Nyx.Services.Politicas
Imports Nyx.Entities.Politicas
Imports Nyx.Services.Distribucion.Oportunidades

Partial Public Class generacionfactura

    Partial Public Class clscfd
        ''' <summary>
        ''' Returns the same comprobantesDAT it receives, typed as Object, after setting its Timbre,
        ''' NombreXML and NombrePDF. Forden is declared optional, but the build path reads
        ''' Forden.Entregas, Vehiculo and Chofer directly. A call without an order therefore ends in
        ''' the catch block unless the stamped file already exists.
        ''' </summary>
        Public Shared Function CrearXmlFACTURATRASLADOconcomplementoindividual(ByVal comprobantesDAT As EmisionComprobante, Optional ByVal Vemitir As Boolean = True,
                                                                               Optional ByVal ticket As Boolean = False, Optional ByVal Forden As OrdenTransporte = Nothing) As Object

            Try
                ' The stamped file's path is APL.XMLPath combined with cfdi, RFC, Serie and Folio.
                ' For RFC ABC, Serie T and Folio 15 the name is cfdiABCT15.xml. The same stem is
                ' reused for the BIT files, the QR .png, the PDF and the .bit log, so two
                ' comprobantes sharing RFC, serie and folio overwrite each other's files.
                Dim strFileNameConfigFx As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
                Dim strFileName As String = System.IO.Path.Combine(strFileNameConfigFx,
                                                                   "cfdi" & comprobantesDAT.RFC.ToString() &
                                                                   comprobantesDAT.Serie.ToString() &
                                                                   comprobantesDAT.Folio.ToString() & ".xml")
                Dim cadenaori As String

                ' The stamped file marks this RFC, serie and folio as already stamped: when it
                ' exists nothing is built, signed or sent again, and the report is produced
                ' from the stored document. On that path cadenaori stays Nothing and is
                ' rebuilt below.
                If File.Exists(strFileName) Then
                    ' Load parses the whole file, so a stamped file that is not well-formed throws
                    ' here and goes to the catch block before any report is produced.
                    Dim oDocumento As XmlDocument = New XmlDocument()
                    oDocumento.Load(strFileName)
                Else

                    'Genera el factura.xml
                    Dim xml As New Comprobante
                    ' The Comprobante object is only filled here; CreaXML writes it to disk later,
                    ' after the complement has been attached.
                    With xml
                        .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                        ' In .NET custom formats the T is copied literally, but each colon becomes
                        ' the current culture's time separator. This layout gives the ISO-style
                        ' timestamp only under a culture whose separator is a colon, and no time
                        ' zone offset is written.
                        .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                        .Serie = comprobantesDAT.Serie
                        .Folio = comprobantesDAT.Folio
                        ' FormaPago, MetodoPago and Descuento are left out of the XML
                        ' because their Specified flags are False; the "0.00" assigned below
                        ' is therefore not written.
                        .FormaPagoSpecified = False
                        .LugarExpedicion = 97000
                        .MetodoPagoSpecified = False
                        .Descuento = "0.00"
                        ' The comprobante is typed T with currency XXX, and every amount set below
                        ' is zero: unit values, importes, SubTotal and Total.
                        .Moneda = [c_Moneda].XXX
                        .TipoCambio = "1.00"
                        .TipoDeComprobante = c_TipoDeComprobante.T
                        ' The issuer's RFC and name come from Facturacion.RFC and Nyx.Company,
                        ' while the fiscal regime is a fixed code rather than a configuration
                        ' value.
                        .Emisor = New ComprobanteEmisor With {.Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(),
                                    .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString, .RegimenFiscal = "601"}

                        ' With RFC XAXX010101000 the receiver becomes the issuer itself, using the
                        ' same configured RFC and name and regime 601. Any other RFC is used as
                        ' given, together with the customer's RazonSocial and regime 616. The same
                        ' RFC test chooses the usage name printed on the report.
                        If comprobantesDAT.RFC = "XAXX010101000" Then
                            .Receptor = New ComprobanteReceptor() With {
                                .Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(),
                                .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString,
                                .UsoCFDI = c_UsoCFDI.S01, .RegimenFiscalReceptor = "601",
                                .DomicilioFiscalReceptor = "97000"
                            }

                        Else
                            .Receptor = New ComprobanteReceptor() With {
                                .Rfc = comprobantesDAT.RFC,
                                .Nombre = comprobantesDAT.RazonSocial,
                                .UsoCFDI = c_UsoCFDI.S01, .RegimenFiscalReceptor = "616",
                                .DomicilioFiscalReceptor = "97000"
                            }

                        End If

                        ' One concept per delivery, of every Tipo. The upper bound is Count - 1,
                        ' so an order with no deliveries yields an empty array rather than an
                        ' error, and a Nothing Forden throws here.
                        .Conceptos = New ComprobanteConcepto(Forden.Entregas.Count - 1) {}
                        Dim i As Integer = 0
                        Dim acumulado_Descuento As Decimal = Decimal.Zero
                        Dim acumulado_Subtotal As Decimal = Decimal.Zero
                        Dim acumulado_Descuento_Prod As Decimal = Decimal.Zero

                        ' i advances in step with the deliveries, so concept k describes the k-th
                        ' delivery in Forden.Entregas order.
                        For Each det In Forden.Entregas
                            .Conceptos(i) = New ComprobanteConcepto()
                            .Conceptos(i).Cantidad = det.Cantidad
                            ' This is the same CveProdServ that becomes BienesTransp in the Carta
                            ' Porte mercancías, so concepts and goods use the same product key.
                            .Conceptos(i).ClaveProdServ = det.CveProdServ


                            .Conceptos(i).Descripcion = det.Descripcion
                            .Conceptos(i).ClaveUnidad = "H87"
                            .Conceptos(i).DescuentoSpecified = False

                            ' Zero value and zero amount on every concept keep the comprobante's
                            ' zero SubTotal and Total consistent: the sum of Importe over all
                            ' concepts is 0.
                            .Conceptos(i).ValorUnitario = Decimal.Zero
                            .Conceptos(i).Importe = Decimal.Zero
                            i = i + 1
                        Next


                        Dim SubTotAux As String = FormatCurrency(acumulado_Descuento, 6,
                                                                 TriState.True, TriState.True, TriState.UseDefault)

                        .DescuentoSpecified = False
                        ' SubTotal here and Total below are assigned zero directly rather than
                        ' summed from the concepts.
                        .SubTotal = Decimal.Zero

                        Dim ivaAux As Decimal =
                                CDec(FormatCurrency(acumulado_Descuento_Prod, 2,
                                                    TriState.True, TriState.True, TriState.UseDefault))
                        Dim SuT As Decimal = Math.Round(acumulado_Descuento_Prod, 2, MidpointRounding.AwayFromZero)
                        Dim Des As Decimal = Math.Round(acumulado_Subtotal, 2, MidpointRounding.AwayFromZero)
                        .Total = Decimal.Zero

                        Dim cTotal As Decimal =
                                CDec(FormatCurrency(SuT + Des, 2, TriState.True, TriState.True,
                                                    TriState.UseDefault))

                    End With

                    ' The Carta Porte complement is built as its own object and turned into an
                    ' XmlElement further down. Which branch fills it depends on whether any
                    ' delivery has a Tipo other than Domicilio.
                    Dim Cpta As New CartaPorte
                    Dim DistanciaTotalTraslado = 0.0

                    Cpta.Version = "3.0"

                    Cpta.TranspInternac = CartaPorteTranspInternac.No
                    ' TotalDistRec is marked present now and assigned at the end of whichever
                    ' branch runs. Its value is the sum of the distances placed on the destination
                    ' locations.
                    Cpta.TotalDistRecSpecified = True

                    Dim oGuid = Guid.NewGuid
                    ' Replace swaps every occurrence of the GUID's first three characters, not
                    ' only the leading ones. For 3fa85f64-5717-4562-b3fc-2c963f66afa6 every 3fa
                    ' becomes CCC, giving CCC85f64-5717-4562-b3fc-2c963f66afa6. The result keeps
                    ' the 36-character length because both strings are three characters long.
                    Cpta.IdCCP = oGuid.ToString.Replace(oGuid.ToString.Substring(0, 3), "CCC")

                    'Ubicaciones 

                    If Forden.Entregas.Where(Function(x) x.Tipo <> TipoEntrega.Domicilio).Count > 0 Then

                        ' Counts the distinct origin/destination branch pairs. The Key modifiers
                        ' make the anonymous type compare by both Id values, so deliveries between
                        ' the same two branches share a group. For deliveries A→B, A→B and A→C,
                        ' ContOrg ends at 2.
                        Dim ContOrg As Object = 0
                        For Each kvp In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.SucursalDestino.Id})

                            ContOrg += 1
                        Next

                        ' Each pair gets two slots. Two groups give an upper bound of 2 * 2 - 1 =
                        ' 3, which is four locations, and zero groups give an empty array.
                        Cpta.Ubicaciones = New CartaPorteUbicacion(ContOrg * 2 - 1) {}
                        Dim indUb As Integer = 0
                        Dim indOR As Integer = 0
                        Dim indDE As Integer = 0

                        ' Grouping again with the same key yields the groups in the same
                        ' first-appearance order as the count above, so the loop fills exactly the
                        ' counted slots. Each group writes its Destino at indUb and its Origen at
                        ' indUb + 1.
                        For Each kvp In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.SucursalDestino.Id})

                            ' Departure and arrival are both Forden.FechaSalida, so the two
                            ' locations of a pair carry identical timestamps in the same layout as
                            ' Fecha.
                            Dim ddateSalida As Date = Forden.FechaSalida
                            Dim ddateLlegada As Date = Forden.FechaSalida
                            Cpta.Ubicaciones(indUb) = New CartaPorteUbicacion()
                            Cpta.Ubicaciones(indUb).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Destino

                            ' indDE and indOR are never advanced, so kvp(0) is the group's first
                            ' delivery and every location value comes from it. PadLeft only
                            ' lengthens: UbicacionSat 123 gives DE000123, and values of six or
                            ' more characters stay as they are.
                            Cpta.Ubicaciones(indUb).IDUbicacion = "DE" & kvp(indDE).SucursalDestino.Direccion.UbicacionSat.PadLeft(6, "0")
                            Cpta.Ubicaciones(indUb).RFCRemitenteDestinatario = "XAXX010101000"
                            Cpta.Ubicaciones(indUb).NombreRemitenteDestinatario = kvp(indOR).SucursalDestino.Nombre
                            Cpta.Ubicaciones(indUb).FechaHoraSalidaLlegada =
                                ddateSalida.ToString("yyyy-MM-ddTHH:mm:ss")
                            Cpta.Ubicaciones(indUb).Domicilio = New CartaPorteUbicacionDomicilio()
                            Cpta.Ubicaciones(indUb).Domicilio.Calle = kvp(indOR).SucursalDestino.Domicilio
                            Cpta.Ubicaciones(indUb).Domicilio.CodigoPostal = kvp(indOR).SucursalDestino.Direccion.CodigoPostal
                            ' Colonia receives UbicacionSat, the same value used in IDUbicacion,
                            ' while the other address parts come from the destination branch's
                            ' Direccion.
                            Cpta.Ubicaciones(indUb).Domicilio.Colonia = kvp(indOR).SucursalDestino.Direccion.UbicacionSat
                            Cpta.Ubicaciones(indUb).Domicilio.Estado = kvp(indOR).SucursalDestino.Direccion.EstadoSat
                            Cpta.Ubicaciones(indUb).Domicilio.Localidad = kvp(indOR).SucursalDestino.Direccion.LocalidadSat
                            Cpta.Ubicaciones(indUb).Domicilio.Municipio = kvp(indOR).SucursalDestino.Direccion.Municipiosat


                            ' For NumeroExterior the Domicilio text is cut to its first 45
                            ' characters, so a 60-character address keeps characters 0 to 44.
                            ' Calle receives the text whole. The length test and the copied value
                            ' read the same first delivery, so they agree.
                            If kvp(indDE).SucursalDestino.Domicilio.Length > 45 Then
                                Cpta.Ubicaciones(indUb).Domicilio.NumeroExterior = kvp(indOR).SucursalDestino.Domicilio.Substring(0, 45)
                            Else
                                Cpta.Ubicaciones(indUb).Domicilio.NumeroExterior = kvp(indOR).SucursalDestino.Domicilio
                            End If

                            Cpta.Ubicaciones(indUb).Domicilio.Pais = "MEX"
                            Cpta.Ubicaciones(indUb + 1) = New CartaPorteUbicacion()
                            Cpta.Ubicaciones(indUb + 1).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Origen

                            Cpta.Ubicaciones(indUb + 1).IDUbicacion = "OR" & kvp(indDE).SucursalOrigen.Direccion.
                            UbicacionSat.PadLeft(6, "0")


                            Cpta.Ubicaciones(indUb + 1).RFCRemitenteDestinatario = "AAA010101AAA"
                            Cpta.Ubicaciones(indUb + 1).NombreRemitenteDestinatario =
                                "Empresa Emisora S.A. de C.V."
                            Cpta.Ubicaciones(indUb + 1).FechaHoraSalidaLlegada =
                                ddateLlegada.ToString("yyyy-MM-ddTHH:mm:ss")
                            ' Each pair's distance is stored on its Destino entry and added to the
                            ' total. Groups with KmCalculado 12.5 and 7.25 leave
                            ' DistanciaTotalTraslado at 19.75.
                            Cpta.Ubicaciones(indUb).DistanciaRecorridaSpecified = True
                            Cpta.Ubicaciones(indUb).DistanciaRecorrida = kvp(indOR).KmCalculado
                            DistanciaTotalTraslado = DistanciaTotalTraslado + CDbl(kvp(indOR).KmCalculado)
                            Cpta.Ubicaciones(indUb + 1).Domicilio = New CartaPorteUbicacionDomicilio()
                            Cpta.Ubicaciones(indUb + 1).Domicilio.Calle = kvp(indOR).SucursalOrigen.Domicilio
                            Cpta.Ubicaciones(indUb + 1).Domicilio.CodigoPostal = kvp(indOR).SucursalOrigen.Direccion.CodigoPostal
                            Cpta.Ubicaciones(indUb + 1).Domicilio.Colonia = kvp(indOR).SucursalOrigen.Direccion.UbicacionSat
                            Cpta.Ubicaciones(indUb + 1).Domicilio.Estado = kvp(indOR).SucursalOrigen.Direccion.EstadoSat
                            Cpta.Ubicaciones(indUb + 1).Domicilio.Localidad = kvp(indOR).SucursalOrigen.Direccion.LocalidadSat

                            Cpta.Ubicaciones(indUb + 1).Domicilio.Municipio = kvp(indOR).SucursalOrigen.Direccion.Municipiosat

                            ' This test uses >= where the destination test uses >, with the same
                            ' result: at exactly 45 characters, Substring(0, 45) returns the whole
                            ' string.
                            If kvp(indOR).SucursalOrigen.Domicilio.Length >= 45 Then
                                Cpta.Ubicaciones(indUb + 1).Domicilio.NumeroExterior = kvp(indDE).SucursalOrigen.Domicilio.Substring(0, 45)
                            Else
                                Cpta.Ubicaciones(indUb + 1).Domicilio.NumeroExterior = kvp(indDE).SucursalOrigen.Domicilio
                            End If

                            Cpta.Ubicaciones(indUb + 1).Domicilio.Pais = "MEX"

                            ' Moves past both slots of this pair, so pair k occupies indexes 2k
                            ' and 2k + 1.
                            indUb += 2
                        Next

                        Cpta.Mercancias = New CartaPorteMercancias()
                        ' Only deliveries whose Tipo is not Domicilio count as goods in this
                        ' branch. The loop below fills Mercancia from the same filtered sequence,
                        ' in delivery order.
                        Cpta.Mercancias.NumTotalMercancias = Forden.Entregas.Where(Function(x) x.Tipo <> TipoEntrega.Domicilio).Count
                        Cpta.Mercancias.UnidadPeso = "KGM"
                        Dim acumuladopeso = 0.0
                        Cpta.Mercancias.Mercancia = New CartaPorteMercanciasMercancia(Forden.Entregas.Count - 1) {}
                        Dim indME As Integer = 0

                        For Each det2 In Forden.Entregas.Where(Function(x) x.Tipo <> TipoEntrega.Domicilio)
                            Cpta.Mercancias.Mercancia(indME) = New CartaPorteMercanciasMercancia()
                            Cpta.Mercancias.Mercancia(indME).Descripcion = det2.Descripcion
                            Cpta.Mercancias.Mercancia(indME).ClaveUnidad = "H87"
                            Cpta.Mercancias.Mercancia(indME).Unidad = "Pieza"

                            Cpta.Mercancias.Mercancia(indME).Cantidad = det2.Cantidad
                            Cpta.Mercancias.Mercancia(indME).BienesTransp = det2.CveProdServ
                            Cpta.Mercancias.Mercancia(indME).PesoEnKg = det2.Pesoenkg
                            ' Weights are summed as Double. Three deliveries of 1.5 kg leave
                            ' acumuladopeso at 4.5, which becomes PesoBrutoTotal.
                            acumuladopeso += det2.Pesoenkg
                            Cpta.Mercancias.Mercancia(indME).Dimensiones = det2.Dimensiones
                            Cpta.Mercancias.Mercancia(indME).MaterialPeligroso = CartaPorteMercanciasMercanciaMaterialPeligroso.No
                            ' The declared value is unit cost times quantity; costo 120.50 and
                            ' Cantidad 2 give 241.00. It is tagged MXN even though the
                            ' comprobante's Moneda is XXX.
                            Cpta.Mercancias.Mercancia(indME).ValorMercancia = det2.costo * det2.Cantidad
                            Cpta.Mercancias.Mercancia(indME).MonedaSpecified = True
                            Cpta.Mercancias.Mercancia(indME).Moneda = "MXN"
                            indME += 1
                        Next

                        Cpta.Mercancias.PesoBrutoTotal = acumuladopeso

                        ' Vehicle model and plate come from Forden.Vehiculo, while the permit
                        ' type, permit text and configuration C2 are fixed. This branch uses
                        ' permit type TPXX00.
                        Cpta.Mercancias.Autotransporte = New CartaPorteMercanciasAutotransporte()
                        Cpta.Mercancias.Autotransporte.PermSCT = "TPXX00"
                        Cpta.Mercancias.Autotransporte.NumPermisoSCT = "Permiso no contemplado en el catálogo"
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular = New CartaPorteMercanciasAutotransporteIdentificacionVehicular()
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.AnioModeloVM = Forden.Vehiculo.Modelo
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.ConfigVehicular = c_ConfigAutotransporte.C2
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.PlacaVM = Forden.Vehiculo.Cveidvehicular
                        ' Gross vehicle weight is a constant, not read from Forden.Vehiculo;
                        ' the same value is used below.
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.PesoBrutoVehicular = 500

                        Cpta.Mercancias.Autotransporte.Seguros = New CartaPorteMercanciasAutotransporteSeguros()

                        Cpta.Mercancias.Autotransporte.Seguros.AseguraRespCivil = Forden.Vehiculo.AseguraRespCivil
                        Cpta.Mercancias.Autotransporte.Seguros.PolizaRespCivil = Forden.Vehiculo.PolizaRespCivil
                        ' In Visual Basic a Nothing string compares equal to "", so the cargo
                        ' insurer and policy are assigned only when AseguraCarga holds text.
                        If Forden.AseguraCarga <> "" Then
                            Cpta.Mercancias.Autotransporte.Seguros.AseguraCarga = Forden.AseguraCarga
                            Cpta.Mercancias.Autotransporte.Seguros.PolizaCarga = Forden.PolizaCarga
                        End If

                        Cpta.Mercancias.Autotransporte.Seguros.PrimaSeguro = Forden.PrimaSeguro


                        ' Exactly one figure is written, the driver (TipoFigura Item01), with RFC,
                        ' licence number and name from Forden.Chofer; a Nothing Chofer throws
                        ' here.
                        Cpta.FiguraTransporte = New CartaPorteTiposFigura(0) {}
                        Cpta.FiguraTransporte(0) = New CartaPorteTiposFigura()
                        Cpta.FiguraTransporte(0).TipoFigura = c_FiguraTransporte.Item01 ' "Operador"
                        Cpta.FiguraTransporte(0).RFCFigura = Forden.Chofer.Rfc
                        Cpta.FiguraTransporte(0).NumLicencia = Forden.Chofer.Numlicencia
                        Cpta.FiguraTransporte(0).NombreFigura = Forden.Chofer.Nombre

                        ' CDec converts the Double sum, and the conversion keeps at most 15
                        ' significant digits, so 19.75 stays 19.75.
                        Cpta.TotalDistRec = CDec(DistanciaTotalTraslado)
                    Else

                        ' Reached only when every delivery is Domicilio, or when there are none.
                        ' Each trip runs from the origin branch to a customer address, and both
                        ' timestamps again come from FechaSalida.
                        Dim ddateSalida As Date = Forden.FechaSalida
                        Dim ddateLlegada As Date = Forden.FechaSalida

                        Dim ContOrg As Object = 0
                        ' Groups by origin branch and the delivery's Direccion.Id instead of a
                        ' destination branch. Deliveries from one branch to the same address
                        ' therefore share one pair of locations.
                        For Each kvp In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.Direccion.Id})

                            ContOrg += 1
                        Next

                        ' Sized the same way as in the other branch: two slots per group, and an
                        ' empty array when there are no groups.
                        Cpta.Ubicaciones = New CartaPorteUbicacion(ContOrg * 2 - 1) {}
                        Dim indUb As Integer = 0
                        Dim indOR As Integer = 0


                        For Each kvp In Forden.Entregas.GroupBy(Function(k) New With {Key .idso = k.SucursalOrigen.Id, Key .idsf = k.Direccion.Id})

                            ' The order here is the reverse of the other branch: Origen sits at
                            ' indUb and Destino at indUb + 1. indUb is incremented once mid-loop
                            ' and once at the end, so pair k again fills 2k and 2k + 1.
                            Cpta.Ubicaciones(indUb) = New CartaPorteUbicacion()
                            Cpta.Ubicaciones(indUb).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Origen

                            ' indOR stays 0, so each pair reads its group's first delivery, and
                            ' PadLeft pads short UbicacionSat values to six characters as above.
                            Cpta.Ubicaciones(indUb).IDUbicacion = "OR" & kvp(indOR).SucursalOrigen.Direccion.UbicacionSat.PadLeft(6, "0")


                            Cpta.Ubicaciones(indUb).RFCRemitenteDestinatario = "AAA010101AAA"
                            Cpta.Ubicaciones(indUb).NombreRemitenteDestinatario = "EMPRESAEMISORA"
                            Cpta.Ubicaciones(indUb).FechaHoraSalidaLlegada =
                                ddateSalida.ToString("yyyy-MM-ddTHH:mm:ss")
                            Cpta.Ubicaciones(indUb).Domicilio = New CartaPorteUbicacionDomicilio()
                            Cpta.Ubicaciones(indUb).Domicilio.Calle = kvp(indOR).SucursalOrigen.Domicilio
                            Cpta.Ubicaciones(indUb).Domicilio.CodigoPostal = kvp(indOR).SucursalOrigen.Direccion.CodigoPostal
                            Cpta.Ubicaciones(indUb).Domicilio.Colonia = kvp(indOR).SucursalOrigen.Direccion.UbicacionSat
                            Cpta.Ubicaciones(indUb).Domicilio.Estado = kvp(indOR).SucursalOrigen.Direccion.EstadoSat
                            Cpta.Ubicaciones(indUb).Domicilio.Localidad = kvp(indOR).SucursalOrigen.Direccion.LocalidadSat
                            Cpta.Ubicaciones(indUb).Domicilio.Municipio = kvp(indOR).SucursalOrigen.Direccion.Municipiosat
                            If kvp(indOR).SucursalOrigen.Domicilio.Length > 45 Then
                                Cpta.Ubicaciones(indUb).Domicilio.NumeroExterior = kvp(indOR).SucursalOrigen.Domicilio.Substring(0, 45)
                            Else
                                Cpta.Ubicaciones(indUb).Domicilio.NumeroExterior = kvp(indOR).SucursalOrigen.Domicilio
                            End If

                            Cpta.Ubicaciones(indUb).Domicilio.Pais = "MEX"


                            indUb += 1
                            Cpta.Ubicaciones(indUb) = New CartaPorteUbicacion()
                            Cpta.Ubicaciones(indUb).TipoUbicacion = CartaPorteUbicacionTipoUbicacion.Destino

                            ' Destination data come from the delivery's own Direccion and the
                            ' recipient name from Cliente.RazonSocial, with the fixed RFC
                            ' XAXX010101000. A Nothing Direccion or Cliente throws.
                            Cpta.Ubicaciones(indUb).IDUbicacion = "DE" & kvp(indOR).Direccion.UbicacionSat.PadLeft(6, "0")


                            Cpta.Ubicaciones(indUb).RFCRemitenteDestinatario = "XAXX010101000"
                            Cpta.Ubicaciones(indUb).NombreRemitenteDestinatario = kvp(indOR).Cliente.RazonSocial
                            Cpta.Ubicaciones(indUb).FechaHoraSalidaLlegada =
                                ddateLlegada.ToString("yyyy-MM-ddTHH:mm:ss")
                            ' As in the other branch, the distance is attached to the Destino
                            ' entry and added to DistanciaTotalTraslado.
                            Cpta.Ubicaciones(indUb).DistanciaRecorridaSpecified = True
                            Cpta.Ubicaciones(indUb).DistanciaRecorrida = kvp(indOR).KmCalculado
                            DistanciaTotalTraslado = DistanciaTotalTraslado + CDbl(kvp(indOR).KmCalculado)
                            Cpta.Ubicaciones(indUb).Domicilio = New CartaPorteUbicacionDomicilio()
                            ' Both Calle and NumeroExterior come from Direccion.Indicaciones;
                            ' a Nothing value throws.
                            Cpta.Ubicaciones(indUb).Domicilio.Calle = kvp(indOR).Direccion.Indicaciones
                            Cpta.Ubicaciones(indUb).Domicilio.CodigoPostal = kvp(indOR).Direccion.CodigoPostal
                            Cpta.Ubicaciones(indUb).Domicilio.Colonia = kvp(indOR).Direccion.UbicacionSat
                            Cpta.Ubicaciones(indUb).Domicilio.Estado = kvp(indOR).Direccion.EstadoSat
                            Cpta.Ubicaciones(indUb).Domicilio.Localidad = kvp(indOR).Direccion.LocalidadSat
                            Cpta.Ubicaciones(indUb).Domicilio.Municipio = kvp(indOR).Direccion.Municipiosat


                            ' Indicaciones longer than 45 characters is cut to its first 45 for
                            ' NumeroExterior, while Calle keeps the full text.
                            If kvp(indOR).Direccion.Indicaciones.Length > 45 Then
                                Cpta.Ubicaciones(indUb).Domicilio.NumeroExterior = kvp(indOR).Direccion.Indicaciones.Substring(0, 45)
                            Else
                                Cpta.Ubicaciones(indUb).Domicilio.NumeroExterior = kvp(indOR).Direccion.Indicaciones
                            End If

                            Cpta.Ubicaciones(indUb).Domicilio.Pais = "MEX"
                            indUb += 1
                        Next

                        Cpta.Mercancias = New CartaPorteMercancias()
                        ' Here only Domicilio deliveries count. Every delivery is Domicilio in
                        ' this branch, so NumTotalMercancias, the array length and the number of
                        ' loop passes all equal Forden.Entregas.Count.
                        Cpta.Mercancias.NumTotalMercancias = Forden.Entregas.Where(Function(x) x.Tipo = TipoEntrega.Domicilio).Count
                        Cpta.Mercancias.UnidadPeso = "KGM"
                        Dim acumuladopeso = 0.0
                        Cpta.Mercancias.Mercancia = New CartaPorteMercanciasMercancia(Forden.Entregas.
                                                                  Where(
                                                                      Function(x) x.Tipo = TipoEntrega.Domicilio).
                                                                  Count - 1) {}
                        Dim indME As Integer = 0

                        For Each det2 In Forden.Entregas.Where(Function(x) x.Tipo = TipoEntrega.Domicilio)
                            Cpta.Mercancias.Mercancia(indME) = New CartaPorteMercanciasMercancia()
                            Cpta.Mercancias.Mercancia(indME).Descripcion = det2.Descripcion
                            Cpta.Mercancias.Mercancia(indME).ClaveUnidad = "H87"
                            Cpta.Mercancias.Mercancia(indME).Unidad = "Pieza"
                            Cpta.Mercancias.Mercancia(indME).Cantidad = 1
                            Cpta.Mercancias.Mercancia(indME).BienesTransp = det2.CveProdServ
                            Cpta.Mercancias.Mercancia(indME).PesoEnKg = det2.Pesoenkg
                            acumuladopeso = acumuladopeso + det2.Pesoenkg
                            Cpta.Mercancias.Mercancia(indME).Dimensiones = det2.Dimensiones
                            Cpta.Mercancias.Mercancia(indME).MaterialPeligroso = CartaPorteMercanciasMercanciaMaterialPeligroso.No
                            Cpta.Mercancias.Mercancia(indME).ValorMercancia = det2.costo * det2.Cantidad
                            Cpta.Mercancias.Mercancia(indME).MonedaSpecified = True
                            Cpta.Mercancias.Mercancia(indME).Moneda = "MXN"

                            indME += 1
                        Next


                        Cpta.Mercancias.PesoBrutoTotal = acumuladopeso

                        Cpta.Mercancias.Autotransporte = New CartaPorteMercanciasAutotransporte()
                        ' Vehicle, insurance and figure data are filled as in the other branch,
                        ' but here the permit type is TPAF02 instead of TPXX00.
                        Cpta.Mercancias.Autotransporte.PermSCT = "TPAF02"
                        Cpta.Mercancias.Autotransporte.NumPermisoSCT = "Permiso no contemplado en el catálogo"
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular = New CartaPorteMercanciasAutotransporteIdentificacionVehicular()
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.AnioModeloVM = Forden.Vehiculo.Modelo
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.ConfigVehicular = c_ConfigAutotransporte.C2
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.PlacaVM = Forden.Vehiculo.Cveidvehicular
                        Cpta.Mercancias.Autotransporte.IdentificacionVehicular.PesoBrutoVehicular = 500

                        Cpta.Mercancias.Autotransporte.Seguros = New CartaPorteMercanciasAutotransporteSeguros()

                        Cpta.Mercancias.Autotransporte.Seguros.AseguraRespCivil = Forden.Vehiculo.AseguraRespCivil
                        Cpta.Mercancias.Autotransporte.Seguros.PolizaRespCivil = Forden.Vehiculo.PolizaRespCivil
                        Cpta.Mercancias.Autotransporte.Seguros.PrimaSeguro = Forden.PrimaSeguro
                        If Forden.AseguraCarga <> "" Then
                            Cpta.Mercancias.Autotransporte.Seguros.AseguraCarga = Forden.AseguraCarga
                            Cpta.Mercancias.Autotransporte.Seguros.PolizaCarga = Forden.PolizaCarga
                        End If

                        Cpta.FiguraTransporte = New CartaPorteTiposFigura(0) {}
                        Cpta.FiguraTransporte(0) = New CartaPorteTiposFigura()
                        Cpta.FiguraTransporte(0).TipoFigura = c_FiguraTransporte.Item01 ' "Operador"
                        Cpta.FiguraTransporte(0).RFCFigura = Forden.Chofer.Rfc
                        Cpta.FiguraTransporte(0).NumLicencia = Forden.Chofer.Numlicencia
                        Cpta.FiguraTransporte(0).NombreFigura = Forden.Chofer.Nombre

                        Cpta.TotalDistRec = CDec(DistanciaTotalTraslado)
                    End If

                    ' The complement is serialized to its own file in APL.BITPath, named
                    ' cfdicartap plus RFC, serie and folio, and then loaded back. This turns the
                    ' CartaPorte object into an XmlElement that Complemento.Any can hold.
                    Dim Archivo_Cpta As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                    Dim strFileNameCpta As String = System.IO.Path.Combine(Archivo_Cpta,
                                                           "cfdicartap" & comprobantesDAT.RFC.ToString() &
                                                           comprobantesDAT.Serie.ToString() &
                                                           comprobantesDAT.Folio.ToString() & ".xml")
                    CreaXMLCartaporte(Cpta, strFileNameCpta, True)


                    Dim oDocumentoCpta As XmlDocument = New XmlDocument()
                    oDocumentoCpta.Load(strFileNameCpta)

                    ' ImportNode with deep = True copies the root element and all of its
                    ' descendants. TryCast yields the XmlElement that Any expects, so the whole
                    ' Carta Porte becomes the single child of Complemento.
                    xml.Complemento =
                        New ComprobanteComplemento() With
                            {.Any = {TryCast(oDocumentoCpta.ImportNode(oDocumentoCpta.DocumentElement, True),
                                             XmlElement)}}

                    Dim Archivo_Bit As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                    ' This name matches the one File.Exists checks, but it lives in APL.BITPath.
                    ' The two settings must name different folders, or an unsigned file left by a
                    ' failure after this write would be taken as stamped on the next call.
                    Dim strFileNameBit As String = System.IO.Path.Combine(Archivo_Bit,
                                                           "cfdi" & comprobantesDAT.RFC.ToString() &
                                                           comprobantesDAT.Serie.ToString() &
                                                           comprobantesDAT.Folio.ToString() & ".xml")
                    ' First write of the unsigned comprobante; the same path is written again
                    ' below, so only the signed version remains.
                    CreaXML(xml, strFileNameBit, True)

                    ' Certificado holds the Base64 of the raw certificate bytes read from
                    ' APL.CertFile. A verifier checks Sello against this certificate, so it must
                    ' belong to the same key pair as the private key in APL.PFXFile.
                    Dim certificate = New X509Certificate2
                    Dim Archivocertificado As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString()
                    Dim binCert As Byte() = ReadFile(Archivocertificado)

                    certificate = New X509Certificate2(binCert)

                    xml.Certificado = System.Convert.ToBase64String(certificate.GetRawCertData())

                    xml.NoCertificado = ResourceHelper.GetAppSetting("APL.CertNumber").ToString()

                    'Generación de  cadena original y sello 
                    Dim strFileNameSello As String = System.IO.Path.Combine(Archivo_Bit,
                                                           "cfdi" & comprobantesDAT.RFC.ToString() &
                                                           comprobantesDAT.Serie.ToString() &
                                                           comprobantesDAT.Folio.ToString() & ".xml")
                    ' The original string is computed from this file, so Certificado,
                    ' NoCertificado and every other value must already be set when it is
                    ' written. Sello is still empty here; it is filled in and the file written
                    ' again below.
                    CreaXML(xml, strFileNameSello, True)
                    Dim archivoXslt As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()
                    ' cadenaori is produced from the written file with the stylesheet at
                    ' APL.XSLTFile. The same string is signed below and later printed on the
                    ' report.
                    cadenaori = GetCadenaOriginal(strFileNameSello, archivoXslt)
                    Dim pfxFile As String = ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                    ' The PFX path and password are read from configuration on every call, and a
                    ' wrong password makes the X509Certificate2 constructor throw a
                    ' CryptographicException.
                    Dim password As String = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
                    ' The key is opened as exportable because its private parameters are
                    ' copied out below; without that flag ExportParameters(True) throws a
                    ' CryptographicException and nothing gets signed.
                    Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = New System.Security.Cryptography.X509Certificates.X509Certificate2(pfxFile, password, System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
                    Dim rsa = CType(cert.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
                    ' Copying the key into a newly constructed provider lets SignData accept
                    ' "SHA256"; the provider a PFX key is loaded into may not support that
                    ' algorithm. The cast above throws InvalidCastException when the
                    ' certificate's private key is not an RSACryptoServiceProvider.
                    Dim rsaPriv As RSACryptoServiceProvider = New RSACryptoServiceProvider()
                    rsaPriv.ImportParameters(rsa.ExportParameters(True))
                    ' Signs the UTF-8 bytes of the original string with RSA, SHA-256 and
                    ' PKCS#1 v1.5 padding. Any value of the comprobante changed after the
                    ' write above makes this seal stop matching the document.
                    Dim bytesSignature = rsaPriv.SignData(System.Text.Encoding.UTF8.GetBytes(cadenaori), "SHA256")
                    ' Stores the signature as Base64; a 2048-bit key, for instance, yields 256
                    ' signature bytes and 344 Base64 characters.
                    xml.Sello = System.Convert.ToBase64String(bytesSignature)

                    CreaXML(xml, strFileNameSello, True)
                    ' The signed file is reloaded as an XmlDocument so that namespace and schema
                    ' attributes can be added to its root element and saved back to the same path.
                    Dim doc As XmlDocument = New XmlDocument()
                    doc.Load(strFileNameSello)

                    ' CreateAttribute with prefix xsi and the XMLSchema-instance namespace
                    ' produces xsi:schemaLocation. Its value lists, separated by spaces, each
                    ' namespace followed by its schema location, for CFDI 4 and Carta Porte 3.0.
                    Dim attr As XmlAttribute = doc.CreateAttribute("xsi", "schemaLocation",
                                                                   "http://www.w3.org/2001/XMLSchema-instance")
                    attr.Value =
                        "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd http://www.sat.gob.mx/CartaPorte30 http://www.sat.gob.mx/sitio_internet/cfd/CartaPorte/CartaPorte30.xsd"
                    ' Declares the cartaporte30 prefix on the root element. doc.Save then
                    ' overwrites the signed file with this extended version.
                    doc.DocumentElement.SetAttribute("xmlns:cartaporte30", "http://www.sat.gob.mx/CartaPorte30")
                    doc.DocumentElement.SetAttributeNode(attr)
                    doc.Save(strFileNameSello)



                    'Timbrado 
                    Dim apifacturalo As String = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString
                    Dim clientefacturalo As New LanleVio.facturaloplus.ServicioTimbradoWSPortTypeClient
                    Dim RespFact As New LanleVio.facturaloplus.RespuestaTimbrado
                    ' This is the same APL.XMLPath whose file the File.Exists check at the start
                    ' looks for.
                    Dim Archivo_Timbrado As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()

                    ' Sends the signed XML text, including the attributes added above,
                    ' with the key from APL.Apifacturalo.
                    RespFact = clientefacturalo.timbrar(apifacturalo, doc.InnerXml)
                    'Comentar esta sección para hacer pruebas sin timbrar 
                    Dim xmlTimb As New XmlDocument()
                    ' RespFact.data is parsed as XML. When it is not well-formed, LoadXml throws,
                    ' the catch block logs the message and no stamped file is saved, so the next
                    ' call builds, seals and sends again.
                    xmlTimb.LoadXml(RespFact.data)
                    ' Built by plain concatenation, unlike the Path.Combine above, so
                    ' APL.XMLPath must end with a directory separator for this file to be the
                    ' one File.Exists finds on the next call.
                    xmlTimb.Save(Archivo_Timbrado & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() &
                                 comprobantesDAT.Folio.ToString() & ".xml")
                End If

                'Lectura de Datos 

                Dim xmlDAT As New XmlDocument()
                ' Data is always read back from the stamped file, whether it was written just
                ' now or already existed.
                Dim Archivo_Timbrado_dat As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
                xmlDAT.Load(Archivo_Timbrado_dat & "cfdi" & comprobantesDAT.RFC.ToString() &
                            comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                ' In Visual Basic a Nothing string compared with "" is True, so this test catches
                ' the stamped-file path, where cadenaori was never assigned. The string is then
                ' rebuilt from the stamped file with the same stylesheet.
                If cadenaori = "" Then
                    Dim archivoXsltPorc As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()
                    cadenaori = GetCadenaOriginal(Archivo_Timbrado_dat & "cfdi" & comprobantesDAT.RFC.ToString() &
                                                  comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml", archivoXsltPorc)

                End If

                Dim xmltim As New XmlDocument()
                xmltim.Load(Archivo_Timbrado_dat & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() &
                            comprobantesDAT.Folio.ToString() & ".xml")
                ' GetElementsByTagName matches the qualified name, so these lookups rely on the
                ' stamped file using the cfdi prefix; with another prefix nothing would match and
                ' every value would stay empty.
                Dim elemXML = xmltim.GetElementsByTagName("cfdi:Comprobante")

                Dim Tipo As Object = ""
                Dim serie As Object = ""
                Dim Folio As Object = ""
                Dim Fecha As Object = ""
                Dim Sello As Object = ""
                Dim NoCert As Object = ""
                Dim SubTot As Object = ""
                Dim Tots As Object = ""
                Dim Mon As Object = ""
                Dim CondPag As Object = ""
                Dim Fpago As Object = ""
                Dim Mpago As Object = ""
                Dim UsoCFDI As Object = ""
                Dim lugarex As Object = ""
                Dim Descuentofac As Object = ""

                If elemXML.Count > 0 Then
                    ' If several elements matched, the loop would leave the last one's values. The
                    ' file has a single cfdi:Comprobante root, so there is one pass.
                    For Each elem As XmlElement In elemXML
                        Tipo = VarXml(elem, "TipoDeComprobante")
                        serie = VarXml(elem, "Serie")
                        Folio = VarXml(elem, "Folio")
                        Fecha = VarXml(elem, "Fecha")
                        ' This is the Comprobante's own seal; only its last eight characters are
                        ' used later, in the QR text.
                        Sello = VarXml(elem, "Sello")
                        NoCert = VarXml(elem, "NoCertificado")
                        SubTot = VarXml(elem, "SubTotal")
                        Descuentofac = VarXml(elem, "Descuento")
                        Tots = VarXml(elem, "Total")
                        Mon = VarXml(elem, "Moneda")
                        CondPag = VarXml(elem, "condicionesDePago")
                        Fpago = VarXml(elem, "FormaPago")
                        Mpago = VarXml(elem, "MetodoPago")
                        UsoCFDI = VarXml(elem, "UsoCFDI")
                        lugarex = VarXml(elem, "LugarExpedicion")
                    Next
                End If

                ' Issuer RFC and name are read back from the stamped file as the stamping service
                ' returned it, not from configuration.
                elemXML = xmltim.GetElementsByTagName("cfdi:Emisor")
                Dim Rfc_empresa As Object = ""
                Dim Nombre_emisora As Object = ""
                Dim RegimenFiscal As String = ""

                If elemXML.Count > 0 Then
                    For Each elem As XmlElement In elemXML
                        Rfc_empresa = VarXml(elem, "Rfc")
                        Nombre_emisora = VarXml(elem, "Nombre")
                        RegimenFiscal = VarXml(elem, "RegimenFiscal")
                    Next
                End If

                Dim Rfc_cliente As Object = ""
                Dim Nombre_cliente As Object = ""
                elemXML = xmltim.GetElementsByTagName("cfdi:Receptor")

                If elemXML.Count > 0 Then
                    For Each elem As XmlElement In elemXML
                        Rfc_cliente = VarXml(elem, "Rfc")
                        Nombre_cliente = VarXml(elem, "Nombre")

                        ' The UsoCFDI read from Comprobante above is replaced by the
                        ' Receptor's value, which is the element where it is written when the
                        ' document is built.
                        UsoCFDI = VarXml(elem, "UsoCFDI")
                    Next
                End If

                Dim Total_ImpTrasladados As Object = ""
                ' The comprobante built here has no Impuestos element, so Total_ImpTrasladados
                ' normally stays "" and Val turns it into 0 below.
                elemXML = xmltim.GetElementsByTagName("cfdi:Impuestos")

                If elemXML.Count > 0 Then
                    For Each elem As XmlElement In elemXML
                        Total_ImpTrasladados = VarXml(elem, "TotalImpuestosTrasladados")
                    Next
                End If

                Dim Uuid As Object = ""
                Dim Fecha_timbrado As Object = ""
                Dim noCertiSat As Object = ""
                Dim SelloCFD As Object = ""
                Dim selloSat As Object = ""

                elemXML = xmltim.GetElementsByTagName("cfdi:Complemento")
                If elemXML.Count > 0 Then

                    ' Only the children of the first cfdi:Complemento are iterated. They are
                    ' matched by local name, so the TimbreFiscalDigital's own prefix does not
                    ' matter, and Like without wildcard characters compares the whole string.
                    For Each elem As XmlElement In elemXML.Item(0)
                        If elem.LocalName Like "TimbreFiscalDigital" Then
                            ' The UUID, stamping date, SAT certificate number and both seals come
                            ' from the timbre. The UUID is also printed as the folio fiscal and
                            ' used as the id in the QR text.
                            Uuid = VarXml(elem, "UUID")
                            Fecha_timbrado = VarXml(elem, "FechaTimbrado")
                            noCertiSat = VarXml(elem, "NoCertificadoSAT")
                            SelloCFD = VarXml(elem, "SelloCFD")
                            selloSat = VarXml(elem, "SelloSAT")
                        End If
                    Next
                End If

                Dim TipoRelacion As Object = ""
                Dim UuidRelacionado As Object = ""
                elemXML = xmltim.GetElementsByTagName("cfdi:CfdiRelacionados")
                If elemXML.Count > 0 Then
                    For Each elem As XmlElement In elemXML
                        TipoRelacion = VarXml(elem, "TipoRelacion")
                        For Each relacionado As Object In elemXML.Item(0)
                            If relacionado.LocalName Like "CfdiRelacionado" Then
                                UuidRelacionado = VarXml(relacionado, "UUID")
                            End If
                        Next
                    Next
                End If

                ' ClaveproC, impuestoC, tipoFactorC, ivagra and iImporteC are never assigned, so
                ' their Val results are 0 in every row, and ivagra reaches the report as an empty
                ' string.
                Dim NoIdenC As String = ""
                Dim CantidadC As String = ""
                Dim UnidadC As String = ""
                Dim DescripcionC As String = ""
                Dim valUnitarioC As String = ""
                Dim importeC As String = ""
                Dim DescuentoC As String = ""
                Dim ClaveproC As String = ""
                Dim impuestoC As String = ""
                Dim tipoFactorC As String = ""
                Dim ivagra As String = ""
                Dim iImporteC As String = ""

                Dim cont_Conceptos As Integer
                Dim tabla_traslados As New DataTable
                Dim tabla_ubicaciones As New DataTable
                Dim tabla_mercancias As New DataTable
                Dim ConceptoPd = ""

                ' Values are added positionally, so the order of these fifteen columns must match
                ' the argument order of Rows.Add below, from ClaveProdser through nombreunidad.
                tabla_traslados.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                tabla_traslados.Columns.Add("cantidad", Type.GetType("System.String"))
                tabla_traslados.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                tabla_traslados.Columns.Add("Descripcion", Type.GetType("System.String"))
                tabla_traslados.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("Importe", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("Base", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("Impuesto", Type.GetType("System.String"))
                tabla_traslados.Columns.Add("TipoFactor", Type.GetType("System.String"))
                tabla_traslados.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))

                tabla_traslados.Columns.Add("porDes", Type.GetType("System.Decimal"))
                tabla_traslados.Columns.Add("nombreunidad", Type.GetType("System.String"))

                ' Thirteen string columns, one row per Ubicacion, in the same order Rows.Add
                ' passes them; no distance column is kept.
                tabla_ubicaciones.Columns.Add("TipoUbicacion", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("IDUbicacion", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("RFCRemitenteDestinatario", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("NombreRemitenteDestinatario", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("FechaHoraSalidaLlegada", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("Calle", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("NumeroExterior", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("Colonia", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("Localidad", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("Municipio", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("Estado", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("Pais", Type.GetType("System.String"))
                tabla_ubicaciones.Columns.Add("CodigoPostal", Type.GetType("System.String"))

                ' Seven string columns, one row per Mercancia. Numeric values such as PesoEnKg are
                ' kept as the text read from the XML.
                tabla_mercancias.Columns.Add("BienesTransp", Type.GetType("System.String"))
                tabla_mercancias.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                tabla_mercancias.Columns.Add("Descripcion", Type.GetType("System.String"))
                tabla_mercancias.Columns.Add("Cantidad", Type.GetType("System.String"))
                tabla_mercancias.Columns.Add("Unidad", Type.GetType("System.String"))
                tabla_mercancias.Columns.Add("Dimensiones", Type.GetType("System.String"))
                tabla_mercancias.Columns.Add("PesoEnKg", Type.GetType("System.String"))

                elemXML = xmltim.GetElementsByTagName("cfdi:Conceptos")
                If elemXML.Count > 0 Then

                    ' Rows come from the children of the first cfdi:Conceptos element, once per
                    ' matching element. The built comprobante has one Conceptos element, so each
                    ' concept is added once.
                    For Each elem As XmlElement In elemXML
                        If elem.LocalName Like "Conceptos" Then
                            cont_Conceptos = 0
                            For Each elemC As Object In elemXML.Item(0)
                                NoIdenC = VarXml(elemC, "ClaveProdServ")
                                CantidadC = VarXml(elemC, "Cantidad")
                                UnidadC = VarXml(elemC, "ClaveUnidad")
                                DescripcionC = VarXml(elemC, "Descripcion")
                                ' Convert.ToDecimal parses these strings with the current culture
                                ' and throws on an empty string. A concept without ValorUnitario
                                ' or Importe therefore ends in the catch block.
                                valUnitarioC = VarXml(elemC, "ValorUnitario")
                                importeC = VarXml(elemC, "Importe")

                                DescuentoC = VarXml(elemC, "Descuento")
                                cont_Conceptos += 1


                                ' H87 gives the unit name PIEZA and any other ClaveUnidad gives
                                ' SERVICIO; every concept built here uses H87.
                                If UnidadC = "H87" Then
                                    ConceptoPd = "PIEZA"
                                Else
                                    ConceptoPd = "SERVICIO"
                                End If


                                ' ImportecDesc is Importe minus Descuento. With the zero amounts
                                ' written here, Importe 0 and a missing Descuento (Val of "" is 0)
                                ' give 0. porDes is always 0.
                                tabla_traslados.Rows.Add(NoIdenC, [CantidadC], UnidadC, DescripcionC,
                                                         Convert.ToDecimal(valUnitarioC), Convert.ToDecimal(importeC),
                                                         CDec(Val(DescuentoC)), CDec(Val(ClaveproC)),
                                                         Val(impuestoC), tipoFactorC, CDec(Val(ivagra)), CDec(Val(iImporteC)),
                                                         Convert.ToDecimal(importeC) - CDec(Val(DescuentoC)), 0, ConceptoPd)

                            Next
                        End If


                    Next
                End If

                ' Carta porte
                Dim TipoUbicación As String = ""
                Dim IdUbicación As String = ""
                Dim RfcRemitenteDestinatario As String = ""
                Dim NombreRemitenteDestinatario As String = ""
                Dim FechayHoraSalidaLlegada As String = ""
                Dim DistanciaTras As String = ""
                Dim Calle As String = ""
                Dim NumeroExterior As String = ""
                Dim Colonia As String = ""
                Dim Localidad As String = ""
                Dim Municipio As String = ""
                Dim Estado As String = ""
                Dim Pais As String = ""
                Dim CodigoPostal As String = ""
                Dim PermSCTMer As String = ""
                Dim NumPermisoSCTMer As String = ""
                Dim Config_Vehicular As String = ""
                Dim AnioModeloVM As String = ""
                Dim Placa_VM As String = ""
                Dim aseRespCivil As String = ""
                Dim poli_RespCivil As String = ""
                Dim prima_seguro As String = ""
                Dim asegCarga As String = ""
                Dim polizaCarga As String = ""
                Dim DistanciaRecorrida As String = ""
                Dim RFC_figTras As String = ""
                Dim Num_Licencia As String = ""
                Dim NombreF_Tras As String = ""
                Dim BienesTransp As String = ""
                Dim ClaveUnidadMer As String = ""
                Dim DescripcionMer As String = ""
                Dim CantidadMer As String = ""
                Dim UnidadMer As String = ""
                Dim DimencionesMer As String = ""
                Dim PesoMerKg As String = ""
                Dim PesoBrutoTotal As String = ""
                Dim UnidadPeso As String = ""
                Dim NumTotalMercancias As String = ""

                'Lectura de Complementos 
                elemXML = xmltim.GetElementsByTagName("cfdi:Complemento")
                ' Location rows are read by position rather than by name. The loop walks the
                ' children of the first child of the first cfdi:Complemento, and Conts stays 0. It
                ' therefore relies on CartaPorte being the first complement child and Ubicaciones
                ' being its first child.
                If elemXML.Count > 0 Then

                    For Each elem As XmlElement In elemXML.Item(0)
                        If elem.LocalName Like "CartaPorte" Then


                            Dim indUB As Integer = 0
                            DistanciaTras = VarXml(elem, "TotalDistRec")
                            Dim Conts As Integer = 0
                            For Each DatCPorte As Object In elemXML.Item(0).ChildNodes(0) _
                                .ChildNodes(Conts)
                                ' Each node here is one Ubicacion; its own attributes supply the
                                ' type, id, party RFC and name, and the timestamp.
                                TipoUbicación = VarXml(DatCPorte, "TipoUbicacion")

                                IdUbicación = VarXml(DatCPorte, "IDUbicacion")

                                RfcRemitenteDestinatario = VarXml(DatCPorte, "RFCRemitenteDestinatario")

                                NombreRemitenteDestinatario = VarXml(DatCPorte, "NombreRemitenteDestinatario")

                                FechayHoraSalidaLlegada = VarXml(DatCPorte, "FechaHoraSalidaLlegada")
                                Dim nodoPadre = elemXML.Item(0).ChildNodes(indUB).ChildNodes(Conts)
                                Dim Hijo0 = elemXML.Item(0).ChildNodes(indUB).ChildNodes(Conts).ChildNodes(0).ChildNodes(0)

                                ' The Ubicacion's children hold the address, and each address
                                ' field takes the value from the last child visited.
                                For Each ubicacion As Object In DatCPorte
                                    Calle = VarXml(ubicacion, "Calle")

                                    NumeroExterior = VarXml(ubicacion, "NumeroExterior")
                                    Colonia = VarXml(ubicacion, "Colonia")
                                    Localidad = VarXml(ubicacion, "Localidad")
                                    Municipio = VarXml(ubicacion, "Municipio")
                                    Estado = VarXml(ubicacion, "Estado")
                                    Pais = VarXml(ubicacion, "Pais")
                                    CodigoPostal = VarXml(ubicacion, "CodigoPostal")

                                Next
                                ' One row per Ubicacion in document order, so the rows follow the
                                ' Destino/Origen or Origen/Destino order chosen when the
                                ' complement was built.
                                tabla_ubicaciones.Rows.Add(TipoUbicación, IdUbicación, RfcRemitenteDestinatario, NombreRemitenteDestinatario,
                                                           FechayHoraSalidaLlegada, Calle, NumeroExterior,
                                                           Colonia, Localidad, Municipio, Estado, Pais,
                                                           CodigoPostal)

                            Next

                        End If
                    Next
                End If

                elemXML = xmltim.GetElementsByTagName("cfdi:Complemento")
                If elemXML.Count > 0 Then

                    ' A second pass over the same complement children, this time by local name,
                    ' collects goods, vehicle, insurance and figure data wherever CartaPorte sits
                    ' among those children.
                    For Each elemI As Object In elemXML.Item(0)

                        If elemI.LocalName Like "CartaPorte" Then

                            For Each elem As Object In elemI
                                If elem.LocalName Like "Mercancias" Then


                                    PesoBrutoTotal = VarXml(elem, "PesoBrutoTotal")
                                    UnidadPeso = VarXml(elem, "UnidadPeso")
                                    NumTotalMercancias = VarXml(elem, "NumTotalMercancias")

                                    ' Each Mercancia child adds its own row. Values from
                                    ' Autotransporte overwrite the scalar variables, so if there
                                    ' were several such blocks only the last would be kept.
                                    For Each Datmercan As Object In elem

                                        If Datmercan.LocalName Like "Mercancia" Then

                                            BienesTransp = VarXml(Datmercan, "BienesTransp")
                                            ClaveUnidadMer = VarXml(Datmercan, "ClaveUnidad")
                                            DescripcionMer = VarXml(Datmercan, "Descripcion")
                                            CantidadMer = VarXml(Datmercan, "Cantidad")
                                            UnidadMer = VarXml(Datmercan, "Unidad")
                                            DimencionesMer = VarXml(Datmercan, "Dimensiones")
                                            PesoMerKg = VarXml(Datmercan, "PesoEnKg")
                                            tabla_mercancias.Rows.Add(BienesTransp, ClaveUnidadMer,
                                                                      DescripcionMer, CantidadMer, UnidadMer,
                                                                      DimencionesMer, PesoMerKg)


                                        End If

                                        If Datmercan.LocalName Like ("Autotransporte") Then

                                            PermSCTMer = VarXml(Datmercan, "PermSCT")
                                            NumPermisoSCTMer = VarXml(Datmercan, "NumPermisoSCT")

                                            For Each parte As Object In Datmercan
                                                ' The vehicle configuration, model and plate and the
                                                ' five insurance values come from the two children
                                                ' of Autotransporte, told apart by local name.
                                                If parte.LocalName = "IdentificacionVehicular" Then
                                                    Config_Vehicular = VarXml(parte, "ConfigVehicular")
                                                    AnioModeloVM = VarXml(parte, "AnioModeloVM")
                                                    Placa_VM = VarXml(parte, "PlacaVM")

                                                ElseIf parte.LocalName = "Seguros" Then
                                                    aseRespCivil = VarXml(parte, "AseguraRespCivil")
                                                    poli_RespCivil = VarXml(parte, "PolizaRespCivil")
                                                    prima_seguro = VarXml(parte, "PrimaSeguro")
                                                    asegCarga = VarXml(parte, "AseguraCarga")
                                                    polizaCarga = VarXml(parte, "PolizaCarga")

                                                End If

                                            Next

                                        End If
                                    Next
                                Else

                                    ' FiguraTransporte is tested only in the Else of the
                                    ' Mercancias test. With the single TiposFigura written above,
                                    ' the driver's RFC, licence and name reach the report.
                                    If elem.LocalName Like ("FiguraTransporte") Then
                                        'Figura Transporte

                                        For Each TipoFig As Object In elem

                                            If TipoFig.LocalName Like "TiposFigura" Then

                                                RFC_figTras = VarXml(TipoFig, "RFCFigura")
                                                Num_Licencia = VarXml(TipoFig, "NumLicencia")
                                                NombreF_Tras = VarXml(TipoFig, "NombreFigura")
                                            End If

                                        Next


                                    End If
                                End If
                            Next

                        End If
                    Next
                End If

                'REPORTE
                Dim rprfac As CrystalDecisions.CrystalReports.Engine.ReportDocument = New CrystalDecisions.
                    CrystalReports.Engine.ReportDocument()
                ' APL.RPTPath is concatenated directly with the file name, so it must end with a
                ' directory separator.
                Dim rutaRpt As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
                rprfac.Load(rutaRpt & "facturacartaporte.rpt")

                'Agregar Llenar Datos "FacturaDetalles"
                Dim Datasetprei As New DataSet()
                Dim tablatras As New DataTable

                ' The copies are renamed DataTable1, DataTable2 and DataTable3 before being added,
                ' so each table reaches the report under the name it is bound to.
                tablatras = tabla_traslados.Copy()
                tablatras.TableName = "DataTable1"
                Datasetprei.Tables.Add(tablatras)

                Dim tablaUbi As New DataTable
                tablaUbi = tabla_ubicaciones.Copy()
                tablaUbi.TableName = "DataTable2"
                Datasetprei.Tables.Add(tablaUbi)

                Dim tablaMer As New DataTable
                tablaMer = tabla_mercancias.Copy()
                tablaMer.TableName = "DataTable3"
                Datasetprei.Tables.Add(tablaMer)

                Dim Dataset As DataSet = Datasetprei
                ' The same DataSet feeds the main report and its first two subreports;
                ' Subreports(1) requires the loaded .rpt to contain at least two subreports.
                rprfac.SetDataSource(Dataset)
                rprfac.Subreports(0).SetDataSource(Dataset)
                rprfac.Subreports(1).SetDataSource(Dataset)


                ' The issuer header lines come from configuration, not from the stamped XML. Only
                ' the expedition code below uses a value read back from the file, LugarExpedicion.
                rprfac.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                rprfac.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())
                rprfac.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                rprfac.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString)
                rprfac.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString)
                rprfac.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)

                rprfac.SetParameterValue("titnombreexpide", "")
                rprfac.SetParameterValue("titdireccionexpide", "")
                rprfac.SetParameterValue("titciudadexpide", "")
                rprfac.SetParameterValue("titestadoexpide", "")
                rprfac.SetParameterValue("titcpexpide", "")
                rprfac.SetParameterValue("titcodigoexpedicion", lugarex)

                rprfac.SetParameterValue("tittipodocumento", "Traslado")
                rprfac.SetParameterValue("titnumfacturaserie", serie)
                rprfac.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString())
                rprfac.SetParameterValue("titfecha", Fecha)
                rprfac.SetParameterValue("titcodcomprobante", Tipo)
                rprfac.SetParameterValue("secnombrecliente", Nombre_cliente)
                rprfac.SetParameterValue("secrfc", Rfc_cliente)
                ' The customer's address comes from comprobantesDAT.Direccion, not from the XML,
                ' so its Ciudad and Estado must be set. A Nothing here throws after the file has
                ' already been stamped, and the next call takes the stamped-file path.
                rprfac.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                rprfac.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rprfac.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rprfac.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)

                ' This is the Receptor's UsoCFDI read above.
                rprfac.SetParameterValue("seccodusocfdi", UsoCFDI)

                rprfac.SetParameterValue("titcodrelacion", "")
                rprfac.SetParameterValue("titnamerelacion", "")
                rprfac.SetParameterValue("tituuid", "")
                rprfac.SetParameterValue("titfacturarelacionada", "")

                ' XAXX010101000 prints a fixed usage name and any other RFC prints
                ' comprobantesDAT.NombreUsoCFDI, while the usage code printed beside it always
                ' comes from the Receptor.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    rprfac.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal")
                Else
                    rprfac.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If
                rprfac.SetParameterValue("seccodformapago", Fpago)
                rprfac.SetParameterValue("secmoneda", Mon)
                ' The payment form text, payment method name and account number come from
                ' comprobantesDAT, because the XML built here carries no FormaPago or MetodoPago.
                rprfac.SetParameterValue("cformapago", comprobantesDAT.FormaPago)

                ' Numalet.ToCardinal receives the Total text as read back from the stamped file,
                ' and the result is prefixed with Son.
                rprfac.SetParameterValue("pieletras", "Son " + Numalet.ToCardinal(Tots))
                rprfac.SetParameterValue("piefechaemision", Fecha)
                rprfac.SetParameterValue("pienocertificado", NoCert)
                rprfac.SetParameterValue("piefoliofiscal", Uuid)
                rprfac.SetParameterValue("piefechadecertificado", Fecha_timbrado)
                rprfac.SetParameterValue("pienocertificadosat", noCertiSat)
                rprfac.SetParameterValue("piecodmetododepago", Mpago)
                rprfac.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                rprfac.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)

                rprfac.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The printed original string is the one signed on the build path or, for an
                ' existing file, the one rebuilt from the stamped file.
                rprfac.SetParameterValue("piecadenaorigina", cadenaori)
                ' The emitter seal printed is SelloCFD from the TimbreFiscalDigital, not the Sello
                ' attribute read from the Comprobante; SelloSAT is printed beside it.
                rprfac.SetParameterValue("pieselloemisor", SelloCFD)
                rprfac.SetParameterValue("piesellosat", selloSat)
                rprfac.SetParameterValue("pieSubtotal", SubTot)
                ' Val maps an empty Descuento or tax total to 0, so both print as zero for this
                ' comprobante.
                rprfac.SetParameterValue("Piedescuento", Val(Descuentofac))
                rprfac.SetParameterValue("pieiva", Val(Total_ImpTrasladados))
                rprfac.SetParameterValue("pietotal", Tots)

                rprfac.SetParameterValue("foliofac", Folio)
                rprfac.SetParameterValue("Observaciones", "")
                rprfac.SetParameterValue("folioped", "")
                rprfac.SetParameterValue("fechaped", "")
                rprfac.SetParameterValue("ivagra", ivagra)
                rprfac.SetParameterValue("Leyenda1", "Traslado")
                ' Str puts a leading space before non-negative numbers, so IdVenta 42 produces
                ' Docto 42 with exactly one space.
                rprfac.SetParameterValue("leyenda2", "Docto" & Str(comprobantesDAT.IdVenta))

                'Campos de carta porte
                rprfac.SetParameterValue("TPAF02", PermSCTMer)
                ' The parameter named TPAF02 receives whichever PermSCT the file holds: TPXX00 or
                ' TPAF02, depending on the branch that built it.
                rprfac.SetParameterValue("NumPermisoSCT", NumPermisoSCTMer)
                rprfac.SetParameterValue("Configvehicular", Config_Vehicular)
                rprfac.SetParameterValue("PlacaVM", Placa_VM)
                rprfac.SetParameterValue("AnioModeloVM", AnioModeloVM)
                rprfac.SetParameterValue("AseguraRespCivil", aseRespCivil)
                rprfac.SetParameterValue("PolizaRespCivil", poli_RespCivil)
                rprfac.SetParameterValue("AseguraCarga", asegCarga)
                rprfac.SetParameterValue("PolizaCarga", polizaCarga)
                rprfac.SetParameterValue("PrimaSeguro", prima_seguro)

                rprfac.SetParameterValue("RFCFigura", RFC_figTras)
                rprfac.SetParameterValue("NumLicencia", Num_Licencia)
                rprfac.SetParameterValue("NombreFigura", NombreF_Tras)


                ' leyenda3 is CFD.PDFFormByKey followed by the Base64 of the UTF-8 text made of
                ' receiver RFC, a colon and the serie. For ABC and T, the text ABC:T encodes to
                ' QUJDOlQ=.
                Dim urldir As String = ResourceHelper.GetAppSetting("CFD.PDFFormByKey").ToString
                Dim strAppdata As String = Rfc_cliente + ":" + serie

                Dim byAppdata As Byte() = Encoding.UTF8.GetBytes(strAppdata)

                Dim accessdata As String = System.Convert.ToBase64String(byAppdata)

                Dim fullurl As String = urldir & accessdata

                rprfac.SetParameterValue("leyenda3", fullurl)

                ' Uses the highest error-correction level; the renderer below draws 5-pixel
                ' modules with a two-module quiet zone, black on white.
                Dim qr As New QrEncoder(ErrorCorrectionLevel.H)
                ' The QR text carries the UUID, the configured issuer RFC, the receiver RFC, the
                ' total and the last eight characters of the Comprobante's Sello. Val and Str turn
                ' a total of 0.00 into " 0", and Trim drops the space Str adds. A Sello ending in
                ' xyAB1234 contributes AB1234 plus the two characters before it, eight in all.
                Dim structuredString As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + Uuid + "&re=" + ResourceHelper.GetAppSetting("Facturacion.RFC").ToString + "&rr=" + Rfc_cliente + "&tt=" + Trim(Str(Val(Tots))) + "&fe=" + Trim(Right(Sello, 8))
                Dim q As QrCode = qr.Encode(structuredString)
                Dim pathqr As String = ResourceHelper.GetAppSetting("APL.QRPath").ToString()
                ' APL.QRPath is concatenated without a separator, and FileMode.Create replaces any
                ' existing image of the same name, so a reprint overwrites the QR.
                Dim fullqr As String = pathqr & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".png"
                Dim shapeQR = New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)

                Using f As New FileStream(fullqr, FileMode.Create)
                    shapeQR.WriteToStream(q.Matrix, System.Drawing.Imaging.ImageFormat.Png, f)
                End Using

                ' The report receives the image's path rather than its bytes, so the PNG must
                ' still exist when ExportToDisk runs.
                rprfac.SetParameterValue("picturepath", fullqr)

                ' namePDFLF is the full export path, while strFile1 is the bare file name that is
                ' stored on comprobantesDAT.
                Dim path As Object = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
                Dim namePDFLF As String = path & "cfdi" & (comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString()) & ".pdf"
                Dim strFile1 As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".pdf"

                rprfac.ExportToDisk(ExportFormatType.PortableDocFormat, namePDFLF)
                ' Close and Dispose release the report and the .rpt it loaded once the PDF has
                ' been written.
                rprfac.Close()
                rprfac.Dispose()

                Dim tabla_dat As New DataTable
                tabla_dat.Columns.Add("folio", Type.GetType("System.String"))

                tabla_dat.Columns.Add("serie", Type.GetType("System.String"))
                tabla_dat.Columns.Add("folioserie", Type.GetType("System.String"))

                tabla_dat.Columns.Add("fechafactura", Type.GetType("System.String"))
                tabla_dat.Columns.Add("uuidd", Type.GetType("System.String"))
                tabla_dat.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                tabla_dat.Columns.Add("Descuento", Type.GetType("System.Decimal"))

                tabla_dat.Columns.Add("iva", Type.GetType("System.Decimal"))
                tabla_dat.Columns.Add("total", Type.GetType("System.Decimal"))
                tabla_dat.Columns.Add("filexml", Type.GetType("System.String"))
                tabla_dat.Columns.Add("filepdf", Type.GetType("System.String"))
                tabla_dat.Columns.Add("MONEDA", Type.GetType("System.String"))

                tabla_dat.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                tabla_dat.Columns.Add("METODODEPAGO", Type.GetType("System.String"))

                tabla_dat.Columns.Add("cMoneda", Type.GetType("System.String"))
                tabla_dat.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))

                Dim nombreXML As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".xml"
                tabla_dat.Rows.Add(Folio, serie, serie + Folio.ToString(), Fecha_timbrado, Uuid, Val(SubTot), Val(DescuentoC), Val(Total_ImpTrasladados), Val(Tots), nombreXML, strFile1, Mon, "1.0", Mpago, "MXN", "")
                ' The Timbre links the UUID and stamping date read from the file to
                ' comprobantesDAT.Id.
                comprobantesDAT.Timbre = New Timbre With
                                            {
                                                .UUID = Uuid,
                                                .Fecha = Fecha_timbrado,
                                                .IdComprobante = comprobantesDAT.Id
                                            }

                ' Both names follow the cfdi, RFC, serie, folio stem without a folder, for example
                ' cfdiABCT15.xml and cfdiABCT15.pdf.
                comprobantesDAT.NombreXML = nombreXML
                comprobantesDAT.NombrePDF = strFile1

                Return comprobantesDAT


            Catch ex As Exception

                Dim rutaPFX As String
                ' Any failure overwrites the .bit file for this RFC, serie and folio in
                ' APL.BITPath, since append is False, writing the PFX path followed by the
                ' message. A new Exception carrying only the message is then thrown, so the
                ' original exception type and stack trace are not passed on. If writing the log
                ' itself fails, that exception replaces the original one.
                Dim strFileNamebit As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim logFile As New StreamWriter(strFileNamebit & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() &
                                                comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                rutaPFX = ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                logFile.Write(rutaPFX)
                logFile.Write(ex.Message)
                logFile.Close()
                Throw New Exception(ex.Message)
            End Try

        End Function
    End Class
End Class
