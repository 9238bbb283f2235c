' Builds a CFDI egreso (credit note) from an EmisionComprobante, seals it, has it stamped by the
' timbrado web service, and renders the stamped result as a PDF with a QR image. The single
' function runs in a fixed order: it fills a Comprobante object, writes it to disk, adds the
' certificate, derives the cadena original from the saved file, signs it, and writes it again. It
' then sends the XML for stamping and reads the stamped file back attribute by attribute into
' report parameters and a concept table. The XML, PNG and PDF all share one base name built from
' RFC, Serie and Folio. The function returns the same entity with its Timbre, NombrePDF and
' NombreXML filled in.
Imports System.Web
Imports Newtonsoft.Json
Imports System.Xml
Imports Nyx.Entities.Caja
Imports Nyx.Entities.Common
Imports Nyx.Entities.Distribucion
Imports System.IO
Imports Zeion.Helpers
Imports Zeion.MVC
Imports Nyx.Entities.Sucursal
Imports System.Xml.Serialization
Imports Nyx.Entities.Politicas
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing
Imports System.Drawing.Imaging
Partial Public Class generacionfactura

    Partial Public Class clscfd


        ''' <summary>
        ''' Returns the same comprobantesDAT instance it receives; no As clause is given. It needs
        ''' Relacionado(0), FacturacionDir and Direccion to be present, because each is dereferenced
        ''' without checks. Any failure inside is logged and rethrown by the Catch at the end.
        ''' </summary>
        Public Shared Function CrearXmlnotacreditoWelronorNCQUEBRANTO(ByVal comprobantesDAT As Nyx.Entities.EmisionComprobante)

            Try
                Dim openPath As String
                Dim oComprobante As New Comprobante

                With oComprobante
                    .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                    ' The custom format copies the T through literally, so a date such as 5 March
                    ' 2024 14:07:09 becomes 2024-03-05T14:07:09, with no offset appended.
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    .FormaPagoSpecified = True
                    ' Payment form is copied from the first related document only, so Relacionado
                    ' must hold at least one element.
                    .FormaPago = comprobantesDAT.Relacionado(0).FormaPagoEnum
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    .MetodoPago = comprobantesDAT.Relacionado(0).MetodoPago
                    .MetodoPago = c_MetodoPago.PUE
                    ' Descuento, Moneda and TipoCambio are constants here; the header totals
                    ' further down never include a discount.
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    .TipoDeComprobante = c_TipoDeComprobante.E

                    .Emisor = New ComprobanteEmisor With {
                        .Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(),
                        .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString(),
                        .RegimenFiscal = "601"}
                    ' When the RFC matches this literal, the receptor gets constant UsoCFDI and
                    ' regimen values, and its postal code is taken from FacturacionDir (the issuer
                    ' side) rather than from Direccion.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor With {
                                              .Rfc = comprobantesDAT.RFC,
                                              .Nombre = comprobantesDAT.RazonSocial,
                                              .UsoCFDI = c_UsoCFDI.S01,
                                                  .RegimenFiscalReceptor = "616",
                                              .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal}
                    Else

                        ' For any other RFC, the name is uppercased and use, regimen and postal
                        ' code come from the entity's own receiver data.
                        .Receptor = New ComprobanteReceptor With {
                                            .Rfc = comprobantesDAT.RFC,
                                            .Nombre = comprobantesDAT.RazonSocial.ToUpper(),
                                            .UsoCFDI = comprobantesDAT.UsoCFDI,
                                            .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                                            .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal}
                    End If
                    ' cont indexes the output concept array, iva accumulates the tax amount and
                    ' tot accumulates the tax-free base; both sums feed the header Impuestos,
                    ' SubTotal and Total.
                    Dim cont As Integer = 0
                    Dim iva As Decimal = 0
                    Dim tot As Decimal = 0
                    ' An Observaciones value starting with AP produces a single advance-payment
                    ' concept for the whole Importe, whatever the input concepts are.
                    If Left(comprobantesDAT.Observaciones, 2) = "AP" Then
                        oComprobante.Conceptos = New ComprobanteConcepto(0) {}

                        oComprobante.Conceptos(cont) = New ComprobanteConcepto()
                        oComprobante.Conceptos(cont).Cantidad = 1
                        oComprobante.Conceptos(cont).ClaveProdServ = "84111506"
                        oComprobante.Conceptos(cont).Descripcion = "Anticipo del Bien o Servicio"
                        oComprobante.Conceptos(cont).ClaveUnidad = "ACT"
                        oComprobante.Conceptos(cont).ObjetoImp = c_ObjetoImp.Item02
                        oComprobante.Conceptos(cont).DescuentoSpecified = False
                        ' Importe is treated as tax-inclusive and the base is backed out of it:
                        ' with Importe 116 and PorcentajeImpuesto 0.16, the base is 116 / 1.16 =
                        ' 100, written with 6 decimals. Dividing by 1 leaves the unit value equal
                        ' to the line amount, since Cantidad is 1.
                        oComprobante.Conceptos(cont).ValorUnitario = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1, 6, TriState.True, TriState.True)
                        oComprobante.Conceptos(cont).Importe = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True)
                        With oComprobante.Conceptos(cont)
                            ' The single traslado repeats the base, takes the tax as Importe minus
                            ' base (116 − 100 = 16), and writes the rate with 6 decimals.
                            .Impuestos = New ComprobanteConceptoImpuestos With {
                            .Traslados = New ComprobanteConceptoImpuestosTraslado(0) {New ComprobanteConceptoImpuestosTraslado With {
                                .Base = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                .ImporteSpecified = True,
                                .Importe = FormatCurrency(comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                .TasaOCuotaSpecified = True,
                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                .Impuesto = c_Impuesto.Item002
                                }}}
                            ' Adds the same unrounded tax (16 in the example) to the running IVA
                            ' total.
                            iva = iva + (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                            ' Importe minus (Importe minus base) reduces to the base, so tot grows
                            ' by 100 in the example.
                            tot += (comprobantesDAT.Importe - (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))))
                        End With

                    Else
                        ' With TipoRelacion 0, the whole Importe becomes one bonification concept
                        ' computed exactly like the advance case above. Any other TipoRelacion
                        ' copies the input concepts one by one.
                        If comprobantesDAT.TipoRelacion = 0 Then
                            oComprobante.Conceptos = New ComprobanteConcepto(0) {}

                            oComprobante.Conceptos(cont) = New ComprobanteConcepto()
                            oComprobante.Conceptos(cont).Cantidad = 1
                            oComprobante.Conceptos(cont).ClaveProdServ = "84111506"
                            oComprobante.Conceptos(cont).Descripcion = "BONIFICACION QUEBRANTO"
                            oComprobante.Conceptos(cont).ClaveUnidad = "ACT"
                            oComprobante.Conceptos(cont).ObjetoImp = c_ObjetoImp.Item02
                            oComprobante.Conceptos(cont).DescuentoSpecified = False
                            oComprobante.Conceptos(cont).ValorUnitario = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1, 6, TriState.True, TriState.True)
                            oComprobante.Conceptos(cont).Importe = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True)
                            With oComprobante.Conceptos(cont)
                                .Impuestos = New ComprobanteConceptoImpuestos With {
                            .Traslados = New ComprobanteConceptoImpuestosTraslado(0) {New ComprobanteConceptoImpuestosTraslado With {
                                .Base = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                .ImporteSpecified = True,
                                .Importe = FormatCurrency(comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                .TasaOCuotaSpecified = True,
                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                .Impuesto = c_Impuesto.Item002
                                }}}
                                iva = iva + (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                                tot += (comprobantesDAT.Importe - (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))))
                            End With
                        Else
                            ' The array upper bound is Count − 1, so it has exactly one slot per
                            ' input concept; an empty Conceptos list yields an empty array.
                            oComprobante.Conceptos = New ComprobanteConcepto(comprobantesDAT.Conceptos.Count - 1) {}
                            For Each item In comprobantesDAT.Conceptos
                                oComprobante.Conceptos(cont) = New ComprobanteConcepto()
                                oComprobante.Conceptos(cont).Cantidad = item.Cantidad
                                ' Product and unit keys are read by index from the same list being
                                ' enumerated, so cont must stay in step with the For Each order.
                                oComprobante.Conceptos(cont).ClaveProdServ = comprobantesDAT.Conceptos(cont).CveProdServ
                                oComprobante.Conceptos(cont).Descripcion = item.Descripcion
                                oComprobante.Conceptos(cont).ClaveUnidad = comprobantesDAT.Conceptos(cont).CveUnidad
                                oComprobante.Conceptos(cont).ObjetoImp = c_ObjetoImp.Item02
                                oComprobante.Conceptos(cont).DescuentoSpecified = False
                                ' Each concept's ImporteTotal is also tax-inclusive. For example,
                                ' ImporteTotal 232, Cantidad 2 and rate 0.16 give a line amount of
                                ' 200 and a unit value of 100.
                                oComprobante.Conceptos(cont).ValorUnitario = FormatCurrency((item.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)) / item.Cantidad, 6, TriState.True, TriState.True)
                                oComprobante.Conceptos(cont).Importe = FormatCurrency((item.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True)
                                With oComprobante.Conceptos(cont)
                                    .Impuestos = New ComprobanteConceptoImpuestos With {
                                .Traslados = New ComprobanteConceptoImpuestosTraslado(0) {New ComprobanteConceptoImpuestosTraslado With {
                                    .Base = FormatCurrency((item.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                    .ImporteSpecified = True,
                                    .Importe = FormatCurrency(item.ImporteTotal - (item.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                    .TasaOCuotaSpecified = True,
                                    .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                    .Impuesto = c_Impuesto.Item002
                                }}}
                                    ' cont only advances after the slot is filled, so the next
                                    ' iteration writes the next array element.
                                    cont = cont + 1
                                    iva = iva + (item.ImporteTotal - (item.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)))
                                    tot += (item.ImporteTotal - (item.ImporteTotal - (item.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1))))
                                End With
                            Next
                        End If
                    End If

                    ' Header amounts are rounded to 2 decimals from the unrounded sums, while
                    ' concept amounts keep 6. For example, Importe 100 at 0.16 gives a base of
                    ' 86.206896…, so SubTotal is 86.21, IVA is 13.79 and Total is 100.00.
                    .Impuestos = New ComprobanteImpuestos With {
                        .Traslados = New ComprobanteImpuestosTraslado(0) {New ComprobanteImpuestosTraslado With {
                            .Base = FormatCurrency(tot, 2, TriState.True, TriState.True),
                            .TasaOCuotaSpecified = True,
                            .ImporteSpecified = True,
                            .Impuesto = c_Impuesto.Item002,
                            .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                            .Importe = FormatCurrency(iva, 2, TriState.True, TriState.True),
                            .TipoFactor = c_TipoFactor.Tasa}}}
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(iva, 2, TriState.True, TriState.True)
                    .DescuentoSpecified = False
                    .SubTotal = FormatCurrency(tot, 2, TriState.True, TriState.True)
                    ' Total is rounded from the unrounded tot + iva, not from the two rounded
                    ' figures.
                    .Total = FormatCurrency(tot + iva, 2, TriState.True, TriState.True)
                    ' CFDI Relacionados
                    oComprobante.CfdiRelacionados = New ComprobanteCfdiRelacionados(0) {}
                    oComprobante.CfdiRelacionados(0) = New ComprobanteCfdiRelacionados
                    oComprobante.CfdiRelacionados(0).CfdiRelacionado = New ComprobanteCfdiRelacionadosCfdiRelacionado(0) {}
                    oComprobante.CfdiRelacionados(0).CfdiRelacionado = New ComprobanteCfdiRelacionadosCfdiRelacionado(0) {}
                    ' The relation type written to the XML is the same TipoRelacion value that
                    ' chose the concept layout above.
                    oComprobante.CfdiRelacionados(0).TipoRelacion = comprobantesDAT.TipoRelacion
                    oComprobante.CfdiRelacionados(0).CfdiRelacionado(0) = New ComprobanteCfdiRelacionadosCfdiRelacionado()
                    ' Only the first related document's UUID is linked, even if Relacionado holds
                    ' more entries.
                    oComprobante.CfdiRelacionados(0).CfdiRelacionado(0).UUID = comprobantesDAT.Relacionado(0).Timbre.UUID

                End With

                Dim bitPath As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                ' The base name cfdi + RFC + Serie + Folio is reused for the stamped XML, the QR
                ' PNG and the PDF, so issuing the same series and folio again overwrites all of
                ' them.
                openPath = Path.Combine(bitPath, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                CreaXML(oComprobante, openPath, True)
                Dim oX509 = New X509Certificate2()
                Dim spath As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString()

                ' The certificate file's raw data is Base64-encoded into Certificado. The number
                ' comes separately from configuration and is not read from the certificate.
                Dim bytes As Byte() = ReadFile(spath)
                oX509 = New X509Certificate2(bytes)
                Dim cadenaPublicKey = System.Convert.ToBase64String(oX509.GetRawCertData())

                oComprobante.Certificado = cadenaPublicKey
                Dim sNCert As String = ResourceHelper.GetAppSetting("APL.CertNumber").ToString()
                oComprobante.NoCertificado = sNCert
                openPath = Path.Combine(bitPath, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                ' The document is saved with Certificado and NoCertificado before the cadena
                ' original is computed, because GetCadenaOriginal transforms the file on disk, not
                ' the in-memory object.
                CreaXML(oComprobante, openPath, True)
                Dim spathxslt = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()
                ' The XSLT from APL.XSLTFile turns the saved XML into the cadena original, which
                ' is then signed and also printed on the PDF.
                Dim sCadena = GetCadenaOriginal(openPath, spathxslt)

                Dim strpfxFile = ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                Dim strpfxPass = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
                ' Exportable key storage is required here: ExportParameters(True) below fails if
                ' the private key cannot be exported.
                Dim oX509Cert As New X509Certificate2(strpfxFile, strpfxPass, X509KeyStorageFlags.Exportable)
                Dim oRSA As RSACryptoServiceProvider
                oRSA = CType(oX509Cert.PrivateKey, RSACryptoServiceProvider)

                Dim rsaCsp As New RSACryptoServiceProvider
                ' The PFX private key parameters are copied into a fresh RSACryptoServiceProvider
                ' instance, and SignData with the "SHA256" name runs on that instance.
                rsaCsp.ImportParameters(oRSA.ExportParameters(True))
                ' The signature covers the UTF-8 bytes of the cadena original. Its Base64 form
                ' becomes the Sello attribute.
                Dim ssignData As Byte() = rsaCsp.SignData(Encoding.UTF8.GetBytes(sCadena), "SHA256")
                Dim sign As String = Convert.ToBase64String(ssignData)


                oComprobante.Sello = sign
                ' This third write puts the Sello into the file. Everything after this point works
                ' from the file, not from oComprobante.
                CreaXML(oComprobante, openPath, True)

                Dim oDocTimbre As XmlDocument = New XmlDocument
                oDocTimbre.Load(openPath)

                ' schemaLocation is added after the seal has been computed, directly in the DOM,
                ' and saved back before the XML is sent.
                Dim xCreateAttr = oDocTimbre.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                xCreateAttr.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                oDocTimbre.DocumentElement.SetAttributeNode(xCreateAttr)
                oDocTimbre.Save(openPath)

                Dim apiKey As String = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
                Dim objwFt As New facturaloplus.ServicioTimbradoWSPortTypeClient()
                Dim res As New facturaloplus.RespuestaTimbrado()
                Dim sXMLPath As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
                ' The whole document is sent as a string together with the API key. res.data is
                ' expected to hold the stamped XML, and LoadXml throws if it does not, which lands
                ' in the Catch.
                res = objwFt.timbrar(apiKey, oDocTimbre.InnerXml)
                Dim xmlTimbrado As New XmlDocument
                xmlTimbrado.LoadXml(res.data)
                ' Paths here are joined by plain concatenation, so APL.XMLPath must end with a
                ' directory separator. The same holds for the RPT, QR, PDF and BIT paths further
                ' down.
                xmlTimbrado.Save(sXMLPath + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                Dim xmlDocument22 As New XmlDocument
                xmlDocument22.Load(sXMLPath + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")

                Dim newXML As New XmlDocument
                newXML.Load(sXMLPath + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".xml")
                ' Lookups use the prefixed tag names, so they only match if the stamped XML uses
                ' the cfdi prefix. Each loop keeps the values from the last matching element.
                Dim nodeComprobante = newXML.GetElementsByTagName("cfdi:Comprobante")
                Dim cxmlTipoDeComprobante As String = ""
                Dim cxmlSerie As String = ""
                Dim cxmlFolio As String = ""
                Dim cxmlfecha As String = ""
                Dim cxmlSello As String = ""
                Dim cxmlNoCertificado As String = ""
                Dim cxmlSubTotal As String = ""
                Dim cxmlTotal As String = ""
                Dim cxmlMoneda As String = ""
                Dim cxmlcondpago As String = ""
                Dim cxmlcformapago As String = ""
                Dim cxmlmetodopago As String = ""
                Dim cxmlcUsoCfdi As String = ""
                Dim dCLugEx As String = ""
                Dim cxmlDescuento As String = ""
                Dim nodeElemen As XmlElement

                If nodeComprobante.Count > 0 Then
                    For Each nodeElemen In nodeComprobante
                        cxmlTipoDeComprobante = VarXml(nodeElemen, "TipoDeComprobante")
                        cxmlSerie = VarXml(nodeElemen, "Serie")
                        cxmlFolio = VarXml(nodeElemen, "Folio")
                        cxmlfecha = VarXml(nodeElemen, "Fecha")
                        cxmlSello = VarXml(nodeElemen, "Sello")
                        cxmlNoCertificado = VarXml(nodeElemen, "NoCertificado")
                        cxmlSubTotal = VarXml(nodeElemen, "SubTotal")
                        cxmlDescuento = VarXml(nodeElemen, "Descuento")
                        cxmlTotal = VarXml(nodeElemen, "Total")
                        cxmlMoneda = VarXml(nodeElemen, "Moneda")
                        ' VarXml reads one attribute of an element by name; its value is only used
                        ' for the report parameters and the returned entity.
                        cxmlcondpago = VarXml(nodeElemen, "condicionesDePago")
                        cxmlcformapago = VarXml(nodeElemen, "FormaPago")
                        cxmlmetodopago = VarXml(nodeElemen, "MetodoPago")
                        cxmlcUsoCfdi = VarXml(nodeElemen, "UsoCFDI")
                        dCLugEx = VarXml(nodeElemen, "LugarExpedicion")

                    Next
                End If


                nodeComprobante = newXML.GetElementsByTagName("cfdi:Emisor")

                Dim cxmlrfce As String = ""
                Dim cxmlnombree As String = ""
                Dim cxmlregimenef As String = ""


                If nodeComprobante.Count > 0 Then
                    For Each nodeElemen In nodeComprobante
                        cxmlrfce = VarXml(nodeElemen, "Rfc")
                        cxmlnombree = VarXml(nodeElemen, "Nombre")
                        cxmlregimenef = VarXml(nodeElemen, "RegimenFiscal")

                    Next
                End If

                Dim cxmlrfcr As String = ""
                Dim cxmlnombrer As String = ""

                nodeComprobante = newXML.GetElementsByTagName("cfdi:Receptor")
                If nodeComprobante.Count > 0 Then
                    For Each nodeElemen In nodeComprobante
                        cxmlrfcr = VarXml(nodeElemen, "Rfc")
                        cxmlnombrer = VarXml(nodeElemen, "Nombre")
                        ' Replaces the UsoCFDI read from the Comprobante element with the
                        ' Receptor's value, and this later value is the one printed.
                        cxmlcUsoCfdi = VarXml(nodeElemen, "UsoCFDI")

                    Next
                End If

                Dim TotalImpuestosTrasladados As String = ""

                ' Concept-level cfdi:Impuestos elements share this tag name, so the loop keeps
                ' whatever the last one in document order yields for TotalImpuestosTrasladados.
                nodeComprobante = newXML.GetElementsByTagName("cfdi:Impuestos")
                If nodeComprobante.Count > 0 Then
                    For Each nodeElemen In nodeComprobante
                        TotalImpuestosTrasladados = VarXml(nodeElemen, "TotalImpuestosTrasladados")

                    Next
                End If

                Dim uuid As String = ""
                Dim cxmlfechaT As String = ""
                Dim cxmlNcertificadoSat As String = ""
                Dim cxmlSelloCfd As String = ""
                Dim cxmlSelloSat As String = ""

                nodeComprobante = newXML.GetElementsByTagName("cfdi:Complemento")
                If nodeComprobante.Count > 0 Then
                    ' Scans the children of the first Complemento and reads the stamp data only
                    ' from the child whose local name is TimbreFiscalDigital.
                    For Each nodeElemen In nodeComprobante.Item(0)
                        If nodeElemen.LocalName Like "TimbreFiscalDigital" Then
                            uuid = VarXml(nodeElemen, "UUID")
                            cxmlfechaT = VarXml(nodeElemen, "FechaTimbrado")
                            cxmlNcertificadoSat = VarXml(nodeElemen, "NoCertificadoSAT")
                            cxmlSelloCfd = VarXml(nodeElemen, "SelloCFD")
                            cxmlSelloSat = VarXml(nodeElemen, "SelloSAT")
                        End If
                    Next

                End If

                Dim cxmlTipoRelacion As String = ""
                Dim cfdi_uuid As String = ""

                nodeComprobante = newXML.GetElementsByTagName("cfdi:CfdiRelacionados")

                If nodeComprobante.Count > 0 Then
                    For Each nodeElemen In nodeComprobante
                        ' TipoRelacion sits on the CfdiRelacionados element itself; the UUID is
                        ' re-read from its children in the next block.
                        cxmlTipoRelacion = VarXml(nodeElemen, "TipoRelacion")
                        cfdi_uuid = VarXml(nodeElemen, "UUID")
                    Next
                End If

                nodeComprobante = newXML.GetElementsByTagName("cfdi:CfdiRelacionados")

                If nodeComprobante.Count > 0 Then
                    ' Each CfdiRelacionado child overwrites cfdi_uuid, so the value shown on the
                    ' PDF comes from the last child.
                    For Each nodeElemen In nodeComprobante.Item(0)

                        cfdi_uuid = VarXml(nodeElemen, "UUID")
                    Next
                End If

                Dim cxmlCantidad As String = ""
                Dim cxmlClaveProdSer As String = ""
                Dim cxmlClaveUnidad As String = ""
                Dim cxmlDescripcion As String = ""
                Dim cxmlValorUnitario As String = ""
                Dim cxmlImporte As String = ""
                Dim cxmlBase As String = ""
                Dim cxmlDescuento1 As String = ""
                Dim cxmlImpuesto As String = ""
                Dim cxmlTipoFactor As String = ""
                Dim cxmlTasaOCuota As String = ""
                Dim cxmlImporteT As String = ""

                ' One row per stamped concept, with decimals for the amounts; this table is the
                ' report's data source.
                Dim dtConceptos As New DataTable
                Dim sNombreUnidad As String = ""

                dtConceptos.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                dtConceptos.Columns.Add("cantidad", Type.GetType("System.String"))
                dtConceptos.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                dtConceptos.Columns.Add("Descripcion", Type.GetType("System.String"))
                dtConceptos.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Importe", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Base", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Impuesto", Type.GetType("System.String"))
                dtConceptos.Columns.Add("TipoFactor", Type.GetType("System.String"))
                dtConceptos.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("porDes", Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("nombreunidad", Type.GetType("System.String"))

                nodeComprobante = newXML.GetElementsByTagName("cfdi:Conceptos")

                If nodeComprobante.Count > 0 Then
                    For Each nodeElemen In nodeComprobante
                        If nodeElemen.LocalName Like "Conceptos" Then
                            Dim cont As Integer = 0

                            ' Iterates the concept elements of the first Conceptos node. cont
                            ' tracks the position so the traslado lookup below addresses the same
                            ' concept.
                            For Each item In nodeComprobante.Item(0)

                                cxmlClaveProdSer = VarXml(item, "ClaveProdServ")
                                cxmlCantidad = VarXml(item, "Cantidad")
                                cxmlClaveUnidad = VarXml(item, "ClaveUnidad")
                                cxmlDescripcion = VarXml(item, "Descripcion")
                                cxmlValorUnitario = VarXml(item, "ValorUnitario")
                                cxmlImporte = VarXml(item, "Importe")
                                cxmlDescuento1 = VarXml(item, "Descuento")
                                ' Walks concept → first child (Impuestos) → first child
                                ' (Traslados) and reads each traslado in it. This depends on that
                                ' child order; with several traslados, the last one's values are
                                ' kept.
                                For Each item2 In nodeComprobante.Item(0).ChildNodes.Item(cont).ChildNodes.Item(0).ChildNodes.Item(0)
                                    cxmlBase = VarXml(item2, "Base")
                                    cxmlImpuesto = VarXml(item2, "Impuesto")
                                    cxmlTipoFactor = VarXml(item2, "TipoFactor")
                                    cxmlTasaOCuota = VarXml(item2, "TasaOCuota")
                                    cxmlImporteT = VarXml(item2, "Importe")
                                Next

                                cont += 1


                                ' Only unit key H87 prints as PIEZA. Every other key, including
                                ' the ACT used by the concepts built above, prints as SERVICIO.
                                If cxmlClaveUnidad = "H87" Then
                                    sNombreUnidad = "PIEZA"
                                Else
                                    sNombreUnidad = "SERVICIO"
                                End If

                                ' Val turns a missing Descuento into 0, so ImportecDesc equals
                                ' Importe when there is no discount; porDes is always 0.
                                dtConceptos.Rows.Add(cxmlClaveProdSer, cxmlCantidad, cxmlClaveUnidad, cxmlDescripcion, Convert.ToDecimal(cxmlValorUnitario), Convert.ToDecimal(cxmlImporte), Convert.ToDecimal(Val(cxmlDescuento1)), Convert.ToDecimal(cxmlBase), cxmlImpuesto, cxmlTipoFactor, Convert.ToDecimal(cxmlTasaOCuota), Convert.ToDecimal(cxmlImporteT), Convert.ToDecimal(cxmlImporte) - Convert.ToDecimal(Val(cxmlDescuento1)), 0, sNombreUnidad)

                            Next


                            Dim xPordes As Decimal = ((Convert.ToDecimal(Val(cxmlDescuento1)) * 100)) / Convert.ToDecimal(cxmlImporte)

                        End If
                    Next

                End If

                Dim rDoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim sRPtPath As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString()

                ' The template file name is appended to APL.RPTPath, so that setting must end with
                ' a separator.
                rDoc.Load(sRPtPath & "Notadecredito.rpt")

                Dim ds As New DataSet
                Dim dt As New DataTable
                ' The concept table is copied and renamed DataTable1 before it is bound as the
                ' report's data set.
                dt = dtConceptos.Copy()
                dt.TableName = "DataTable1"
                ds.Tables.Add(dt)
                rDoc.SetDataSource(ds)

                rDoc.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString())
                rDoc.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())
                rDoc.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString())
                rDoc.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString())
                rDoc.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString())
                rDoc.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString())

                rDoc.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rDoc.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rDoc.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                rDoc.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                rDoc.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                rDoc.SetParameterValue("titcodigoexpedicion", dCLugEx)

                rDoc.SetParameterValue("tittipodocumento", "egreso")
                rDoc.SetParameterValue("titcodrelacion", cxmlTipoRelacion)

                Dim cxmlNomRelacion As String

                ' Only relation code 01 gets the first caption; any other code, including 0, gets
                ' the merchandise-return caption.
                If cxmlTipoRelacion = "01" Then
                    cxmlNomRelacion = "Nota de Credito de los Documentos Relacionados"
                Else
                    cxmlNomRelacion = "Devolucion de Mercancia sobre factura o traslados previos"
                End If

                rDoc.SetParameterValue("titnamerelacion", cxmlNomRelacion)
                rDoc.SetParameterValue("tituuid", cfdi_uuid)
                ' The related invoice is shown as Serie followed by Folio of the first related
                ' document.
                rDoc.SetParameterValue("titfacturarelacionada", comprobantesDAT.Relacionado(0).Serie & comprobantesDAT.Relacionado(0).Folio.ToString())

                rDoc.SetParameterValue("titnumfacturaserie", cxmlSerie)
                rDoc.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString())
                rDoc.SetParameterValue("titfecha", cxmlfecha)
                rDoc.SetParameterValue("titcodcomprobante", cxmlTipoDeComprobante)

                rDoc.SetParameterValue("secnombrecliente", cxmlnombrer)
                rDoc.SetParameterValue("secrfc", cxmlrfcr)
                rDoc.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                rDoc.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rDoc.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rDoc.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                rDoc.SetParameterValue("seccodusocfdi", cxmlcUsoCfdi)
                ' The use description follows the same RFC test as the receptor branch at the top.
                rDoc.SetParameterValue("secnombreusocfdi", If(comprobantesDAT.RFC = "XAXX010101000", "Sin Obligacion Fiscal", "Devoluciones,Descuentos o Bonificaciones"))
                rDoc.SetParameterValue("seccodformapago", cxmlcformapago)
                rDoc.SetParameterValue("secmoneda", cxmlMoneda)

                rDoc.SetParameterValue("cformapago", comprobantesDAT.Relacionado(0).FormaPago)

                ' The amount-in-words line is derived from the stamped Total string.
                rDoc.SetParameterValue("pieletras", Numalet.ToCardinal(cxmlTotal))
                rDoc.SetParameterValue("piefechaemision", cxmlfecha)
                rDoc.SetParameterValue("pienocertificado", cxmlNoCertificado)
                rDoc.SetParameterValue("piefoliofiscal", uuid)
                rDoc.SetParameterValue("piefechadecertificado", cxmlfechaT)
                rDoc.SetParameterValue("pienocertificadosat", cxmlNcertificadoSat)
                rDoc.SetParameterValue("piecodmetododepago", cxmlmetodopago)
                rDoc.SetParameterValue("pienombremetodo", comprobantesDAT.Relacionado(0).MetodoPagoNombre)

                rDoc.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                ' The regimen text is a literal, independent of the RegimenFiscal written to the
                ' Emisor.
                rDoc.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                rDoc.SetParameterValue("piecadenaorigina", sCadena)
                rDoc.SetParameterValue("pieselloemisor", cxmlSelloCfd)

                rDoc.SetParameterValue("piesellosat", cxmlSelloSat)
                rDoc.SetParameterValue("pieSubtotal", cxmlSubTotal)
                ' Val gives 0 when the header has no Descuento attribute.
                rDoc.SetParameterValue("Piedescuento", Val(cxmlDescuento))
                rDoc.SetParameterValue("pieiva", TotalImpuestosTrasladados)
                rDoc.SetParameterValue("pietotal", cxmlTotal)
                rDoc.SetParameterValue("foliofac", cxmlFolio)
                rDoc.SetParameterValue("Observaciones", comprobantesDAT.Observaciones.ToString())

                rDoc.SetParameterValue("folioped", "")


                rDoc.SetParameterValue("fechaped", "")

                ' The rate shown is the one from the last traslado read in the concept loop.
                rDoc.SetParameterValue("ivagra", cxmlTasaOCuota)

                rDoc.SetParameterValue("Leyenda1", "")

                rDoc.SetParameterValue("leyenda2", "")
                rDoc.SetParameterValue("leyenda3", "")

                Dim encoderQr As New QrEncoder(ErrorCorrectionLevel.H)
                ' Builds the SAT verification query from the UUID, issuer RFC, receiver RFC, total
                ' and the last 8 characters of the Sello. Val then Str then Trim normalises the
                ' total, so "116.00" becomes " 116" and then "116".
                Dim qrString As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" & uuid &
                                    "&re=" & ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() & "&rr=" & cxmlrfcr & "&tt=" & Trim(Str(Val(cxmlTotal))) & "&fe=" & Right(cxmlSello, 8)
                Dim codigoQr = encoderQr.Encode(qrString)
                Dim sQRPath As String = ResourceHelper.GetAppSetting("APL.QRPath").ToString()

                Dim sBarcodePath = sQRPath & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".png"

                ' Each QR module is 5 pixels with a 2-module quiet zone, black on white, at
                ' error-correction level H.
                Dim renderer As New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)
                ' FileMode.Create replaces any earlier PNG with the same name; the Using block
                ' closes the file before its path is handed to the report.
                Using archivoQr As FileStream = New FileStream(sBarcodePath, FileMode.Create)
                    renderer.WriteToStream(codigoQr.Matrix, ImageFormat.Png, archivoQr)
                End Using

                rDoc.SetParameterValue("picturepath", sBarcodePath)


                Dim sDestino = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
                Dim _FilePDFAddress As String = sDestino & "cfdi" & (comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString()) & ".pdf"
                ' Only the short file name is stored on the entity; the full path is used just for
                ' the export.
                Dim _shortFilePDFAddress As String = "cfdi" & (comprobantesDAT.RFC + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString()) & ".pdf"


                ' Exporting runs the report with all parameters set above, so every parameter the
                ' template declares must be assigned before this call.
                rDoc.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, _FilePDFAddress)

                ' Close and Dispose are reached only on the success path.
                rDoc.Close()
                rDoc.Dispose()

                Dim dtpapeldatos As New DataTable
                dtpapeldatos.Columns.Add("folio", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("serie", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("folioserie", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("fechafactura", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("uuidd", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                dtpapeldatos.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                dtpapeldatos.Columns.Add("iva", Type.GetType("System.Decimal"))
                dtpapeldatos.Columns.Add("total", Type.GetType("System.Decimal"))
                dtpapeldatos.Columns.Add("filexml", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("filepdf", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("MONEDA", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("cMoneda", Type.GetType("System.String"))
                dtpapeldatos.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))

                Dim sxml = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".xml"


                ' Descuento takes the last concept's discount, while subtotal, IVA and total come
                ' from the header strings; TIPODECAMBIO is written as 1.0 and cMoneda as MXN.
                dtpapeldatos.Rows.Add(cxmlFolio, cxmlSerie, cxmlSerie + cxmlFolio.ToString(), cxmlfechaT, uuid, cxmlSubTotal, Val(cxmlDescuento1), TotalImpuestosTrasladados, cxmlTotal, sxml, _shortFilePDFAddress, cxmlMoneda, "1.0", cxmlmetodopago, "MXN", "")

                ' The stamp's UUID and FechaTimbrado are attached to the entity together with its
                ' own Id.
                comprobantesDAT.Timbre = New Nyx.Entities.Timbre() With {
                .UUID = uuid,
                .Fecha = cxmlfechaT,
                .IdComprobante = comprobantesDAT.Id
                }

                comprobantesDAT.NombrePDF = _shortFilePDFAddress
                comprobantesDAT.NombreXML = sxml
                ' The caller receives its own object back, now carrying the stamp and both file
                ' names.
                Return comprobantesDAT


            Catch ex As Exception
                Dim sBitPath = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                ' The log is opened with append False, so bitacora.txt only ever holds the latest
                ' error message.
                Dim sw As New StreamWriter(sBitPath & "bitacora.txt", False, System.Text.Encoding.UTF8)
                sw.Write(ex.Message)
                sw.Close()
                ' Callers get a new exception carrying only the original message.
                Throw New Exception(ex.Message)
            End Try

        End Function

    End Class

End Class
