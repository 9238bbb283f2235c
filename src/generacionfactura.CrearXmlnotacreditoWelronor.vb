' Builds a CFDI credit note (TipoDeComprobante E) from an EmisionComprobante, writes it to disk,
' seals it, sends it to a stamping web service, and then turns the stamped XML into a Crystal
' Reports PDF and a QR image. The steps must run in order, because the XML file under APL.BITPath
' is rewritten in place three times. The first write is the bare comprobante, the second adds the
' certificate so the XSLT-derived cadena original covers it, and the third adds the Sello computed
' from that cadena. After stamping, the code no longer reads the in-memory object: it re-parses
' the saved stamped XML and pulls attributes with VarXml into loosely typed locals that feed the
' report parameters, the QR URL and the Timbre written back onto the input. Any exception is
' logged to bitacora.txt and rethrown carrying only its message.
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.IO
Imports System.Web
Imports Nyx.Entities.Caja
Imports Nyx.Entities.Distribucion
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Drawing.Imaging

Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Positioning
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing.Drawing2D

Imports Nyx.Entities.Sucursal
Imports Nyx.Entities.Politicas

Partial Public Class generacionfactura
    Partial Public Class clscfd

        ''' <summary>
        ''' Builds a credit note CFDI from comprobantesDAT, seals it, stamps it through the service,
        ''' saves the stamped XML, and exports the PDF and QR image. It then fills Timbre, NombrePDF
        ''' and NombreXML on the same object and returns it. Relacionado must hold at least one
        ''' entry.
        ''' </summary>
        Public Shared Function CrearXmlnotacreditoWelronor(comprobantesDAT As Nyx.Entities.EmisionComprobante)
            ' Everything runs inside this Try, including the deliberate Throw after a failed
            ' stamp, so every failure path ends in the Catch at the bottom and rewrites
            ' bitacora.txt.
            Try

                ' compro is the serializable CFDI model that CreaXML writes; every field set on it
                ' before the cadena original is computed becomes part of the sealed content.
                Dim compro = New Comprobante
                With compro
                    'DATOS DEL COMPROBANTE
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString ' Versión del CFD
                    ' The "T" is not a .NET format specifier, so it is copied literally, giving
                    ' for example 2024-03-05T14:07:09 with no offset.
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss") ' Fecha y hora de expedición
                    .Serie = comprobantesDAT.Serie
                    .Folio = CStr(comprobantesDAT.Folio)
                    .FormaPagoSpecified = True
                    ' Relacionado(0) must exist or this line throws; its enum value is cast
                    ' numerically onto c_FormaPago, so both enums must share the same underlying
                    ' values.
                    .FormaPago = CType(comprobantesDAT.Relacionado(0).FormaPagoEnum, c_FormaPago)
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    ' The value cast from Relacionado(0).MetodoPago is replaced on the next line,
                    ' so the emitted MetodoPago is always PUE.
                    .MetodoPago = CType(comprobantesDAT.Relacionado(0).MetodoPago, c_MetodoPago)
                    .MetodoPago = c_MetodoPago.PUE

                    ' Descuento is given a value, but DescuentoSpecified is set to False further
                    ' down, so the attribute is not serialized.
                    .Descuento = CDec("0.00")
                    .Moneda = c_Moneda.MXN ' Moneda

                    .TipoCambio = CDec("1.00") ' Tipo de cambio
                    .TipoDeComprobante = c_TipoDeComprobante.E ' Tipo de comprobante
                    'DATOS DEL EMISOR
                    .Emisor = New ComprobanteEmisor With
                                    {
                                        .Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString, ' RFC del emisor
                                        .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString, ' Nombre o razón social del emisor
                                        .RegimenFiscal = "601"
                                    }
                    'DATOS DEL RECEPTOR
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        ' Fixed-RFC branch: UsoCFDI and RegimenFiscalReceptor are hard-coded, and
                        ' the postal code comes from FacturacionDir rather than the receiver's own
                        ' Direccion; the name is kept as entered, not uppercased.
                        .Receptor = New ComprobanteReceptor With
                                        {
                                           .Rfc = comprobantesDAT.RFC,
                                           .Nombre = comprobantesDAT.RazonSocial,
                                           .UsoCFDI = c_UsoCFDI.S01,
                                           .RegimenFiscalReceptor = "616",
                                           .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal.ToString.PadLeft(5, CChar("0"))
                                       }
                    Else
                        ' Regular receiver: the name is uppercased and the postal code is
                        ' left-padded to five digits, so "1234" becomes "01234".
                        .Receptor = New ComprobanteReceptor With
                                            {
                                               .Rfc = comprobantesDAT.RFC,
                                               .Nombre = comprobantesDAT.RazonSocial.ToUpper,
                                               .UsoCFDI = CType(comprobantesDAT.UsoCFDI, c_UsoCFDI),
                                               .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                                               .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString.PadLeft(5, CChar("0"))
                                           }

                    End If

                    ' ImporteIva and subtotal accumulate unrounded tax and base across concepts;
                    ' they are only rounded to two decimals when the comprobante-level totals are
                    ' built.
                    Dim ii As Integer
                    Dim vatcons As Object
                    Dim ImporteFactura, DescuentoImporte, ImporteIva, subtotal As Decimal

                    ' ii is both the write index into .Conceptos and, in the mapped branch, the
                    ' read index into comprobantesDAT.Conceptos.
                    ii = 0
                    vatcons = 16
                    ImporteFactura = 0
                    DescuentoImporte = 0
                    ImporteIva = 0
                    subtotal = 0
                    ' Three shapes are possible: Observaciones starting with "AP" gives one
                    ' advance concept, TipoRelacion 0 gives one BONIFICACION concept, and
                    ' otherwise each source concept is copied; the "AP" test is checked first and
                    ' wins over TipoRelacion.
                    If Left(comprobantesDAT.Observaciones, 2) = "AP" Then


                        ReDim .Conceptos(0)
                        .Conceptos(ii) = New ComprobanteConcepto

                        .Conceptos(ii).Cantidad = CDec(1)
                        .Conceptos(ii).ClaveProdServ = "84111506"
                        .Conceptos(ii).Descripcion = "Anticipo del Bien o Servicio"
                        .Conceptos(ii).ClaveUnidad = "ACT"
                        .Conceptos(ii).ObjetoImp = c_ObjetoImp.Item02

                        .Conceptos(ii).DescuentoSpecified = False
                        ' Importe is treated as tax-inclusive and PorcentajeImpuesto as a
                        ' fraction: Importe 116 with 0.16 gives 116/1.16 = 100.000000, rounded to
                        ' six decimals via FormatCurrency and parsed back with CDec.
                        .Conceptos(ii).ValorUnitario = CDec(FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1, 6, TriState.True, TriState.True, TriState.UseDefault))
                        .Conceptos(ii).Importe = CDec(FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault))


                        ' The concept's transferred tax is the inclusive amount minus the derived
                        ' base, so with Importe 116 at 0.16 the Base is 100 and the Importe is 16,
                        ' with TasaOCuota 0.160000.
                        .Conceptos(ii).Impuestos = New ComprobanteConceptoImpuestos With
                        {
                            .Traslados = New ComprobanteConceptoImpuestosTraslado() {
                            New ComprobanteConceptoImpuestosTraslado With {
                            .Base = CDec(FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault)),
                            .ImporteSpecified = True,
                            .Importe = CDec(FormatCurrency(comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True, TriState.UseDefault)),
                            .TasaOCuotaSpecified = True,
                            .TasaOCuota = CDec(FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)),
                            .Impuesto = c_Impuesto.Item002
                            }
                            }
                        }

                        ' Adds the unrounded tax so that rounding happens only once, at the
                        ' comprobante level.
                        ImporteIva = ImporteIva + (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                        ' Importe - (Importe - Importe/(p+1)) simplifies to Importe/(p+1), so
                        ' subtotal accumulates the same base used for the concept.
                        subtotal = subtotal + (comprobantesDAT.Importe - (comprobantesDAT.Importe - comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))

                    Else
                        ' TipoRelacion 0 ignores comprobantesDAT.Conceptos entirely and bills the
                        ' whole Importe as a single bonification line.
                        If comprobantesDAT.TipoRelacion = 0 Then

                            ReDim .Conceptos(0)
                            ' Same single-concept arithmetic as the advance branch; only the
                            ' Descripcion differs.
                            .Conceptos(ii) = New ComprobanteConcepto

                            .Conceptos(ii).Cantidad = CDec(1)
                            .Conceptos(ii).ClaveProdServ = "84111506"
                            .Conceptos(ii).Descripcion = "BONIFICACION"
                            .Conceptos(ii).ClaveUnidad = "ACT"
                            .Conceptos(ii).ObjetoImp = c_ObjetoImp.Item02

                            .Conceptos(ii).DescuentoSpecified = False
                            .Conceptos(ii).ValorUnitario = CDec(FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1, 6, TriState.True, TriState.True, TriState.UseDefault))
                            .Conceptos(ii).Importe = CDec(FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault))


                            .Conceptos(ii).Impuestos = New ComprobanteConceptoImpuestos With
                            {
                                .Traslados = New ComprobanteConceptoImpuestosTraslado() {
                                New ComprobanteConceptoImpuestosTraslado With {
                                .Base = CDec(FormatCurrency(comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault)),
                                .ImporteSpecified = True,
                                .Importe = CDec(FormatCurrency(comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True, TriState.UseDefault)),
                                .TasaOCuotaSpecified = True,
                                .TasaOCuota = CDec(FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)),
                                .Impuesto = c_Impuesto.Item002
                                }
                                }
                            }

                            ' Tax and base accumulate exactly as in the advance branch.
                            ImporteIva = ImporteIva + (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                            subtotal = subtotal + (comprobantesDAT.Importe - (comprobantesDAT.Importe - comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                        Else
                            ' Sizes the array to the source list; with zero source concepts ReDim
                            ' to -1 yields an empty array and the totals stay 0.
                            ReDim .Conceptos(comprobantesDAT.Conceptos.Count - 1)
                            For Each conceptoDAT As Nyx.Entities.Concepto In comprobantesDAT.Conceptos
                                .Conceptos(ii) = New ComprobanteConcepto
                                .Conceptos(ii).Cantidad = conceptoDAT.Cantidad
                                ' Reading CveProdServ and CveUnidad by ii assumes For Each
                                ' enumerates comprobantesDAT.Conceptos in index order, so that ii
                                ' stays aligned with conceptoDAT.
                                .Conceptos(ii).ClaveProdServ = comprobantesDAT.Conceptos(ii).CveProdServ
                                .Conceptos(ii).Descripcion = conceptoDAT.Descripcion
                                .Conceptos(ii).ClaveUnidad = comprobantesDAT.Conceptos(ii).CveUnidad
                                .Conceptos(ii).ObjetoImp = c_ObjetoImp.Item02

                                .Conceptos(ii).DescuentoSpecified = False
                                ' Unit value is the per-concept base divided by Cantidad:
                                ' ImporteTotal 232, Cantidad 2 at 0.16 gives 232/1.16 = 200, then
                                ' 200/2 = 100.000000.
                                .Conceptos(ii).ValorUnitario = CDec(FormatCurrency((conceptoDAT.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)) / conceptoDAT.Cantidad, 6, TriState.True, TriState.True, TriState.UseDefault))
                                .Conceptos(ii).Importe = CDec(FormatCurrency(conceptoDAT.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault))


                                ' The concept's tax Base equals its Importe, and its tax is
                                ' ImporteTotal minus that base, both rounded to six decimals
                                ' independently.
                                .Conceptos(ii).Impuestos = New ComprobanteConceptoImpuestos With
                                {
                                    .Traslados = New ComprobanteConceptoImpuestosTraslado() {
                                    New ComprobanteConceptoImpuestosTraslado With {
                                    .Base = CDec(FormatCurrency(conceptoDAT.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault)),
                                    .ImporteSpecified = True,
                                    .Importe = CDec(FormatCurrency(conceptoDAT.ImporteTotal - (conceptoDAT.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True, TriState.UseDefault)),
                                    .TasaOCuotaSpecified = True,
                                    .TasaOCuota = CDec(FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)),
                                    .Impuesto = c_Impuesto.Item002
                                    }
                                    }
                                }
                                ' ii advances before the running totals are updated; the totals
                                ' use conceptoDAT, so the order of these lines does not change the
                                ' sums.
                                ii = ii + 1
                                ImporteIva = ImporteIva + (conceptoDAT.ImporteTotal - (conceptoDAT.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)))
                                ' Same simplification as above: this adds ImporteTotal/(p+1) to
                                ' subtotal.
                                subtotal = subtotal + (conceptoDAT.ImporteTotal - (conceptoDAT.ImporteTotal - conceptoDAT.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)))

                            Next
                        End If


                    End If
                    ' Totals are rounded from the unrounded sums: Importe 100 at 0.16 gives a
                    ' concept base of 86.206897 and tax of 13.793103, but a comprobante Base of
                    ' 86.21 and tax of 13.79.
                    .Impuestos = New ComprobanteImpuestos With
                    {
                        .Traslados = New ComprobanteImpuestosTraslado() {
                        New ComprobanteImpuestosTraslado With {
                        .Base = CDec(FormatCurrency(subtotal, 2, TriState.True, TriState.True, TriState.UseDefault)),
                        .TasaOCuotaSpecified = True,
                        .ImporteSpecified = True,
                        .Impuesto = c_Impuesto.Item002,
                        .TasaOCuota = CDec(FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)),
                        .Importe = CDec(FormatCurrency(ImporteIva, 2, TriState.True, TriState.True, TriState.UseDefault)),
                        .TipoFactor = c_TipoFactor.Tasa}
                        }
                    }
                    ' The total of transferred taxes repeats the single IVA traslado amount, since
                    ' only one tax rate is emitted.
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = CDec(FormatCurrency(ImporteIva, 2, TriState.True, TriState.True, TriState.UseDefault))


                    .DescuentoSpecified = False
                    ' SubTotal is the same two-decimal rounding of subtotal as the traslado Base
                    ' above, so the two always match.
                    .SubTotal = CDec(FormatCurrency(subtotal, 2, TriState.True, TriState.True, TriState.UseDefault))
                    ' Total is rounded from the unrounded sum, so in the 100-inclusive example
                    ' 86.2068965 + 13.7931034 gives exactly 100.00 rather than 86.21 + 13.79 added
                    ' separately.
                    .Total = CDec(FormatCurrency(CDec(subtotal + ImporteIva), 2, TriState.True, TriState.True, TriState.UseDefault))

                    ' Exactly one relation group with exactly one related UUID is emitted,
                    ' whatever Relacionado holds beyond its first entry.
                    ReDim .CfdiRelacionados(0)
                    .CfdiRelacionados(0) = New ComprobanteCfdiRelacionados
                    ReDim .CfdiRelacionados(0).CfdiRelacionado(0)
                    ReDim .CfdiRelacionados(0).CfdiRelacionado(0)
                    ' TipoRelacion is cast numerically onto c_TipoRelacion, including the 0 case
                    ' that chose the bonification branch above.
                    .CfdiRelacionados(0).TipoRelacion = CType(comprobantesDAT.TipoRelacion, c_TipoRelacion)
                    .CfdiRelacionados(0).CfdiRelacionado(0) = New ComprobanteCfdiRelacionadosCfdiRelacionado
                    ' Relacionado(0).Timbre must already be populated, or this throws before
                    ' anything is written.
                    .CfdiRelacionados(0).CfdiRelacionado(0).UUID = comprobantesDAT.Relacionado(0).Timbre.UUID
                End With
                ' APL.BITPath is combined with Path.Combine here but concatenated directly in the
                ' error branches below, so those writes only land inside the folder when the
                ' setting ends with a separator.
                Dim bitpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' The file name is "cfdi" + RFC + Serie + Folio, the same key later used for the
                ' stamped XML, the PNG, the PDF and the .bit log, so reissuing the same folio
                ' overwrites all of them.
                Dim xmlname = Path.Combine(bitpath, "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml") 'Nombre del XML
                ' First write: the comprobante without Certificado, NoCertificado or Sello.
                Call CreaXML(compro, xmlname, True)
                '***********************************************************

                '*******************CREACION DEL CERTIFICADO************************
                Dim oCertificate As New X509Certificate2 'Creamos el objeto que alojara nuestro certificado

                Dim certificadopath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString
                ' ReadFile loads the public certificate's bytes from the APL.CertFile setting; the
                ' private key comes separately from the PFX below.
                Dim array() As Byte = ReadFile(certificadopath)
                oCertificate = New X509Certificate2(array) 'Agregamos nuestro certificado

                'Se obtiene el certificado en base 64 para agregarlo al xml
                Dim certificado As Object = Convert.ToBase64String(oCertificate.GetRawCertData) 'Convertimos el objeto del certificado a base64
                ' Certificado is the Base64 of the raw certificate bytes and must be set before
                ' the cadena is generated.
                compro.Certificado = CStr(certificado)

                Dim numerocertificado As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString
                ' NoCertificado comes from configuration and is not derived from the loaded
                ' certificate, so APL.CertNumber has to be kept in step with APL.CertFile.
                compro.NoCertificado = numerocertificado

                '*******************************************************************
                '*************CREACION DE LA CADENA ORIGINAL****************************
                Dim xmlname2 = Path.Combine(bitpath, "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml") 'Nombre del XML
                ' Second write, to the same path: the file now includes Certificado and
                ' NoCertificado, which GetCadenaOriginal reads from disk.
                Call CreaXML(compro, xmlname2, True)

                Dim xsltfile As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString
                ' The cadena is produced from the file on disk, not from compro, so it reflects
                ' exactly what was written at the previous step.
                Dim CadenaOriginal As String = GetCadenaOriginal(xmlname2, xsltfile) 'Generamos la cadena originar se obtendra mediante el xml y el xslt

                'Generacion del sello 
                Dim pfxfile As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString
                ' The PFX password is read from configuration in clear text.
                Dim pfxpassword As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString

                ''****************************************************
                Dim certpfx As New X509Certificate2(pfxfile, pfxpassword, X509KeyStorageFlags.Exportable) 'Creamos el objeto que alojara nuestro certificado

                ' The private key is taken from the PFX certificate loaded with the Exportable
                ' flag; without that flag ExportParameters(True) on the next lines would fail.
                Dim oRSA As RSACryptoServiceProvider = CType(certpfx.PrivateKey, RSACryptoServiceProvider) 'Tomamos la llave privada de nuestro certificado
                Dim rsaCsp As New RSACryptoServiceProvider
                ' Copies the full private key parameters into a new provider, which performs the
                ' signing.
                rsaCsp.ImportParameters(oRSA.ExportParameters(True))

                ' Signs the UTF-8 bytes of the cadena with SHA-256; any later change to a field
                ' covered by the cadena would make this Sello no longer match.
                Dim signature As Byte() = rsaCsp.SignData(System.Text.Encoding.UTF8.GetBytes(
                                                            CadenaOriginal), "SHA256") 'Creamos el sello de la cadena tomando en cuenta la encriptacion SHA 256
                Dim sello As String = Convert.ToBase64String(signature) 'Convertimos el sello a Base64
                '************CREAMOS EL SELLO********
                compro.Sello = sello
                ' Third write: the same file, now with the Sello.
                Call CreaXML(compro, xmlname2, True)
                '************************************

                '**************AGREGAMOS EL ATRIBUTO schemaLocation*******************
                Dim doc4 As New XmlDocument
                ' schemaLocation is added after serialization by editing the saved XML, then saved
                ' back over the same file.
                doc4.Load(xmlname2)

                'create attribute for element
                Dim _attrib As XmlAttribute = doc4.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                'set value of Attribute
                _attrib.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                'Add attribute to root element
                doc4.DocumentElement.SetAttributeNode(_attrib)
                'save document
                doc4.Save(xmlname2)

                ' The API credential for the stamping service comes from the APL.Apifacturalo
                ' setting.
                Dim api As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString
                Dim svc As New LanleVio.facturaloplus.ServicioTimbradoWSPortTypeClient
                Dim resultado As New LanleVio.facturaloplus.RespuestaTimbrado
                ' Sends the XML as a string, including the schemaLocation attribute just added;
                ' the response carries the stamped XML in data and any error text in message.
                resultado = svc.timbrar(api, doc4.InnerXml)

                ' An empty data string is treated as a rejection: the message plus "Error" is
                ' written to a .bit file and then thrown, and the Catch below then also overwrites
                ' bitacora.txt with the same message.
                If resultado.data.Length = 0 Then
                    Dim bitPathError As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                    Dim rtn As New StreamWriter(bitPathError & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".bit", False, Encoding.UTF8)
                    rtn.Write(resultado.message)
                    rtn.Write("Error")
                    rtn.Close()
                    Throw New Exception(resultado.message)
                End If

                Dim doc5 As New XmlDocument
                ' data is the full stamped CFDI, now including the TimbreFiscalDigital complement.
                doc5.LoadXml(resultado.data)

                Dim datapath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString
                ' Saved under APL.XMLPath by direct concatenation, so the setting needs its
                ' trailing separator; every read below uses this saved file.
                doc5.Save(datapath + "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                '*********CREACION DEL CRISTAL REPORT TIPO Reporte Notadecreditocfdi40.rpt*******************

                Dim doc1 As New XmlDocument
                doc1.Load(datapath & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                Dim doc As New XmlDocument
                ' The stamped file is loaded from disk again, and all report values are read from
                ' this document rather than from compro.
                doc.Load(datapath & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                Dim xNodeList As XmlNodeList
                Dim xEL As XmlElement

                ' Tag names include the cfdi prefix, so they match only if the stamping service
                ' keeps that prefix; each loop below keeps the values from the last matching
                ' element.
                xNodeList = doc.GetElementsByTagName("cfdi:Comprobante")

                Dim tipocomprobante As Object = ""
                Dim serie As Object = ""
                Dim folio As Object = ""
                Dim fecha As Object = ""
                Dim sellol As Object = ""
                Dim certificadoS As Object = ""
                Dim subtotalS As Object = ""
                Dim totalS As Object = ""
                Dim monedaT As Object = ""
                Dim cpagos As Object = ""
                Dim formapago As Object = ""
                Dim metodopago As Object = ""
                Dim usocfdi As Object = ""
                Dim lugarexpedicion As Object = ""
                Dim DESCUENTO As Object = ""
                ' Each local starts as "" so the report receives an empty string when the node is
                ' absent.
                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList

                        tipocomprobante = VarXml(xEL, "TipoDeComprobante")
                        serie = VarXml(xEL, "Serie")
                        folio = VarXml(xEL, "Folio")
                        fecha = VarXml(xEL, "Fecha")
                        sellol = VarXml(xEL, "Sello")
                        certificadoS = VarXml(xEL, "NoCertificado")
                        subtotalS = VarXml(xEL, "SubTotal")
                        DESCUENTO = VarXml(xEL, "Descuento")
                        totalS = VarXml(xEL, "Total")
                        monedaT = VarXml(xEL, "Moneda")
                        cpagos = VarXml(xEL, "condicionesDePago")
                        formapago = VarXml(xEL, "FormaPago")
                        metodopago = VarXml(xEL, "MetodoPago")
                        usocfdi = VarXml(xEL, "UsoCFDI")
                        lugarexpedicion = VarXml(xEL, "LugarExpedicion")
                    Next
                End If
                ' Emisor is read back from the stamped XML; emirfc later goes into the QR URL.
                xNodeList = doc.GetElementsByTagName("cfdi:Emisor")

                Dim emirfc As Object = ""
                Dim emiNombre As Object = ""
                Dim regimeneldato As String = ""

                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList
                        emirfc = VarXml(xEL, "Rfc")
                        emiNombre = VarXml(xEL, "Nombre")
                        regimeneldato = VarXml(xEL, "RegimenFiscal")

                    Next
                End If
                Dim rfcrecep As Object = ""
                Dim nomrecep As Object = ""
                xNodeList = doc.GetElementsByTagName("cfdi:Receptor")
                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList
                        rfcrecep = VarXml(xEL, "Rfc")
                        nomrecep = VarXml(xEL, "Nombre")
                        ' UsoCFDI is an attribute of Receptor, so this replaces the value read
                        ' from the root element above.
                        usocfdi = VarXml(xEL, "UsoCFDI")
                    Next
                End If

                Dim TotalImpuestosTrasladados As Object = ""
                ' Concept-level and comprobante-level Impuestos share this tag name; because the
                ' loop keeps the last element in document order, the result depends on where the
                ' global Impuestos is serialized.
                xNodeList = doc.GetElementsByTagName("cfdi:Impuestos")
                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList
                        TotalImpuestosTrasladados = VarXml(xEL, "TotalImpuestosTrasladados")
                    Next
                End If

                Dim uuid As Object = ""
                Dim fechatimb As Object = ""
                Dim nocertsat As Object = ""
                Dim sellosatcomp As Object = ""
                Dim sellosat As Object = ""

                ' Only the first Complemento is scanned; among its children, the element whose
                ' LocalName is TimbreFiscalDigital provides the stamp's UUID, date, SAT
                ' certificate number and both seals.
                xNodeList = doc.GetElementsByTagName("cfdi:Complemento")
                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList.Item(0)
                        If xEL.LocalName Like "TimbreFiscalDigital" Then
                            uuid = VarXml(xEL, "UUID")
                            fechatimb = VarXml(xEL, "FechaTimbrado")
                            nocertsat = VarXml(xEL, "NoCertificadoSAT")
                            ' SelloCFD from the stamp is used as the issuer seal on the report,
                            ' not the local sello variable.
                            sellosatcomp = VarXml(xEL, "SelloCFD")
                            sellosat = VarXml(xEL, "SelloSAT")

                        End If
                    Next
                End If

                Dim tiporelacion As Object = ""
                Dim uuidres As Object = ""
                ' This loop reads attributes on the CfdiRelacionados element itself, which carries
                ' TipoRelacion; the UUID sits on its children.
                xNodeList = doc.GetElementsByTagName("cfdi:CfdiRelacionados")
                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList
                        tiporelacion = VarXml(xEL, "TipoRelacion")
                        uuidres = VarXml(xEL, "UUID")
                    Next
                End If

                ' The second pass walks the children of the first CfdiRelacionados and keeps the
                ' last child's UUID, which is the one shown on the report.
                xNodeList = doc.GetElementsByTagName("cfdi:CfdiRelacionados")

                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList.Item(0)
                        uuidres = VarXml(xEL, "UUID")
                    Next
                End If

                Dim ClaveProdser As String = ""
                Dim Cantidad As String = ""
                Dim ClaveU As String = ""
                Dim Descripcion As String = ""
                Dim vunitario As String = ""
                Dim iimporte As String = ""
                Dim idescuento As String = ""
                Dim ibase As String = ""
                Dim iimpuesto As String = ""
                Dim iTipoFactor As String = ""
                Dim iTasaOCuota As String = ""
                Dim cimporte As String = ""
                ' The column names and types here must match the table the report expects;
                ' ValorUnitario, Importe and the tax columns are Decimal, so the strings read from
                ' XML are converted when the rows are added.
                Dim dataT As DataTable = New DataTable
                Dim uniconcepto = ""
                Dim porcent As Decimal
                dataT.Columns.Add("ClaveProdser", System.Type.GetType("System.String"))
                dataT.Columns.Add("cantidad", System.Type.GetType("System.String"))
                dataT.Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))
                dataT.Columns.Add("Descripcion", System.Type.GetType("System.String"))
                dataT.Columns.Add("ValorUnitario", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("Importe", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("Base", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("Impuesto", System.Type.GetType("System.String"))
                dataT.Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                dataT.Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("iImporte", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("ImportecDesc", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("porDes", System.Type.GetType("System.Decimal"))
                dataT.Columns.Add("nombreunidad", System.Type.GetType("System.String"))

                ' Only the first Conceptos node's children are iterated; j tracks the child
                ' position so the matching tax node can be reached by index.
                xNodeList = doc.GetElementsByTagName("cfdi:Conceptos")
                If xNodeList.Count > 0 Then
                    For Each xEL In xNodeList
                        If xEL.LocalName Like "Conceptos" Then
                            Dim j = 0
                            For Each xE In xNodeList.Item(0)
                                ClaveProdser = VarXml(xE, "ClaveProdServ")
                                Cantidad = VarXml(xE, "Cantidad")
                                ClaveU = VarXml(xE, "ClaveUnidad")
                                Descripcion = VarXml(xE, "Descripcion")
                                vunitario = VarXml(xE, "ValorUnitario")
                                iimporte = VarXml(xE, "Importe")
                                idescuento = VarXml(xE, "Descuento")
                                ' The path assumes each Concepto's first child is Impuestos and
                                ' that element's first child is Traslados; the loop keeps the last
                                ' Traslado, so a concept with several taxes reports only one.
                                For Each xTraslado In xNodeList.Item(0).ChildNodes.Item(j).ChildNodes.Item(0).ChildNodes.Item(0) 'ImpuestosTraslados
                                    ibase = VarXml(xTraslado, "Base")
                                    iimpuesto = VarXml(xTraslado, "Impuesto")
                                    iTipoFactor = VarXml(xTraslado, "TipoFactor")
                                    iTasaOCuota = VarXml(xTraslado, "TasaOCuota")
                                    cimporte = VarXml(xTraslado, "Importe")

                                Next
                                j = j + 1
                                ' The unit label comes only from ClaveUnidad: H87 gives PIEZA, and
                                ' every other key gives SERVICIO.
                                If ClaveU = "H87" Then
                                    uniconcepto = "PIEZA"
                                Else
                                    uniconcepto = "SERVICIO"
                                End If
                                ' Val turns a missing or empty Descuento into 0, so ImportecDesc
                                ' equals Importe for these notes; porDes is always written as 0.
                                dataT.Rows.Add(ClaveProdser, Cantidad, ClaveU, Descripcion, Convert.ToDecimal(vunitario), Convert.ToDecimal(iimporte), Convert.ToDecimal(Val(idescuento)), Convert.ToDecimal(ibase), iimpuesto, iTipoFactor, Convert.ToDecimal(iTasaOCuota), Convert.ToDecimal(cimporte), Convert.ToDecimal(iimporte) - Convert.ToDecimal(Val(idescuento)), 0, uniconcepto)
                            Next
                            ' porcent uses the Descuento and Importe of the last concept only; an
                            ' Importe of 0 there would raise a division error.
                            porcent = (Convert.ToDecimal(Val(idescuento)) * 100) / Convert.ToDecimal(iimporte)
                        End If
                    Next
                End If

                Dim crDoc As New ReportDocument
                Dim rptpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString
                ' APL.RPTPath is concatenated directly with the report file name, so it needs its
                ' trailing separator.
                crDoc.Load(rptpath & "Notadecreditocfdi40.rpt")
                Dim ds24 As New DataSet
                Dim dtc24 As New DataTable
                dtc24 = dataT.Copy
                ' The copied table is renamed to DataTable1 because the report binds by table
                ' name.
                dtc24.TableName = "DataTable1"
                ds24.Tables.Add(dtc24)
                crDoc.SetDataSource(ds24)

                crDoc.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                crDoc.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                crDoc.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                crDoc.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString)
                crDoc.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString)
                crDoc.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)

                crDoc.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                crDoc.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                crDoc.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                crDoc.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                crDoc.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                crDoc.SetParameterValue("titcodigoexpedicion", lugarexpedicion)
                crDoc.SetParameterValue("tittipodocumento", "egreso") 'consultado
                crDoc.SetParameterValue("titcodrelacion", tiporelacion)
                Dim nametipo As String
                ' Only TipoRelacion "01" gets the credit-note caption; every other code, including
                ' values that are not returns, is shown with the returns caption.
                If tiporelacion = "01" Then
                    nametipo = "Nota de Credito de los Documentos Relacionados"
                Else
                    nametipo = "Devolucion de Mercancia sobre factura o traslados previos"
                End If
                crDoc.SetParameterValue("titnamerelacion", nametipo)
                crDoc.SetParameterValue("tituuid", uuidres)
                ' Serie and Folio of the first related document are joined with no separator, so
                ' "A" and 15 give "A15".
                crDoc.SetParameterValue("titfacturarelacionada", comprobantesDAT.Relacionado(0).Serie + comprobantesDAT.Relacionado(0).Folio.ToString)
                crDoc.SetParameterValue("titnumfacturaserie", serie)
                crDoc.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                crDoc.SetParameterValue("titfecha", fecha)
                crDoc.SetParameterValue("titcodcomprobante", tipocomprobante)
                crDoc.SetParameterValue("secnombrecliente", nomrecep)
                crDoc.SetParameterValue("secrfc", rfcrecep)
                crDoc.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                crDoc.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                crDoc.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                crDoc.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                crDoc.SetParameterValue("seccodusocfdi", usocfdi)
                ' Uses the same fixed-RFC test as the Receptor block, so the caption agrees with
                ' the UsoCFDI chosen there.
                crDoc.SetParameterValue("secnombreusocfdi", If(comprobantesDAT.RFC = "XAXX010101000", "Sin Obligacion Fiscal", "Devoluciones,Descuentos o Bonificaciones"))
                crDoc.SetParameterValue("seccodformapago", formapago)
                crDoc.SetParameterValue("secmoneda", monedaT)
                crDoc.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen)
                ' FormaPago and, further down, MetodoPagoNombre come from Relacionado(0), while
                ' the codes shown beside them are read from the stamped XML.
                crDoc.SetParameterValue("cformapago", comprobantesDAT.Relacionado(0).FormaPago) 'consultado

                crDoc.SetParameterValue("pieletras", Numalet.ToCardinal(totalS))
                crDoc.SetParameterValue("piefechaemision", fecha)
                crDoc.SetParameterValue("pienocertificado", certificadoS)
                crDoc.SetParameterValue("piefoliofiscal", uuid)
                crDoc.SetParameterValue("piefechadecertificado", fechatimb)
                crDoc.SetParameterValue("pienocertificadosat", nocertsat)

                crDoc.SetParameterValue("piecodmetododepago", metodopago)
                crDoc.SetParameterValue("pienombremetodo", comprobantesDAT.Relacionado(0).MetodoPagoNombre)
                crDoc.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                crDoc.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                crDoc.SetParameterValue("piecadenaorigina", CadenaOriginal)
                crDoc.SetParameterValue("pieselloemisor", sellosatcomp)
                crDoc.SetParameterValue("piesellosat", sellosat)
                crDoc.SetParameterValue("pieSubtotal", subtotalS)
                ' Descuento is not serialized, so Val maps the empty value to 0.
                crDoc.SetParameterValue("Piedescuento", Val(DESCUENTO))
                crDoc.SetParameterValue("pieiva", TotalImpuestosTrasladados)
                crDoc.SetParameterValue("pietotal", totalS)
                '*************************
                crDoc.SetParameterValue("foliofac", folio)
                crDoc.SetParameterValue("Observaciones", comprobantesDAT.Observaciones.ToString)
                crDoc.SetParameterValue("folioped", "")
                crDoc.SetParameterValue("fechaped", "")
                ' iTasaOCuota is the rate of the last Traslado read in the concept loop.
                crDoc.SetParameterValue("ivagra", iTasaOCuota)

                crDoc.SetParameterValue("Leyenda1", "")
                crDoc.SetParameterValue("leyenda2", "")
                crDoc.SetParameterValue("leyenda3", "")

                '*****************QR Code Start **************
                Dim qrEncoder = New QrEncoder(ErrorCorrectionLevel.H)
                'elementos que hay que enlazar combinados con los que traemos del xml certificado digital

                Dim QRstr As String = CStr("https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx" & "?id=" & uuid & "&re=" & emirfc & "&rr=" & rfcrecep & "&tt=" & Trim(Str(Val(totalS))) & "&fe=" + Right(CStr(sellol), 8))
                ' The verification URL uses the stamp UUID, both RFCs, the total as
                ' Trim(Str(Val(totalS))) (so "116.00" becomes "116", since Str uses a period and
                ' adds a leading space for positive numbers), and the last 8 characters of the
                ' root Sello.
                Dim qrCode = qrEncoder.Encode(QRstr)
                Dim qrcodepath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString

                Dim QrPath = qrcodepath & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString & ".png"
                ' Each QR module is drawn 5 pixels wide with a two-module quiet zone, black on
                ' white, at high error correction.
                Dim renderer = New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)

                ' FileMode.Create truncates any existing PNG for the same RFC, Serie and Folio.
                Using stream = New FileStream(QrPath, FileMode.Create)
                    renderer.WriteToStream(qrCode.Matrix, ImageFormat.Png, stream)
                End Using
                ' The report receives the PNG's file path and loads the image from disk, so the
                ' file must exist before the export.
                crDoc.SetParameterValue("picturepath", QrPath)
                '*****************QR Code End **************

                'obtiene la liga del sitio para guardar el pdf 
                Dim pdfpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString
                ' pdfname is the full export path, while pdfname2 is the bare file name stored on
                ' the entity.
                Dim pdfname As String = pdfpath + "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"
                Dim pdfname2 As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"

                ' Export must happen before Close and Dispose; the report and its parameters are
                ' released immediately afterwards.
                crDoc.ExportToDisk(ExportFormatType.PortableDocFormat, pdfname)
                crDoc.Close()
                crDoc.Dispose()

                ' dtuuid holds a one-row summary of the stamped document built from the values
                ' read back from the XML.
                Dim dtuuid As DataTable = New DataTable
                dtuuid.Columns.Add("folio", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("serie", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("folioserie", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("fechafactura", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("uuidd", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("subtotal", System.Type.GetType("System.Decimal"))
                dtuuid.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dtuuid.Columns.Add("iva", System.Type.GetType("System.Decimal"))
                dtuuid.Columns.Add("total", System.Type.GetType("System.Decimal"))
                dtuuid.Columns.Add("filexml", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("filepdf", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("MONEDA", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("TIPODECAMBIO", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("METODODEPAGO", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("cMoneda", System.Type.GetType("System.String"))
                dtuuid.Columns.Add("cMETODODEPAGO", System.Type.GetType("System.String"))
                Dim filexml = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString + ".xml"

                ' The Descuento column takes Val(idescuento) from the last concept read, and
                ' TIPODECAMBIO and cMoneda are fixed strings.
                dtuuid.Rows.Add(folio, serie, serie + folio.ToString, fechatimb, uuid, subtotalS, Val(idescuento), TotalImpuestosTrasladados, totalS, filexml, pdfname2, monedaT, "1.0", metodopago, "MXN", "")

                ' FechaTimbrado is parsed with CDate, so the ISO timestamp from the stamp is
                ' interpreted under the current culture's rules.
                comprobantesDAT.Timbre = New Nyx.Entities.Timbre With {.UUID = CStr(uuid), .Fecha = CDate(fechatimb), .IdComprobante = comprobantesDAT.Id}
                ' Only bare file names are stored; callers must combine them with APL.PDFPath or
                ' APL.XMLPath to locate the files.
                comprobantesDAT.NombrePDF = pdfname2
                comprobantesDAT.NombreXML = filexml
                ' Returns the same instance that was passed in, now carrying Timbre, NombrePDF and
                ' NombreXML.
                Return comprobantesDAT

            Catch ex As Exception
                ' bitacora.txt is opened with append set to False, so it holds only the most
                ' recent error message.
                Dim bitPath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                Dim write As New StreamWriter(bitPath + "bitacora.txt", False, System.Text.Encoding.UTF8)
                write.Write(ex.Message)
                write.Close()
                ' Only the message is carried over; the new exception does not keep the original
                ' type or stack trace.
                Throw New Exception(ex.Message)
            End Try
        End Function


    End Class
End Class
