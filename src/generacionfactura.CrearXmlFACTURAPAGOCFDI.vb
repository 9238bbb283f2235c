' Issues a single-concept income CFDI 4.0 for a partial payment ("Pago Parcial") and renders it as
' a PDF. CrearXmlFACTURAPAGOCFDI fills a Comprobante from the EmisionComprobante and serializes it
' with CreaXML. It derives the original string through the configured XSLT, signs that string with
' the PFX private key and, when Vemitir is True, sends the document to the facturaloplus stamping
' service. The stamped XML, or without emission the signed unstamped file in the BIT folder, is
' then read back, and its attributes feed a Crystal Reports document along with a QR image. Every
' output file is named cfdi + RFC + Serie + Folio, and any failure writes its message to a .bit
' file and is rethrown.
Imports System.Transactions
Imports Nyx.Entities
Imports System.Xml.Xsl
Imports System.Xml
Imports System.Data.OleDb
Imports LanleVio.facturaloplus
Imports Newtonsoft.Json
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports Nyx.Entities.Common
Imports Zeion.Helpers
Imports Nyx.Entities.Politicas
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography.X509Certificates
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Nyx.Entities.Distribucion

Partial Public Class generacionfactura

    ''' <summary>
    ''' Clase de Creacion Factura
    ''' </summary>
    ''' <remarks></remarks>
    Partial Public Class clscfd

#Region "Productos FACTURAPAGO"


        ''' <summary>
        ''' Returns the same EmisionComprobante it received, with NombrePDF set and, after stamping,
        ''' Timbre and NombreXML set. With Vemitir False nothing is sent to the stamping service and
        ''' the unstamped report layout is used.
        ''' </summary>
        Public Shared Function CrearXmlFACTURAPAGOCFDI(ByVal comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ByVal ticket As Boolean = False)

            ' Holds the related-document columns added further down; no rows are put in it, so the
            ' report's second table is bound empty.
            Dim dt As New DataTable

            Try

                Dim comprobante As New Comprobante
                With comprobante
                    ' Fecha is written in local time to the second with no offset; the literal T
                    ' survives because it is not a .NET date format specifier.
                    .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    ' The Specified flags make the XML serializer emit the optional FormaPago and
                    ' MetodoPago attributes; without them the values would be left out of the XML.
                    .FormaPagoSpecified = True
                    .FormaPago = comprobantesDAT.FormaPagoEnum
                    ' LugarExpedicion is the postal code of the issuing address, which is also
                    ' used as the receptor's domicile for the generic public RFC below.
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    .MetodoPago = comprobantesDAT.MetodoPago
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    .TipoDeComprobante = c_TipoDeComprobante.I
                    .Emisor = New ComprobanteEmisor()
                    .Emisor.Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString()
                    .Emisor.Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString()
                    ' Regime 601 is printed on the PDF as "General Ley de Personas Morales"
                    ' through the pieregimen parameter.
                    .Emisor.RegimenFiscal = "601"

                    ' XAXX010101000 is the SAT generic RFC for the general public; such receptors
                    ' get use S01 and regime 616, and they take the issuer's postal code instead
                    ' of the customer's.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor()
                        .Receptor.Rfc = comprobantesDAT.RFC
                        .Receptor.Nombre = comprobantesDAT.RazonSocial
                        .Receptor.UsoCFDI = c_UsoCFDI.S01
                        .Receptor.RegimenFiscalReceptor = "616"
                        .Receptor.DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal
                    Else
                        .Receptor = New ComprobanteReceptor()
                        .Receptor.Rfc = comprobantesDAT.RFC
                        .Receptor.Nombre = comprobantesDAT.RazonSocial.ToString
                        .Receptor.UsoCFDI = comprobantesDAT.UsoCFDI
                        .Receptor.RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal
                        ' The customer's postal code is left-padded to five digits, so 6600
                        ' becomes "06600".
                        .Receptor.DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString.PadLeft(5, "0")
                    End If


                    ' This sizing to the entry's concept count is replaced below by a one-element
                    ' array, so the document carries one concept whatever Conceptos holds; a count
                    ' of zero gives an empty array here rather than an error.
                    ReDim .Conceptos(comprobantesDAT.Conceptos.Count - 1)

                    Dim i As Integer = 0




                    ' baseImpuesto and Importe16 collect the net base and the VAT that feed the
                    ' document-level Impuestos, SubTotal and Total.
                    Dim baseImpuesto As Decimal = 0

                    Dim Importe16 As Decimal = 0



                    'parva facturas 4.0'

                        ReDim .Conceptos(0)
                        ' The single concept has quantity 1 and tax object 02, so ValorUnitario
                        ' and Importe are the same net amount.
                        .Conceptos(i) = New ComprobanteConcepto
                        .Conceptos(i).Cantidad = 1
                        .Conceptos(i).ObjetoImp = c_ObjetoImp.Item02
                        .Conceptos(i).ClaveProdServ = "84111506"
                        .Conceptos(i).Descripcion = "Pago Parcial"
                        .Conceptos(i).ClaveUnidad = "ACT"
                    ' With DescuentoSpecified False the concept's Descuento is not serialized, so
                    ' the report reads it as empty and Val turns it into 0.
                    .Conceptos(i).DescuentoSpecified = False
                    ' Importe is treated as tax-inclusive: with Importe 116 and PorcentajeImpuesto
                    ' 0.16 the net value is 116 / 1.16 = 100, and the extra / 1 divides by the
                    ' quantity of one.
                    .Conceptos(i).ValorUnitario = FormatCurrency(((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1), 6)
                    .Conceptos(i).Importe = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6)


                    .Conceptos(i).Impuestos = New ComprobanteConceptoImpuestos
                        With .Conceptos(i).Impuestos

                            ReDim .Traslados(0)

                            .Traslados(0) = New ComprobanteConceptoImpuestosTraslado
                            .Traslados(0).Base = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6)
                            .Traslados(0).ImporteSpecified = True
                            ' The transferred tax is the inclusive amount minus its net part, 116
                            ' - 100 = 16, so Base plus Importe gives back the amount paid.
                            .Traslados(0).Importe = FormatCurrency((comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))), 6)
                            .Traslados(0).TasaOCuotaSpecified = True
                            ' The same rate is written again at document level below, so concept
                            ' and document transfers carry equal TasaOCuota values.
                            .Traslados(0).TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                            .Traslados(0).Impuesto = c_Impuesto.Item002

                        End With
                        Importe16 += (comprobantesDAT.Importe) - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) 'Calculamos el Iva del Concepto
                        ' This reduces to Importe / (1 + rate), the same net base as the concept:
                        ' 116 - (116 - 100) = 100.
                        baseImpuesto += ((comprobantesDAT.Importe) - (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))))

                        ' Document-level taxes repeat the concept's single VAT transfer rounded to
                        ' two decimals; with one concept the sums equal the concept values.
                        .Impuestos = New ComprobanteImpuestos
                        With .Impuestos

                            ReDim .Traslados(0)

                            .Traslados(0) = New ComprobanteImpuestosTraslado
                            .Traslados(0).Base = FormatCurrency(baseImpuesto, 2)
                            .Traslados(0).TasaOCuotaSpecified = True
                            .Traslados(0).ImporteSpecified = True
                            .Traslados(0).Impuesto = c_Impuesto.Item002
                            .Traslados(0).TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                            .Traslados(0).Importe = FormatCurrency(Importe16, 2)
                            .Traslados(0).TipoFactor = c_TipoFactor.Tasa

                            End With

                            ' TotalImpuestosTrasladados equals the one transfer's amount, 16 in
                            ' the 116 example.
                            .Impuestos.TotalImpuestosTrasladadosSpecified = True
                        .Impuestos.TotalImpuestosTrasladados = FormatCurrency(Importe16, 2)

                        ' SubTotal is the net base and Total adds the VAT back, so 100 + 16 gives
                        ' a Total of 116, the original Importe up to rounding.
                        .DescuentoSpecified = False
                        .SubTotal = FormatCurrency(baseImpuesto, 2)
                        .Total = FormatCurrency(baseImpuesto + Importe16, 2)

                End With

                ' --- DATOS COMPLEMENTO PAGO
                dt.Columns.Add("tiporela", Type.GetType("System.String"))
                dt.Columns.Add("uuid", Type.GetType("System.String"))
                dt.Columns.Add("Serie", Type.GetType("System.String"))
                dt.Columns.Add("Folio", Type.GetType("System.String"))

                ' Walks the payments in Id order, counting and summing those before the one that
                ' belongs to this comprobante; the loop stops at the first payment whose
                ' IdComprobante equals this Id and counts that payment as well.
                Dim idcomprobante As UInteger = comprobantesDAT.Id
                Dim miimporte As Decimal = 0
                Dim nopagos As Integer = 0
                Dim pagosigual As Integer = 0
                Dim montocompra As Decimal
                ' For ultracredit sales only earlier ANTICIPO, DOTPROPIO and CREDITO payments
                ' count, and CREDITO ones, including the matching one, also raise pagosigual.
                ' Example: ANTICIPO 500, CREDITO 300, then a matching CREDITO payment gives
                ' miimporte 800, nopagos 3 and pagosigual 2.
                If (comprobantesDAT.EsUltracredito) Then
                    For Each objPagos As Pago In comprobantesDAT.Pagos.OrderBy(Function(o) o.Id).ToList
                        If (objPagos.IdComprobante = idcomprobante) Then
                            nopagos += 1
                            If (objPagos.Tipo = TipoPago.CREDITO) Then
                                pagosigual += 1
                            End If
                            Exit For
                        Else
                            If (objPagos.Tipo = TipoPago.ANTICIPO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            ElseIf (objPagos.Tipo = TipoPago.DOTPROPIO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            ElseIf (objPagos.Tipo = TipoPago.CREDITO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                                pagosigual += 1
                            End If
                        End If
                    Next
                Else
                    ' Other sales also count TRANSFERENCIA and EFECTIVO payments; earlier payments
                    ' of any other type are skipped without being counted.
                    For Each objPagos As Pago In comprobantesDAT.Pagos.OrderBy(Function(o) o.Id).ToList
                        If (objPagos.IdComprobante = idcomprobante) Then
                            nopagos += 1
                            Exit For
                        Else
                            If (objPagos.Tipo = TipoPago.ANTICIPO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            ElseIf (objPagos.Tipo = TipoPago.DOTPROPIO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            ElseIf (objPagos.Tipo = TipoPago.CREDITO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            ElseIf (objPagos.Tipo = TipoPago.TRANSFERENCIA) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            ElseIf (objPagos.Tipo = TipoPago.EFECTIVO) Then
                                miimporte += objPagos.Importe
                                nopagos += 1
                            End If
                        End If
                    Next
                End If
                ' montocompra keeps the tax-inclusive amount of this payment.
                montocompra = comprobantesDAT.Importe
                Dim RutaBit = ResourceHelper.GetAppSetting("APL.BITPath").ToString()

                ' Path.Combine inserts a separator when BITPath lacks one, but the no-emission
                ' branch reads this file by plain concatenation, so the setting must end with a
                ' separator for both to name the same file.
                Dim RutaValidaXml As String = System.IO.Path.Combine(RutaBit, "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                CreaXML(comprobante, RutaValidaXML, True)

                Dim certificadoCer As New X509Certificate2

                Dim rutapemcer As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString()

                ' The bytes read from CertFile are loaded as an X.509 certificate, and its raw
                ' certificate bytes in Base64 become the Certificado attribute.
                Dim cerData As Byte() = ReadFile(rutapemcer)

                certificadoCer = New X509Certificate2(cerData)

                Dim certificadoBase64 As Object = Convert.ToBase64String(certificadoCer.GetRawCertData)

                comprobante.Certificado = certificadoBase64 'Cadena certificado

                ' NoCertificado comes from configuration rather than from the loaded certificate,
                ' so the CertNumber and CertFile settings must describe the same certificate.
                comprobante.NoCertificado = ResourceHelper.GetAppSetting("APL.CertNumber").ToString() 'Numero certificado

                ' rutaCFDI names the same file as RutaValidaXml; each CreaXML call replaces it
                ' with the current state of the object.
                Dim rutaCFDI = System.IO.Path.Combine(RutaBit, "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                ' Certificado and NoCertificado must be in the file before the original string is
                ' derived, because the XSLT reads them from the serialized XML; Sello is still
                ' unset at this point.
                CreaXML(comprobante, rutaCFDI, True)

                Dim xsltPath As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()

                ' The string produced by the XSLT at xsltPath is both what gets signed and what
                ' the PDF prints as the original string.
                Dim xCadena As String = GetCadenaOriginal(rutaCFDI, xsltPath)

                Dim rutaPfx As String = ResourceHelper.GetAppSetting("APL.PFXFile").ToString()

                Dim clavePfx As String = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()

                ' The PFX is opened with Exportable so that ExportParameters(True) on the next
                ' lines can read the private key; without that flag the export fails.
                Dim certificadoPfx As New System.Security.Cryptography.X509Certificates.X509Certificate2(rutaPfx, clavePfx, X509KeyStorageFlags.Exportable)

                Dim key As Security.Cryptography.RSACryptoServiceProvider = certificadoPfx.PrivateKey

                Dim vRSACryptoServiceProvider As New Security.Cryptography.RSACryptoServiceProvider

                vRSACryptoServiceProvider.ImportParameters(key.ExportParameters(True))

                ' -- NOTA: Forma de firmar el SHA256 valido (Cambia la codificacion, se detecta con el metodo ExportParameters)
                Dim firmar As Byte() = vRSACryptoServiceProvider.SignData(Encoding.UTF8.GetBytes(xCadena), "SHA256")

                ' The Base64 PKCS#1 signature over the UTF-8 bytes of the original string becomes
                ' Sello; its last eight characters later go into the QR URL.
                Dim vSello As String = Convert.ToBase64String(firmar)


                comprobante.Sello = vSello

                ' Third serialization: the file now carries certificate and seal, and it is what
                ' gets stamped or, without emission, what the report reads.
                CreaXML(comprobante, rutaCFDI, True)

                Dim _doc As New XmlDocument()
                _doc.Load(rutaCFDI)

                ' xsi:schemaLocation pointing to the CFDI 4.0 schema is set on the root after
                ' serialization, and the file is saved again, so both the text sent for stamping
                ' and the fallback file carry it.
                Dim attrib As XmlAttribute = _doc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                attrib.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                _doc.DocumentElement.SetAttributeNode(attrib)

                _doc.Save(rutaCFDI)



                Dim xWebServiceUser As String = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()

                Dim objWS As New ServicioTimbradoWSPortTypeClient

                Dim objTimbreRespuesta As New RespuestaTimbrado

                ' XMLPath is joined to the file name by concatenation, so it must end with a
                ' directory separator.
                Dim rutaxml As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()

                If Vemitir = True Then

                    ' The whole signed document is sent as a string with the configured user
                    ' value; on success data holds the stamped XML text.
                    objTimbreRespuesta = objWS.timbrar(xWebServiceUser, _doc.InnerXml)


                    ' Empty data means the service refused the document. Its message is written to
                    ' a .bit file followed by "Error", and the throw lands in this method's Catch,
                    ' which rewrites the same .bit file with only the message.
                    If objTimbreRespuesta.data.Length = 0 Then

                        '-- SE CREA EL ARCHIVO BIT
                        Dim RutaBit2 = ResourceHelper.GetAppSetting("APL.BITPath").ToString()

                        Dim fsBit As StreamWriter = New StreamWriter(RutaBit2 & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".bit", False, Encoding.UTF8)
                        fsBit.Write(objTimbreRespuesta.message)
                        fsBit.Write("Error")
                        fsBit.Close()
                        Throw New Exception(objTimbreRespuesta.message)
                    End If


                    Dim _doc2 As New XmlDocument()
                    ' The stamped XML is saved under XMLPath with the cfdi+RFC+Serie+Folio name,
                    ' the same name later stored in NombreXML.
                    _doc2.LoadXml(objTimbreRespuesta.data)

                    _doc2.Save(rutaxml & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")


                    Dim docprimer As New XmlDocument()
                    docprimer.Load(rutaxml & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                Else
                    Dim docprimer As New XmlDocument()
                    docprimer.Load(RutaBit & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                End If


                Dim doc2 As New XmlDocument()

                ' The report data comes from the stamped file when emitting and from the signed
                ' unstamped BIT file otherwise; only the stamped one has a Complemento with
                ' TimbreFiscalDigital.
                If Vemitir Then

                    doc2.Load(rutaxml & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                Else
                    doc2.Load(RutaBit & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                End If


                ' GetElementsByTagName matches the qualified name, so the XML must use the cfdi
                ' prefix; each matching element overwrites the values, so the last one is kept.
                Dim xmlComprobante As XmlNodeList = doc2.GetElementsByTagName("cfdi:Comprobante")

                ' These holders start as empty strings, so an attribute section absent from the
                ' XML passes "" to the report parameters.
                Dim tipocomprobante As Object = ""

                Dim serie As Object = ""

                Dim folio As Object = ""

                Dim fecha As Object = ""

                Dim sellos As Object = ""

                Dim nocer As Object = ""

                Dim subtotal As Object = ""

                Dim total As Object = ""

                Dim moneda As Object = ""

                Dim condicionesdepago As Object = ""

                Dim formapago As Object = ""

                Dim metodopago As Object = ""

                Dim codusocfdi As Object = ""

                Dim lugarexpedicion As Object = ""

                Dim descuentocomprobante As Object = ""



                If xmlComprobante.Count > 0 Then

                    For Each el As XmlElement In xmlComprobante

                        tipocomprobante = VarXml(el, "TipoDeComprobante")

                        serie = VarXml(el, "Serie")

                        folio = VarXml(el, "Folio")

                        fecha = VarXml(el, "Fecha")

                        sellos = VarXml(el, "Sello")

                        nocer = VarXml(el, "NoCertificado")

                        subtotal = VarXml(el, "SubTotal")

                        descuentocomprobante = VarXml(el, "Descuento")

                        total = VarXml(el, "Total")

                        moneda = VarXml(el, "Moneda")

                        condicionesdepago = VarXml(el, "condicionesDePago")

                        formapago = VarXml(el, "FormaPago")

                        metodopago = VarXml(el, "MetodoPago")

                        codusocfdi = VarXml(el, "UsoCFDI")

                        lugarexpedicion = VarXml(el, "LugarExpedicion")
                    Next
                End If

                xmlComprobante = doc2.GetElementsByTagName("cfdi:Emisor")

                Dim rfcemi As Object = ""

                Dim noempresaemi As Object = ""

                Dim regimen As String = ""

                If xmlComprobante.Count > 0 Then

                    For Each el As XmlElement In xmlComprobante

                        rfcemi = VarXml(el, "Rfc")

                        noempresaemi = VarXml(el, "Nombre")

                        regimen = VarXml(el, "RegimenFiscal")

                    Next
                End If

                ' The Receptor's UsoCFDI replaces the value read from the Comprobante element, and
                ' its Rfc feeds both the report and the QR URL.
                xmlComprobante = doc2.GetElementsByTagName("cfdi:Receptor")

                Dim rfccte As Object = ""

                Dim nombcte As Object = ""


                If xmlComprobante.Count > 0 Then

                    For Each el As XmlElement In xmlComprobante

                        rfccte = VarXml(el, "Rfc")

                        nombcte = VarXml(el, "Nombre")

                        codusocfdi = VarXml(el, "UsoCFDI")

                    Next
                End If

                ' cfdi:Impuestos matches the per-concept elements as well as the document-level
                ' one; the loop keeps whichever comes last in document order for
                ' TotalImpuestosTrasladados.
                xmlComprobante = doc2.GetElementsByTagName("cfdi:Impuestos")

                Dim totaliva As Object = ""

                If xmlComprobante.Count > 0 Then

                    For Each el As XmlElement In xmlComprobante

                        totaliva = VarXml(el, "TotalImpuestosTrasladados")

                    Next
                End If

                Dim selloSAT_2 As Object = ""
                Dim fectimbrado_2 As Object = ""
                Dim foliofiscal_2 As Object = ""
                Dim certificadoSAT_2 As Object = ""
                Dim selloCFD_2 As Object = ""

                ' Only the first Complemento is scanned, and its TimbreFiscalDigital child
                ' supplies UUID, stamp date, SAT certificate number and both seals. Like with no
                ' wildcard characters acts as an exact name test, and without a stamp these values
                ' stay empty strings.
                xmlComprobante = doc2.GetElementsByTagName("cfdi:Complemento")

                If xmlComprobante.Count > 0 Then

                    For Each el As XmlElement In xmlComprobante.Item(0)

                        If el.LocalName Like "TimbreFiscalDigital" Then

                            foliofiscal_2 = VarXml(el, "UUID")

                            fectimbrado_2 = VarXml(el, "FechaTimbrado")

                            certificadoSAT_2 = VarXml(el, "NoCertificadoSAT")

                            selloCFD_2 = VarXml(el, "SelloCFD")

                            selloSAT_2 = VarXml(el, "SelloSAT")

                        End If

                    Next
                End If
                'PARTIDAS DEL PDF

                Dim pdf1 As String = ""
                Dim pdf2 As String = ""
                Dim pdf3 As String = ""
                Dim pdf4 As String = ""
                Dim pdf5 As String = ""
                Dim pdf6 As String = ""
                Dim pdf7 As String = ""
                Dim pdf8 As String = ""
                Dim pdf9 As String = ""
                Dim pdf10 As String = ""
                Dim pdf11 As String = ""
                Dim pdf12 As String = ""

                ' dta becomes the report's concept table DataTable1; its column order must match
                ' the positional Rows.Add call below.
                Dim dta As New DataTable
                Dim unidadI = ""

                dta.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                dta.Columns.Add("cantidad", Type.GetType("System.String"))
                dta.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                dta.Columns.Add("Descripcion", Type.GetType("System.String"))
                dta.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                dta.Columns.Add("Importe", Type.GetType("System.Decimal"))
                dta.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                dta.Columns.Add("Base", Type.GetType("System.Decimal"))
                dta.Columns.Add("Impuesto", Type.GetType("System.String"))
                dta.Columns.Add("TipoFactor", Type.GetType("System.String"))
                dta.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                dta.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                dta.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                dta.Columns.Add("porDes", Type.GetType("System.Decimal"))
                dta.Columns.Add("nombreunidad", Type.GetType("System.String"))

                ' The outer loop visits each cfdi:Conceptos element, but the inner loop always
                ' walks the children of the first one, and i indexes those same children.
                xmlComprobante = doc2.GetElementsByTagName("cfdi:Conceptos")

                If xmlComprobante.Count > 0 Then

                    For Each el As XmlElement In xmlComprobante

                        If el.LocalName Like "Conceptos" Then

                            Dim i As Integer = 0

                            For Each concepto As XmlElement In xmlComprobante.Item(0)


                                pdf1 = VarXml(concepto, "ClaveProdServ") 'Clave prod/serv
                                pdf2 = VarXml(concepto, "Cantidad") 'Cantidad
                                pdf3 = VarXml(concepto, "ClaveUnidad") 'Clave unidad
                                pdf4 = VarXml(concepto, "Descripcion") 'Descripcion
                                pdf5 = VarXml(concepto, "ValorUnitario") 'Valor unitario
                                pdf6 = VarXml(concepto, "Importe") 'Importe
                                pdf7 = VarXml(concepto, "Descuento") 'Descuento


                                ' The chain goes to concept i, then its first child (Impuestos),
                                ' then that child's first child (Traslados), then each Traslado.
                                ' It relies on Impuestos being the concept's first child, and with
                                ' several transfers the last one's values win.
                                For Each IMPtras As XmlElement In xmlComprobante.Item(0).ChildNodes.Item(i).ChildNodes.Item(0).ChildNodes.Item(0)

                                    pdf8 = VarXml(IMPtras, "Base") 'Base
                                    pdf9 = VarXml(IMPtras, "Impuesto") 'Impuesto
                                    pdf10 = VarXml(IMPtras, "TipoFactor") 'Tipo factor
                                    pdf11 = VarXml(IMPtras, "TasaOCuota") 'TasaOCuota
                                    pdf12 = VarXml(IMPtras, "Importe") 'Importe

                                Next
                                i += 1

                                ' Only H87 maps to PIEZA; every other unit, including the ACT used
                                ' by the partial-payment concept, prints as ACTIVIDAD.
                                If pdf3 = "H87" Then
                                    unidadI = "PIEZA"
                                Else
                                    unidadI = "ACTIVIDAD"
                                End If

                                ' Descuento goes through Val, so an absent or empty attribute
                                ' counts as 0; ImportecDesc is Importe minus that discount, for
                                ' example 100 - 0 = 100, and porDes is fixed at 0.
                                dta.Rows.Add(pdf1, pdf2, pdf3, pdf4, Convert.ToDecimal(pdf5), Convert.ToDecimal(pdf6), Convert.ToDecimal(Val(pdf7)), Convert.ToDecimal(pdf8), pdf9, pdf10, Convert.ToDecimal(pdf11), Convert.ToDecimal(pdf12), Convert.ToDecimal(pdf6) - Convert.ToDecimal(Val(pdf7)), 0, unidadI)

                            Next

                            ' Uses the last concept's values: a discount of 0 on an importe of 100
                            ' gives 0 percent, while an importe of zero would make this Decimal
                            ' division throw.
                            Dim PorcDesc As Decimal = ((Convert.ToDecimal(Val(pdf7)) * 100) / Convert.ToDecimal(pdf6))

                        End If

                    Next

                End If

                Dim reporte As New ReportDocument

                Dim rpath As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString()

                ' Stamped and unstamped output use different layouts; both are loaded from RPTPath
                ' by concatenation, so that setting must end with a separator.
                If Vemitir Then

                    reporte.Load(rpath & "factura-pagoparcialcfdi40.rpt")

                Else
                    reporte.Load(rpath & "factura-pagoparcialcfdi40sintimbre.rpt")

                End If

                ' Copies are added so they can be named DataTable1 and DataTable1_1, the names
                ' SetDataSource matches against the report's tables, without renaming the tables
                ' built above.
                Dim ds As New DataSet
                Dim dt1 As New DataTable
                dt1 = dta.Copy
                dt1.TableName = "DataTable1"
                ds.Tables.Add(dt1)

                Dim d2 As New DataTable
                d2 = dt.Copy
                d2.TableName = "DataTable1_1"
                ds.Tables.Add(d2)

                reporte.SetDataSource(ds)

                reporte.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString()) 'nombre empresa
                Dim pickdireccion As String = ResourceHelper.GetAppSetting("Nyx.Address").ToString() 'direccion empresa

                reporte.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())
                reporte.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString())
                reporte.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString()) 'ciudad
                reporte.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString()) 'estado
                reporte.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString())
                ' The issuing address's Descripcion fills both the name line and the address line
                ' of the expedition block.
                reporte.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                reporte.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                reporte.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                reporte.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                reporte.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                reporte.SetParameterValue("titcodigoexpedicion", lugarexpedicion)

                reporte.SetParameterValue("tittipodocumento", "Ingreso")
                reporte.SetParameterValue("titnumfacturaserie", serie) 'serie
                reporte.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString())
                reporte.SetParameterValue("titfecha", fecha) 'fecha emision
                reporte.SetParameterValue("titcodcomprobante", tipocomprobante)

                reporte.SetParameterValue("secnombrecliente", nombcte) 'cliente
                reporte.SetParameterValue("secrfc", rfccte) 'rfc cliente
                reporte.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Indicaciones) 'direccion cliente
                reporte.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre) 'ciudad cliente
                reporte.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre) 'estado cliente
                reporte.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal) 'CP cliente
                reporte.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen) 'Regimen fiscal


                reporte.SetParameterValue("seccodusocfdi", codusocfdi) 'Clave Uso CFDI

                ' The generic public RFC prints a fixed use description in place of the entry's
                ' NombreUsoCFDI.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    reporte.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal") 'Uso CFDI
                Else
                    reporte.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI) 'Uso CFDI
                End If

                reporte.SetParameterValue("seccodformapago", formapago) 'Clave de forma depago
                reporte.SetParameterValue("secmoneda", moneda)

                reporte.SetParameterValue("titcodrelacion", "")
                reporte.SetParameterValue("titnamerelacion", "")
                reporte.SetParameterValue("tituuid", "")
                reporte.SetParameterValue("titfacturarelacionada", "")

                ' cformapago takes the entry's FormaPago, while seccodformapago above uses the
                ' code read back from the XML.
                reporte.SetParameterValue("cformapago", comprobantesDAT.FormaPago)
                reporte.SetParameterValue("pieletras", Numalet.ToCardinal(total))
                reporte.SetParameterValue("piefechaemision", fecha) 'fehca de emision
                reporte.SetParameterValue("pienocertificado", nocer) 'numero de certificado
                reporte.SetParameterValue("piefoliofiscal", foliofiscal_2) 'folio fiscal
                reporte.SetParameterValue("piefechadecertificado", fectimbrado_2) 'fecha certificacion
                reporte.SetParameterValue("pienocertificadosat", certificadoSAT_2) 'numero de certificado SAT
                reporte.SetParameterValue("piecodmetododepago", metodopago) 'clave tipo pago
                reporte.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre) 'metodo pago
                reporte.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago) 'numcuenta
                reporte.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The printed original string is the one that was signed, not one rebuilt from the
                ' stamped XML.
                reporte.SetParameterValue("piecadenaorigina", xCadena) 'cadena original
                reporte.SetParameterValue("pieselloemisor", selloCFD_2) 'sellocfd
                reporte.SetParameterValue("piesellosat", selloSAT_2) 'sello sat


                reporte.SetParameterValue("pieSubtotal", subtotal)
                reporte.SetParameterValue("Piedescuento", Val(descuentocomprobante))
                reporte.SetParameterValue("Piedescuentoadicional", 0)
                reporte.SetParameterValue("pieiva", totaliva)
                reporte.SetParameterValue("pietotal", total)
                reporte.SetParameterValue("foliofac", folio)
                reporte.SetParameterValue("Observaciones", "")
                reporte.SetParameterValue("folioped", "")
                reporte.SetParameterValue("fechaped", "")

                ' ivagra is the TasaOCuota of the last Traslado read in the concept loop, passed
                ' as text.
                reporte.SetParameterValue("ivagra", pdf11)

                reporte.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' Str puts a leading space before positive numbers, so IdVenta 42 prints as "Docto
                ' 42".
                reporte.SetParameterValue("leyenda2", "Docto" & Str(comprobantesDAT.IdVenta))
                reporte.SetParameterValue("leyenda3", "")

                reporte.SetParameterValue("etsaldoant", 0)
                reporte.SetParameterValue("etimporte", 0)
                reporte.SetParameterValue("etsaldototal", 0)

                Dim encoderQr As New QrEncoder(ErrorCorrectionLevel.H)
                ' tt is built as Trim(Str(Val(total))): "116.00" becomes 116, then " 116", then
                ' "116". fe is the last eight characters of the Sello attribute read from the XML.
                Dim CadenaQR As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" +
                                                                foliofiscal_2 +
                                                                "&re=" + ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() +
                                                                "&rr=" + rfccte +
                                                                "&tt=" + Trim(Str(Val(total))) +
                                                                "&fe=" + Right(sellos, 8)

                ' Every value appended after id but the issuer RFC comes from the XML just read. Without a stamp,
                ' foliofiscal_2 is "", so the code still encodes, just without a UUID.
                Dim Qr As QrCode = encoderQr.Encode(CadenaQR)
                Dim rutaqr = ResourceHelper.GetAppSetting("APL.QRPath").ToString()
                Dim pathqr As String = rutaqr & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString & ".png"

                ' Each QR module is drawn 5 pixels wide with a two-module quiet zone, black on
                ' white, and error correction level H is set on the encoder.
                Dim rendererFinal As New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)

                ' FileMode.Create replaces any earlier image for the same RFC, series and folio;
                ' the report loads the picture from this path through picturepath.
                Using stream = New FileStream(pathqr, FileMode.Create)

                    rendererFinal.WriteToStream(Qr.Matrix, ImageFormat.Png, stream)

                End Using

                reporte.SetParameterValue("picturepath", pathqr) 'path del qrcode

                Dim pathPdf As Object = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()

                Dim g As Guid

                g = Guid.NewGuid()

                ' RutaPDF is the full export path and pdfn the bare file name stored in NombrePDF;
                ' both follow the same naming pattern.
                Dim RutaPDF As String = pathPdf & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"

                Dim pdfn As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"

                reporte.ExportToDisk(ExportFormatType.PortableDocFormat, RutaPDF)

                reporte.Close()
                reporte.Dispose()

                ' Timbre and NombreXML are set only when the document was stamped; without
                ' emission only NombrePDF changes on the entry.
                If Vemitir Then


                    Dim dt4 As New DataTable

                    dt4.Columns.Add("folio", Type.GetType("System.String"))
                    dt4.Columns.Add("serie", Type.GetType("System.String"))
                    dt4.Columns.Add("folioserie", Type.GetType("System.String"))
                    dt4.Columns.Add("fechafactura", Type.GetType("System.String"))
                    dt4.Columns.Add("uuidd", Type.GetType("System.String"))
                    dt4.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                    dt4.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                    dt4.Columns.Add("iva", Type.GetType("System.Decimal"))
                    dt4.Columns.Add("total", Type.GetType("System.Decimal"))
                    dt4.Columns.Add("filexml", Type.GetType("System.String"))
                    dt4.Columns.Add("filepdf", Type.GetType("System.String"))
                    dt4.Columns.Add("MONEDA", Type.GetType("System.String"))
                    dt4.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                    dt4.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                    dt4.Columns.Add("cMoneda", Type.GetType("System.String"))
                    dt4.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))


                    Dim filexml As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString & ".xml"

                    ' The row's discount is the last concept's Val(pdf7), and the exchange rate is
                    ' fixed at "1.0" with currency MXN.
                    dt4.Rows.Add((folio), (serie), (serie + folio.ToString), (fectimbrado_2), (foliofiscal_2), (subtotal), (Val(pdf7)), (totaliva), (total), filexml, pdfn, (moneda), "1.0", (metodopago), "MXN", "")
                    ' The UUID and stamp date from TimbreFiscalDigital are stored on the entry and
                    ' linked to it through its Id.
                    comprobantesDAT.Timbre = New Timbre With {.UUID = foliofiscal_2, .Fecha = fectimbrado_2, .IdComprobante = comprobantesDAT.Id}

                    comprobantesDAT.NombreXML = filexml
                End If

                comprobantesDAT.NombrePDF = pdfn

                ' The returned object is the argument itself, now carrying the file names and,
                ' when stamped, the timbre.
                Return comprobantesDAT

            Catch ex As Exception

                '-- SE CREA EL ARCHIVO BIT
                Dim RutaBit = ResourceHelper.GetAppSetting("APL.BITPath").ToString()

                ' Any failure ends here, including a refused stamp. The .bit file is overwritten
                ' with the message, and a new Exception carrying only that message is thrown, so
                ' the caller does not receive the original exception type or stack trace.
                Dim fsBit As StreamWriter = New StreamWriter(RutaBit & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".bit", False, Encoding.UTF8)
                fsBit.Write(ex.Message)
                fsBit.Close()
                Throw New Exception(ex.Message)
            End Try

        End Function

#End Region
    End Class

End Class
