' Builds, signs and optionally stamps a CFDI invoice from an EmisionComprobante, then renders it
' as a PDF. Concepts are grossed down from tax-inclusive totals into base and tax, with interest
' spread over them for Ultracredito sales, and advances with a voucher become a related-CFDI
' block. The XML is written to the BITPath folder three times: plain, with the certificate, and
' with the seal computed from the XSLT original string. With Vemitir the signed text goes to the
' stamping service and the stamped XML is saved to XMLPath. The final XML is read back to feed a
' Crystal report with a QR image, and the entity is returned with its file names and stamp data.
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Drawing
Imports System.Drawing.Imaging
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Zeion.Helpers

Partial Public Class generacionfactura

    Partial Public Class clscfd

        ''' <summary>
        ''' Returns the same comprobantesDAT instance it receives, typed as Object because no return
        ''' type is declared. Vemitir False skips stamping, reads the locally signed file back and
        ''' uses the watermark report template.
        ''' </summary>
        Public Shared Function CrearXmlFACTURAoriginalmenosanticipos(ByVal comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional ByVal Vemitir As Boolean = True)
            Dim dtcartaporte As New System.Data.DataTable
            Try
                Dim cfd As New Comprobante
                ' descuadicc sums the advance payments that carry a voucher and later decides
                ' whether a relation block is written; descUsd stays at zero and only reaches the
                ' report.
                Dim descUsd, descuadicc As Decimal
                descUsd = 0
                descuadicc = 0


                With cfd
                    .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString
                    ' The Fecha pattern yields local time with no offset, for example
                    ' 2024-03-05T14:07:09.
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    .FormaPagoSpecified = True
                    .FormaPago = CType(comprobantesDAT.FormaPagoEnum, c_FormaPago)
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    .MetodoPago = CType(comprobantesDAT.MetodoPago, c_MetodoPago)

                    .Descuento = "0.00"

                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    .Emisor = New ComprobanteEmisor
                    .Emisor.Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString
                    .Emisor.Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString
                    .Emisor.RegimenFiscal = "601"
                    ' For this fixed RFC the receiver gets use S01, regime 616 and the postal code
                    ' of the issuing address, and its name is not upper-cased; any other RFC takes
                    ' its use and regime from the entity.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor
                        .Receptor.Rfc = comprobantesDAT.RFC
                        .Receptor.Nombre = comprobantesDAT.RazonSocial
                        .Receptor.UsoCFDI = c_UsoCFDI.S01
                        .Receptor.RegimenFiscalReceptor = "616"
                        .Receptor.DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal

                    Else


                        ' The receiver postal code is left-padded with zeros to five characters,
                        ' so 6600 becomes 06600.
                        .Receptor = New ComprobanteReceptor With {.Rfc = comprobantesDAT.RFC, .Nombre = comprobantesDAT.RazonSocial.ToUpper, .UsoCFDI = CType(comprobantesDAT.UsoCFDI, c_UsoCFDI), _
                                                                         .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                           .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString.PadLeft(5, "0")}

                    End If

                    ' One slot per source concept. Skipped concepts leave their slot Nothing
                    ' because c still advances for them.
                    ReDim .Conceptos(comprobantesDAT.Conceptos.Count - 1)
                    Dim c As Integer = 0
                    Dim ImpuestoSin16 As Decimal = 0
                    Dim sumaImpuesto As Decimal = 0
                    Dim sumaBase As Decimal = 0
                    Dim interesesConImpuesto As Decimal = 0
                    Dim PorIntConcepto As Decimal = 0
                    ' Ultracredito interest is grossed up by the tax rate and split evenly:
                    ' Intereses 100 at 0.16 gives 116, and over 4 concepts each one gets 29. An
                    ' empty concept list makes the Decimal division throw, which ends in the Catch
                    ' block.
                    If comprobantesDAT.EsUltracredito Then

                        interesesConImpuesto = comprobantesDAT.Intereses + (comprobantesDAT.Intereses * comprobantesDAT.PorcentajeImpuesto)
                        PorIntConcepto = interesesConImpuesto / comprobantesDAT.Conceptos.Count
                    End If
                    Dim importeTotal As Decimal = comprobantesDAT.Importe
                    Dim ImporteDescuento As Decimal = 0
                    ' Only payments with a Comprobante count toward ImporteDescuento and
                    ' descuadicc; payments without one are ignored everywhere below.
                    If comprobantesDAT.Descuentos.Count > 0 Then
                        For Each descPago As Nyx.Entities.Pago In comprobantesDAT.Descuentos
                            If descPago.Comprobante Is Nothing Then
                            Else
                                ImporteDescuento += descPago.Importe

                                descuadicc += descPago.Importe
                            End If
                        Next
                    End If
                    ' A zero concept count throws DivideByZeroException here, even when there is
                    ' no discount.
                    Dim DescPorConcepto As Decimal = ImporteDescuento / comprobantesDAT.Conceptos.Count
                    For Each cpt In comprobantesDAT.Conceptos
                        ' Concepts with a zero or negative ImporteTotal produce no XML concept and
                        ' add nothing to the sums.
                        If cpt.ImporteTotal > 0 Then

                            cfd.Conceptos(c) = New ComprobanteConcepto
                            cfd.Conceptos(c).Cantidad = cpt.Cantidad
                            cfd.Conceptos(c).ObjetoImp = c_ObjetoImp.Item02
                            ' The source list is indexed by c, which matches cpt because c is
                            ' incremented on every iteration, skipped or not.
                            cfd.Conceptos(c).ClaveProdServ = comprobantesDAT.Conceptos.Item(c).CveProdServ
                            cfd.Conceptos(c).Descripcion = cpt.DescripcionCorta
                            cfd.Conceptos(c).ClaveUnidad = comprobantesDAT.Conceptos.Item(c).CveUnidad
                            cfd.Conceptos(c).DescuentoSpecified = False
                            ' Ultracredito: ValorU is the concept total plus its interest share,
                            ' rounded to cents, and it is split into base and tax. With
                            ' ImporteTotal 1000, share 29 and rate 0.16, ValorU is 1029.00.
                            ' Importe is 887.07 at 2 decimals, Base is 887.068966, and the tax is
                            ' 141.931034 at 6 decimals.
                            If comprobantesDAT.EsUltracredito Then
                                Dim ValorU As Decimal = 0
                                ValorU = System.Math.Round(cpt.ImporteTotal + PorIntConcepto, 2)
                                ' FormatCurrency renders each amount in the current culture's
                                ' currency format at the given decimals, with a leading zero and
                                ' parentheses for negatives, so the written text depends on the
                                ' machine's regional settings.
                                cfd.Conceptos(c).ValorUnitario = FormatCurrency((((ValorU) / (comprobantesDAT.PorcentajeImpuesto + 1)) / cpt.Cantidad), 6, TriState.True, TriState.True)
                                cfd.Conceptos(c).Importe = (FormatCurrency(ValorU / (comprobantesDAT.PorcentajeImpuesto + 1), 2, TriState.True, TriState.True))
                                cfd.Conceptos(c).Impuestos = New ComprobanteConceptoImpuestos With {.Traslados = New ComprobanteConceptoImpuestosTraslado() {New ComprobanteConceptoImpuestosTraslado With {.Base = FormatCurrency(ValorU / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True), _
                                                 .ImporteSpecified = True, .Importe = FormatCurrency(ValorU - (ValorU / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Impuesto = c_Impuesto.Item002}}}

                                ' sumaImpuesto collects the tax part and sumaBase
                                ' collects the base. Example: ValorU 116.00 at 0.16 adds 16 here
                                ' and 100 below. Below, the global Traslado and SubTotal rely on
                                ' exactly this split.
                                sumaImpuesto += (ValorU) - (ValorU / (comprobantesDAT.PorcentajeImpuesto + 1))
                                sumaBase += ValorU - ((ValorU) - (ValorU / (comprobantesDAT.PorcentajeImpuesto + 1)))

                            Else
                                ' porcentajeConcepto is the concept's share of the voucher
                                ' Importe, and importeDescCubierto is that share of the advances
                                ' net of tax. With Importe 1160, a concept of 580 (50%) and
                                ' advances of 232 at 0.16, it gives 200 × 0.5 = 100. A zero
                                ' Importe throws here.
                                Dim porcentajeConcepto As Decimal = 0
                                Dim importeDescCubierto As Decimal = 0
                                porcentajeConcepto = (cpt.ImporteTotal * 100) / importeTotal
                                importeDescCubierto = ((ImporteDescuento) / (comprobantesDAT.PorcentajeImpuesto + 1)) * (porcentajeConcepto / 100)


                                ' Without Ultracredito the concept total is taken as
                                ' tax-inclusive. ImporteTotal 232, Cantidad 2 and rate 0.16 give
                                ' Importe and Base 200, ValorUnitario 100.000000 and tax 32.
                                cfd.Conceptos(c).ValorUnitario = FormatCurrency((((cpt.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1)) / cpt.Cantidad), 6, TriState.True, TriState.True)
                                cfd.Conceptos(c).Importe = FormatCurrency((cpt.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True)
                                cfd.Conceptos(c).Impuestos = New ComprobanteConceptoImpuestos With {.Traslados = New ComprobanteConceptoImpuestosTraslado() {New ComprobanteConceptoImpuestosTraslado With {.Base = FormatCurrency((cpt.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True), _
                                                 .ImporteSpecified = True, .Importe = FormatCurrency(cpt.ImporteTotal - ((cpt.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Impuesto = c_Impuesto.Item002}}}
                                sumaImpuesto += cpt.ImporteTotal - ((cpt.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1))
                                ' This adds ImporteTotal / (1 + rate), the base, written as total
                                ' minus tax so that base plus tax gives back the concept total
                                ' exactly.
                                sumaBase += cpt.ImporteTotal - ((cpt.ImporteTotal) - ((cpt.ImporteTotal) / (comprobantesDAT.PorcentajeImpuesto + 1)))
                                ImpuestoSin16 += importeDescCubierto
                            End If


                        End If

                        c = c + 1
                    Next

                    ' The global transfer rounds the 6-decimal per-concept sums to 2 decimals.
                    ' Concepts of 116 and 232 at 0.16 give Base 300.00 and Importe 48.00.
                    .Impuestos = New ComprobanteImpuestos With {.Traslados = New ComprobanteImpuestosTraslado() {New ComprobanteImpuestosTraslado With {.Base = FormatCurrency(sumaBase, 2, TriState.True, TriState.True), .TasaOCuotaSpecified = True, .ImporteSpecified = True, .Impuesto = c_Impuesto.Item002, _
                                                              .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True), .Importe = FormatCurrency(sumaImpuesto, 2, TriState.True, TriState.True), .TipoFactor = c_TipoFactor.Tasa}}}
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(sumaImpuesto, 2, TriState.True, TriState.True)
                    Dim ImpuestoSin2 As String
                    ImpuestoSin2 = FormatCurrency(ImpuestoSin16, 6, TriState.True, TriState.True)
                    ' The voucher's discount is switched off here, so the advances appear only as
                    ' related CFDIs and not as a reduction of SubTotal or Total.
                    .DescuentoSpecified = False
                    .SubTotal = FormatCurrency(sumaBase, 2, TriState.True, TriState.True)
                    ' Total is base plus tax, which is the sum of the included concept totals,
                    ' plus interest for Ultracredito. In the example above it is 348.00.
                    .Total = FormatCurrency(sumaBase + sumaImpuesto, 2, TriState.True, TriState.True)


                    ' dtcartaporte holds one row per related advance and is handed to the report
                    ' as its second table.
                    dtcartaporte.Columns.Add("tiporela", Type.GetType("System.String"))
                    dtcartaporte.Columns.Add("uuid", Type.GetType("System.String"))
                    dtcartaporte.Columns.Add("Serie", Type.GetType("System.String"))
                    dtcartaporte.Columns.Add("Folio", Type.GetType("System.String"))
                    ' The relation block is written only when at least one advance with a voucher
                    ' has a positive sum.
                    If descuadicc > 0 Then


                        ' There is one relation block listing every advance. The Item01 value is
                        ' replaced by Item07 two lines below, so the block goes out as 07. The
                        ' list has one slot per advance that carries its voucher.
                        cfd.CfdiRelacionados = New ComprobanteCfdiRelacionados(0) {}
                        cfd.CfdiRelacionados(0) = New ComprobanteCfdiRelacionados
                        cfd.CfdiRelacionados(0).TipoRelacion = c_TipoRelacion.Item01
                        cfd.CfdiRelacionados(0).CfdiRelacionado = New ComprobanteCfdiRelacionadosCfdiRelacionado(0) {}
                        ' The array is sized by counting the advances that have a Comprobante,
                        ' which matches exactly the entries the loop below fills.
                        cfd.CfdiRelacionados(0).CfdiRelacionado = New ComprobanteCfdiRelacionadosCfdiRelacionado(comprobantesDAT.Descuentos.Where(Function(d) d.Comprobante IsNot Nothing).Count - 1) {}
                        cfd.CfdiRelacionados(0).TipoRelacion = c_TipoRelacion.Item07
                        Dim cfddesc As Integer = 0
                        For Each cdc In comprobantesDAT.Descuentos

                            If cdc.Comprobante Is Nothing Then

                            Else
                                cfd.CfdiRelacionados(0).CfdiRelacionado(cfddesc) = New ComprobanteCfdiRelacionadosCfdiRelacionado
                                ' Each related entry takes its UUID from the advance voucher's
                                ' Timbre, so an advance voucher without a Timbre throws here.
                                cfd.CfdiRelacionados(0).CfdiRelacionado(cfddesc).UUID = cdc.Comprobante.Timbre.UUID
                                ' The report row pairs the fixed relation label with that
                                ' voucher's UUID, Serie and Folio.
                                dtcartaporte.Rows.Add(New Object() {"07-CFDI por aplicacion de anticipo", cdc.Comprobante.Timbre.UUID, cdc.Comprobante.Serie, cdc.Comprobante.Folio})
                                cfddesc = cfddesc + 1
                            End If


                        Next
                    End If
                    '3. apartir de aki creamos la cadena original y el sello

                End With

                Dim RutaDestino As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' Every step writes to the same file name, cfdi plus RFC, Serie and Folio plus
                ' .xml, so each CreaXML call overwrites the previous one.
                Dim aNombreArchivoTmp As String = Path.Combine(RutaDestino, "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                'Generamos el XML solo con los datos sin el sello  
                CreaXML(cfd, aNombreArchivoTmp, True)

                'Cargamos el Certificado  
                Dim cert As New X509Certificates.X509Certificate2()
                Dim sCerFile As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString
                Dim b64cert As Object
                ' Certificado is the Base64 of the certificate's raw DER bytes, read from the
                ' configured certificate file.
                cert = New X509Certificate2(ReadFile(sCerFile))
                b64cert = Convert.ToBase64String(cert.GetRawCertData)
                'Indicamos el Certificado  
                cfd.Certificado = b64cert
                ' NoCertificado comes from configuration and is not read from the certificate, so
                ' the two settings have to be kept in step.
                Dim nocertificado As String = ResourceHelper.GetAppSetting("APL.CertNumber").ToString
                cfd.NoCertificado = nocertificado
                ' Certificado and NoCertificado have to be in the file before the original string
                ' is built, because the XSLT reads them from the file written next.
                Dim aNombreArchivoTmp1 As String = Path.Combine(RutaDestino, "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                'Generamos el XML solo con los datos 

                CreaXML(cfd, aNombreArchivoTmp1, True)
                Dim sCadOri As String

                Dim XsltFile As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString
                ' The original string is the XSLT transform of the file just written; any change
                ' to cfd after this point, other than Sello, would leave the seal not matching.
                sCadOri = GetCadenaOriginal(aNombreArchivoTmp1, XsltFile)
                Dim CerFilePFX As String = ResourceHelper.GetAppSetting("APL.PFXFile").ToString
                Dim aPassword As String = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString
                ' The PFX is loaded with Exportable so that ExportParameters(True) can copy the
                ' private key into the new provider below; without the flag the export throws.
                Dim xCertificado As New X509Certificate2(CerFilePFX, aPassword, X509KeyStorageFlags.Exportable)
                Dim objRsa As RSACryptoServiceProvider
                objRsa = CType(xCertificado.PrivateKey, RSACryptoServiceProvider)
                Dim sigRSA As RSACryptoServiceProvider
                sigRSA = New RSACryptoServiceProvider()
                sigRSA.ImportParameters(objRsa.ExportParameters(True))

                Dim signedBytes() As Byte
                ' The seal is an RSA PKCS#1 v1.5 signature over the SHA-256 hash of the original
                ' string's UTF-8 bytes, stored in Base64 as Sello.
                signedBytes = sigRSA.SignData(Encoding.UTF8.GetBytes(sCadOri), "SHA256")
                Dim SelloGenerado As String
                SelloGenerado = Convert.ToBase64String(signedBytes)
                cfd.Sello = SelloGenerado
                CreaXML(cfd, aNombreArchivoTmp1, True)




                Dim xmlDoc As New XmlDocument()
                xmlDoc.Load(aNombreArchivoTmp1)

                ' schemaLocation is added to the root after signing, on the copy reloaded from
                ' disk, and then saved back to the same file.
                Dim attFac As XmlAttribute = xmlDoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                attFac.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                xmlDoc.DocumentElement.SetAttributeNode(attFac)


                xmlDoc.Save(aNombreArchivoTmp1)


                Dim xmlDocimbrado As New XmlDocument()
                Dim Apifacturalo As String = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString
                Dim timbresFac As New facturaloplus.ServicioTimbradoWSPortTypeClient
                Dim RespuestaTimbre As New facturaloplus.RespuestaTimbrado
                ' The signed XML is sent as text, and only to emit.
                If Vemitir Then RespuestaTimbre = timbresFac.timbrar(Apifacturalo, xmlDoc.InnerXml)
                Dim xmlFilePath = ResourceHelper.GetAppSetting("APL.XMLPath").ToString
                If Vemitir Then


                    ' On an empty response the service message plus Error is written to a .bit
                    ' file and an exception is thrown. The Catch block then overwrites that same
                    ' file with just the message. A Nothing data value throws on Length and also
                    ' ends there.
                    If RespuestaTimbre.data.Length = 0 Then
                        Dim RutaDestinobit As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                        ' These paths are built by plain concatenation, so the configured folders
                        ' have to end with a path separator to match the Path.Combine names above.
                        Dim sw As StreamWriter = New StreamWriter(RutaDestinobit & "cfdi" & comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False,
                        System.Text.Encoding.UTF8)
                        sw.Write(RespuestaTimbre.message)
                        sw.Write("Error")
                        sw.Close()
                        Throw New Exception(RespuestaTimbre.message)
                    Else


                        ' The stamped XML returned by the service is saved under the same file
                        ' name in XMLPath.
                        xmlDocimbrado.LoadXml(RespuestaTimbre.data)
                        xmlDocimbrado.Save(xmlFilePath & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")


                        Dim ProcesaTimbr As New System.Xml.XmlDocument
                        ProcesaTimbr.Load(xmlFilePath & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")


                    End If
                Else

                    Dim xmlDocimbrado1 = New XmlDocument
                    xmlDocimbrado1.Load(RutaDestino & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")


                End If
                Dim xmlDocFinal = New XmlDocument


                ' Everything below reads from this final document: the stamped file when emitting,
                ' otherwise the signed local file. The report therefore shows what was actually
                ' produced.
                If Vemitir Then
                    xmlDocFinal.Load(xmlFilePath & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                Else
                    xmlDocFinal.Load(RutaDestino & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                End If


                ' GetElementsByTagName matches on qualified names, so these lookups depend on the
                ' file using the cfdi prefix. Each loop keeps the values from the last match.
                Dim nodeList As System.Xml.XmlNodeList = xmlDocFinal.GetElementsByTagName("cfdi:Comprobante")
                Dim nodoElemento As System.Xml.XmlElement
                Dim tipocomprobante As Object = ""
                Dim serie As Object = ""
                Dim folio As Object = ""
                Dim fecha As Object = ""
                Dim sello As Object = ""
                Dim nocertificadoc As Object = ""
                Dim subtotal As Object = ""
                Dim total As Object = ""
                Dim moneda As Object = ""
                Dim notas As Object = ""
                Dim formapago As Object = ""
                Dim metodopago As Object = ""
                Dim descuento As Object = ""
                Dim UsocfdA As Object = ""
                Dim ExpeditoEn As Object = ""
                ' VarXml reads each value by attribute name from the matched element.
                If nodeList.Count > 0 Then
                    For Each nodoElemento In nodeList
                        tipocomprobante = VarXml(nodoElemento, "TipoDeComprobante")
                        serie = VarXml(nodoElemento, "Serie")
                        folio = VarXml(nodoElemento, "Folio")
                        fecha = VarXml(nodoElemento, "Fecha")
                        sello = VarXml(nodoElemento, "Sello")
                        nocertificadoc = VarXml(nodoElemento, "NoCertificado")
                        subtotal = VarXml(nodoElemento, "SubTotal")
                        descuento = VarXml(nodoElemento, "Descuento")
                        total = VarXml(nodoElemento, "Total")
                        moneda = VarXml(nodoElemento, "Moneda")
                        notas = VarXml(nodoElemento, "condicionesDePago")
                        formapago = VarXml(nodoElemento, "FormaPago")
                        metodopago = VarXml(nodoElemento, "MetodoPago")
                        UsocfdA = VarXml(nodoElemento, "UsoCFDI")
                        ExpeditoEn = VarXml(nodoElemento, "LugarExpedicion")

                    Next
                End If
                Dim noemisor As Object = ""
                Dim nombreemisor As Object = ""
                Dim regfiscal As String = ""
                nodeList = xmlDocFinal.GetElementsByTagName("cfdi:Emisor")
                If nodeList.Count > 0 Then
                    For Each nodoElemento In nodeList
                        noemisor = VarXml(nodoElemento, "Rfc")
                        nombreemisor = VarXml(nodoElemento, "Nombre")
                        regfiscal = VarXml(nodoElemento, "RegimenFiscal")
                    Next
                End If

                Dim rfcCliente As Object = ""
                Dim nombreCliente As Object = ""
                nodeList = xmlDocFinal.GetElementsByTagName("cfdi:Receptor")
                If nodeList.Count > 0 Then
                    For Each nodoElemento In nodeList
                        rfcCliente = VarXml(nodoElemento, "Rfc")
                        nombreCliente = VarXml(nodoElemento, "Nombre")
                        ' The receiver's UsoCFDI replaces the value read from the Comprobante
                        ' element, and it is the one shown on the report.
                        UsocfdA = VarXml(nodoElemento, "UsoCFDI")
                    Next
                End If
                Dim TotalImpuestosT As Object = ""
                ' Concept-level Impuestos elements share this tag, so the value kept is the one
                ' from the last cfdi:Impuestos element in document order.
                nodeList = xmlDocFinal.GetElementsByTagName("cfdi:Impuestos")
                If nodeList.Count > 0 Then
                    For Each nodoElemento In nodeList
                        TotalImpuestosT = VarXml(nodoElemento, "TotalImpuestosTrasladados")
                    Next
                End If
                Dim UUID As Object = ""
                Dim FechaTimbrado As Object = ""
                Dim NoCertificadoSAT As Object = ""
                Dim SelloCFD As Object = ""
                Dim SelloSAT As Object = ""
                ' Only the first Complemento's children are checked, and the stamp is found by
                ' local name, whatever its prefix. Without stamping there is no Complemento, so
                ' UUID and the SAT fields stay empty strings.
                nodeList = xmlDocFinal.GetElementsByTagName("cfdi:Complemento")
                If nodeList.Count > 0 Then
                    For Each nodoElemento In nodeList.Item(0)
                        If nodoElemento.LocalName Like "TimbreFiscalDigital" Then
                            UUID = VarXml(nodoElemento, "UUID")
                            FechaTimbrado = VarXml(nodoElemento, "FechaTimbrado")
                            NoCertificadoSAT = VarXml(nodoElemento, "NoCertificadoSAT")
                            SelloCFD = VarXml(nodoElemento, "SelloCFD")
                            SelloSAT = VarXml(nodoElemento, "SelloSAT")
                        End If
                    Next
                End If
                Dim prodser As String = ""
                Dim Cantidad As String = ""
                Dim claveUnidad As String = ""
                Dim Descripcion As String = ""
                Dim ValorUnitario As String = ""
                Dim Import As String = ""
                Dim Desc As String = ""
                Dim fBase As String = ""
                Dim fImpuesto As String = ""
                Dim fTipoFactor As String = ""
                Dim fTasaCuota As String = ""
                Dim fimporte As String = ""
                Dim dtcarta As New System.Data.DataTable
                Dim tipounidad As String = ""
                dtcarta.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                dtcarta.Columns.Add("cantidad", Type.GetType("System.String"))
                dtcarta.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                dtcarta.Columns.Add("Descripcion", Type.GetType("System.String"))
                dtcarta.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("Importe", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("Base", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("Impuesto", Type.GetType("System.String"))
                dtcarta.Columns.Add("TipoFactor", Type.GetType("System.String"))
                dtcarta.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("porDes", Type.GetType("System.Decimal"))
                dtcarta.Columns.Add("nombreunidad", Type.GetType("System.String"))

                nodeList = xmlDocFinal.GetElementsByTagName("cfdi:Conceptos")
                If nodeList.Count > 0 Then
                    For Each nodoElemento In nodeList
                        If nodoElemento.LocalName Like "Conceptos" Then
                            Dim cont As Integer = 0
                            ' This walks the children of the first Conceptos element; cont is the
                            ' index of the current concept, used to reach its traslados.
                            For Each nodo In nodeList.Item(0)
                                prodser = VarXml(nodo, "ClaveProdServ")
                                Cantidad = VarXml(nodo, "Cantidad")
                                claveUnidad = VarXml(nodo, "ClaveUnidad")
                                Descripcion = VarXml(nodo, "Descripcion")
                                ValorUnitario = VarXml(nodo, "ValorUnitario")
                                Import = VarXml(nodo, "Importe")
                                Desc = VarXml(nodo, "Descuento")

                                ' This path assumes each concept's first child is its Impuestos
                                ' element and that element's first child is Traslados. The values
                                ' from the last Traslado are kept.
                                For Each nodoTraslado In nodeList.Item(0).ChildNodes.Item(cont).ChildNodes.Item(0).ChildNodes.Item(0)
                                    fBase = VarXml(nodoTraslado, "Base")
                                    fImpuesto = VarXml(nodoTraslado, "Impuesto")
                                    fTipoFactor = VarXml(nodoTraslado, "TipoFactor")
                                    fTasaCuota = VarXml(nodoTraslado, "TasaOCuota")
                                    fimporte = VarXml(nodoTraslado, "Importe")

                                Next
                                cont += 1
                                ' Unit key H87 is shown as PIEZA; any other key is shown as
                                ' SERVICIO.
                                If claveUnidad = "H87" Then
                                    tipounidad = "PIEZA"
                                Else
                                    tipounidad = "SERVICIO"
                                End If
                                ' Val turns an empty Descuento into 0, so ImportecDesc equals
                                ' Importe when a concept has no discount. porDes is always 0.
                                dtcarta.Rows.Add(New Object() {prodser, Cantidad, claveUnidad,
                                                               Descripcion, Convert.ToDecimal(ValorUnitario),
                                                               Convert.ToDecimal(Import), Convert.ToDecimal(Val(Desc)),
                                                               Convert.ToDecimal(fBase), fImpuesto,
                                                               fTipoFactor, Convert.ToDecimal(fTasaCuota),
                                                               Convert.ToDecimal(fimporte), Convert.ToDecimal(Import) - Convert.ToDecimal(Val(Desc)), 0, tipounidad})
                            Next
                            Dim imp As Decimal
                            imp = (Convert.ToDecimal(Val(Desc)) * 100) / Convert.ToDecimal(Import)
                        End If

                    Next
                End If

                ' The stamped invoice uses the anticipos template, and the unstamped run uses the
                ' watermark template.
                Dim rpt1 As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim RutaRPT As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString
                rpt1.Load(RutaRPT & "factura-Anticiposcfdi40.rpt")
                If Vemitir Then
                    rpt1.Load(RutaRPT & "factura-Anticiposcfdi40.rpt")
                Else
                    rpt1.Load(RutaRPT & "factura-Anticiposmarkwater.rpt")
                End If


                Dim ds1 As New DataSet()
                Dim dtconceptos As New DataTable
                dtconceptos = dtcarta.Copy
                ' SetDataSource matches tables to the report's data sources by name, so DataTable1
                ' (concepts) and DataTable1_1 (related advances) have to keep these names.
                dtconceptos.TableName = "DataTable1"
                ds1.Tables.Add(dtconceptos)

                Dim dtcartades As New DataTable
                dtcartades = dtcartaporte.Copy
                dtcartades.TableName = "DataTable1_1"
                ds1.Tables.Add(dtcartades)
                rpt1.SetDataSource(ds1)
                '******************  Parametros para el Encabezado *****************
                rpt1.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                rpt1.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                rpt1.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                rpt1.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString)
                rpt1.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString)
                rpt1.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)
                rpt1.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt1.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt1.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                rpt1.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                rpt1.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                rpt1.SetParameterValue("titcodigoexpedicion", ExpeditoEn)
                rpt1.SetParameterValue("tittipodocumento", "Ingreso")
                rpt1.SetParameterValue("titnumfacturaserie", serie)

                rpt1.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                rpt1.SetParameterValue("titfecha", fecha)
                rpt1.SetParameterValue("titcodcomprobante", tipocomprobante)

                '******************  Parametros para el sección de Datos del cliente *****************


                rpt1.SetParameterValue("secnombrecliente", nombreCliente)
                rpt1.SetParameterValue("secrfc", rfcCliente)
                rpt1.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Indicaciones)
                rpt1.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rpt1.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rpt1.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                rpt1.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen)
                rpt1.SetParameterValue("seccodusocfdi", UsocfdA)
                ' The same fixed RFC as the receiver branch gets a fixed use description; other
                ' receivers use the entity's NombreUsoCFDI.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    rpt1.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal")
                Else
                    rpt1.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If

                rpt1.SetParameterValue("seccodformapago", formapago)

                rpt1.SetParameterValue("secmoneda", moneda)

                rpt1.SetParameterValue("cformapago", comprobantesDAT.FormaPago)

                ' pieletras receives Numalet.ToCardinal of the Total attribute read from the final
                ' XML.
                rpt1.SetParameterValue("pieletras", Numalet.ToCardinal(total))

                '******************  Parametros de Pie de Pagina *****************


                rpt1.SetParameterValue("piefechaemision", fecha)
                rpt1.SetParameterValue("pienocertificado", nocertificadoc)
                rpt1.SetParameterValue("piefoliofiscal", UUID)
                rpt1.SetParameterValue("piefechadecertificado", FechaTimbrado)
                rpt1.SetParameterValue("pienocertificadosat", NoCertificadoSAT)
                rpt1.SetParameterValue("piecodmetododepago", metodopago)
                rpt1.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                rpt1.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                rpt1.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The report prints the original string computed before the schemaLocation
                ' attribute was added.
                rpt1.SetParameterValue("piecadenaorigina", sCadOri)
                rpt1.SetParameterValue("pieselloemisor", SelloCFD)
                rpt1.SetParameterValue("piesellosat", SelloSAT)

                rpt1.SetParameterValue("pieSubtotal", subtotal)
                ' The discount parameter takes the Descuento attribute only when advances were
                ' related; otherwise it is forced to 0.
                If descuadicc > 0 Then
                    rpt1.SetParameterValue("Piedescuento", Val(descuento))
                Else
                    rpt1.SetParameterValue("Piedescuento", 0)
                End If
                rpt1.SetParameterValue("Piedescuentoadicional", descUsd)
                rpt1.SetParameterValue("pieiva", TotalImpuestosT)
                rpt1.SetParameterValue("pietotal", total)
                rpt1.SetParameterValue("foliofac", folio)


                rpt1.SetParameterValue("Observaciones", "")
                rpt1.SetParameterValue("folioped", "")
                rpt1.SetParameterValue("fechaped", "")
                ' ivagra gets the TasaOCuota of the last traslado read in the concept loop.
                rpt1.SetParameterValue("ivagra", fTasaCuota)
                rpt1.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' Str puts a leading space before positive numbers, so IdVenta 123 gives Docto
                ' 123.
                rpt1.SetParameterValue("leyenda2", "Docto" & Str(comprobantesDAT.IdVenta))
                rpt1.SetParameterValue("leyenda3", "")

                'obtenemos el qr
                Dim qr As New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
                ' The QR text joins the UUID, issuer RFC, receiver RFC, total and the last eight
                ' characters of Sello. Val parses the Total attribute, Str writes it with a period
                ' decimal separator, and Trim drops Str's leading space.
                Dim uriTimbra As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + UUID + "&re=" +
                           ResourceHelper.GetAppSetting("Facturacion.RFC").ToString + "&rr=" + rfcCliente + "&tt=" + Trim(Str(Val(total))) + "&fe=" + Right(sello, 8)

                Dim qr1 = qr.Encode(uriTimbra)
                'creamos la ruta y le asingamos Nombre unico
                Dim RutaQR As String = ResourceHelper.GetAppSetting("APL.QRPath").ToString
                Dim pathQR = RutaQR & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString & ".png"

                Dim _renderer As Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer

                ' Each QR module is drawn 5 pixels wide with a two-module quiet zone, black on
                ' white.
                _renderer = New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(
                                New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5,
                                            Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), Brushes.Black, Brushes.White)
                ' FileMode.Create overwrites any earlier QR for the same RFC, Serie and Folio, and
                ' Using closes the stream even if rendering fails.
                Using stream = New FileStream(pathQR, FileMode.Create)
                    _renderer.WriteToStream(qr1.Matrix, ImageFormat.Png, stream)
                End Using



                rpt1.SetParameterValue("picturepath", pathQR)
                '******************  EXPORTAMOS ACRCHIVO PDF *****************
                'creamos la ruta
                Dim RutaPDF As Object = ResourceHelper.GetAppSetting("APL.PDFPath").ToString
                Dim pathPDF As String = RutaPDF & "cfdi" & comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString & ".pdf"
                'asignamos el nombre pdf que va en comprobante electronico 
                Dim PDFname = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"

                ' The PDF name follows the same cfdi, RFC, Serie and Folio pattern as the XML.
                ' Only the bare name is stored on the entity.
                rpt1.ExportToDisk(ExportFormatType.PortableDocFormat, pathPDF)
                rpt1.Close()
                rpt1.Dispose()

                ' Only a stamped run records Timbre data (UUID, stamp date and voucher Id) and the
                ' XML file name on the entity; NombrePDF is set in both modes.
                If Vemitir Then

                    Dim dtEstPruebas As New System.Data.DataTable

                    dtEstPruebas.Columns.Add("folio", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("serie", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("folioserie", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("fechafactura", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("uuidd", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                    dtEstPruebas.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                    dtEstPruebas.Columns.Add("iva", Type.GetType("System.Decimal"))
                    dtEstPruebas.Columns.Add("total", Type.GetType("System.Decimal"))
                    dtEstPruebas.Columns.Add("filexml", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("filepdf", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("MONEDA", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("cMoneda", Type.GetType("System.String"))
                    dtEstPruebas.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))
                    Dim nombrearch = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString & ".xml"

                    dtEstPruebas.Rows.Add(New Object() {folio, serie, serie + folio.ToString, FechaTimbrado,
                                                       UUID, subtotal, Val(Desc), TotalImpuestosT, total, nombrearch, PDFname, moneda, "1.0", metodopago, "MXN", ""})
                    comprobantesDAT.Timbre = New Nyx.Entities.Timbre() With {.UUID = UUID, .Fecha = FechaTimbrado, .IdComprobante = comprobantesDAT.Id}
                    comprobantesDAT.NombreXML = nombrearch
                End If

                comprobantesDAT.NombrePDF = PDFname
                Return comprobantesDAT
            Catch ex As Exception
                ' Any failure writes its message to the .bit file, replacing earlier content, and
                ' rethrows a plain Exception that carries only the message.
                Dim RutaDestinobit As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                Dim sw As StreamWriter = New StreamWriter(RutaDestinobit & "cfdi" & comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False,
                System.Text.Encoding.UTF8)
                sw.Write(ex.Message)
                sw.Close()
                Throw New Exception(ex.Message)

            End Try

        End Function
    End Class


End Class
