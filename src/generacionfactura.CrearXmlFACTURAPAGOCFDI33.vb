' Builds, signs and optionally stamps a CFDI 3.3 income invoice for a partial payment, then
' renders its PDF and QR image. `CrearXmlFACTURAPAGOCFDI33` fills a `Comprobante` with one concept
' whose tax is split out of the gross `Importe`, and writes it with `CreaXML` three times to the
' same file. The passes add the certificate, then the seal computed over the cadena original that
' `GetCadenaOriginal` derives from that file. When `Vemitir` is true, the signed XML is sent to
' the `timbrar` web service and the stamped reply is saved. Whichever file results is read back
' with `VarXml`, and those XML values, not the in-memory object, feed the Crystal report and QR
' code. The caller's `EmisionComprobante` is updated and returned, and any failure is logged to a
' .bit file and rethrown.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Data.SqlTypes
Imports Nyx.Entities
Imports LanleVio.facturaloplus
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Schema
Imports System.Data.SqlClient
Imports Zeion.Helpers
Imports Zeion.Helpers.ResourceHelper
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Nyx.Entities.Common

Partial Public Class generacionfactura

    Partial Public Class clscfd
        ''' <summary>
        ''' Declared without `As`, so the result is typed `Object`, though it is always the same
        ''' `comprobantesDAT` instance that was passed in, after it has been mutated. `Vemitir`
        ''' decides whether the document is sent for stamping or only generated and rendered
        ''' locally.
        ''' </summary>
        Public Shared Function CrearXmlFACTURAPAGOCFDI33(ByVal comprobantesDAT As EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ByVal ticket As Boolean = False)
            Try
                ' Four columns are added to this table further down, and the shown code adds no
                ' rows to it. It is later copied into the report's DataSet as `DataTable1_1`.
                Dim tablaxml As Data.DataTable
                tablaxml = New Data.DataTable

                Dim nuevaFactura As Comprobante = New Comprobante()
                With nuevaFactura
                    .Version = GetAppSetting("Facturacion.VersionCFD").ToString
                    ' Local time with no offset. In a .NET custom format the unescaped `T` is not
                    ' a specifier, so it is emitted literally between date and time.
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    .FormaPagoSpecified = True
                    ' `CType` converts by underlying numeric value, so `FormaPagoEnum` must share
                    ' numbering with the serializer's `c_FormaPago` enum.
                    .FormaPago = CType(comprobantesDAT.FormaPagoEnum, c_FormaPago)

                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    .MetodoPago = CInt(comprobantesDAT.MetodoPago)

                    ' Currency, exchange rate and document type are fixed here, so every document
                    ' this method produces is an MXN income voucher.
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    .TipoDeComprobante = c_TipoDeComprobante.I

                    ' Issuer RFC and name come from application settings, not from
                    ' `comprobantesDAT`. The same settings keys are read again for the report
                    ' header and QR text.
                    .Emisor = New ComprobanteEmisor() With {
                        .Rfc = GetAppSetting("Facturacion.RFC").ToString,
                        .Nombre = GetAppSetting("Nyx.Company").ToString,
                        .RegimenFiscal = "0" '(NO SE USA EN VERSIÓN 3.3 / PERSONAS MORALES)
                        }


                    ' When the RFC equals the literal `XAXX010101000`, `UsoCFDI` is forced to
                    ' `P01`. Otherwise the caller's `UsoCFDI` is used. The report applies the same
                    ' RFC test to choose the use-name label.
                    .Receptor = If(comprobantesDAT.RFC = "XAXX010101000", New ComprobanteReceptor() With {.Rfc = comprobantesDAT.RFC,
                             .Nombre = comprobantesDAT.RazonSocial,
                             .UsoCFDI = c_UsoCFDI.P01}, New ComprobanteReceptor() With {.Rfc = comprobantesDAT.RFC,
                             .Nombre = comprobantesDAT.RazonSocial,
                             .UsoCFDI = comprobantesDAT.UsoCFDI})
                    '---------------------------------------------Conceptos
                    ReDim .Conceptos((comprobantesDAT.Conceptos.Count - 1))

                    Dim itemConcepto As Integer = 0
                    Dim tIVA As Decimal = Decimal.Zero
                    Dim tSubT As Decimal = Decimal.Zero

                    ' The concept array is resized to exactly one element, so whatever
                    ' `comprobantesDAT.Conceptos` holds, the XML carries a single "Pago Parcial"
                    ' concept.
                    ReDim .Conceptos(0)
                    ' `Importe` is treated as a tax-included amount. For example, `Importe` 116
                    ' with `PorcentajeImpuesto` 0.16 gives 116 / 1.16 = 100 as both
                    ' `ValorUnitario` and `Importe`, since `Cantidad` is 1. `FormatCurrency`
                    ' rounds to six decimals in the current culture's currency format before
                    ' `CDec` turns it back into a Decimal.
                    .Conceptos(itemConcepto) = New ComprobanteConcepto With {'-Definiendo el Concepto
                        .Cantidad = Decimal.One,
                        .ClaveProdServ = "84111506",
                    .Descripcion = "Pago Parcial",
                    .ClaveUnidad = "ACT",
                    .DescuentoSpecified = False,
                    .ValorUnitario = CDec(FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1) / 1, 6, TriState.True, TriState.True)),
                    .Importe = CDec(FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True))}

                    ' The concept carries one transfer tax (`c_Impuesto.Item002`). The base is the
                    ' net amount, and the tax is gross minus net, so with 116 and 0.16 the base is
                    ' 100 and the tax 16.
                    .Conceptos(itemConcepto).Impuestos = New ComprobanteConceptoImpuestos With {
                        .Traslados = New ComprobanteConceptoImpuestosTraslado() {
                            New ComprobanteConceptoImpuestosTraslado() With {'-Definiendo Traslado de Impuestos
                                .Base = FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True),
                                    .ImporteSpecified = True,
                                    .Importe = FormatCurrency(comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                    .TasaOCuotaSpecified = True,
                                    .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                    .Impuesto = c_Impuesto.Item002
                            }
                    }
                    }

                    ' Running totals for the header. With the one concept above, `tIVA` = 116 −
                    ' 100 = 16.
                    tIVA += comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))
                    ' Gross minus tax, which reduces to the net amount. With 116 and 0.16 that is
                    ' 116 − 16 = 100.
                    tSubT += comprobantesDAT.Importe - (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))

                    ' Header-level tax summary. Unlike the concept-level values, the amount is
                    ' rounded to two decimals here.
                    .Impuestos = New ComprobanteImpuestos() With {
                         .Traslados = New ComprobanteImpuestosTraslado() {
                             New ComprobanteImpuestosTraslado() With {'-Definiendo Totales de Traslado de Impuestos
                                .Impuesto = c_Impuesto.Item002,
                                .TasaOCuotaSpecified = True, .ImporteSpecified = True,
                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                .Importe = FormatCurrency(tIVA, 2, TriState.True, TriState.True),
                                .TipoFactor = c_TipoFactor.Tasa
                             }
                         }
                     }
                    ' The `Specified` flag is set so the serializer writes
                    ' `TotalImpuestosTrasladados`. It carries the same two-decimal `tIVA` as the
                    ' traslado above.
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(tIVA, 2, TriState.True, TriState.True)
                    'Descuentos
                    ' With the serializer's Specified pattern a False flag leaves Descuento out of
                    ' the XML, so the "0.00" set earlier is not written.
                    .DescuentoSpecified = False
                    ' `SubTotal` and `Total` are rounded separately to two decimals. With 116 and
                    ' 0.16 they come out as 100.00 and 116.00, so `Total` reproduces the gross
                    ' `Importe` up to rounding.
                    .SubTotal = FormatCurrency(tSubT, 2, TriState.True, TriState.True)
                    .Total = FormatCurrency(tSubT + tIVA, 2, TriState.True, TriState.True)

                    '--------------Relacion de Documentos
                    tablaxml.Columns.Add("tiporela", System.Type.GetType("System.String"))
                    tablaxml.Columns.Add("uuid", System.Type.GetType("System.String"))
                    tablaxml.Columns.Add("Serie", System.Type.GetType("System.String"))
                    tablaxml.Columns.Add("Folio", System.Type.GetType("System.String"))
                End With

                Dim idcomprobante0 As UInteger = comprobantesDAT.Id
                Dim abonos As Decimal = Decimal.Zero
                Dim numpagos As Integer = 0
                Dim numdepago1 As Integer = 0
                If comprobantesDAT.EsUltracredito Then
                    For Each o As Pago In comprobantesDAT.Pagos.OrderBy(Function(p) p.Id).ToList()
                        If o.IdComprobante = idcomprobante0 Then
                            numpagos += 1
                            If o.Tipo = TipoPago.PagoFacturaProveedor Then
                                numdepago1 += 1
                            End If
                            Exit For
                        End If

                        If o.Tipo = TipoPago.PagoEfectivoMostrador Then
                            abonos += o.Importe
                            numpagos += 1
                        ElseIf o.Tipo = TipoPago.PagoChequeMostrador Then
                            abonos += o.Importe
                            numpagos += 1
                        ElseIf o.Tipo = TipoPago.PagoFacturaProveedor Then
                            abonos += o.Importe
                            numpagos += 1
                            numdepago1 += 1
                        End If

                    Next
                Else
                    For Each o As Pago In comprobantesDAT.Pagos.OrderBy(Function(p) p.Id).ToList()
                        If o.IdComprobante = idcomprobante0 Then
                            numpagos += 1
                            Exit For
                        End If
                        If o.Tipo = TipoPago.PagoEfectivoMostrador Then
                            abonos += o.Importe
                            numpagos += 1
                        ElseIf o.Tipo = TipoPago.PagoChequeMostrador Then
                            abonos += o.Importe
                            numpagos += 1
                        ElseIf o.Tipo = TipoPago.PagoFacturaProveedor Then
                            abonos += o.Importe
                            numpagos += 1
                        ElseIf o.Tipo = TipoPago.PagoAnticipo Then
                            abonos += o.Importe
                            numpagos += 1
                        ElseIf o.Tipo = TipoPago.PagoAnticipoProveedor Then
                            abonos += o.Importe
                            numpagos += 1
                        End If
                    Next
                End If

                'Asignacion de la RUTA DEL XML

                Dim rutaxml As String
                rutaxml = GetAppSetting("APL.BITPath").ToString

                ' Target file is named `cfdi` + receiver RFC + Serie + Folio + `.xml` in the
                ' BITPath folder. This first pass has no `Certificado`, `NoCertificado` or `Sello`
                ' yet.
                Dim rutaxmlfirmado As String = Path.Combine(rutaxml, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                'Crearemos el XML sin certificado
                CreaXML(nuevaFactura, rutaxmlfirmado, True)

                'Extraer Certificado
                Dim cert As X509Certificate2 = New X509Certificate2

                Dim rutacer As String
                rutacer = GetAppSetting("APL.CertFile").ToString

                ' The certificate file is read as raw bytes. Its DER data is then base64-encoded
                ' into the `Certificado` attribute.
                Dim datosCerEMS As Byte() = ReadFile(rutacer)
                cert = New X509Certificate2(datosCerEMS)

                'Convirtiendo el Certificado a String con los Datos
                Dim certificado As Object = Convert.ToBase64String(cert.GetRawCertData())

                nuevaFactura.Certificado = certificado
                'Agregar No de Certificado
                Dim nocert As String = GetAppSetting("APL.CertNumber").ToString
                nuevaFactura.NoCertificado = nocert

                'ACTUALIZAMOS EL XML CON EL CERTIFICADO (PARA SACAR LA CADENA ORIGINAL)
                Dim rutaxmlfirmado1 As String = Path.Combine(rutaxml, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                'GENERAMOS NUEVAMENTE EL XML CON CERTIFICADO + NO CERTIFICADO, PERO SIN SELLO
                CreaXML(nuevaFactura, rutaxmlfirmado1, True)

                Dim rutaxslt As String = GetAppSetting("APL.XSLTFile").ToString

                'GENERAMOS LA CADENA ORIGINAL
                Dim cadenaOriginal As String = GetCadenaOriginal(rutaxmlfirmado1, rutaxslt)

                'OBTENEMOS EL CERTIFICADO DE SELLOS DIGITALES
                Dim rutaPFX As String = GetAppSetting("APL.PFXFile").ToString
                Dim password As String = GetAppSetting("APL.PFXPassword").ToString
                ' The PFX is opened with its password from settings. `Exportable` is required
                ' because the next steps export the private key parameters, including the private
                ' part.
                Dim certificado2 As X509Certificate2 = New X509Certificate2(rutaPFX, password, X509KeyStorageFlags.Exportable)
                Dim privateKey As RSACryptoServiceProvider = DirectCast(certificado2.PrivateKey, RSACryptoServiceProvider)

                ' The key is copied into a fresh `RSACryptoServiceProvider` through
                ' `ExportParameters(True)`/`ImportParameters`. The signature is made with that
                ' copy.
                Dim RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider()
                RSA.ImportParameters(privateKey.ExportParameters(True))

                'FIRMA DIGITAL EN BASE A LA CADENA ORIGINAL
                Dim firmaDigital As Byte() = RSA.SignData(Encoding.UTF8.GetBytes(cadenaOriginal), "SHA256")
                Dim sello As String = Convert.ToBase64String(firmaDigital)
                Dim firmaElec As String
                firmaElec = "1"
                nuevaFactura.Sello = sello
                'Generamos el XML firmado de entrada para timbrar
                CreaXML(nuevaFactura, rutaxmlfirmado1, True)

                'GENERAR CADENA DE BITS DEL XML FIRMADO para enviar
                Dim bit As XmlDocument = New XmlDocument()
                bit.Load(rutaxmlfirmado1)
                ' An `xsi:schemaLocation` attribute is added to the root element and the file is
                ' saved again. The version sent for stamping is the in-memory `InnerXml` of this
                ' document, schemaLocation included.
                Dim xmlAttrib1 As XmlAttribute = bit.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                xmlAttrib1.Value = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"

                bit.DocumentElement.SetAttributeNode(xmlAttrib1)
                bit.Save(rutaxmlfirmado1)


                Dim idcliente As String = GetAppSetting("APL.Apifacturalo").ToString
                Dim servicio As ServicioTimbradoWSPortTypeClient = New ServicioTimbradoWSPortTypeClient()
                Dim respuestatimbrado As RespuestaTimbrado = New RespuestaTimbrado()

                Dim rutaxmltimbrado As String = GetAppSetting("APL.XMLPath").ToString

                If Vemitir Then 'Vemitir = True timbra el documento; False solo lo genera
                    ' The client id comes from the `APL.Apifacturalo` setting. The response's
                    ' `data` field is expected to hold the stamped XML as text, and `LoadXml`
                    ' throws if it is not well-formed, which lands in the Catch below.
                    respuestatimbrado = servicio.timbrar(idcliente, bit.InnerXml)
                    'Respuesta de Timbrado
                    Dim xmld As XmlDocument = New XmlDocument()
                    xmld.LoadXml(respuestatimbrado.data)

                    ' The path is built by concatenation, so `APL.XMLPath` must end with a
                    ' directory separator for the file to land inside that folder.
                    xmld.Save(rutaxmltimbrado + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                    Dim xmldoc0 As XmlDocument = New XmlDocument()
                    xmldoc0.Load(rutaxmltimbrado + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                Else
                    Dim xmld As XmlDocument = New XmlDocument()
                    ' Concatenation is used here while the file was written with `Path.Combine`.
                    ' Both name the same file only when `APL.BITPath` ends with a directory
                    ' separator.
                    xmld.Load(rutaxml + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")


                End If

                '----------------------------------------------------------Lectura de elementos XML
                Dim elemento As XmlElement

                Dim doc2 As XmlDocument = New XmlDocument()
                ' The stamped file is read when `Vemitir` is true, otherwise the locally signed
                ' one. All values printed on the PDF below come from this document.
                If Vemitir Then
                    doc2.Load(rutaxmltimbrado + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                Else
                    doc2.Load(rutaxml + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                End If
                Dim xmllist As XmlNodeList
                ' `GetElementsByTagName` matches the qualified name, so these lookups rely on the
                ' document using the `cfdi` prefix. In each of these loops the last matching
                ' element wins.
                xmllist = doc2.GetElementsByTagName("cfdi:Comprobante")
                Dim tipodecomp = ""
                Dim serie = ""
                Dim folio = ""
                Dim fechaemisionxml = ""
                Dim sellocfd = ""
                Dim nocertificado = ""
                Dim subtotal = ""
                Dim totalxml = ""
                Dim monedaxml = ""
                Dim condpago = ""
                Dim formapago = ""
                Dim metodopago = ""
                Dim usocfdi = ""
                Dim lugarExpedicion = ""
                Dim descuento = ""
                If xmllist.Count > 0 Then
                    For Each elemento In xmllist
                        tipodecomp = VarXml(elemento, "TipoDeComprobante")
                        serie = VarXml(elemento, "Serie")
                        folio = VarXml(elemento, "Folio")
                        fechaemisionxml = VarXml(elemento, "Fecha")
                        sellocfd = VarXml(elemento, "Sello")
                        nocertificado = VarXml(elemento, "NoCertificado")
                        subtotal = VarXml(elemento, "SubTotal")
                        ' The serializer leaves `Descuento` out, so this yields whatever `VarXml`
                        ' returns for a missing attribute. Later uses wrap it in `Val`, which
                        ' gives 0 for an empty or non-numeric string.
                        descuento = VarXml(elemento, "Descuento")
                        totalxml = VarXml(elemento, "Total")
                        monedaxml = VarXml(elemento, "Moneda")
                        condpago = VarXml(elemento, "condicionesDePago")
                        formapago = VarXml(elemento, "FormaPago")
                        metodopago = VarXml(elemento, "MetodoPago")
                        usocfdi = VarXml(elemento, "UsoCFDI")
                        lugarExpedicion = VarXml(elemento, "LugarExpedicion")
                    Next
                End If

                Dim rfcemisor = ""
                Dim nombreemisor = ""
                Dim regimenfizxml As String = ""
                xmllist = doc2.GetElementsByTagName("cfdi:Emisor")
                If xmllist.Count > 0 Then
                    For Each elemento In xmllist
                        rfcemisor = VarXml(elemento, "Rfc")
                        nombreemisor = VarXml(elemento, "Nombre")
                        regimenfizxml = VarXml(elemento, "RegimenFiscal")
                    Next
                End If
                Dim rfcreceptorxml = ""
                Dim nombrereceptorxml = ""
                xmllist = doc2.GetElementsByTagName("cfdi:Receptor")
                If xmllist.Count > 0 Then
                    For Each elemento In xmllist
                        rfcreceptorxml = VarXml(elemento, "Rfc")
                        nombrereceptorxml = VarXml(elemento, "Nombre")
                        ' `usocfdi` read from the Comprobante element above is overwritten here
                        ' with the receiver's `UsoCFDI`, which is the value the report prints.
                        usocfdi = VarXml(elemento, "UsoCFDI")
                    Next
                End If
                Dim totaliva = ""

                ' Concept-level `Impuestos` elements share this tag and come earlier in document
                ' order. The header-level element, which holds `TotalImpuestosTrasladados`, comes
                ' last and so sets `totaliva`.
                xmllist = doc2.GetElementsByTagName("cfdi:Impuestos")
                If xmllist.Count > 0 Then
                    For Each elemento In xmllist
                        totaliva = VarXml(elemento, "TotalImpuestosTrasladados")
                    Next

                End If
                'Timbre (Datos del TFD)
                Dim uuidxml = ""
                Dim fechatimbrado = ""
                Dim nocertsat = ""
                Dim sellocfdxml = ""
                Dim sellosatxml = ""
                ' Only the first `Complemento`'s children are scanned for `TimbreFiscalDigital`.
                ' An unstamped document has no complement, so UUID, stamp date and SAT seals stay
                ' empty on the PDF and in the QR text.
                xmllist = doc2.GetElementsByTagName("cfdi:Complemento")
                If xmllist.Count > 0 Then
                    For Each elemento In xmllist.Item(0)
                        If elemento.LocalName Like "TimbreFiscalDigital" Then
                            uuidxml = VarXml(elemento, "UUID")
                            fechatimbrado = VarXml(elemento, "FechaTimbrado")
                            nocertsat = VarXml(elemento, "NoCertificadoSAT")
                            sellocfdxml = VarXml(elemento, "SelloCFD")
                            sellosatxml = VarXml(elemento, "SelloSAT")

                        End If
                    Next

                End If

                Dim clavexx As String = ""
                Dim cantidad As String = ""
                Dim measure As String = ""
                Dim descrp As String = ""
                Dim vlrUnitario As String = ""
                Dim importex As String = ""
                Dim descuentox As String = ""
                Dim base1 As String = ""
                Dim impuesto As String = ""
                Dim tipofactor As String = ""
                Dim tasacuota As String = ""
                Dim importextra As String = ""

                'Partidas del XML
                Dim dtconceptosxml As DataTable = New DataTable()
                Dim nombreunidad As String = ""

                dtconceptosxml.Columns.Add("ClaveProdser", System.Type.GetType("System.String"))
                dtconceptosxml.Columns.Add("cantidad", System.Type.GetType("System.String"))
                dtconceptosxml.Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))
                dtconceptosxml.Columns.Add("Descripcion", System.Type.GetType("System.String"))
                dtconceptosxml.Columns.Add("ValorUnitario", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("Importe", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("Base", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("Impuesto", System.Type.GetType("System.String"))
                dtconceptosxml.Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                dtconceptosxml.Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("iImporte", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("ImportecDesc", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("porDes", System.Type.GetType("System.Decimal"))
                dtconceptosxml.Columns.Add("nombreunidad", System.Type.GetType("System.String"))

                xmllist = doc2.GetElementsByTagName("cfdi:Conceptos")
                If xmllist.Count > 0 Then
                    '----- ESTE CICLO genera las partidas
                    For Each elemento In xmllist
                        If elemento.LocalName Like "Conceptos" Then
                            Dim cicloconc As Integer = 0
                            ' Iterates the child nodes of the first `Conceptos` element, which are
                            ' the `Concepto` elements. `cicloconc` tracks the same position so the
                            ' nested path below reaches the current concept.
                            For Each elem As Object In xmllist.Item(0)
                                clavexx = VarXml(elem, "ClaveProdServ")
                                cantidad = VarXml(elem, "Cantidad")
                                measure = VarXml(elem, "ClaveUnidad")
                                descrp = VarXml(elem, "Descripcion")
                                vlrUnitario = VarXml(elem, "ValorUnitario")
                                importex = VarXml(elem, "Importe")
                                descuentox = VarXml(elem, "Descuento")

                                ' Walks concept, first child (its `Impuestos`), first child again
                                ' (`Traslados`), and reads each `Traslado`, keeping the last. A
                                ' concept with no child elements makes `Item(0)` return Nothing
                                ' and the loop fails.
                                For Each elec As Object In xmllist.Item(0).ChildNodes.Item(cicloconc).ChildNodes.Item(0).ChildNodes.Item(0)
                                    base1 = VarXml(elec, "Base")
                                    impuesto = VarXml(elec, "Impuesto")
                                    tipofactor = VarXml(elec, "TipoFactor")
                                    tasacuota = VarXml(elec, "TasaOCuota")
                                    importextra = VarXml(elec, "Importe")
                                Next
                                cicloconc += 1

                                'Nombre de la unidad
                                If measure = "H87" Then
                                    nombreunidad = "PIEZA"
                                Else
                                    nombreunidad = "ACTIVIDAD"
                                End If


                                ' Quantity, unit and texts stay strings. Amounts go through
                                ' `Convert.ToDecimal`, which throws on an empty attribute, while
                                ' `Descuento` goes through `Val` so a missing one becomes 0.
                                dtconceptosxml.Rows.Add(clavexx, cantidad, measure, descrp, Convert.ToDecimal(vlrUnitario), Convert.ToDecimal(importex), Convert.ToDecimal(Val(descuentox)), Convert.ToDecimal(base1), impuesto, tipofactor, Convert.ToDecimal(tasacuota), Convert.ToDecimal(importextra), Convert.ToDecimal(importex) - Convert.ToDecimal(Val(descuentox)), 0, nombreunidad)
                            Next
                            Dim porcdesc As Decimal = Convert.ToDecimal(Val(descuentox)) * 100 / Convert.ToDecimal(importex)
                        End If
                    Next

                End If
                'Datos PARA CRYSTAL Y DATASET *******************************
                '1. Generamos PDF (ReportesCrystal)
                Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim rptpath0 As String
                rptpath0 = GetAppSetting("APL.RPTPath").ToString

                If Vemitir Then
                    rpt.Load(rptpath0 + "factura-pagoparcial.rpt")
                Else
                    rpt.Load(rptpath0 + "factura-pagoparcial.rpt")
                End If

                'Carga de DataTable
                Dim DSG As New DataSet
                Dim tabladetallesgrid As New Data.DataTable
                ' Both tables are copied and renamed before being added to the DataSet. The names
                ' `DataTable1` and `DataTable1_1` are what `SetDataSource` presents to the report.
                tabladetallesgrid = dtconceptosxml.Copy
                tabladetallesgrid.TableName = "DataTable1"

                '---- Definimos Cada Tabla dentro de Dset
                DSG.Tables.Add(tabladetallesgrid)
                Dim tablaenc As New Data.DataTable
                tablaenc = tablaxml.Copy
                tablaenc.TableName = "DataTable1_1"

                DSG.Tables.Add(tablaenc)

                rpt.SetDataSource(DSG)
                '********************************************
                rpt.SetParameterValue("titempresa", GetAppSetting("Nyx.Company").ToString)
                Dim direc00 As String = GetAppSetting("Nyx.Address").ToString
                rpt.SetParameterValue("titrfc", GetAppSetting("Facturacion.RFC").ToString)
                rpt.SetParameterValue("titdireccion", GetAppSetting("Nyx.Address").ToString)
                rpt.SetParameterValue("titciudad", GetAppSetting("Nyx.City").ToString)
                rpt.SetParameterValue("titestado", GetAppSetting("Nyx.State").ToString)
                rpt.SetParameterValue("titcp", GetAppSetting("Nyx.PostalCode").ToString)

                'Datos sucursal Relacionada de La Fact.
                rpt.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                rpt.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                rpt.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                rpt.SetParameterValue("titcodigoexpedicion", lugarExpedicion)

                rpt.SetParameterValue("tittipodocumento", "Ingreso")
                rpt.SetParameterValue("titnumfacturaserie", serie)
                rpt.SetParameterValue("titversion", GetAppSetting("Facturacion.VersionCFD").ToString)
                rpt.SetParameterValue("titfecha", fechaemisionxml)
                rpt.SetParameterValue("titcodcomprobante", tipodecomp)

                'datos del cliente
                rpt.SetParameterValue("secnombrecliente", nombrereceptorxml)
                rpt.SetParameterValue("secrfc", rfcreceptorxml)
                ' Receiver name and RFC are taken from the XML, but address, city, state and
                ' postal code come from `comprobantesDAT.Direccion`.
                rpt.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                rpt.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rpt.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rpt.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                '----------------------Sección Parcial En Crystal
                rpt.SetParameterValue("seccodusocfdi", usocfdi)
                ' Same RFC test as the receiver construction. That RFC gets the fixed label "Por
                ' Definir", since its `UsoCFDI` was forced to `P01`.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    rpt.SetParameterValue("secnombreusocfdi", "Por Definir")
                Else
                    rpt.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If
                rpt.SetParameterValue("seccodformapago", formapago)
                rpt.SetParameterValue("secmoneda", monedaxml)
                '----------------------Final de la Sección Parcial
                rpt.SetParameterValue("titcodrelacion", "")
                rpt.SetParameterValue("titnamerelacion", "")
                rpt.SetParameterValue("tituuid", "")

                rpt.SetParameterValue("titfacturarelacionada", "")

                rpt.SetParameterValue("cformapago", comprobantesDAT.FormaPago)
                '---------Monto en Letras
                rpt.SetParameterValue("pieletras", Numalet.ToCardinal(totalxml))
                rpt.SetParameterValue("piefechaemision", fechaemisionxml)
                rpt.SetParameterValue("pienocertificado", nocertificado)
                rpt.SetParameterValue("piefoliofiscal", uuidxml)
                rpt.SetParameterValue("piefechadecertificado", fechatimbrado)
                rpt.SetParameterValue("pienocertificadosat", nocertsat)
                rpt.SetParameterValue("piecodmetododepago", metodopago)
                rpt.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                rpt.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                rpt.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                rpt.SetParameterValue("piecadenaorigina", cadenaOriginal)
                rpt.SetParameterValue("pieselloemisor", sellocfdxml)
                rpt.SetParameterValue("piesellosat", sellosatxml)
                rpt.SetParameterValue("pieSubtotal", subtotal)
                rpt.SetParameterValue("Piedescuento", Val(descuento))
                rpt.SetParameterValue("Piedescuentoadicional", 0)
                rpt.SetParameterValue("pieiva", totaliva)
                rpt.SetParameterValue("pietotal", totalxml)
                rpt.SetParameterValue("foliofac", folio)
                rpt.SetParameterValue("Observaciones", "")
                rpt.SetParameterValue("folioped", "")
                rpt.SetParameterValue("fechaped", "")

                ' `tasacuota` holds the rate of the last `Traslado` of the last concept read from
                ' the XML.
                rpt.SetParameterValue("ivagra", tasacuota)
                rpt.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' `Str` puts a leading space before non-negative numbers, so this reads "Docto"
                ' followed by a space and the id.
                rpt.SetParameterValue("leyenda2", "Docto" + Str(comprobantesDAT.IdVenta))
                rpt.SetParameterValue("leyenda3", "")
                rpt.SetParameterValue("etsaldoant", 0)
                rpt.SetParameterValue("etimporte", 0)
                rpt.SetParameterValue("etsaldototal", 0)

                '************************Generamos el Codigo QR
                Dim barcodeWriter As Gma.QrCodeNet.Encoding.QrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
                ' The QR text carries the stamped UUID, the issuer RFC of the settings, the receiver
                ' RFC from the XML, the total and the last 8 characters of the issuer seal. Right
                ' returns the whole seal when it is shorter than 8 characters.
                Dim textextra As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + (uuidxml) + "&re=" + (GetAppSetting("Facturacion.RFC").ToString) + "&rr=" + (rfcreceptorxml) + "&tt=" + Trim(Str(Val(totalxml))) + "&fe=" + Right(sellocfd, 8)
                Dim qrCode As Gma.QrCodeNet.Encoding.QrCode = barcodeWriter.Encode(textextra)
                Dim filenamepicture As String
                Dim PathQr As String
                PathQr = GetAppSetting("APL.QRPath").ToString

                filenamepicture = PathQr + "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".png"
                ' Each module is drawn 5 pixels wide with a two-module quiet zone, black on white.
                Dim renderer As Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer = New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), System.Drawing.Brushes.Black, System.Drawing.Brushes.White)

                ' `FileMode.Create` overwrites an earlier image with the same RFC+Serie+Folio
                ' name. The file is closed before the report reads its path.
                Using stream As FileStream = New FileStream(filenamepicture, FileMode.Create)
                    renderer.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using

                rpt.SetParameterValue("picturepath", filenamepicture)

                'Generamos el archivo PDF y lo guardamos en su folder.
                Dim archpdf As Object = GetAppSetting("APL.PDFPath").ToString
                ' Same concatenation rule as the XML paths: `APL.PDFPath` must end with a
                ' directory separator. `nompdf` is the bare file name stored on the entity.
                Dim archivopdf As String = archpdf & "cfdi" & (comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString()) & ".pdf"
                Dim nompdf As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".pdf"
                rpt.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, archivopdf)
                'Liberar Memoria del RPT
                rpt.Close()
                rpt.Dispose()

                If Vemitir Then
                    Dim dtpol As DataTable = New Data.DataTable
                    dtpol.Columns.Add("folio", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("serie", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("folioserie", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("fechafactura", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("uuidd", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("subtotal", System.Type.GetType("System.Decimal"))
                    dtpol.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                    dtpol.Columns.Add("iva", System.Type.GetType("System.Decimal"))
                    dtpol.Columns.Add("total", System.Type.GetType("System.Decimal"))
                    dtpol.Columns.Add("filexml", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("filepdf", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("MONEDA", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("TIPODECAMBIO", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("METODODEPAGO", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("cMoneda", System.Type.GetType("System.String"))
                    dtpol.Columns.Add("cMETODODEPAGO", System.Type.GetType("System.String"))
                    Dim xmlf As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString() + ".xml"
                    dtpol.Rows.Add(folio, serie, serie + folio.ToString, fechatimbrado, uuidxml, subtotal, Val(descuentox), totaliva, totalxml, xmlf, nompdf, monedaxml, "1.0", metodopago, "MXN", "")

                    ' The stamp data comes from the `TimbreFiscalDigital` read back from the
                    ' stamped XML. `Timbre` and `NombreXML` are only set when the document was
                    ' actually stamped.
                    Dim objTimbre As New Timbre With {.UUID = uuidxml, .Fecha = fechatimbrado, .IdComprobante = comprobantesDAT.Id}
                    comprobantesDAT.Timbre = objTimbre
                    '-----------------------------NombreXML

                    comprobantesDAT.NombreXML = xmlf
                End If
                ' Set in both modes, because the PDF is exported whether or not the document was
                ' stamped.
                comprobantesDAT.NombrePDF = nompdf

                Return comprobantesDAT
            Catch ex As Exception
                ' Any failure writes the exception message to a `.bit` file named like the XML,
                ' overwriting earlier content. The caller then receives a new plain `Exception`
                ' carrying only that message, without the original type or stack trace.
                Dim rutafac As String = GetAppSetting("APL.BITPath").ToString
                Dim sw As New System.IO.StreamWriter(rutafac + "cfdi" + (comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString()) + ".bit", False, Encoding.UTF8)

                sw.Write(ex.Message)
                sw.Close()
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

End Class
