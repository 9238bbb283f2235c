' Builds a CFDI invoice from an EmisionComprobante, signs it, optionally sends it to a stamping
' web service, and renders a PDF with a QR code. A Comprobante object is filled from the entity
' and configuration. It is written through CreaXML three times to one file under APL.BITPath:
' bare, with the certificate, then with the seal. The cadena original is taken from the second
' write through the configured XSLT. When Vemitir is True the signed XML is stamped and the result
' is saved under APL.XMLPath; otherwise the local file is used. That file is then parsed back to
' feed a Crystal Reports document exported to PDF, and the entity is returned with its file names
' and, when stamped, its Timbre.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Nyx.Entities

Partial Public Class generacionfactura

    Partial Public Class clscfd

        ''' <summary>
        ''' Returns the same comprobantesDAT instance it receives, after setting NombrePDF and, when
        ''' Vemitir is True, Timbre and NombreXML. No return type is declared, so callers receive
        ''' Object. With Vemitir False the stamping call is skipped and the watermark layout is
        ''' printed from the locally signed file. ticket only chooses between the two stamped
        ''' layouts. Any exception leaves a .bit file behind and surfaces as a new Exception that
        ''' carries only the original message.
        ''' </summary>
        Public Shared Function CrearXmlFACTURA(comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional Vemitir As Boolean = True, Optional ticket As Boolean = False)

            Try
                Dim Comprobante As New Comprobante
                With Comprobante
                    ' Version comes from configuration, while the schemaLocation added later
                    ' always names the 4.0 schema and the Receptor attributes set below are 4.0
                    ' ones, so Facturacion.VersionCFD has to agree with them.
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    ' The Specified flags follow the XmlSerializer convention: FormaPago and
                    ' MetodoPago are only emitted in the XML while their flags are True.
                    .FormaPagoSpecified = True
                    .FormaPago = comprobantesDAT.FormaPagoEnum
                    ' LugarExpedicion is the billing address postcode. The XAXX010101000 branch
                    ' below reuses the same value as the receiver's fiscal domicile.
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    .MetodoPago = comprobantesDAT.MetodoPago
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    ' Currency is fixed to MXN with exchange rate 1.00 for every invoice, whatever
                    ' the entity holds.
                    .TipoCambio = "1.00"
                    ' Emisor RFC and name come from configuration and the regime is the literal
                    ' 601, so they never vary per invoice.
                    .Emisor = New ComprobanteEmisor With {.Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(), .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString(), .RegimenFiscal = "601"}
                    ' Only the RFC string XAXX010101000 takes the fixed branch: UsoCFDI S01,
                    ' regime 616 and the billing postcode, with the name kept as given. Any other
                    ' RFC uses the entity's own UsoCFDI, regime and address postcode.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor With {.Rfc = comprobantesDAT.RFC, .Nombre = comprobantesDAT.RazonSocial, .UsoCFDI = c_UsoCFDI.S01, .RegimenFiscalReceptor = "616", .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal}
                    Else
                        ' The receiver name is uppercased, and the postcode is left-padded with
                        ' zeros to five characters. A stored 6700 becomes 06700; a value already
                        ' five or more characters long is unchanged.
                        .Receptor = New ComprobanteReceptor With {.Rfc = comprobantesDAT.RFC, .Nombre = comprobantesDAT.RazonSocial.ToUpper, .UsoCFDI = comprobantesDAT.UsoCFDI, .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal, .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString().PadLeft(5, "0"c)}
                    End If

                    If comprobantesDAT.EsUltracredito Then
                        ' ReDim takes an upper bound. The credit case reserves Count + 1 slots so
                        ' the administrative-expense concept added below can take the last one.
                        ' Otherwise there is exactly one slot per input concept.
                        ReDim .Conceptos(comprobantesDAT.Conceptos.Count)
                    Else
                        ReDim .Conceptos(comprobantesDAT.Conceptos.Count - 1)
                    End If
                    ' Indiceconcepto tracks the position in comprobantesDAT.Conceptos, not the
                    ' number of concepts emitted. sumaiva and sumaSinDescuento collect unrounded
                    ' tax and base amounts and are only rounded when the header and totals are
                    ' set.
                    Dim Indiceconcepto As Integer = 0
                    Dim sumaiva As Decimal = 0.0
                    Dim sumaSinDescuento As Decimal = 0.0
                    Dim Ivatotal As Decimal = 0.0
                    Dim subtotalcalc As Decimal = 0.0
                    Dim interesesMora As Decimal = 0
                    ' Interest is only picked up for credit sales. In every other case
                    ' interesesMora stays 0, and the expense concept further down is never added.
                    If comprobantesDAT.EsUltracredito Then
                        interesesMora = comprobantesDAT.Intereses
                    End If
                    For Each concepto As Concepto In comprobantesDAT.Conceptos
                        ' Only concepts with a positive ImporteTotal get an entry and count toward
                        ' the sums.
                        If concepto.ImporteTotal > 0 Then
                            .Conceptos(Indiceconcepto) = New ComprobanteConcepto
                            .Conceptos(Indiceconcepto).Cantidad = concepto.Cantidad
                            ' Every emitted concept is marked ObjetoImp Item02 and gets exactly
                            ' one transferred tax of type Item002 below.
                            .Conceptos(Indiceconcepto).ObjetoImp = c_ObjetoImp.Item02
                            ' For Cobranza the description is replaced by fixed text. The product
                            ' and unit keys are read by position at Indiceconcepto, which is the
                            ' current concept because the index advances on every iteration.
                            If comprobantesDAT.Origen = OrigenComprobante.Cobranza Then
                                .Conceptos(Indiceconcepto).ClaveProdServ = comprobantesDAT.Conceptos(Indiceconcepto).CveProdServ
                                .Conceptos(Indiceconcepto).Descripcion = "Gastos de Cobranza"
                                .Conceptos(Indiceconcepto).ClaveUnidad = comprobantesDAT.Conceptos(Indiceconcepto).CveUnidad
                            Else
                                ' When any payment is Vencido, every non-Cobranza concept gets the
                                ' fixed keys 84111506 and ACT and the description Ingreso with a
                                ' trailing space, whatever its own keys and description are.
                                If comprobantesDAT.Pagos.Exists(Function(p) p.Status = StatusPago.Vencido) Then
                                    .Conceptos(Indiceconcepto).ClaveProdServ = "84111506"
                                    .Conceptos(Indiceconcepto).Descripcion = "Ingreso "
                                    .Conceptos(Indiceconcepto).ClaveUnidad = "ACT"
                                Else
                                    .Conceptos(Indiceconcepto).ClaveProdServ = comprobantesDAT.Conceptos(Indiceconcepto).CveProdServ
                                    .Conceptos(Indiceconcepto).Descripcion = concepto.DescripcionCorta
                                    .Conceptos(Indiceconcepto).ClaveUnidad = comprobantesDAT.Conceptos(Indiceconcepto).CveUnidad
                                End If

                            End If
                            .Conceptos(Indiceconcepto).DescuentoSpecified = False

                            ' Both branches compute the same amounts; the credit branch just works
                            ' on a local copy of ImporteTotal. ImporteTotal is treated as
                            ' tax-inclusive and PorcentajeImpuesto as a fraction. With
                            ' ImporteTotal 116, rate 0.16 and Cantidad 2: Importe and Base are 116
                            ' / 1.16 = 100, ValorUnitario is 50, and the tax Importe is 16.
                            If comprobantesDAT.EsUltracredito Then
                                Dim importeconcepto As Decimal = 0
                                importeconcepto = concepto.ImporteTotal
                                ' A Cantidad of 0 makes this Decimal division throw
                                ' DivideByZeroException, which ends in the Catch block. Each
                                ' amount is passed through FormatCurrency with six decimals and
                                ' digit grouping before it is assigned.
                                .Conceptos(Indiceconcepto).ValorUnitario = FormatCurrency((importeconcepto / (comprobantesDAT.PorcentajeImpuesto + 1)) / concepto.Cantidad, 6, TriState.True, TriState.True)
                                .Conceptos(Indiceconcepto).Importe = FormatCurrency(importeconcepto / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True)
                                .Conceptos(Indiceconcepto).Impuestos = New ComprobanteConceptoImpuestos With {.Traslados = {New ComprobanteConceptoImpuestosTraslado With {.Base = FormatCurrency(importeconcepto / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True), .ImporteSpecified = True, .Importe = FormatCurrency(importeconcepto - (importeconcepto / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Impuesto = c_Impuesto.Item002}}}

                                ' sumaSinDescuento reduces to the base, ImporteTotal / (1 + rate).
                                ' Both sums stay unrounded until the totals.
                                sumaiva += importeconcepto - (importeconcepto / (comprobantesDAT.PorcentajeImpuesto + 1))
                                sumaSinDescuento += importeconcepto - (importeconcepto - (importeconcepto / (comprobantesDAT.PorcentajeImpuesto + 1)))
                            Else
                                ' Same formulas as the credit branch, reading concept.ImporteTotal
                                ' directly. Before rounding, Base plus the tax Importe gives back
                                ' ImporteTotal for each concept.
                                .Conceptos(Indiceconcepto).ValorUnitario = FormatCurrency((concepto.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)) / concepto.Cantidad, 6, TriState.True, TriState.True)
                                .Conceptos(Indiceconcepto).Importe = FormatCurrency(concepto.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True)
                                .Conceptos(Indiceconcepto).Impuestos = New ComprobanteConceptoImpuestos With {.Traslados = {New ComprobanteConceptoImpuestosTraslado With {.Base = FormatCurrency(concepto.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True), .ImporteSpecified = True, .Importe = FormatCurrency(concepto.ImporteTotal - (concepto.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Impuesto = c_Impuesto.Item002}}}

                                ' The tax is the inclusive total minus its base, so 116 at rate
                                ' 0.16 adds 16 here and 100 to sumaSinDescuento.
                                sumaiva += concepto.ImporteTotal - (concepto.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1))
                                sumaSinDescuento += concepto.ImporteTotal - (concepto.ImporteTotal - (concepto.ImporteTotal / (comprobantesDAT.PorcentajeImpuesto + 1)))
                            End If
                        End If

                        ' The index advances outside the ImporteTotal check, which keeps it
                        ' aligned with the input list for the positional lookups above. After the
                        ' loop it equals Conceptos.Count, the extra slot the credit case reserved.
                        Indiceconcepto += 1
                    Next
                    ' The expense concept is added only for credit sales that are neither Orden
                    ' nor Cobranza and only when interest is positive. Its slot is the extra one
                    ' reserved above.
                    If comprobantesDAT.EsUltracredito And comprobantesDAT.Origen <> Nyx.Entities.OrigenComprobante.Orden _
                       And comprobantesDAT.Origen <> Nyx.Entities.OrigenComprobante.Cobranza And interesesMora > 0 Then
                        ' generacion de concepto de gasto administrativo de credito
                        .Conceptos(Indiceconcepto) = New ComprobanteConcepto
                        ' Fixed keys 84101704 and E48 with quantity 1. The interest amount serves
                        ' as both ValorUnitario and Importe.
                        .Conceptos(Indiceconcepto).ClaveProdServ = "84101704"
                        .Conceptos(Indiceconcepto).Descripcion = "Gastos administrativos de Credito"
                        .Conceptos(Indiceconcepto).ClaveUnidad = "E48"
                        .Conceptos(Indiceconcepto).Cantidad = 1
                        .Conceptos(Indiceconcepto).ValorUnitario = FormatCurrency(interesesMora, 6, TriState.True, TriState.True)
                        .Conceptos(Indiceconcepto).ObjetoImp = c_ObjetoImp.Item02
                        Dim ivainteres As Decimal = 0
                        ' Unlike the loop's concepts, interest is treated as a net amount and tax
                        ' is added on top. Interest 50 at rate 0.16 gives Base 50 and tax 8,
                        ' adding 50 to the subtotal and 8 to the tax sum.
                        ivainteres = interesesMora * comprobantesDAT.PorcentajeImpuesto
                        .Conceptos(Indiceconcepto).Importe = FormatCurrency(interesesMora, 6, TriState.True, TriState.True)
                        .Conceptos(Indiceconcepto).Impuestos = New ComprobanteConceptoImpuestos With {.Traslados = {New ComprobanteConceptoImpuestosTraslado With {.Base = FormatCurrency(interesesMora, 6, TriState.True, TriState.True), .ImporteSpecified = True, .Importe = FormatCurrency(ivainteres, 6, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Impuesto = c_Impuesto.Item002}}}
                        Indiceconcepto += 1
                        sumaiva += ivainteres
                        sumaSinDescuento += interesesMora
                    End If
                    ' A single header transfer summarises all concepts under the one rate from
                    ' PorcentajeImpuesto. Base and Importe are the accumulated sums shown with two
                    ' decimals, while TasaOCuota keeps six.
                    .Impuestos = New ComprobanteImpuestos With {.Traslados = {New ComprobanteImpuestosTraslado With {.Base = FormatCurrency(sumaSinDescuento, 2, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .ImporteSpecified = True, .Impuesto = c_Impuesto.Item002, .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Importe = FormatCurrency(sumaiva, 2, TriState.True, TriState.True), .TipoFactor = c_TipoFactor.Tasa}}}
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(sumaiva, 2, TriState.True, TriState.True)
                    Ivatotal = FormatCurrency(sumaiva, 2, TriState.True, TriState.True)

                    ' With DescuentoSpecified False, the "0.00" set above is not written to the
                    ' XML, and neither are the concept-level discounts.
                    .DescuentoSpecified = False
                    ' Example with two concepts of ImporteTotal 10 at 0.16. Each base is
                    ' 8.620689…, so sumaSinDescuento is 17.241379… and sumaiva is 2.758620….
                    ' SubTotal shows 17.24, tax 2.76 and Total 20.00.
                    .SubTotal = FormatCurrency(sumaSinDescuento, 2, TriState.True, TriState.True)
                    ' Total is built from the two values already rounded AwayFromZero. It
                    ' therefore matches rounded subtotal plus rounded tax, rather than the
                    ' rounding of their unrounded sum.
                    Dim subtotalredondeado As Decimal = Math.Round(sumaSinDescuento, 2, MidpointRounding.AwayFromZero)
                    Dim ivaredondeado As Decimal = Math.Round(sumaiva, 2, MidpointRounding.AwayFromZero)
                    .Total = FormatCurrency(subtotalredondeado + ivaredondeado, 2, TriState.True, TriState.True)
                End With
                ' Every output file is named cfdi + RFC + Serie + Folio plus its own extension.
                ' Only this path and rutaxml use Path.Combine; the others concatenate the
                ' configured directory directly.
                Dim direct As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim pathxml As String = Path.Combine(direct, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                ' First write of the XML, made before Certificado, NoCertificado and Sello are
                ' set.
                CreaXML(Comprobante, pathxml, True)

                ' Cargar el certificado
                Dim cert As New X509Certificate2()
                Dim Localcer As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString()
                ' The certificate is built from the bytes ReadFile returns for the APL.CertFile
                ' path. Its raw certificate data, base64-encoded, becomes Certificado.
                cert = New X509Certificate2(ReadFile(Localcer))

                Comprobante.Certificado = Convert.ToBase64String(cert.GetRawCertData)
                ' NoCertificado is taken from configuration rather than read from the loaded
                ' certificate, so APL.CertNumber must correspond to APL.CertFile.
                Dim NoCertificado As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString()
                Comprobante.NoCertificado = NoCertificado
                Dim rutaxml As String = Path.Combine(direct, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                ' Second write: the file now carries Certificado and NoCertificado, which the
                ' cadena original below has to include.
                CreaXML(Comprobante, rutaxml, True)
                Dim XSLTFile As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()
                ' The cadena original is derived from the file written just above, which already holds
                ' Certificado and NoCertificado. After this point Sello is the only attribute that
                ' changes. Changing any other value would make the signature cover a different
                ' string from the one the service receives.
                Dim Cadena = GetCadenaOriginal(rutaxml, XSLTFile)
                Dim PFXFile As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                Dim PFXPassword As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()

                ' The private key comes from the PFX, while Certificado above comes from the
                ' separate .cer file at APL.CertFile. NoCertificado comes from configuration.
                Dim cer As New System.Security.Cryptography.X509Certificates.X509Certificate2(PFXFile, PFXPassword, X509KeyStorageFlags.Exportable)
                ' This implicit conversion requires PrivateKey to be an RSACryptoServiceProvider.
                ' Any other key type fails at run time and ends in the Catch block.
                Dim csp As RSACryptoServiceProvider = cer.PrivateKey

                ' Crear un nuevo proveedor de servicios criptográficos RSA con la clave privada
                Dim rsa As New RSACryptoServiceProvider()
                ' ExportParameters(True) requires the Exportable flag used above. The signature
                ' is RSA PKCS#1 v1.5 over the UTF-8 bytes of the cadena, hashed with SHA-256. It
                ' is made with a fresh provider holding the imported key rather than the one the
                ' PFX key was loaded into.
                rsa.ImportParameters(csp.ExportParameters(True))
                ' Firmar la cadena con el algoritmo SHA256
                Dim SelloFirmado() As Byte = rsa.SignData(Text.Encoding.UTF8.GetBytes(Cadena), "SHA256")
                ' Convertir la firma a Base64
                Dim SelloBase64 As String = Convert.ToBase64String(SelloFirmado)

                Comprobante.Sello = SelloBase64

                ' Third write puts Sello into the file. The document is then reloaded, given
                ' xsi:schemaLocation for the 4.0 schema and saved over the same path, and its
                ' InnerXml is the text sent for stamping.
                CreaXML(Comprobante, rutaxml, True)
                Dim document As New XmlDocument
                document.Load(rutaxml)
                ' The attribute is created in the XMLSchema-instance namespace with the xsi
                ' prefix. SetAttributeNode replaces any existing attribute with the same local
                ' name and namespace.
                Dim atributo As System.Xml.XmlAttribute = document.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                atributo.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                document.DocumentElement.SetAttributeNode(atributo)
                document.Save(rutaxml)


                ' The service key from APL.Apifacturalo is passed as the first argument of
                ' timbrar.
                Dim apifacturalo As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
                Dim ws As New facturaloplus.ServicioTimbradoWSPortTypeClient()
                Dim response As New facturaloplus.RespuestaTimbrado
                Dim XMLpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
                If Vemitir Then
                    ' The signed XML is sent as a string, and response.data is expected to hold
                    ' the stamped XML. An empty data string counts as failure.
                    response = ws.timbrar(apifacturalo, document.InnerXml)
                    If response.data.Length = 0 Then
                        Dim direc As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                        ' The path is built by plain concatenation, so APL.BITPath must end with a
                        ' directory separator. Otherwise this name, and the ones below,
                        ' would not match the file written through Path.Combine above.
                        Dim file As New System.IO.StreamWriter(direc & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                        file.Write(response.message)
                        file.Write("Error")
                        file.Close()
                        ' This Throw is inside the Try, so the Catch below runs next. It reopens
                        ' the same .bit file without append, replacing the message and Error text
                        ' written here with the APL.PFXFile setting and the exception message.
                        Throw New Exception(response.message)

                    End If
                    Dim salida As New XmlDocument
                    ' The stamped XML is parsed and saved under APL.XMLPath with the same file
                    ' name. That saved copy is what the report data is read from.
                    salida.LoadXml(response.data)
                    salida.Save(XMLpath & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                    Dim firma As New XmlDocument
                    firma.Load(XMLpath & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                Else
                    Dim archivo As New XmlDocument
                    archivo.Load(direct & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                End If

                Dim document2 As New XmlDocument
                If Vemitir Then
                    ' document2 is the source of every value read back below: the stamped copy
                    ' when Vemitir is True, otherwise the locally signed file. Stamp fields keep
                    ' their empty defaults when no TimbreFiscalDigital is found.
                    document2.Load(XMLpath & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                Else
                    document2.Load(direct & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                End If
                Dim nodelist As XmlNodeList
                ' Values are read through VarXml into Object variables that start as empty
                ' strings. If several elements matched, the last one's values would remain.
                nodelist = document2.GetElementsByTagName("cfdi:Comprobante")
                Dim TipoDeComprobante As Object = ""
                Dim Serie As Object = ""
                Dim Folio As Object = ""
                Dim Fecha As Object = ""
                Dim Sello As Object = ""
                Dim NoCertificado2 As Object = ""
                Dim SubTotal As Object = ""
                Dim Descuento As Object = ""
                Dim Total As Object = ""
                Dim Moneda As Object = ""
                Dim condicionesDePago As Object = ""
                Dim FormaPago As Object = ""
                Dim Metodo As Object = ""
                Dim Usocfdi As Object = ""
                Dim LugarExpedicion As Object = ""
                If nodelist.Count > 0 Then
                    Dim elmtAttribute As XmlElement
                    For Each elmtAttribute In nodelist
                        TipoDeComprobante = VarXml(elmtAttribute, "TipoDeComprobante")
                        Serie = VarXml(elmtAttribute, "Serie")
                        Folio = VarXml(elmtAttribute, "Folio")
                        Fecha = VarXml(elmtAttribute, "Fecha")
                        Sello = VarXml(elmtAttribute, "Sello")
                        NoCertificado2 = VarXml(elmtAttribute, "NoCertificado")
                        SubTotal = VarXml(elmtAttribute, "SubTotal")
                        Descuento = VarXml(elmtAttribute, "Descuento")
                        Total = VarXml(elmtAttribute, "Total")
                        Moneda = VarXml(elmtAttribute, "Moneda")
                        condicionesDePago = VarXml(elmtAttribute, "condicionesDePago")
                        FormaPago = VarXml(elmtAttribute, "FormaPago")
                        Metodo = VarXml(elmtAttribute, "MetodoPago")
                        Usocfdi = VarXml(elmtAttribute, "UsoCFDI")
                        LugarExpedicion = VarXml(elmtAttribute, "LugarExpedicion")
                    Next
                End If
                nodelist = document2.GetElementsByTagName("cfdi:Emisor")
                Dim Emi_Rfc As Object = ""
                Dim Emi_Nombre As Object = ""
                Dim Emi_Regimen As String = ""
                If nodelist.Count > 0 Then
                    Dim elmtAttribute As XmlElement
                    For Each elmtAttribute In nodelist
                        Emi_Rfc = VarXml(elmtAttribute, "Rfc")
                        Emi_Nombre = VarXml(elmtAttribute, "Nombre")
                        Emi_Regimen = VarXml(elmtAttribute, "RegimenFiscal")
                    Next
                End If
                Dim Rec_Rfc As Object = ""
                Dim Rec_Nombre As Object = ""
                nodelist = document2.GetElementsByTagName("cfdi:Receptor")
                If nodelist.Count > 0 Then
                    Dim elmtAttribute As XmlElement
                    For Each elmtAttribute In nodelist
                        Rec_Rfc = VarXml(elmtAttribute, "Rfc")
                        Rec_Nombre = VarXml(elmtAttribute, "Nombre")
                        ' In version 4.0, UsoCFDI is an attribute of Receptor, so this read
                        ' replaces the one read from Comprobante.
                        Usocfdi = VarXml(elmtAttribute, "UsoCFDI")
                    Next
                End If


                Dim Iva As Object = ""
                ' GetElementsByTagName also returns the concept-level cfdi:Impuestos elements, in
                ' document order. Iva ends with the value from the last match, which is the header
                ' element when it follows the concepts; concept-level elements do not carry
                ' TotalImpuestosTrasladados.
                nodelist = document2.GetElementsByTagName("cfdi:Impuestos")
                If nodelist.Count > 0 Then
                    Dim elmtAttribute As XmlElement
                    For Each elmtAttribute In nodelist
                        Iva = VarXml(elmtAttribute, "TotalImpuestosTrasladados")
                    Next
                End If
                ' Busqueda de nodos de Complemento
                Dim TFDUUID As Object = ""
                Dim TFDFecha As Object = ""
                Dim TFDNoCertificadoSAT As Object = ""
                Dim TFDSelloCFD As Object = ""
                Dim TFDSelloSAT As Object = ""
                ' Only the children of the first cfdi:Complemento are scanned, each cast to
                ' XmlElement. The stamp attributes come from the child whose LocalName is
                ' TimbreFiscalDigital.
                nodelist = document2.GetElementsByTagName("cfdi:Complemento")
                If nodelist.Count > 0 Then
                    Dim nodo As XmlNode
                    Dim elmtAttribute As XmlElement
                    For Each nodo In nodelist.Item(0)
                        elmtAttribute = CType(nodo, XmlElement)
                        If nodo.LocalName Like "TimbreFiscalDigital" Then
                            TFDUUID = VarXml(elmtAttribute, "UUID")
                            TFDFecha = VarXml(elmtAttribute, "FechaTimbrado")
                            TFDNoCertificadoSAT = VarXml(elmtAttribute, "NoCertificadoSAT")
                            TFDSelloCFD = VarXml(elmtAttribute, "SelloCFD")
                            TFDSelloSAT = VarXml(elmtAttribute, "SelloSAT")
                        End If
                    Next
                End If
                Dim tiporelacion As String = ""
                Dim uuidrelacionado As String = ""
                'Busqueda de nodos de documentos relacionados
                nodelist = document2.GetElementsByTagName("cfdi:CfdiRelacionados")
                ' For each CfdiRelacionados element, the inner loop walks the children of the
                ' first one. tiporelacion ends with the last element's TipoRelacion, and
                ' uuidrelacionado ends with the UUID of the last CfdiRelacionado child of the
                ' first element. Both are only printed when Sustituye is set.
                If nodelist.Count > 0 Then
                    Dim nodo As XmlNode
                    Dim elmtAttribute As XmlElement
                    For Each nodo In nodelist
                        elmtAttribute = CType(nodo, XmlElement)
                        tiporelacion = VarXml(elmtAttribute, "TipoRelacion")
                        For Each nodo2 In nodelist.Item(0)
                            If nodo2.LocalName Like "CfdiRelacionado" Then
                                Dim elm As XmlElement
                                elm = CType(nodo2, XmlElement)
                                Dim UUID_TMP As String = VarXml(elm, "UUID")
                                nodo2 = elm
                                uuidrelacionado = UUID_TMP
                            End If
                        Next
                    Next

                End If

                'Busqueda de informacion de los productos
                Dim claveprodser As String = ""
                Dim cantidad As String = ""
                Dim claveunidad As String = ""
                Dim Descripcion As String = ""
                Dim valorunitario As String = ""
                Dim importe As String = ""
                Dim descuento2 As String = ""

                '  datos de impuestos nodo interno de concepto
                ' impuestos basico de concepto 
                Dim Basecon As String = ""
                Dim impuesto As String = ""
                Dim tipofactor As String = ""
                Dim tasaocuota As String = ""
                Dim Importecon As String = ""

                ' Column order must match the Rows.Add call below, and the names must match the
                ' fields the report reads from DataTable1. Tipo fills nombreunidad.
                Dim Table As New DataTable
                Dim Tipo As String = ""
                Table.Columns.Add("ClaveProdser", System.Type.GetType("System.String"))
                Table.Columns.Add("cantidad", System.Type.GetType("System.String"))
                Table.Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))
                Table.Columns.Add("Descripcion", System.Type.GetType("System.String"))
                Table.Columns.Add("ValorUnitario", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("Importe", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("Base", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("Impuesto", System.Type.GetType("System.String"))
                Table.Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                Table.Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("iImporte", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("ImportecDesc", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("porDes", System.Type.GetType("System.Decimal"))
                Table.Columns.Add("nombreunidad", System.Type.GetType("System.String"))

                ' Each child of the first cfdi:Conceptos element becomes one table row. indice
                ' holds that child's position and is used to reach its tax transfers by a fixed
                ' child path.
                nodelist = document2.GetElementsByTagName("cfdi:Conceptos")
                If nodelist.Count > 0 Then
                    Dim nodo As XmlNode
                    Dim elmtAttribute As XmlElement
                    For Each nodo In nodelist
                        elmtAttribute = CType(nodo, XmlElement)
                        If nodo.LocalName Like "Conceptos" Then
                            Dim indice As Integer = 0
                            For Each nodo2 In nodelist.Item(0)
                                Dim elm As XmlElement
                                elm = CType(nodo2, XmlElement)
                                Dim valoratributo As String = VarXml(elm, "ClaveProdServ")
                                nodo2 = elm
                                claveprodser = valoratributo

                                elm = CType(nodo2, XmlElement)
                                valoratributo = VarXml(elm, "Cantidad")
                                nodo2 = elm
                                cantidad = valoratributo

                                elm = CType(nodo2, XmlElement)
                                valoratributo = VarXml(elm, "ClaveUnidad")
                                nodo2 = elm
                                claveunidad = valoratributo


                                elm = CType(nodo2, XmlElement)
                                valoratributo = VarXml(elm, "Descripcion")
                                nodo2 = elm
                                Descripcion = valoratributo

                                elm = CType(nodo2, XmlElement)
                                valoratributo = VarXml(elm, "ValorUnitario")
                                nodo2 = elm
                                valorunitario = valoratributo

                                elm = CType(nodo2, XmlElement)
                                valoratributo = VarXml(elm, "Importe")
                                nodo2 = elm
                                importe = valoratributo

                                elm = CType(nodo2, XmlElement)
                                valoratributo = VarXml(elm, "Descuento")
                                nodo2 = elm
                                descuento2 = valoratributo

                                'busqueda de impuestos de concepto
                                For Each nodo3 In nodelist.Item(0).ChildNodes.Item(indice).ChildNodes.Item(0).ChildNodes.Item(0)
                                    Dim elmx As XmlElement

                                    elmx = CType(nodo3, XmlElement)
                                    valoratributo = VarXml(elmx, "Base")
                                    nodo3 = elmx
                                    Basecon = valoratributo

                                    elmx = CType(nodo3, XmlElement)
                                    valoratributo = VarXml(elmx, "Impuesto")
                                    nodo3 = elmx
                                    impuesto = valoratributo

                                    elmx = CType(nodo3, XmlElement)
                                    valoratributo = VarXml(elmx, "TipoFactor")
                                    nodo3 = elmx
                                    tipofactor = valoratributo

                                    elmx = CType(nodo3, XmlElement)
                                    valoratributo = VarXml(elmx, "TasaOCuota")
                                    nodo3 = elmx
                                    tasaocuota = valoratributo

                                    elmx = CType(nodo3, XmlElement)
                                    valoratributo = VarXml(elmx, "Importe")
                                    nodo3 = elmx
                                    Importecon = valoratributo

                                Next
                                indice = indice + 1

                                ' The unit key H87 is labelled PIEZA; every other key, including
                                ' the ACT and E48 keys set above, is labelled SERVICIO.
                                If claveunidad = "H87" Then
                                    Tipo = "PIEZA"
                                Else
                                    Tipo = "SERVICIO"
                                End If

                                ' Descuento goes through Val, which yields 0 for text without a
                                ' leading number, because the XML built here omits Descuento.
                                ' ImportecDesc is Importe minus that discount, and porDes is
                                ' always 0. The other numeric columns use Convert.ToDecimal, which
                                ' follows the current culture.
                                Table.Rows.Add(claveprodser, cantidad, claveunidad, Descripcion, Convert.ToDecimal(valorunitario), Convert.ToDecimal(importe), Convert.ToDecimal(Val(descuento2)), Convert.ToDecimal(Basecon), impuesto, tipofactor, Convert.ToDecimal(tasaocuota), Convert.ToDecimal(Importecon), Convert.ToDecimal(importe) - Convert.ToDecimal(Val(descuento2)), 0, Tipo)
                            Next
                            Dim porcentajedescuento As Decimal = Convert.ToDecimal(Val(descuento2)) * 100 / Convert.ToDecimal(importe)

                        End If
                    Next
                End If
                Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim reportpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
                ' Layout choice: the stamped ticket layout, the stamped standard layout, or the
                ' watermark layout for unstamped output. reportpath is concatenated directly, so
                ' it needs a trailing separator.
                If Vemitir Then
                    If ticket Then
                        rpt.Load(reportpath & "facturaticket.rpt")
                    Else
                        rpt.Load(reportpath & "facturacfdi40.rpt")
                    End If

                Else
                    rpt.Load(reportpath & "facturamarkwater.rpt")
                End If

                Dim datasetfe As New DataSet
                Dim tabla As New DataTable
                tabla = Table.Copy
                ' The table name DataTable1 is what binds these rows to the report's data source.
                tabla.TableName = "DataTable1"
                datasetfe.Tables.Add(tabla)
                rpt.SetDataSource(datasetfe)
                ' Issuer header parameters come from configuration. The expedition parameters
                ' below come from FacturacionDir, except the expedition code, which is read from
                ' the XML.
                rpt.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString())
                rpt.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())
                rpt.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString())
                rpt.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString())
                rpt.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString())
                rpt.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString())

                rpt.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                rpt.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                rpt.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                rpt.SetParameterValue("titcodigoexpedicion", LugarExpedicion)
                rpt.SetParameterValue("tittipodocumento", "Ingreso")
                rpt.SetParameterValue("titnumfacturaserie", Serie)
                rpt.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString())
                rpt.SetParameterValue("titfecha", Fecha)
                rpt.SetParameterValue("titcodcomprobante", TipoDeComprobante)

                ' Receiver name and RFC come from the parsed XML. Address, city, state, postcode
                ' and regime name come from the entity.
                rpt.SetParameterValue("secnombrecliente", Rec_Nombre)
                rpt.SetParameterValue("secrfc", Rec_Rfc)
                rpt.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Indicaciones)
                rpt.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rpt.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rpt.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                rpt.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen)
                rpt.SetParameterValue("seccodusocfdi", Usocfdi)

                If comprobantesDAT.Sustituye IsNot Nothing Then
                    rpt.SetParameterValue("titcodrelacion", tiporelacion)
                    rpt.SetParameterValue("titnamerelacion", "Sustitucion de Cfdi previos")
                    rpt.SetParameterValue("tituuid", uuidrelacionado)
                    ' Str puts a leading space before a non-negative number, so Serie A with Folio
                    ' 15 prints as "A 15".
                    rpt.SetParameterValue("titfacturarelacionada", comprobantesDAT.Sustituye.Serie + Str(comprobantesDAT.Sustituye.Folio))
                Else
                    rpt.SetParameterValue("titcodrelacion", "")
                    rpt.SetParameterValue("titnamerelacion", "")
                    rpt.SetParameterValue("tituuid", "")
                    rpt.SetParameterValue("titfacturarelacionada", "")
                End If
                ' Mirrors the receiver branch at the top: the literal RFC gets fixed text, and
                ' every other RFC uses NombreUsoCFDI().
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    rpt.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal")
                Else
                    rpt.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI())
                End If

                rpt.SetParameterValue("seccodformapago", FormaPago)
                rpt.SetParameterValue("secmoneda", Moneda)

                ' cformapago is the entity's FormaPago value. It is separate from FormaPagoEnum,
                ' which was written to the XML, and from seccodformapago, which is read back from
                ' it.
                rpt.SetParameterValue("cformapago", comprobantesDAT.FormaPago)

                'pieletras
                rpt.SetParameterValue("pieletras", "Son " + Numalet.ToCardinal(Total))
                rpt.SetParameterValue("piefechaemision", Fecha)
                rpt.SetParameterValue("pienocertificado", NoCertificado2)
                rpt.SetParameterValue("piefoliofiscal", TFDUUID)
                rpt.SetParameterValue("piefechadecertificado", TFDFecha)
                rpt.SetParameterValue("pienocertificadosat", TFDNoCertificadoSAT)
                rpt.SetParameterValue("piecodmetododepago", Metodo)
                rpt.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                rpt.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                rpt.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The printed cadena is the one computed before signing. The seals shown are
                ' SelloCFD and SelloSAT from the stamp, both empty when no stamp was found.
                rpt.SetParameterValue("piecadenaorigina", Cadena)
                rpt.SetParameterValue("pieselloemisor", TFDSelloCFD)
                rpt.SetParameterValue("piesellosat", TFDSelloSAT)
                rpt.SetParameterValue("pieSubtotal", SubTotal)
                rpt.SetParameterValue("Piedescuento", Val(Descuento))
                rpt.SetParameterValue("pieiva", Iva)
                rpt.SetParameterValue("pietotal", Total)
                rpt.SetParameterValue("foliofac", Folio)
                rpt.SetParameterValue("Observaciones", "")
                rpt.SetParameterValue("folioped", "")
                rpt.SetParameterValue("fechaped", "")
                ' ivagra gets the TasaOCuota of the last transfer read in the concept loop.
                rpt.SetParameterValue("ivagra", tasaocuota)
                rpt.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' Str adds a leading space, so IdVenta 123 prints as "Docto 123".
                rpt.SetParameterValue("leyenda2", "Docto" + Str(comprobantesDAT.IdVenta)) ' folio de la venta 
                Dim formpdf As String = Zeion.Helpers.ResourceHelper.GetAppSetting("CFD.PDFFormByKey").ToString()
                ' The download link is CFD.PDFFormByKey followed by the base64 of the UTF-8 text
                ' RFC:Serie, built from the receiver RFC and Serie read from the XML.
                Dim rfcserie As String = Rec_Rfc + ":" + Serie
                Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(rfcserie)
                Dim encoded As String = Convert.ToBase64String(bytes)
                Dim Finaldestino = formpdf + encoded
                rpt.SetParameterValue("leyenda3", Finaldestino) ' folio de la venta formato url para descargar pdf ya codeificado 
                Dim qrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
                ' The QR text is the SAT verification query: UUID, issuer RFC from configuration,
                ' receiver RFC, total, and the last eight characters of Sello. Total goes through
                ' Val, Str and Trim, so 1160.00 becomes 1160, without decimals or a leading space.
                Dim Cadenaqr As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + TFDUUID + "&re=" + Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() + "&rr=" + Rec_Rfc + "&tt=" + Trim(Str(Val(Total))) + "&fe=" + Trim(Right(Sello, 8))
                Dim qrCode = qrEncoder.Encode(Cadenaqr)
                Dim Imagedirectori As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString()
                Dim rutaimagen As String = Imagedirectori & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".png"
                ' Modules are 5 pixels with a two-module quiet zone. Error correction is level H,
                ' set above.
                Dim renderer = New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), System.Drawing.Brushes.Black, System.Drawing.Brushes.White)
                ' FileMode.Create overwrites an earlier PNG with the same name. The Using block
                ' closes the file before the report is given its path.
                Using stream = New System.IO.FileStream(rutaimagen, FileMode.Create)
                    renderer.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using
                rpt.SetParameterValue("picturepath", rutaimagen)
                Dim Filepath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()

                ' rutaarchivo and nombrearchivo share the same name; only the bare name is stored
                ' on the entity.
                Dim rutaarchivo As String = Filepath + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".pdf"
                Dim nombrearchivo As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString() + comprobantesDAT.Folio.ToString() + ".pdf"

                ' The export runs before the entity is updated, so a failed export leaves Timbre,
                ' NombreXML and NombrePDF unset.
                rpt.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat, rutaarchivo)
                rpt.Close()
                rpt.Dispose()
                If Vemitir Then
                    Dim TableFacstd As New DataTable
                    TableFacstd.Columns.Add("folio", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("serie", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("folioserie", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("fechafactura", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("uuidd", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("subtotal", System.Type.GetType("System.Decimal"))
                    TableFacstd.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                    TableFacstd.Columns.Add("iva", System.Type.GetType("System.Decimal"))
                    TableFacstd.Columns.Add("total", System.Type.GetType("System.Decimal"))
                    TableFacstd.Columns.Add("filexml", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("filepdf", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("MONEDA", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("TIPODECAMBIO", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("METODODEPAGO", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("cMoneda", System.Type.GetType("System.String"))
                    TableFacstd.Columns.Add("cMETODODEPAGO", System.Type.GetType("System.String"))
                    Dim nombrexml As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString() + ".xml"

                    TableFacstd.Rows.Add(Folio, Serie, Serie + Folio.ToString, TFDFecha, TFDUUID,
                                         SubTotal, Val(descuento2), Iva, Total, nombrexml, nombrearchivo, Moneda, "1.0", Metodo, "MXN", "")
                    ' Timbre takes UUID and FechaTimbrado from the parsed stamp and the entity's
                    ' Id. NombreXML is only set here because only the stamped path saves a file
                    ' under APL.XMLPath.
                    comprobantesDAT.Timbre = New Nyx.Entities.Timbre() With {.UUID = TFDUUID, .Fecha = TFDFecha, .IdComprobante = comprobantesDAT.Id}
                    comprobantesDAT.NombreXML = nombrexml
                End If
                ' NombrePDF is set in both modes, since the PDF is always exported.
                comprobantesDAT.NombrePDF = nombrearchivo

                Return comprobantesDAT
            Catch ex As Exception
                ' Failures from anywhere above arrive here, including the throw after an empty
                ' stamping response. The .bit file is rewritten, not appended, with the
                ' APL.PFXFile setting followed by the message.
                Dim direc As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim file As New System.IO.StreamWriter(direc & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                file.Write(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString())
                file.Write(ex.Message)
                file.Close()

                ' The new exception carries only the original message; the original exception's
                ' type and stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try

        End Function

    End Class

End Class
