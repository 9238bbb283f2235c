' Builds a CFDI 3.3 income invoice from an EmisionComprobante, signs it, can send it to a stamping
' web service, and renders a PDF with a QR code. The single shared function fills a serializable
' Comprobante and writes it to the BIT folder through CreaXML three times: plain, then with the
' certificate, then with the seal. Between those writes it derives the cadena original from the
' file with an XSLT and signs it with the RSA key from a PFX file. The XML is then reloaded from
' disk, stamped or not, and its attributes feed a Crystal Reports document. All paths, keys and
' company data come from application settings, and each output file is named "cfdi" plus the
' receptor RFC, Serie and Folio; on failure a .bit file records the error and the exception is
' rethrown.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Nyx.Entities
Imports Nyx.Entities.Caja
Imports Nyx.Entities.Distribucion
Imports System.Web

Partial Public Class generacionfactura

#Region "cfd 3.3"
    Partial Public Class clscfd

        ''' <summary>
        ''' Vemitir chooses between a stamped run (the service is called and the entity receives the
        ''' timbre data) and a draft run that only renders the unstamped XML with the watermark
        ''' report. ticket picks the ticket layout, but only when stamping. No return type is
        ''' declared. The same comprobantesDAT instance is returned after its Timbre, NombreXML and
        ''' NombrePDF are filled in.
        ''' </summary>
        Public Shared Function CrearXmlFACTURA33(ByVal comprobantesDAT As EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ticket As Boolean = False)
            Try
                Dim XmlDocu As New Comprobante
                With XmlDocu
                    ' The CFD version comes from configuration, and the same setting is printed
                    ' again as the report's titversion.
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                    Dim dtfecha As DateTime = comprobantesDAT.Fecha


                    ' In a custom .NET format the letter T is not a specifier, so it is copied
                    ' literally. The result is a 19-character local timestamp with no UTC offset.
                    .Fecha = dtfecha.ToString("yyyy-MM-ddTHH:mm:ss")

                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    .FormaPagoSpecified = True
                    .FormaPago = comprobantesDAT.FormaPagoEnum
                    ' The expedition place is the postal code of the billing address, which is
                    ' read back later as LugarExpedicion for the report.
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal

                    ''******pb metododepago
                    .MetodoPagoSpecified = True
                    ' MetodoPago is converted to Integer and assigned to the enum-typed property,
                    ' so the entity's value must match the numeric position of the intended enum
                    ' member.
                    .MetodoPago = CInt(comprobantesDAT.MetodoPago)
                    .Descuento = "0.00"
                    ' Currency is fixed to MXN with an exchange rate of 1. The amounts below are
                    ' never converted.
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"

                    .Emisor = New ComprobanteEmisor
                    With .Emisor
                        ' Issuer RFC and name come from configuration, not from the entity. The
                        ' same settings supply the report header and the QR re fragment.
                        .Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString()
                        .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString()

                        .RegimenFiscal = 0 'REGIMEN FISCAL
                    End With

                    ' For this fixed RFC value the usage is forced to P01 instead of the entity's
                    ' UsoCFDI. The report shows "Por Definir" as its name (see the matching check
                    ' further down).
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor
                        With .Receptor
                            .Rfc = comprobantesDAT.RFC
                            .Nombre = comprobantesDAT.RazonSocial
                            .UsoCFDI = c_UsoCFDI.P01
                        End With
                    Else
                        '''nuvos usos cfdi 
                        .Receptor = New ComprobanteReceptor
                        With .Receptor
                            .Rfc = comprobantesDAT.RFC
                            .Nombre = comprobantesDAT.RazonSocial
                            .UsoCFDI = comprobantesDAT.UsoCFDI
                        End With

                    End If


                    '''conceptos
                    If comprobantesDAT.EsUltracredito = True Then
                        ' A VB array's bound is its upper index. This branch gets Count+1 slots,
                        ' and the extra slot is filled by the interest concept after the loop. The
                        ' other branch gets exactly Count slots.
                        XmlDocu.Conceptos = New ComprobanteConcepto(comprobantesDAT.Conceptos.Count) {}
                    Else
                        XmlDocu.Conceptos = New ComprobanteConcepto(comprobantesDAT.Conceptos.Count - 1) {}
                    End If


                    ' Contconcepto is the slot index. impuestostrasladados and iImportePrincipal
                    ' collect the tax and the pre-tax amount across every concept, and they later
                    ' become Impuestos, SubTotal and Total.
                    Dim Contconcepto As Int32 = 0
                    Dim impuestostrasladados As Decimal = 0.0
                    Dim interesimp As Decimal = 0.0 ''importe a restar a interes
                    Dim iImportePrincipal As Decimal = 0.0

                    If comprobantesDAT.EsUltracredito = True Then
                        ' Interest is only taken for Ultracredito sales, and it only becomes a
                        ' concept when the origin check after the loop also passes.
                        interesimp = comprobantesDAT.Intereses
                    End If


                    For Each conceptoItem As Concepto In comprobantesDAT.Conceptos
                        ' Concepts with a zero or negative ImporteTotal get no XML entry. Their
                        ' slot is left unset, yet Contconcepto still advances below.
                        If conceptoItem.ImporteTotal > 0 Then
                            XmlDocu.Conceptos(Contconcepto) = New ComprobanteConcepto
                            XmlDocu.Conceptos(Contconcepto).Cantidad = conceptoItem.Cantidad

                            ' Receipt and receipt credit-note origins keep the source product and
                            ' unit keys but replace the description with the fixed "Gastos de
                            ' Cobranza" text.
                            If comprobantesDAT.Origen = OrigenComprobante.ReciboElectrónico Or comprobantesDAT.Origen = OrigenComprobante.NotaCreditoRE Then
                                ' Indexing comprobantesDAT.Conceptos by Contconcepto reads the
                                ' same item as conceptoItem. That holds because the counter
                                ' advances once per loop pass, skipped items included.
                                XmlDocu.Conceptos(Contconcepto).ClaveProdServ = comprobantesDAT.Conceptos(Contconcepto).CveProdServ
                                XmlDocu.Conceptos(Contconcepto).Descripcion = "Gastos de Cobranza"

                                XmlDocu.Conceptos(Contconcepto).ClaveUnidad = comprobantesDAT.Conceptos(Contconcepto).CveUnidad

                            Else
                                ' If any payment has status Enrolamiento, every concept in the
                                ' document gets these fixed product and unit keys and the fixed
                                ' "Ingreso " description, whatever the source item holds.
                                If comprobantesDAT.Pagos.Exists(Function(p) p.Status = StatusPago.Enrolamiento) = True Then
                                    XmlDocu.Conceptos(Contconcepto).ClaveProdServ = "84111506"
                                    XmlDocu.Conceptos(Contconcepto).Descripcion = "Ingreso "
                                    XmlDocu.Conceptos(Contconcepto).ClaveUnidad = "ACT"

                                Else
                                    XmlDocu.Conceptos(Contconcepto).ClaveProdServ = comprobantesDAT.Conceptos(Contconcepto).CveProdServ
                                    XmlDocu.Conceptos(Contconcepto).Descripcion = conceptoItem.DescripcionCorta
                                    XmlDocu.Conceptos(Contconcepto).ClaveUnidad = comprobantesDAT.Conceptos(Contconcepto).CveUnidad
                                End If
                            End If
                            XmlDocu.Conceptos(Contconcepto).DescuentoSpecified = False
                            ' Both branches treat ImporteTotal as tax-included and split it the
                            ' same way. This one works on a local copy of the amount.
                            If comprobantesDAT.EsUltracredito = True Then
                                Dim iImporte As Decimal = 0.0
                                iImporte = conceptoItem.ImporteTotal

                                ' The unit value is the pre-tax amount divided by the quantity,
                                ' formatted to six decimals. Example: ImporteTotal 116,
                                ' PorcentajeImpuesto 0.16, Cantidad 2 gives 116/1.16 = 100, then
                                ' 100/2 = 50.
                                XmlDocu.Conceptos(Contconcepto).ValorUnitario = FormatCurrency((iImporte / (comprobantesDAT.PorcentajeImpuesto + 1) / (conceptoItem.Cantidad)), 6, TriState.True, TriState.True)
                                XmlDocu.Conceptos(Contconcepto).Importe = FormatCurrency(iImporte / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True)

                                ' Each concept carries one IVA transfer (Item002). Its Base is the
                                ' pre-tax amount and its Importe is the included tax. With the
                                ' numbers above, Base is 100 and Importe is 116 − 100 = 16. The
                                ' rate is written as the decimal fraction, for example 0.160000.
                                XmlDocu.Conceptos(Contconcepto).Impuestos = New ComprobanteConceptoImpuestos With
                                {
                                    .Traslados = New ComprobanteConceptoImpuestosTraslado() {New ComprobanteConceptoImpuestosTraslado With
                                          {
                                              .Base = FormatCurrency(iImporte / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True),
                                                .ImporteSpecified = True,
                                                .Importe = FormatCurrency(iImporte - (iImporte / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                                .TasaOCuotaSpecified = True,
                                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                                .Impuesto = c_Impuesto.Item002
                                          }
                                    }
                                }

                                ' The tax total grows by the included tax, 16 in the example. The
                                ' principal grows by ImporteTotal minus that tax, which equals
                                ' ImporteTotal/(1+rate), so 100.
                                impuestostrasladados = impuestostrasladados + (iImporte - iImporte / (comprobantesDAT.PorcentajeImpuesto + 1))
                                iImportePrincipal = iImportePrincipal + (iImporte - (iImporte - iImporte / (comprobantesDAT.PorcentajeImpuesto + 1)))

                            Else


                                ' Same split as the Ultracredito branch, read straight from
                                ' conceptoItem.ImporteTotal.
                                XmlDocu.Conceptos(Contconcepto).ValorUnitario = FormatCurrency((conceptoItem.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1) / (conceptoItem.Cantidad)), 6, TriState.True, TriState.True)
                                XmlDocu.Conceptos(Contconcepto).Importe = FormatCurrency(conceptoItem.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True)

                                XmlDocu.Conceptos(Contconcepto).Impuestos = New ComprobanteConceptoImpuestos With
                                {
                                    .Traslados = New ComprobanteConceptoImpuestosTraslado() {New ComprobanteConceptoImpuestosTraslado With
                                          {
                                              .Base = FormatCurrency(conceptoItem.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True),
                                                .ImporteSpecified = True,
                                                .Importe = FormatCurrency(conceptoItem.ImporteTotal - (conceptoItem.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True),
                                                .TasaOCuotaSpecified = True,
                                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                                .Impuesto = c_Impuesto.Item002
                                          }
                                    }
                                }

                                ' Same accumulation as above. Across all concepts, principal plus
                                ' tax adds back up to the sum of ImporteTotal values, before
                                ' rounding.
                                impuestostrasladados = impuestostrasladados + (conceptoItem.ImporteTotal - conceptoItem.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1))
                                iImportePrincipal = iImportePrincipal + (conceptoItem.ImporteTotal - (conceptoItem.ImporteTotal - conceptoItem.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)))

                            End If
                        End If

                        Contconcepto += 1

                    Next

                    ' The interest concept is added only for Ultracredito documents whose origin
                    ' is neither VentaLista nor ReciboElectrónico, and only when the interest is
                    ' positive.
                    If comprobantesDAT.EsUltracredito = True And comprobantesDAT.Origen <> OrigenComprobante.VentaLista And comprobantesDAT.Origen <> OrigenComprobante.ReciboElectrónico Then
                        If interesimp > 0 Then


                            ' This writes the extra slot reserved when the array was sized for
                            ' Ultracredito, at index Count.
                            XmlDocu.Conceptos(Contconcepto) = New ComprobanteConcepto
                            XmlDocu.Conceptos(Contconcepto).ClaveProdServ = "84101704"
                            XmlDocu.Conceptos(Contconcepto).Descripcion = "Gastos administrativos de Credito"
                            XmlDocu.Conceptos(Contconcepto).ClaveUnidad = "E48"
                            XmlDocu.Conceptos(Contconcepto).Cantidad = 1
                            XmlDocu.Conceptos(Contconcepto).ValorUnitario = FormatCurrency(interesimp, 6, TriState.True, TriState.True)

                            ' Unlike the product lines, interest is treated as pre-tax, so IVA is
                            ' added on top of it. Example: interest 50 at 0.16 gives Importe 50
                            ' and tax 8, and the document total grows by 58.
                            Dim Impuesto As Decimal = interesimp * comprobantesDAT.PorcentajeImpuesto
                            XmlDocu.Conceptos(Contconcepto).Importe = FormatCurrency(interesimp, 6, TriState.True, TriState.True)

                            XmlDocu.Conceptos(Contconcepto).Impuestos = New ComprobanteConceptoImpuestos With
                           {
                               .Traslados = New ComprobanteConceptoImpuestosTraslado() {New ComprobanteConceptoImpuestosTraslado With
                                     {
                                         .Base = FormatCurrency(interesimp, 6, TriState.True, TriState.True),
                                           .ImporteSpecified = True,
                                           .Importe = FormatCurrency(Impuesto, 6, TriState.True, TriState.True),
                                           .TasaOCuotaSpecified = True,
                                           .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                           .Impuesto = c_Impuesto.Item002
                                     }
                               }
                           }

                            ' The counter is advanced here only to keep it consistent. Nothing
                            ' after this point reads it.
                            Contconcepto += 1
                            impuestostrasladados = impuestostrasladados + Impuesto
                            iImportePrincipal = iImportePrincipal + interesimp

                        End If
                    End If

                    ' The document-level Impuestos holds a single IVA transfer. Its amount is the
                    ' accumulated tax rounded to 2 decimals, while the rate keeps 6 decimals like
                    ' the concept lines.
                    .Impuestos = New ComprobanteImpuestos With
                    {
                        .Traslados = New ComprobanteImpuestosTraslado() {New ComprobanteImpuestosTraslado With
                              {
                                .Impuesto = c_Impuesto.Item002,
                                .TasaOCuotaSpecified = True, .ImporteSpecified = True,
                                .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True),
                                .Importe = FormatCurrency(impuestostrasladados, 2, TriState.True, TriState.True),
                                .TipoFactor = c_TipoFactor.Tasa
                            }
                        }
                    }
                    XmlDocu.Impuestos.TotalImpuestosTrasladadosSpecified = True
                    ' TotalImpuestosTrasladados repeats the same 2-decimal figure as the single
                    ' transfer above, so the two always agree.
                    XmlDocu.Impuestos.TotalImpuestosTrasladados = FormatCurrency((impuestostrasladados), 2, TriState.True, TriState.True)

                    XmlDocu.DescuentoSpecified = False
                    ' SubTotal is formatted from the unrounded principal.
                    .SubTotal = FormatCurrency(iImportePrincipal, 2, TriState.True, TriState.True)
                    'math round para sumay no perder penitiesss
                    Dim mSubtotal As Decimal = Math.Round(iImportePrincipal, 2, MidpointRounding.AwayFromZero)
                    ' Total is the sum of the separately rounded subtotal and tax, computed with
                    ' Math.Round using AwayFromZero. Example: principal 100.004 and tax 16.0064
                    ' give 100.00 + 16.01 = 116.01.
                    Dim mImpuesto As Decimal = Math.Round(impuestostrasladados, 2, MidpointRounding.AwayFromZero)
                    'math round
                    .Total = FormatCurrency(mSubtotal + mImpuesto, 2, TriState.True, TriState.True)


                End With ' xml

                '''''''guadarcadeenalocal
                Dim rutabit As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()

                ' This path is identical to rutaxmlcfdi below, so every CreaXML call overwrites
                ' the same file in the BIT folder.
                Dim rutaxmltmp As String = Path.Combine(rutabit, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")


                ' The first write holds the document before the certificate and seal are set.
                CreaXML(XmlDocu, rutaxmltmp, True)
                Dim cert As New X509Certificate2()
                Dim arRutaCer As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString()
                ' The public certificate is loaded from raw file bytes through ReadFile. It
                ' supplies only the Certificado value; signing uses the separate PFX below.
                cert = New X509Certificate2(ReadFile(arRutaCer))

                ' 1) Certificado 
                ' Certificado is the base64 of the DER certificate bytes.
                XmlDocu.Certificado = Convert.ToBase64String(cert.GetRawCertData())
                ' NoCertificado comes from configuration rather than from the loaded certificate,
                ' so the setting must correspond to the certificate file.
                Dim varnumCert As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString()
                XmlDocu.NoCertificado = varnumCert

                Dim rutaxmlcfdi As String = Path.Combine(rutabit, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                ' Rewriting the file with Certificado and NoCertificado set, before the transform
                ' runs, means the cadena original reflects these values. Sello is still empty at
                ' this point.
                CreaXML(XmlDocu, rutaxmlcfdi, True)
                Dim RutaxsltCfdi As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()

                ' The cadena original is produced from the file on disk with the configured XSLT.
                ' It is also printed on the report as piecadenaorigina.
                Dim Cadenaoriginal As String = GetCadenaOriginal(rutaxmlcfdi, RutaxsltCfdi)


                ' 3.3 cadena original

                Dim rutaPFXLlave As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                Dim rutaPasswordLlave As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
                ' The PFX key is opened with the Exportable flag, which ExportParameters(True)
                ' below requires in order to get the private parameters.
                Dim cert2New As New X509Certificate2(rutaPFXLlave, rutaPasswordLlave, X509KeyStorageFlags.Exportable)
                Dim Key As RSACryptoServiceProvider = CType(cert2New.PrivateKey, RSACryptoServiceProvider)
                Dim RSAAlg As New RSACryptoServiceProvider()

                ' The private parameters are copied into a fresh RSACryptoServiceProvider, and
                ' that provider does the signing with SignData.
                RSAAlg.ImportParameters(Key.ExportParameters(True))
                ' The UTF-8 bytes of the cadena original are signed with RSA and SHA-256. The
                ' signature is base64-encoded into Sello.
                Dim arDocumento As Byte() = RSAAlg.SignData(System.Text.Encoding.UTF8.GetBytes(Cadenaoriginal), "SHA256")

                Dim docFirmado As String = Convert.ToBase64String(arDocumento)

                XmlDocu.Sello = docFirmado
                ' The third write produces the signed document that is loaded, extended and sent
                ' below.
                CreaXML(XmlDocu, rutaxmlcfdi, True)
                ''''''termina serializado

                Dim xmlDoctmp As XmlDocument
                ' The serialized file is reopened as a DOM so xsi:schemaLocation can be added to
                ' the root element, and then it is saved back to the same path.
                xmlDoctmp = New XmlDocument
                xmlDoctmp.Load(rutaxmlcfdi)
                Dim attr As XmlAttribute
                attr = xmlDoctmp.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                attr.Value = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
                xmlDoctmp.DocumentElement.SetAttributeNode(attr)
                xmlDoctmp.Save(rutaxmlcfdi)

                ' Cargamos el contenido del xml con el que se mandará certificar a FacturAloplus

                Dim varApikey As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
                ' The service client and the API key from configuration are used only when Vemitir
                ' is True.
                Dim clientfacfa As New facturaloplus.ServicioTimbradoWSPortTypeClient

                Dim timbre As New facturaloplus.RespuestaTimbrado
                Dim cfd_Paths As String


                ' APL.XMLPath is joined by plain concatenation, so the setting must end with a
                ' directory separator.
                cfd_Paths = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString()


                If Vemitir = True Then
                    ' The InnerXml of the DOM, schemaLocation included, is sent for stamping. The
                    ' response's data holds the stamped XML, and message holds the service's text.
                    timbre = clientfacfa.timbrar(varApikey, xmlDoctmp.InnerXml)
                    ' An empty data string counts as a rejection. The service message is written
                    ' to a .bit file and thrown, and the Catch below then reopens the same .bit
                    ' path without append, so it replaces that content.
                    If timbre.data.Length = 0 Then
                        Dim path1 As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                        Dim sw As New StreamWriter(path1 & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                        sw.Write(timbre.message)
                        sw.Write("Error")
                        sw.Close()

                        Throw New Exception(timbre.message)

                    End If
                    Dim docNecesario As New XmlDocument
                    docNecesario.LoadXml(timbre.data)
                    ' The stamped XML is saved under APL.XMLPath using the same
                    ' cfdi+RFC+Serie+Folio name as the local file.
                    docNecesario.Save(cfd_Paths & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                    Dim docNecesario1 As New XmlDocument
                    docNecesario1.Load(cfd_Paths & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                Else
                    ' In a draft run, the signed but unstamped file from the BIT folder is loaded
                    ' instead.
                    Dim docNecesario As New XmlDocument
                    docNecesario.Load(rutabit & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                End If
                ''''''''''
                Dim xmlDoc As New XmlDocument


                ' Every XML value shown on the report is read from this reloaded document, not
                ' from XmlDocu. In a stamped run that means the version returned by the service.
                If Vemitir = True Then
                    xmlDoc.Load(cfd_Paths & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                Else
                    xmlDoc.Load(rutabit & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                End If


                ' GetElementsByTagName matches the qualified name, so these lookups depend on the
                ' file using the cfdi prefix.
                Dim myNode As XmlNodeList = xmlDoc.GetElementsByTagName("cfdi:Comprobante")

                Dim nodoElemento As XmlElement
                Dim varserie = ""
                Dim varfolio = ""
                Dim varfecha = ""
                Dim varsello = ""
                Dim varcertificado = ""
                Dim varsubtotal = ""
                Dim vartotal = ""
                Dim varmoneda = ""
                Dim varcondiciones = ""
                Dim varformapago = ""
                Dim varmetodopago = ""
                Dim varUsoCFDI = ""
                Dim varLugarExpedicion = ""
                Dim varTipoDeComprobante = ""
                Dim varDescuentoComp = ""

                ' Each For Each overwrites the variables, so if several elements match, the last
                ' one wins. The same holds for the Emisor, Receptor and Impuestos loops below.
                If myNode.Count > 0 Then
                    For Each nodoElemento In myNode
                        varTipoDeComprobante = VarXml(nodoElemento, "TipoDeComprobante")
                        varserie = VarXml(nodoElemento, "Serie")
                        varfolio = VarXml(nodoElemento, "Folio")
                        varfecha = VarXml(nodoElemento, "Fecha")
                        varsello = VarXml(nodoElemento, "Sello")
                        varcertificado = VarXml(nodoElemento, "NoCertificado")
                        varsubtotal = VarXml(nodoElemento, "SubTotal")
                        varDescuentoComp = VarXml(nodoElemento, "Descuento")
                        vartotal = VarXml(nodoElemento, "Total")
                        varmoneda = VarXml(nodoElemento, "Moneda")
                        varcondiciones = VarXml(nodoElemento, "condicionesDePago")
                        ' varformapago receives FormaPago and varmetodopago receives MetodoPago.
                        ' The report parameters seccodformapago and piecodmetododepago rely on
                        ' this mapping.
                        varformapago = VarXml(nodoElemento, "FormaPago")
                        varmetodopago = VarXml(nodoElemento, "MetodoPago")
                        varUsoCFDI = VarXml(nodoElemento, "UsoCFDI")
                        varLugarExpedicion = VarXml(nodoElemento, "LugarExpedicion")

                    Next

                End If


                Dim varRfc = ""
                Dim varNombre = ""
                Dim varRegimen As String = ""

                myNode = xmlDoc.GetElementsByTagName("cfdi:Emisor")
                If myNode.Count > 0 Then
                    For Each nodoElemento In myNode
                        varRfc = VarXml(nodoElemento, "Rfc")
                        varNombre = VarXml(nodoElemento, "Nombre")
                        varRegimen = VarXml(nodoElemento, "RegimenFiscal")

                    Next
                End If

                Dim varRfcR = ""
                Dim VarNombreR = ""
                myNode = xmlDoc.GetElementsByTagName("cfdi:Receptor")
                If myNode.Count > 0 Then
                    For Each nodoElemento In myNode
                        varRfcR = VarXml(nodoElemento, "Rfc")
                        VarNombreR = VarXml(nodoElemento, "Nombre")
                        ' UsoCFDI is read again from the Receptor and replaces the value taken
                        ' from Comprobante. This is the value the report shows as seccodusocfdi.
                        varUsoCFDI = VarXml(nodoElemento, "UsoCFDI")

                    Next
                End If

                Dim vartotalimp = ""

                ' cfdi:Impuestos also matches the per-concept Impuestos elements. Because of the
                ' last-one-wins loop, the value kept comes from the final matching element in
                ' document order.
                myNode = xmlDoc.GetElementsByTagName("cfdi:Impuestos")
                If myNode.Count > 0 Then
                    For Each nodoElemento In myNode
                        vartotalimp = VarXml(nodoElemento, "TotalImpuestosTrasladados")

                    Next
                End If


                Dim varfoliof = ""
                Dim varfechtimbre = ""
                Dim varnocertsat = ""
                Dim varsellocfd = ""
                Dim varsellosat = ""

                ' In a draft run there is no Complemento, so the UUID, stamp date, SAT certificate
                ' and seals stay empty strings.
                myNode = xmlDoc.GetElementsByTagName("cfdi:Complemento")
                If myNode.Count > 0 Then
                    For Each element As XmlElement In myNode.Item(0)

                        ' Like with a pattern that has no wildcards works as a plain comparison.
                        ' It picks the TimbreFiscalDigital child by local name whatever its prefix
                        ' is.
                        If element.LocalName Like "TimbreFiscalDigital" Then
                            varfoliof = VarXml(element, "UUID")
                            varfechtimbre = VarXml(element, "FechaTimbrado")
                            varnocertsat = VarXml(element, "NoCertificadoSAT")
                            varsellocfd = VarXml(element, "SelloCFD")
                            varsellosat = VarXml(element, "SelloSAT")
                        End If
                    Next

                End If
                Dim varrelacion = ""
                Dim varuuidsat = ""
                myNode = xmlDoc.GetElementsByTagName("cfdi:CfdiRelacionados")
                Dim element2 As XmlElement

                If myNode.Count > 0 Then

                    ' For each CfdiRelacionados node the relation type is read, but the inner loop
                    ' always walks the children of the first such node. varuuidsat ends up holding
                    ' the last CfdiRelacionado UUID found there.
                    For Each element2 In myNode

                        varrelacion = VarXml(element2, "TipoRelacion")

                        For Each element3 As Object In myNode.Item(0)
                            If (element3.LocalName Like "CfdiRelacionado") Then

                                varuuidsat = VarXml(element3, "UUID")
                            End If


                        Next
                    Next

                End If

                Dim varconcepto As String = ""
                Dim varcantidad As String = ""
                Dim varunidad As String = ""
                Dim vardescripcion As String = ""
                Dim varvalorunitario As String = ""
                Dim varimporte As String = ""
                Dim varDescuento As String = ""
                Dim variBase As String = ""
                Dim variImpuesto As String = ""
                Dim variTipoFactor As String = ""
                Dim variTasaOCuota As String = ""
                Dim variImporte As String = ""

                ' Each report line is one row of this table. Amount columns are Decimal, so the
                ' XML attribute strings are converted when the row is added.
                Dim DT As New DataTable
                Dim varTipoFac As String = ""
                DT.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                DT.Columns.Add("cantidad", Type.GetType("System.String"))
                DT.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                DT.Columns.Add("Descripcion", Type.GetType("System.String"))
                DT.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                DT.Columns.Add("Importe", Type.GetType("System.Decimal"))
                DT.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                DT.Columns.Add("Base", Type.GetType("System.Decimal"))
                DT.Columns.Add("Impuesto", Type.GetType("System.String"))
                DT.Columns.Add("TipoFactor", Type.GetType("System.String"))
                DT.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                DT.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                DT.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                DT.Columns.Add("porDes", Type.GetType("System.Decimal"))
                DT.Columns.Add("nombreunidad", Type.GetType("System.String"))


                myNode = xmlDoc.GetElementsByTagName("cfdi:Conceptos")
                Dim contador As Integer
                Dim porDes2 As Decimal

                If myNode.Count > 0 Then
                    ' Only the first cfdi:Conceptos element's children are walked. contador tracks
                    ' the position of the current concept among those children.
                    For Each element6 As XmlElement In myNode
                        If element6.LocalName Like "Conceptos" Then
                            contador = 0
                            For Each element7 As Object In myNode.Item(0)


                                varconcepto = VarXml(element7, "ClaveProdServ")
                                varcantidad = VarXml(element7, "Cantidad")
                                varunidad = VarXml(element7, "ClaveUnidad")
                                vardescripcion = VarXml(element7, "Descripcion")
                                varvalorunitario = VarXml(element7, "ValorUnitario")
                                varimporte = VarXml(element7, "Importe")

                                ''TASA O CUOTA
                                varDescuento = VarXml(element7, "Descuento")
                                ' This path assumes the concept's first child is its Impuestos
                                ' element and that element's first child is Traslados. The loop
                                ' walks each Traslado and keeps the last one's attributes for the
                                ' row.
                                For Each element8 As Object In myNode.Item(0).ChildNodes.Item(contador).ChildNodes.Item(0).ChildNodes.Item(0)

                                    variBase = VarXml(element8, "Base")
                                    variImpuesto = VarXml(element8, "Impuesto")
                                    variTipoFactor = VarXml(element8, "TipoFactor")
                                    variTasaOCuota = VarXml(element8, "TasaOCuota")
                                    variImporte = VarXml(element8, "Importe")

                                Next
                                contador = contador + 1

                                ' Unit key H87 is labelled PIEZA; any other unit is labelled
                                ' SERVICIO in the nombreunidad column.
                                If varunidad = "H87" Then
                                    varTipoFac = "PIEZA"
                                Else
                                    varTipoFac = "SERVICIO"
                                End If

                                ''Acá Iría así el Calculo del Iva
                                DT.Rows.Add(varconcepto, varcantidad, varunidad, vardescripcion, Convert.ToDecimal(varvalorunitario), Convert.ToDecimal(varimporte), Convert.ToDecimal(Val(varDescuento)), Convert.ToDecimal(variBase), variImpuesto, variTipoFactor, Convert.ToDecimal(variTasaOCuota), Convert.ToDecimal(variImporte), Convert.ToDecimal(varimporte) - (Convert.ToDecimal(Val(varDescuento))), 0, varTipoFac)

                            Next

                            ' This uses the last concept's values. For example, Descuento 10 and
                            ' Importe 200 give 10·100/200 = 5. A zero Importe makes the Decimal
                            ' division throw.
                            porDes2 = (Convert.ToDecimal(Val(varDescuento)) * 100) / (Convert.ToDecimal(varimporte))

                        End If
                    Next
                End If


                Dim varobervaciones As String
                ' This legal text is kept for the Ultracredito, ticket and watermark layouts. Only
                ' the plain factura.rpt branch clears it.
                varobervaciones = "Se deja expresa constancia que el beneficio de 'Garantía Extendida Plus', es provisto por Proveedora Ejemplo Garantías bajo los términos y condiciones que se entregan con la adquisición del producto protegido (Excepto Camas Y Muebles). Este beneficio es adquirido por Comercializadora Ejemplo sin costo por su adquisición, para el cliente, cuando éste tome un crédito para la compra de dicho producto protegido. No obstante ello, es condición necesaria para el mantenimiento del servicio de 'Garantía Extendida Plus', el pago en tiempo y forma de cada una de las cuotas establecidas, independientemente de la periodicidad de pago establecida y la misma no será reestablecida en ningún momento del contrato si el retraso en pago de dichas cuotas, alcanza en cualquier momento, un plazo de 60 (treinta) días naturales."

                Dim reportfacturaE As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim rutaRpt As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
                ' A draft run always uses the watermark layout. Stamped runs choose ticket first,
                ' then Ultracredito, then the default invoice layout.
                If Vemitir = True Then
                    If ticket = True Then
                        reportfacturaE.Load(rutaRpt & "facturaticket.rpt")
                    Else

                        If comprobantesDAT.EsUltracredito = True Then
                            reportfacturaE.Load(rutaRpt & "facturaultra.rpt")

                        Else
                            reportfacturaE.Load(rutaRpt & "factura.rpt")
                            varobervaciones = "" ' GARANTIA EXTENDIDA QUITAR 
                        End If

                    End If
                Else
                    reportfacturaE.Load(rutaRpt & "facturamarkwater.rpt")
                End If


                Dim dsRpt As New DataSet
                Dim dtRpt As New DataTable

                ' Crystal binds DataSet tables to the report's tables by name, so the copy must be
                ' called DataTable1 to match the layout.
                dtRpt = DT.Copy()
                dtRpt.TableName = "DataTable1"
                dsRpt.Tables.Add(dtRpt)
                reportfacturaE.SetDataSource(dsRpt)

                ' The header shows the company's name, RFC and address from configuration, the
                ' same settings used for the Emisor.
                reportfacturaE.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString())

                reportfacturaE.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())

                reportfacturaE.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString())
                reportfacturaE.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString())
                reportfacturaE.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString())
                reportfacturaE.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString())


                ' The expedition block comes from the billing address entity. Both the name and
                ' address parameters receive its Descripcion.
                reportfacturaE.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                reportfacturaE.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                reportfacturaE.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                reportfacturaE.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                reportfacturaE.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                reportfacturaE.SetParameterValue("titcodigoexpedicion", varLugarExpedicion)
                ' The document type label is fixed to "Ingreso", while titcodcomprobante shows the
                ' TipoDeComprobante attribute read from the XML.
                reportfacturaE.SetParameterValue("tittipodocumento", "Ingreso")
                reportfacturaE.SetParameterValue("titnumfacturaserie", varserie)


                reportfacturaE.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString())
                reportfacturaE.SetParameterValue("titfecha", varfecha)
                reportfacturaE.SetParameterValue("titcodcomprobante", varTipoDeComprobante)

                reportfacturaE.SetParameterValue("secnombrecliente", VarNombreR)
                reportfacturaE.SetParameterValue("secrfc", varRfcR)

                ' The customer address is taken from the entity, because the CFDI Receptor carries
                ' only RFC, name and usage.
                reportfacturaE.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                reportfacturaE.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                reportfacturaE.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                reportfacturaE.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)


                reportfacturaE.SetParameterValue("seccodusocfdi", varUsoCFDI)

                ' The related-document fields are always blank on this report.
                reportfacturaE.SetParameterValue("titcodrelacion", "")
                reportfacturaE.SetParameterValue("titnamerelacion", "")
                reportfacturaE.SetParameterValue("tituuid", "")
                reportfacturaE.SetParameterValue("titfacturarelacionada", "")


                ' Uses the same fixed-RFC check as the Receptor block, so the generic case prints
                ' "Por Definir" instead of the entity's usage name.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    reportfacturaE.SetParameterValue("secnombreusocfdi", "Por Definir")
                Else
                    reportfacturaE.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If

                reportfacturaE.SetParameterValue("seccodformapago", varformapago)

                reportfacturaE.SetParameterValue("secmoneda", varmoneda)
                ' cformapago shows the entity's FormaPago, while seccodformapago above shows the
                ' code read from the XML.
                reportfacturaE.SetParameterValue("cformapago", comprobantesDAT.FormaPago)
                ' The amount in words is produced from the Total attribute string read back from
                ' the document.
                reportfacturaE.SetParameterValue("pieletras", "Son " + Numalet.ToCardinal(vartotal))
                reportfacturaE.SetParameterValue("piefechaemision", varfecha)
                reportfacturaE.SetParameterValue("pienocertificado", varcertificado)
                reportfacturaE.SetParameterValue("piefoliofiscal", varfoliof)
                reportfacturaE.SetParameterValue("piefechadecertificado", varfechtimbre)
                reportfacturaE.SetParameterValue("pienocertificadosat", varnocertsat)

                reportfacturaE.SetParameterValue("piecodmetododepago", varmetodopago)
                reportfacturaE.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                reportfacturaE.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                ' The regime label is fixed text and is not derived from the Emisor's
                ' RegimenFiscal.
                reportfacturaE.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The cadena original printed here is the one computed before stamping, not one
                ' taken from the timbre.
                reportfacturaE.SetParameterValue("piecadenaorigina", Cadenaoriginal)
                reportfacturaE.SetParameterValue("pieselloemisor", varsellocfd)
                reportfacturaE.SetParameterValue("piesellosat", varsellosat)

                reportfacturaE.SetParameterValue("pieSubtotal", varsubtotal)
                ' Val turns a missing Descuento attribute into 0 for the report.
                reportfacturaE.SetParameterValue("Piedescuento", Val(varDescuentoComp))
                reportfacturaE.SetParameterValue("pieiva", vartotalimp)
                reportfacturaE.SetParameterValue("pietotal", vartotal)
                reportfacturaE.SetParameterValue("foliofac", varfolio)
                reportfacturaE.SetParameterValue("Observaciones", varobervaciones)
                reportfacturaE.SetParameterValue("folioped", "")
                reportfacturaE.SetParameterValue("fechaped", "")
                ' ivagra receives the TasaOCuota of the last transfer of the last concept row
                ' processed.
                reportfacturaE.SetParameterValue("ivagra", variTasaOCuota)


                reportfacturaE.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' Str puts a leading space before non-negative numbers, so IdVenta 123 gives
                ' "Docto 123".
                reportfacturaE.SetParameterValue("leyenda2", "Docto" & Str(comprobantesDAT.IdVenta))

                Dim CFDPdfFormByKey As String = Zeion.Helpers.ResourceHelper.GetAppSetting("CFD.PDFFormByKey").ToString() 'CFD.PDFFormByKey
                ' The key is "receptorRFC:Serie" in UTF-8, base64-encoded and appended to the
                ' configured prefix. For example, "ABC:A" becomes "QUJDOkE=".
                Dim sRfc As String = varRfcR + ":" + varserie
                Dim StrBytesRfc As Byte() = System.Text.Encoding.UTF8.GetBytes(sRfc)
                Dim StrBase64Rfc As String = System.Convert.ToBase64String(StrBytesRfc)
                Dim StrUrlFormByKey As String = CFDPdfFormByKey + StrBase64Rfc
                reportfacturaE.SetParameterValue("leyenda3", StrUrlFormByKey)


                'QR
                Dim encoderQr As Gma.QrCodeNet.Encoding.QrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)


                ' The QR text is built from the UUID, both RFC values, the total and the last 8
                ' characters of the seal read back from the document, the total trimmed of the space
                ' Str puts before it. In an unstamped run the UUID part is empty.
                Dim qrCodeString As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx" + "?id=" + varfoliof + "&re=" +
                    Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() + "&rr=" + varRfcR + "&tt=" + Trim(Str(Val(vartotal))) + "&fe=" + Right(varsello, 8)


                ' Encoding uses the highest error-correction level (H), chosen when the encoder
                ' was created above.
                Dim codigoQr As Gma.QrCodeNet.Encoding.QrCode = encoderQr.Encode(qrCodeString)
                Dim rutaqr As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString()


                Dim nombreQRcfdi As String = rutaqr & "cfdi" _
                & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".png"
                ' Each QR module is drawn as 5 pixels, with a two-module white quiet zone, black
                ' on white.
                Dim renderer As Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer = _
                New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), System.Drawing.Brushes.Black, System.Drawing.Brushes.White)
                ' FileMode.Create overwrites an earlier PNG with the same cfdi+RFC+Serie+Folio
                ' name. The report then loads the image from this path.
                Using stream As FileStream = New FileStream(nombreQRcfdi, FileMode.Create)
                    renderer.WriteToStream(codigoQr.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using
                reportfacturaE.SetParameterValue("picturepath", nombreQRcfdi)


                '  rutapdf
                Dim varRutapdf = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()

                ' nombrepdf is the full export path, and nombrepdf2 is the bare file name that is
                ' stored on the entity and in the mail table.
                Dim nombrepdf As String = varRutapdf & "cfdi" & (comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString()) & ".pdf"
                Dim nombrepdf2 As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".pdf"

                ' The PDF must be exported before Close and Dispose release the report document.
                reportfacturaE.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, nombrepdf)
                reportfacturaE.Close()
                reportfacturaE.Dispose()

                If Vemitir = True Then

                    ' Only stamped runs build this single-row mail table and fill the timbre data.
                    Dim dtcorreo As New DataTable

                    dtcorreo.Columns.Add("folio", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("serie", Type.GetType("System.String"))

                    dtcorreo.Columns.Add("folioserie", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("fechafactura", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("uuidd", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                    dtcorreo.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                    dtcorreo.Columns.Add("iva", Type.GetType("System.Decimal"))
                    dtcorreo.Columns.Add("total", Type.GetType("System.Decimal"))
                    dtcorreo.Columns.Add("filexml", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("filepdf", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("MONEDA", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("cMoneda", Type.GetType("System.String"))
                    dtcorreo.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))

                    Dim NombreXml As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".xml"

                    ' The exchange rate is written as the literal "1.0". The Descuento column
                    ' takes Val of varDescuento, the value left by the last concept row.
                    dtcorreo.Rows.Add(varfolio, varserie, varserie + varfolio.ToString, varfechtimbre, varfoliof, varsubtotal, Val(varDescuento), vartotalimp, vartotal, NombreXml, nombrepdf2, varmoneda, "1.0", varmetodopago, "MXN", "")

                    ' The UUID and stamp date come from the TimbreFiscalDigital read back from the
                    ' stamped file and are tied to the comprobante's Id.
                    comprobantesDAT.Timbre = New Nyx.Entities.Timbre
                    comprobantesDAT.Timbre.UUID = varfoliof
                    comprobantesDAT.Timbre.Fecha = varfechtimbre
                    comprobantesDAT.Timbre.IdComprobante = comprobantesDAT.Id
                    comprobantesDAT.NombreXML = NombreXml
                End If

                ' NombrePDF is set in both modes, while NombreXML is only set when the document
                ' was stamped.
                comprobantesDAT.NombrePDF = nombrepdf2

                ' The caller receives the same instance it passed in, now updated.
                Return comprobantesDAT


            Catch ex As Exception

                ' Any failure, including the rejection thrown above, writes the configured PFX
                ' path setting and the message to the .bit file, replacing what was there. Callers
                ' then receive a new plain Exception that carries the original message text.
                Dim path1 As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim sw As New StreamWriter(path1 & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                sw.Write(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString())

                sw.Write(ex.Message)
                sw.Close()
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

#End Region


End Class
