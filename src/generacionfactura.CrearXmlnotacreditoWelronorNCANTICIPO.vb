' Builds an outgoing (egreso) CFDI credit note linked to an earlier advance-payment invoice, signs
' it, sends it to a stamping web service, and turns the stamped result into an XML file, a QR
' image and a PDF. Data moves in one pass: the input EmisionComprobante fills a Comprobante
' object, and CreaXML serializes it to disk three times as first the certificate and then the seal
' are added. The seal signs the chain string that GetCadenaOriginal derives through an XSLT. The
' stamped XML from the service is saved and read back attribute by attribute through VarXml, and
' those values plus a concept table drive the Crystal Reports layout and the QR text. Finally the
' input object receives the stamp UUID, the stamp date and the file names and is returned, while
' any failure is logged to a file and rethrown.
Imports System
Imports Numalet
Imports System.IO
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Imports System.Data
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.ServiceModel

Imports Nyx.Entities
Imports System.Drawing.Printing
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render

Partial Public Class generacionfactura

    Partial Public Class clscfd

        ''' <summary>
        ''' Expects comprobantesDAT to hold at least one Relacionado entry with a Timbre, because
        ''' FormaPagoEnum, UUID, Serie, Folio and the payment names are all read from item 0. It
        ''' also needs non-null FacturacionDir and Direccion, each with Ciudad and Estado. A missing
        ''' piece raises inside the Try and ends in the catch block. The function declares no return
        ''' type, so it returns Object, and the value is the same input instance after the stamp
        ''' data and file names are written onto it.
        ''' </summary>
        Public Shared Function CrearXmlnotacreditoWelronorNCANTICIPO(comprobantesDAT As Nyx.Entities.EmisionComprobante)
            Try
                Dim xComprobante As Comprobante
                xComprobante = New Comprobante()

                With xComprobante
                    ' Header values come only from application settings or the input. The date
                    ' uses a pattern with a literal T between date and time and no time-zone
                    ' offset.
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = CStr(comprobantesDAT.Folio)
                    .FormaPagoSpecified = True
                    ' The payment form is copied from the first related document, so the credit
                    ' note reports the same form as the invoice it refers to.
                    .FormaPago = comprobantesDAT.Relacionado.Item(0).FormaPagoEnum
                    ' The expedition postal code comes from the issuing address. The generic-RFC
                    ' receiver branch below reuses the same value as its fiscal domicile.
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    ' MetodoPago is fixed to PUE whatever the related document used. The Specified
                    ' flags tell XmlSerializer to emit these optional attributes.
                    .MetodoPagoSpecified = True
                    .MetodoPago = c_MetodoPago.PUE
                    .MetodoPago = c_MetodoPago.PUE
                    ' This value is never written, because DescuentoSpecified is set to False
                    ' further down before any serialization.
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    .TipoDeComprobante = c_TipoDeComprobante.E
                    ' Issuer RFC and name come from settings, and the regime code is fixed in
                    ' code. The same RFC and company settings are read again for the report header
                    ' and the QR text, so those outputs match the XML.
                    .Emisor = New ComprobanteEmisor() With {
                        .Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(),
                        .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString(),
                        .RegimenFiscal = ("601")
                        }

                    ' The generic public RFC gets a fixed use code, a fixed receiver regime and
                    ' the issuing postal code, and uses no client address data. Any other RFC
                    ' takes the client's own use code, regime and Direccion postal code, with the
                    ' name upper-cased.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor() With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial,
                            .UsoCFDI = c_UsoCFDI.S01,
                             .RegimenFiscalReceptor = "616",
                            .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal
                        }
                    Else
                        .Receptor = New ComprobanteReceptor() With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial.ToUpper,
                            .UsoCFDI = comprobantesDAT.UsoCFDI,
                            .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                            .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal
                        }
                    End If

                    '' conceptos

                    Dim x As Integer = 0
                    ' baseiva accumulates the tax portion of each amount and iva accumulates the
                    ' net base, and the header totals below read them in that sense. Both start at
                    ' zero, so an empty concept list yields zero totals.
                    Dim baseiva As Decimal = 0.0
                    Dim iva As Decimal = 0.0


                    ' There are three shapes of concept list. Observations starting with AP give
                    ' one advance concept, TipoRelacion 0 gives one applied-advance concept, and
                    ' anything else copies the input concepts. Left returns an empty string for a
                    ' null Observaciones, so such input falls through to the other branches.
                    If Left(comprobantesDAT.Observaciones, 2) = "AP" Then
                        ReDim xComprobante.Conceptos(0)
                        xComprobante.Conceptos(x) = New ComprobanteConcepto()
                        xComprobante.Conceptos(x).Cantidad = 1
                        xComprobante.Conceptos(x).ClaveProdServ = "84111506"
                        xComprobante.Conceptos(x).Descripcion = "Anticipo del Bien o Servicio"
                        xComprobante.Conceptos(x).ClaveUnidad = "ACT"
                        xComprobante.Conceptos(x).ObjetoImp = c_ObjetoImp.Item02
                        xComprobante.Conceptos(x).DescuentoSpecified = False
                        ' Importe is treated as tax-inclusive and split by dividing by 1 plus the
                        ' rate. Example: Importe 116 with PorcentajeImpuesto 0.16 gives 116 / 1.16
                        ' = 100 as unit value, concept amount and tax base, and 116 - 100 = 16 as
                        ' transferred tax, each formatted to 6 decimals. The rate must be a
                        ' fraction: a value of 16 would divide by 17.
                        xComprobante.Conceptos(x).ValorUnitario = FormatCurrency((((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1), 6, TriState.True, TriState.True)
                        xComprobante.Conceptos(x).Importe = FormatCurrency(((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True)

                        With xComprobante.Conceptos(x)
                            ' Each concept carries exactly one transfer of tax Item002 at the same
                            ' rate as the header. As a result, the per-concept figures and the
                            ' header totals built after the branches come from the same
                            ' arithmetic.
                            .Impuestos = New ComprobanteConceptoImpuestos() With {
                                .Traslados = {
                                    New ComprobanteConceptoImpuestosTraslado() With {
                                        .Base = FormatCurrency(((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                        .ImporteSpecified = True,
                                        .Importe = FormatCurrency(((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1))), 6, TriState.True, TriState.True),
                                        .TasaOCuotaSpecified = True,
                                        .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                        .Impuesto = c_Impuesto.Item002
                                    }
                                }
                            }


                        End With

                        ' With the 116 example, baseiva grows by 116 - 100 = 16 and iva by 116 -
                        ' (116 - 100) = 100. The sums keep full precision instead of reusing the
                        ' formatted 6-decimal strings set on the concept.
                        baseiva = baseiva + ((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)))
                        iva = iva + ((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1))))


                    Else

                        ' This branch builds the same single concept as the AP branch, and only
                        ' the description text differs.
                        If comprobantesDAT.TipoRelacion = 0 Then   ' 0 calcular iva 1 aplica iva cuando ya aplica facturacion de anticipo
                            ReDim xComprobante.Conceptos(0)
                            xComprobante.Conceptos(x) = New ComprobanteConcepto()
                            xComprobante.Conceptos(x).Cantidad = 1
                            xComprobante.Conceptos(x).ClaveProdServ = "84111506"
                            xComprobante.Conceptos(x).Descripcion = "Aplicacion de anticipo"
                            xComprobante.Conceptos(x).ClaveUnidad = "ACT"
                            xComprobante.Conceptos(x).ObjetoImp = c_ObjetoImp.Item02
                            xComprobante.Conceptos(x).DescuentoSpecified = False
                            xComprobante.Conceptos(x).ValorUnitario = FormatCurrency((((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1), 6, TriState.True, TriState.True)
                            xComprobante.Conceptos(x).Importe = FormatCurrency(((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True)

                            With xComprobante.Conceptos(x)
                                .Impuestos = New ComprobanteConceptoImpuestos() With {
                                    .Traslados = {
                                        New ComprobanteConceptoImpuestosTraslado() With {
                                            .Base = FormatCurrency(((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                            .ImporteSpecified = True,
                                            .Importe = FormatCurrency(((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1))), 6, TriState.True, TriState.True),
                                            .TasaOCuotaSpecified = True,
                                            .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                            .Impuesto = c_Impuesto.Item002
                                        }
                                    }
                                }


                            End With

                            baseiva = baseiva + ((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1)))
                            iva = iva + ((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) - ((comprobantesDAT.Importe) / (comprobantesDAT.PorcentajeImpuesto + 1))))
                        Else

                            ' One output concept is made per input concept. An empty input list
                            ' gives a zero-length array and zero totals.
                            ReDim xComprobante.Conceptos(comprobantesDAT.Conceptos.Count - 1)

                            ' x indexes both the output array and
                            ' comprobantesDAT.Conceptos.Item(x), so it must stay equal to the For
                            ' Each position. It is advanced once per item, after the concept is
                            ' filled.
                            For Each detalleConc As Concepto In comprobantesDAT.Conceptos
                                xComprobante.Conceptos(x) = New ComprobanteConcepto()
                                xComprobante.Conceptos(x).Cantidad = detalleConc.Cantidad
                                xComprobante.Conceptos(x).ClaveProdServ = comprobantesDAT.Conceptos.Item(x).CveProdServ
                                xComprobante.Conceptos(x).Descripcion = detalleConc.Descripcion
                                xComprobante.Conceptos(x).ClaveUnidad = comprobantesDAT.Conceptos.Item(x).CveUnidad
                                xComprobante.Conceptos(x).ObjetoImp = c_ObjetoImp.Item02
                                xComprobante.Conceptos(x).DescuentoSpecified = False
                                ' Each ImporteTotal is tax-inclusive, and the unit value is its
                                ' net part divided by Cantidad, so Cantidad must be non-zero.
                                ' Example: ImporteTotal 232, rate 0.16 and Cantidad 2 give net
                                ' 200, unit value 100 and tax 32.
                                xComprobante.Conceptos(x).ValorUnitario = FormatCurrency((((detalleConc.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)) / detalleConc.Cantidad)), 6, TriState.True, TriState.True)
                                xComprobante.Conceptos(x).Importe = FormatCurrency((detalleConc.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True)

                                With xComprobante.Conceptos(x)
                                    .Impuestos = New ComprobanteConceptoImpuestos() With {
                                        .Traslados = {
                                            New ComprobanteConceptoImpuestosTraslado() With {
                                                .Base = FormatCurrency((detalleConc.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                                .ImporteSpecified = True,
                                                .Importe = FormatCurrency(detalleConc.ImporteTotal - (detalleConc.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                                .TasaOCuotaSpecified = True,
                                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                                .Impuesto = c_Impuesto.Item002
                                            }
                                        }
                                    }
                                End With
                                ' x is incremented before the accumulations below, which do not
                                ' use it, so the next iteration writes the next array slot.
                                x = x + 1
                                ' Continuing the 232 example, baseiva gains 32 and iva gains 200.
                                baseiva = baseiva + ((detalleConc.ImporteTotal) - ((detalleConc.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1)))
                                iva = iva + ((detalleConc.ImporteTotal) - ((detalleConc.ImporteTotal) - ((detalleConc.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1))))

                            Next

                        End If

                    End If
                    'Impuestos
                    .Impuestos = New ComprobanteImpuestos() With {
                        .Traslados = {
                            New ComprobanteImpuestosTraslado() With {
                                .Base = FormatCurrency(iva, 2, TriState.True, TriState.True),
                                .Impuesto = c_Impuesto.Item002,
                                .TasaOCuotaSpecified = True,
                                .ImporteSpecified = True,
                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                .Importe = FormatCurrency(baseiva, 2, TriState.True, TriState.True),
                                .TipoFactor = c_TipoFactor.Tasa
                            }
                        }
                    }

                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    ' The header Base is taken from iva (the net sum), while Importe and
                    ' TotalImpuestosTrasladados come from baseiva (the tax sum). These are
                    ' formatted to 2 decimals, whereas concepts use 6. With the 116 example they
                    ' become 100.00 and 16.00.
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(baseiva, 2, TriState.True, TriState.True)


                    ' With DescuentoSpecified False, the serializer leaves Descuento out of the
                    ' XML even though a value was assigned above.
                    .DescuentoSpecified = False

                    ' SubTotal is the net sum and Total adds the tax sum to it. The 116 example
                    ' gives 100.00 and 116.00.
                    .SubTotal = FormatCurrency(iva, 2, TriState.True, TriState.True)
                    .Total = FormatCurrency(iva + baseiva, 2, TriState.True, TriState.True)

                    ' Relacionado.
                    ReDim xComprobante.CfdiRelacionados(0)
                    ' Exactly one relation block holding one related UUID is written. It always
                    ' uses relation type Item07 and the stamp UUID of Relacionado(0), whatever
                    ' comprobantesDAT.TipoRelacion holds.
                    xComprobante.CfdiRelacionados(0) = New ComprobanteCfdiRelacionados()
                    ReDim xComprobante.CfdiRelacionados(0).CfdiRelacionado(0)
                    ReDim xComprobante.CfdiRelacionados(0).CfdiRelacionado(0)
                    xComprobante.CfdiRelacionados(0).TipoRelacion = c_TipoRelacion.Item07  ' Anticipo de Facturacion
                    xComprobante.CfdiRelacionados(0).CfdiRelacionado(0) = New ComprobanteCfdiRelacionadosCfdiRelacionado()
                    xComprobante.CfdiRelacionados(0).CfdiRelacionado(0).UUID = comprobantesDAT.Relacionado(0).Timbre.UUID

                End With

                ' carpetas paras guardar xml y qr
                Dim appPath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                'archivo xml".
                Dim xmlfName As String = Path.Combine(appPath, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                ' First serialization, before the certificate and seal exist. Later steps rewrite
                ' the same path, so only the final write stays on disk. Path.Combine means
                ' APL.BITPath needs no trailing separator, unlike the paths built by plain
                ' concatenation further down.
                CreaXML(xComprobante, xmlfName, True)


                Dim xmlfName1 As String
                Dim cer As New X509Certificate2()
                Dim certfile As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString()

                Dim certificate As Byte()
                certificate = ReadFile(certfile)
                ' The public certificate is read as raw bytes from APL.CertFile, and its raw data
                ' is base64-encoded into Certificado. NoCertificado comes from a separate setting,
                ' so the two settings have to describe the same certificate.
                cer = New X509Certificate2(certificate)

                ' Establece el valor del certificado en comprobante.
                ' Convierte el certificado en una cadena de Base64.
                Dim certificadoConBase64 As Object = Convert.ToBase64String(cer.GetRawCertData())
                xComprobante.Certificado = certificadoConBase64
                Dim cert_no As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString()
                xComprobante.NoCertificado = cert_no

                ' Sella el archivo XML
                xmlfName1 = Path.Combine(appPath, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                ' This rewrite adds the certificate fields, so the chain string derived next
                ' reflects the document with them but without Sello. The seal must be computed
                ' after this write and before Sello is assigned.
                CreaXML(xComprobante, xmlfName1, True)


                ' GetCadenaOriginal transforms the file just written using the XSLT named in
                ' APL.XSLTFile. The resulting string is both what gets signed and what the report
                ' prints in its footer.
                Dim xsltPath As String
                Dim cadenaOriginal As String

                ' archivo xslt
                xsltPath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()

                ' generar cadena original = resp: xml.
                cadenaOriginal = GetCadenaOriginal(xmlfName1, xsltPath)

                Dim certPFXPath As String
                certPFXPath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString()

                Dim certPFXPassWP As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()

                '   Lee Certificado y llave privada.
                Dim certf As New X509Certificate2(certPFXPath, certPFXPassWP, X509KeyStorageFlags.Exportable)
                ' The private key comes from the PFX in APL.PFXFile. It is opened with the
                ' Exportable flag so that ExportParameters(True) can copy the private parameters
                ' into a fresh provider. The cast requires the key to be exposed as an
                ' RSACryptoServiceProvider.
                Dim pvkeys As RSACryptoServiceProvider = CType(certf.PrivateKey, RSACryptoServiceProvider)
                ' SignData hashes the UTF-8 bytes of the chain string with SHA-256 and signs them
                ' with PKCS#1 v1.5 padding. The base64 text of that signature becomes Sello before
                ' the third and final CreaXML.
                Dim rsac As New RSACryptoServiceProvider()

                ' prepara llave privada  .
                rsac.ImportParameters(pvkeys.ExportParameters(True))

                ' firma la cadena original, en bytes
                Dim signedBytes() As Byte = rsac.SignData(System.Text.Encoding.UTF8.GetBytes(cadenaOriginal), "SHA256")

                ' convierte cadena original firmada en texto .
                Dim sello As String = Convert.ToBase64String(signedBytes)

                'prepara xml  para timbrar.
                xComprobante.Sello = sello

                'timbrar xml

                CreaXML(xComprobante, xmlfName1, True)

                ' The sealed file is reloaded to add xsi:schemaLocation to the root element and
                ' then saved again. The text sent for stamping is this document's InnerXml.
                Dim _cfd As XmlDocument = New XmlDocument
                _cfd.Load(xmlfName1)
                Dim elemento As XmlAttribute = _cfd.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                elemento.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                _cfd.DocumentElement.SetAttributeNode(elemento)
                _cfd.Save(xmlfName1)



                Dim apikey As String

                ' The API key from settings is passed on the timbrar call together with the whole
                ' sealed XML as a string.
                apikey = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()

                Dim wscliente As New LanleVio.facturaloplus.ServicioTimbradoWSPortTypeClient()
                Dim res As New LanleVio.facturaloplus.RespuestaTimbrado

                Dim timbradoXmlPath As String

                ' archivo xml timbrado
                timbradoXmlPath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString()

                ' Realiza el timbrado.
                res = wscliente.timbrar(apikey, _cfd.InnerXml)

                ' The reply's data field is expected to hold the stamped XML. If it does not
                ' parse, LoadXml throws and the catch block logs the message.
                Dim cfd As XmlDocument = New XmlDocument
                cfd.LoadXml(res.data)


                'GUARDA ARCHIVO
                cfd.Save(timbradoXmlPath & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                'OBTENGO LA CADENA
                Dim xmldoc As New XmlDocument()
                Dim xmlnode As XmlNodeList

                ' The stamped file saved just above is read back from APL.XMLPath. That path is
                ' joined by plain concatenation, so it must end with a directory separator. The
                ' same holds for APL.RPTPath, APL.QRPath, APL.PDFPath and the log path in the
                ' catch block.
                xmldoc.Load(timbradoXmlPath & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                'creamos los nodos que vamos a leer y sus elementos
                Dim xmlfile3 As XmlDocument
                xmlfile3 = New XmlDocument()

                xmlfile3.Load(timbradoXmlPath & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                ' GetElementsByTagName matches the qualified name, so these lookups rely on the
                ' stamped XML using the cfdi prefix. Each loop keeps the value from the last
                ' matching element. The variables are Object so VarXml results pass straight to
                ' report parameters.
                xmlnode = xmlfile3.GetElementsByTagName("cfdi:Comprobante")
                Dim comprobanteCFD As XmlElement

                Dim TipoDeComprobante As Object = ""
                Dim SerieCFD As Object = ""
                Dim FolioCFD As Object = ""
                Dim fechaCFD As Object = ""
                Dim selloCFD As Object = ""
                Dim NoCertificado As Object = ""
                Dim subtotal1 As Object = ""
                Dim total As Object = ""
                Dim moneda As Object = ""
                Dim condiciondepago As Object = ""
                Dim formadepago As Object = ""
                Dim metododepago As Object = ""
                Dim usocfdi As Object = ""
                Dim CodigoPostal As Object = ""
                Dim descuento1 As Object = ""
                Dim selloSAT As Object = ""

                ' The Count checks leave each variable at its empty-string default when an element
                ' is absent, and those defaults reach the report unchanged.
                If xmlnode.Count > 0 Then
                    For Each comprobanteCFD In xmlnode
                        TipoDeComprobante = VarXml(comprobanteCFD, "TipoDeComprobante")
                        SerieCFD = VarXml(comprobanteCFD, "Serie")
                        FolioCFD = VarXml(comprobanteCFD, "Folio")
                        fechaCFD = VarXml(comprobanteCFD, "Fecha")
                        selloCFD = VarXml(comprobanteCFD, "Sello")
                        NoCertificado = VarXml(comprobanteCFD, "NoCertificado")
                        subtotal1 = VarXml(comprobanteCFD, "SubTotal")
                        descuento1 = VarXml(comprobanteCFD, "Descuento")
                        total = VarXml(comprobanteCFD, "Total")
                        moneda = VarXml(comprobanteCFD, "Moneda")
                        condiciondepago = VarXml(comprobanteCFD, "condicionesDePago")
                        formadepago = VarXml(comprobanteCFD, "FormaPago")
                        metododepago = VarXml(comprobanteCFD, "MetodoPago")
                        usocfdi = VarXml(comprobanteCFD, "UsoCFDI")
                        CodigoPostal = VarXml(comprobanteCFD, "LugarExpedicion")
                    Next
                End If

                xmlnode = xmlfile3.GetElementsByTagName("cfdi:Emisor")

                Dim RFCEmisor As Object = ""
                Dim NombreEmisor As Object = ""
                Dim RegimenFiscal As String = ""

                If xmlnode.Count > 0 Then
                    For Each comprobanteCFD In xmlnode
                        RFCEmisor = VarXml(comprobanteCFD, "Rfc")
                        NombreEmisor = VarXml(comprobanteCFD, "Nombre")
                        RegimenFiscal = VarXml(comprobanteCFD, "RegimenFiscal")

                    Next
                End If


                Dim rfcreceptor As Object = ""
                Dim NombreReceptor As Object = ""


                xmlnode = xmlfile3.GetElementsByTagName("cfdi:Receptor")
                If xmlnode.Count > 0 Then
                    For Each comprobanteCFD In xmlnode
                        rfcreceptor = VarXml(comprobanteCFD, "Rfc")
                        NombreReceptor = VarXml(comprobanteCFD, "Nombre")
                        ' UsoCFDI is read again here from the Receptor element, replacing the
                        ' value taken from the root. The report shows this later value.
                        usocfdi = VarXml(comprobanteCFD, "UsoCFDI")
                    Next
                End If
                Dim ivaCFD As Object = ""
                ' cfdi:Impuestos also matches the Impuestos element inside each concept. The loop
                ' keeps whatever VarXml returns for the last such element in document order.
                xmlnode = xmlfile3.GetElementsByTagName("cfdi:Impuestos")
                If xmlnode.Count > 0 Then
                    For Each comprobanteCFD In xmlnode
                        ivaCFD = VarXml(comprobanteCFD, "TotalImpuestosTrasladados")
                    Next
                End If


                Dim foliofiscal As Object = ""
                Dim fechatimbrado As Object = ""
                Dim tfdNoCertificado As Object = ""
                Dim selloCFDTFD As Object = ""
                Dim selloSATTFD As Object = ""

                xmlnode = xmlfile3.GetElementsByTagName("cfdi:Complemento")
                If xmlnode.Count > 0 Then
                    ' Only the first Complemento is scanned. Among its children, the one whose
                    ' local name is TimbreFiscalDigital supplies the UUID, the stamp date, the SAT
                    ' certificate number and both seals. LocalName ignores the prefix, and Like
                    ' without wildcards is a plain comparison.
                    For Each comprobanteCFD In xmlnode.Item(0)
                        If comprobanteCFD.LocalName Like "TimbreFiscalDigital" Then
                            foliofiscal = VarXml(comprobanteCFD, "UUID")
                            fechatimbrado = VarXml(comprobanteCFD, "FechaTimbrado")
                            tfdNoCertificado = VarXml(comprobanteCFD, "NoCertificadoSAT")
                            selloCFDTFD = VarXml(comprobanteCFD, "SelloCFD")
                            selloSATTFD = VarXml(comprobanteCFD, "SelloSAT")
                        End If
                    Next
                End If


                'CFDis relacionados
                Dim tiporelacion As Object = ""
                Dim uuid As Object = ""

                ' The first pass reads TipoRelacion from each CfdiRelacionados element. The second
                ' pass walks the children of the first one to take UUID from its CfdiRelacionado
                ' entries, so with one related document uuid ends as that document's UUID.
                xmlnode = xmlfile3.GetElementsByTagName("cfdi:CfdiRelacionados")
                If xmlnode.Count > 0 Then
                    For Each comprobanteCFD In xmlnode
                        tiporelacion = VarXml(comprobanteCFD, "TipoRelacion")
                        uuid = VarXml(comprobanteCFD, "UUID")
                    Next
                End If

                xmlnode = xmlfile3.GetElementsByTagName("cfdi:CfdiRelacionados")
                If xmlnode.Count > 0 Then
                    For Each comprobanteCFD In xmlnode.Item(0)
                        uuid = VarXml(comprobanteCFD, "UUID")
                    Next
                End If


                'Conceptos
                Dim Cveprodser As String = ""
                Dim cantidad As String = ""
                Dim ClaveUnidad As String = ""
                Dim Concepto As String = ""
                Dim Preciounitario As String = ""
                Dim Importe As String = ""
                Dim descuentoConcepto As String = ""
                Dim Base As String = ""
                Dim Impuesto As String = ""
                Dim TipoFactor As String = ""
                Dim TasaOCuota As String = ""
                Dim ImportTrasladado As String = ""

                ' dtpro rows feed the report's detail section under these column names. The
                ' Decimal columns are filled by converting the attribute strings read from the
                ' stamped XML.
                Dim dtpro As New DataTable()

                Dim tipo_uni As String
                tipo_uni = ""

                Dim descuento_por As Decimal

                dtpro.Columns.Add("ClaveProdser", System.Type.GetType("System.String"))
                dtpro.Columns.Add("cantidad", System.Type.GetType("System.String"))
                dtpro.Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))
                dtpro.Columns.Add("Descripcion", System.Type.GetType("System.String"))
                dtpro.Columns.Add("ValorUnitario", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("Importe", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("Base", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("Impuesto", System.Type.GetType("System.String"))
                dtpro.Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                dtpro.Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("iImporte", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("ImportecDesc", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("porDes", System.Type.GetType("System.Decimal"))
                dtpro.Columns.Add("nombreunidad", System.Type.GetType("System.String"))

                xmlnode = xmlfile3.GetElementsByTagName("cfdi:Conceptos")
                If xmlnode.Count > 0 Then

                    For Each comprobanteCFD In xmlnode
                        ' The local name of a cfdi:Conceptos element is Conceptos, so this test
                        ' passes for each match. The inner loop still walks only xmlnode.Item(0),
                        ' the first Conceptos element.
                        If comprobanteCFD.LocalName Like "Conceptos" Then
                            Dim i As Integer = 0

                            ' i counts concepts so the inner walk reaches the same Concepto as
                            ' nodoConcepto. It must advance exactly once per iteration.
                            For Each nodoConcepto As Object In xmlnode.Item(0)
                                Cveprodser = VarXml(nodoConcepto, "ClaveProdServ")
                                cantidad = VarXml(nodoConcepto, "Cantidad")
                                ClaveUnidad = VarXml(nodoConcepto, "ClaveUnidad")
                                Concepto = VarXml(nodoConcepto, "Descripcion")
                                Preciounitario = VarXml(nodoConcepto, "ValorUnitario")
                                Importe = VarXml(nodoConcepto, "Importe")
                                descuentoConcepto = VarXml(nodoConcepto, "Descuento")

                                ' The walk descends from the i-th child of Conceptos to its first
                                ' child and then that child's first child, reading every Traslado
                                ' beneath. When there are several, the values of the last one end
                                ' up in the row.
                                For Each nodoTraslado As Object In xmlnode.Item(0).ChildNodes.Item(i).ChildNodes.Item(0).ChildNodes.Item(0)

                                    Base = VarXml(nodoTraslado, "Base")
                                    Impuesto = VarXml(nodoTraslado, "Impuesto")
                                    TipoFactor = VarXml(nodoTraslado, "TipoFactor")
                                    TasaOCuota = VarXml(nodoTraslado, "TasaOCuota")
                                    ImportTrasladado = VarXml(nodoTraslado, "Importe")

                                Next

                                i = i + 1

                                ' Unit code H87 is labeled PIEZA and every other code SERVICIO, so
                                ' the ACT concepts built above appear as SERVICIO.
                                If ClaveUnidad = "H87" Then
                                    tipo_uni = "PIEZA"
                                Else
                                    tipo_uni = "SERVICIO"
                                End If


                                ' Val turns a missing Descuento into 0, so ImportecDesc is Importe
                                ' minus the discount (100 - 0 = 100 in the 116 example), and
                                ' porDes is written as 0. Convert.ToDecimal parses using the
                                ' current culture.
                                dtpro.Rows.Add(Cveprodser, cantidad, ClaveUnidad, Concepto, Convert.ToDecimal(Preciounitario), Convert.ToDecimal(Importe), Convert.ToDecimal(Val(descuentoConcepto)), Convert.ToDecimal(Base), Impuesto, TipoFactor, Convert.ToDecimal(TasaOCuota), Convert.ToDecimal(ImportTrasladado), Convert.ToDecimal(Importe) - Convert.ToDecimal(Val(descuentoConcepto)), 0, tipo_uni)
                            Next

                            ' This is computed from the last concept's values only, after the
                            ' loop. With a zero Importe, the Decimal division would throw.
                            descuento_por = Convert.ToDecimal(Val(descuentoConcepto)) * 100 / Convert.ToDecimal(Importe)

                        End If
                    Next
                End If


                'IMPRIMIR FACTURA
                Dim rptPath As String
                Dim documento As CrystalDecisions.CrystalReports.Engine.ReportDocument
                documento = New CrystalDecisions.CrystalReports.Engine.ReportDocument()

                rptPath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
                documento.Load(rptPath & "Notadecredito.rpt")

                Dim ds As New DataSet()
                Dim dtdescripcion As New DataTable()

                dtdescripcion = dtpro.Copy()
                ' The report's data source is a copy of dtpro renamed DataTable1, the table name
                ' under which the report receives its rows.
                dtdescripcion.TableName = "DataTable1"
                ds.Tables.Add(dtdescripcion)

                documento.SetDataSource(ds)

                ' Header parameters mix settings (company name, RFC, address) with the input's
                ' FacturacionDir for the issuing branch. titnombreexpide and titdireccionexpide
                ' both receive FacturacionDir.Descripcion.
                documento.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString())
                documento.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())
                documento.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString())
                documento.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString())
                documento.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString())
                documento.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString())
                documento.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                documento.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion())
                documento.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                documento.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                documento.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                documento.SetParameterValue("titcodigoexpedicion", CodigoPostal)
                documento.SetParameterValue("tittipodocumento", "egreso")
                documento.SetParameterValue("titcodrelacion", tiporelacion)
                Dim titnamerelacion As String


                If tiporelacion = "01" Then
                    titnamerelacion = "Aplicacion de Anticipos"
                Else
                    titnamerelacion = "Aplicacion de Anticipos"
                End If


                documento.SetParameterValue("titnamerelacion", titnamerelacion)
                documento.SetParameterValue("tituuid", uuid)
                ' Serie and Folio of the related invoice are joined as text, so Serie A and Folio
                ' 15 give A15.
                documento.SetParameterValue("titfacturarelacionada", comprobantesDAT.Relacionado.Item(0).Serie + comprobantesDAT.Relacionado.Item(0).Folio.ToString)
                documento.SetParameterValue("titnumfacturaserie", SerieCFD)
                documento.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                documento.SetParameterValue("titfecha", fechaCFD)
                documento.SetParameterValue("titcodcomprobante", TipoDeComprobante)
                documento.SetParameterValue("secnombrecliente", NombreReceptor)
                documento.SetParameterValue("secrfc", rfcreceptor)
                documento.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                documento.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                documento.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                documento.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                documento.SetParameterValue("seccodusocfdi", usocfdi)
                ' The use-code label follows the same RFC test as the Receptor block: the generic
                ' public RFC gets one label, and every other client gets the other.
                documento.SetParameterValue("secnombreusocfdi", If(comprobantesDAT.RFC = "XAXX010101000", "Sin Obligacion Fiscal", "Devoluciones,Descuentos o Bonificaciones"))
                documento.SetParameterValue("seccodformapago", formadepago)
                documento.SetParameterValue("secmoneda", moneda)
                documento.SetParameterValue("cformapago", comprobantesDAT.Relacionado(0).FormaPago)
                documento.SetParameterValue("pieletras", Numalet.ToCardinal(total))
                documento.SetParameterValue("piefechaemision", fechaCFD)
                documento.SetParameterValue("pienocertificado", NoCertificado)
                documento.SetParameterValue("piefoliofiscal", foliofiscal)
                documento.SetParameterValue("piefechadecertificado", fechatimbrado)
                documento.SetParameterValue("pienocertificadosat", tfdNoCertificado)
                documento.SetParameterValue("piecodmetododepago", metododepago)
                documento.SetParameterValue("pienombremetodo", comprobantesDAT.Relacionado(0).MetodoPagoNombre)
                documento.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                documento.SetParameterValue("pieregimen", "General Ley de Personas Morales")

                ' The chain string computed before stamping is printed as is. The two seals come
                ' from the TimbreFiscalDigital node of the stamped file.
                documento.SetParameterValue("piecadenaorigina", cadenaOriginal)
                documento.SetParameterValue("pieselloemisor", selloCFDTFD)
                documento.SetParameterValue("piesellosat", selloSATTFD)

                documento.SetParameterValue("pieSubtotal", subtotal1)
                documento.SetParameterValue("Piedescuento", Val(descuento1))
                documento.SetParameterValue("pieiva", ivaCFD)
                documento.SetParameterValue("pietotal", total)
                documento.SetParameterValue("foliofac", FolioCFD)
                documento.SetParameterValue("Observaciones", comprobantesDAT.Observaciones.ToString())
                documento.SetParameterValue("folioped", "")
                documento.SetParameterValue("fechaped", "")
                ' TasaOCuota holds the rate of the last Traslado read in the concept loop.
                documento.SetParameterValue("ivagra", TasaOCuota)
                documento.SetParameterValue("Leyenda1", "")
                documento.SetParameterValue("leyenda2", "")
                documento.SetParameterValue("leyenda3", "")
                ' Error correction level H is the highest QR level, so the printed code tolerates
                ' the most damage.
                Dim encoder As New QrEncoder(ErrorCorrectionLevel.H)
                Dim qrCode As QrCode
                ' The verification text joins the stamp UUID, issuer RFC, receiver RFC, total and
                ' the last 8 characters of the issuer seal. The total passes through Val, Str and
                ' Trim, so a Total of 116.00 becomes 116. Str drops the trailing zeros and adds a
                ' leading space for positive numbers, which Trim removes.
                Dim text As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + foliofiscal + "&re=" +
                                             Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() + "&rr=" + rfcreceptor + "&tt=" + Trim(Str(Val(total))) + "&fe=" + Right(selloCFD, 8)

                qrCode = encoder.Encode(text)
                Dim qrPathSave As String
                qrPathSave = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString()
                ' The QR image uses the same cfdi+RFC+Serie+Folio stem as the XML and PDF, with a
                ' .png extension.
                Dim _qrPath As String = qrPathSave & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".png"
                ' Each QR module is drawn 5 pixels wide with a two-module quiet zone, black on
                ' white. The Using block closes the PNG before its path is handed to the report.
                Dim renderer As New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)
                Using stream As FileStream = New FileStream(_qrPath, FileMode.Create)
                    renderer.WriteToStream(qrCode.Matrix, ImageFormat.Png, stream)
                End Using

                documento.SetParameterValue("picturepath", _qrPath)

                Dim pdfDir As Object
                pdfDir = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()

                ' The PDF path joins APL.PDFPath with the shared file stem, so a reissue with the
                ' same RFC, serie and folio overwrites the earlier files. pdfname is the bare file
                ' name that is stored on the input.
                Dim filename As String = pdfDir & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".pdf"
                Dim pdfname As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".pdf"

                documento.ExportToDisk(ExportFormatType.PortableDocFormat, filename)

                ' The report is closed and disposed right after export, releasing the loaded
                ' layout.
                documento.Close()
                documento.Dispose()


                '' PROPERTIES COMPROBANTE(cfdi)
                Dim dtPropertiesClone As New DataTable()

                dtPropertiesClone.Columns.Add("folio", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("serie", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("folioserie", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("fechafactura", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("uuidd", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("subtotal", System.Type.GetType("System.Decimal"))
                dtPropertiesClone.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dtPropertiesClone.Columns.Add("iva", System.Type.GetType("System.Decimal"))
                dtPropertiesClone.Columns.Add("total", System.Type.GetType("System.Decimal"))
                dtPropertiesClone.Columns.Add("filexml", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("filepdf", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("MONEDA", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("TIPODECAMBIO", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("METODODEPAGO", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("cMoneda", System.Type.GetType("System.String"))
                dtPropertiesClone.Columns.Add("cMETODODEPAGO", System.Type.GetType("System.String"))


                Dim archivo As String
                archivo = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml"

                ' The row records folio, serie and their concatenation, the stamp date and UUID,
                ' the amounts read back from the XML, the file names and fixed currency values.
                ' Its Descuento is the last concept's discount passed through Val.
                dtPropertiesClone.Rows.Add(FolioCFD, SerieCFD, SerieCFD + FolioCFD.ToString(), fechatimbrado, foliofiscal, subtotal1, Val(descuentoConcepto), ivaCFD, total, archivo, pdfname, moneda, "1.0", metododepago, "MXN", "")

                ' The stamp UUID and date stored on the input are the values read from the stamped
                ' XML, linked to the input by its Id. NombrePDF and NombreXML receive bare file
                ' names without directories.
                comprobantesDAT.Timbre = New Timbre() With {
                    .UUID = foliofiscal,
                    .Fecha = fechatimbrado,
                    .IdComprobante = comprobantesDAT.Id
                }

                comprobantesDAT.NombrePDF = pdfname
                comprobantesDAT.NombreXML = archivo


                Return comprobantesDAT
            Catch ex As Exception
                ' The log file name is appended to APL.BITPath and opened with append set to
                ' False, so each failure replaces the previous message. The rethrown Exception
                ' carries only the message, not the original type or stack trace. If reading the
                ' setting or writing the file fails, that error propagates instead.
                Dim appPath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim write As StreamWriter

                write = New StreamWriter(appPath & "bitacora.txt", False, Encoding.UTF8)

                write.Write(ex.Message)
                write.Close()
                Throw New Exception(ex.Message)

            End Try

        End Function


    End Class

End Class
