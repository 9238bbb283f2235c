' Builds an electronic invoice (CFDI) from an EmisionComprobante with one concept described as
' "Anticipo", signs it, optionally has it stamped by the remote service, and renders it to PDF
' with a QR code. The comprobante object is serialized through CreaXML to one file under
' APL.BITPath three times: bare, with the certificate fields, and with the seal. The cadena
' original is derived from that saved file by GetCadenaOriginal, so the file must be written
' before signing. When Vemitir is true the signed XML is sent to the stamping client and the reply
' is saved under APL.XMLPath; otherwise the unstamped signed file is reused. The chosen file is
' read back with VarXml into locals and a concept DataTable that feed the Crystal report, and the
' caller's object is returned with its file names set, plus the Timbre when stamped. Any failure
' writes the exception message to a .bit file and rethrows a new exception that carries only that
' message.
Imports LanleVio.facturaloplus
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports Nyx.Entities.Caja
Imports Nyx.Entities.Distribucion
Imports System.ServiceModel
Imports Nyx.Entities.Politicas
Imports Nyx.Entities
Imports Nyx.Entities.Common
Imports CrystalDecisions.CrystalReports.Engine
Imports Gma.QrCodeNet.Encoding
Imports CrystalDecisions.Shared
Imports System.Drawing

Partial Public Class generacionfactura
    Partial Public Class clscfd

        ''' <summary>
        ''' Vemitir chooses between stamping (real XML path, stamped report, Timbre filled) and a
        ''' local-only run that reads back the unstamped signed file and uses the watermark report.
        ''' ticket only changes the report file when Vemitir is true. Returns the same
        ''' comprobantesDAT instance it received, mutated.
        ''' </summary>
        Public Shared Function CrearXmlFACTURAANTICIPO33(ByVal comprobantesDAT As EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ticket As Boolean = False)

            ' Every step below shares one Try, so a failure anywhere (configuration, certificate,
            ' service, report, file I/O) ends in the Catch at the bottom.
            Try
                Dim comprobante As New LanleVio.Comprobante
                With comprobante
                    ' The CFDI version comes from configuration, and the same setting is later
                    ' shown on the report as titversion.
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString
                    Dim dfechafac = comprobantesDAT.Fecha
                    Dim sfechafac As Date
                    sfechafac = dfechafac
                    ' Formatting to whole seconds and parsing back drops any fraction of a second,
                    ' e.g. 10:15:30.456 becomes 10:15:30, so the serialized Fecha carries no
                    ' milliseconds.
                    .Fecha = CDate(sfechafac.ToString("yyyy-MM-ddTHH:mm:ss"))
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    ' By the XmlSerializer convention, a Specified flag set to True makes the
                    ' matching attribute appear in the output; FormaPago and MetodoPago are always
                    ' emitted.
                    .FormaPagoSpecified = True
                    .FormaPago = comprobantesDAT.FormaPagoEnum
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = True
                    .MetodoPago = comprobantesDAT.MetodoPago
                    ' Descuento is given a value here, but DescuentoSpecified is set to False
                    ' further down, so no comprobante-level discount attribute is written.
                    .Descuento = "0.00"
                    ' Currency and exchange rate are fixed; the input's currency fields are not
                    ' consulted.
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"

                    'Tagemisor'
                    .Emisor = New ComprobanteEmisor With {
                        .Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString,
                        .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString,
                        .RegimenFiscal = "0"
                      }
                    ' Only a receiver whose RFC equals this fixed value gets UsoCFDI P01 instead
                    ' of the caller's UsoCFDI. The same comparison later picks the "Por Definir"
                    ' label on the report.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor With {.Rfc = comprobantesDAT.RFC,
             .Nombre = comprobantesDAT.RazonSocial,
             .UsoCFDI = c_UsoCFDI.P01}
                    Else
                        .Receptor = New ComprobanteReceptor With {.Rfc = comprobantesDAT.RFC,
             .Nombre = comprobantesDAT.RazonSocial,
             .UsoCFDI = comprobantesDAT.UsoCFDI}

                    End If


                    '...Conceptos
                    ReDim comprobante.Conceptos(comprobantesDAT.Conceptos.Count - 1)
                    ' iconc stays 0 throughout, because exactly one concept is built.
                    Dim iconc As Integer = 0
                    ' Running totals of tax and base that later become the comprobante-level
                    ' Impuestos, SubTotal and Total.
                    Dim sIvaVenta As Decimal = 0
                    Dim sSubtotal As Decimal = 0

                    ' The array is resized to one slot, so the XML always holds a single concept
                    ' whatever the length of comprobantesDAT.Conceptos.
                    ReDim comprobante.Conceptos(0)
                    comprobante.Conceptos(iconc) = New ComprobanteConcepto
                    comprobante.Conceptos(iconc).Cantidad = 1
                    ' Fixed product/service key for the single concept; the input concepts' keys
                    ' are not used.
                    comprobante.Conceptos(iconc).ClaveProdServ = "84111506"

                    comprobante.Conceptos(iconc).Descripcion = "Anticipo"
                    ' The unit key "ACT" is what the report loop below maps to the unit name
                    ' "ACTIVIDAD", since it is not "H87".
                    comprobante.Conceptos(iconc).ClaveUnidad = "ACT"
                    comprobante.Conceptos(iconc).DescuentoSpecified = False

                    ' Importe is treated as tax-inclusive: the unit value is Importe / (1 + rate),
                    ' divided by the quantity 1, at 6 decimals. For example, Importe 116 and rate
                    ' 0.16 give 100.000000; Importe 100 gives 86.206897.
                    comprobante.Conceptos(iconc).ValorUnitario = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1) / 1), 6, TriState.True, TriState.True, TriState.UseDefault)
                    ' Importe equals ValorUnitario because the quantity is 1, and it is also used
                    ' as the tax Base below.
                    comprobante.Conceptos(iconc).Importe = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True, TriState.UseDefault)

                    '...Impuesto IVA
                    comprobante.Conceptos(iconc).Impuestos = New ComprobanteConceptoImpuestos With {
                        .Traslados = {New ComprobanteConceptoImpuestosTraslado() With {
                         .Base = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6, TriState.True, TriState.True, TriState.UseDefault),
                         .ImporteSpecified = True,
                         .Importe = FormatCurrency(comprobantesDAT.Importe - comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1), 6, TriState.True, TriState.True, TriState.UseDefault),
                         .TasaOCuotaSpecified = True,
                         .TasaOCuota = FormatCurrency((comprobantesDAT.PorcentajeImpuesto), 6, TriState.True, TriState.True, TriState.UseDefault),
                         .Impuesto = c_Impuesto.Item002
                     }}
                        }
                    ' The tax is Importe minus the untaxed base, kept at full precision. Importe
                    ' 100 at 0.16 gives 13.793103…, which rounds to 13.79 only when formatted.
                    sIvaVenta += (comprobantesDAT.Importe - comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))
                    ' Algebraically this is Importe minus the tax, i.e. the same untaxed base,
                    ' e.g. 86.206896… for Importe 100 at 0.16.
                    sSubtotal += (comprobantesDAT.Importe - (comprobantesDAT.Importe - comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                    ' A single comprobante-level transfer mirrors the concept's tax, with the
                    ' total rounded to 2 decimals and TipoFactor set to Tasa.
                    comprobante.Impuestos = New ComprobanteImpuestos With {
                        .Traslados = {New ComprobanteImpuestosTraslado With {.Impuesto = c_Impuesto.Item002, .TasaOCuotaSpecified = True, .ImporteSpecified = True,
                                                                           .TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault),
                                                                           .Importe = FormatCurrency((sIvaVenta), 2, TriState.True, TriState.True, TriState.UseDefault),
                                                                           .TipoFactor = c_TipoFactor.Tasa
                          }}}


                    ' The total transferred tax is written with 2 decimals, while the
                    ' concept-level values keep 6 decimals.
                    comprobante.Impuestos.TotalImpuestosTrasladadosSpecified = True
                    comprobante.Impuestos.TotalImpuestosTrasladados = FormatCurrency(sIvaVenta, 2, TriState.True, TriState.True, TriState.UseDefault)

                    comprobante.DescuentoSpecified = False
                    ' SubTotal and Total are rounded separately from unrounded sums. Importe 100
                    ' at 0.16 gives SubTotal 86.21, tax 13.79 and Total 100.00, so Total always
                    ' returns to the input Importe.
                    comprobante.SubTotal = FormatCurrency(sSubtotal, 2, TriState.True, TriState.True, TriState.UseDefault)
                    comprobante.Total = FormatCurrency(sSubtotal + sIvaVenta, 2, TriState.True, TriState.True, TriState.UseDefault)
                End With

                'folder donde se guardara el xml cfdi 

                Dim bitpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' The file name is "cfdi" + RFC + Serie + Folio. The same pattern is rebuilt for
                ' every path below, so two runs with the same RFC, Serie and Folio overwrite each
                ' other's files.
                Dim sVFilePath As String = System.IO.Path.Combine(bitpath, "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                ' First write of the unsigned XML, before any certificate data is set.
                CreaXML(comprobante, sVFilePath, True)

                'obtiene el certificado
                Dim cert As New X509Certificate2
                Dim digCertPath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString
                ' The certificate file is read as raw bytes and loaded as an X509Certificate2, and
                ' its base64 DER goes into the Certificado attribute.
                Dim derBuffer As Byte() = ReadFile(digCertPath)
                cert = New X509Certificate2(derBuffer)
                comprobante.Certificado = Convert.ToBase64String(cert.GetRawCertData())
                'obtiene numero de certificado
                Dim numCertificado = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString
                ' NoCertificado is taken from configuration, not read from the loaded certificate,
                ' so the two settings must describe the same certificate.
                comprobante.NoCertificado = numCertificado
                'folder donde se guardara el xml cfdi CADENA ORIGINAL'
                Dim xmlORIGINAL As String = System.IO.Path.Combine(bitpath, "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")

                ' xmlORIGINAL is the same path as sVFilePath. This rewrite replaces the bare file
                ' so that the certificate fields are present when the cadena original is derived
                ' from it.
                CreaXML(comprobante, xmlORIGINAL, True)
                'obtiene la cadena original
                Dim xsltPath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString
                ' The cadena original is produced from the saved file and the configured XSLT, so
                ' this step must come after the write above and before signing.
                Dim sCadenaOriginal As String = GetCadenaOriginal(xmlORIGINAL, xsltPath)

                'firma la factura con el certificado
                Dim certPath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString
                Dim certPwd As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString
                ' The Exportable flag is needed because ExportParameters(True) below asks for the
                ' private key material.
                Dim miCertificado As New X509Certificate2(certPath, certPwd, X509KeyStorageFlags.Exportable)
                Dim miLlavePrivada As RSACryptoServiceProvider = miCertificado.PrivateKey
                Dim nuevaLlavePrivada As New RSACryptoServiceProvider()
                ' Copying the key parameters into a freshly created provider lets SignData use
                ' SHA256 regardless of the provider the PFX key was loaded into.
                nuevaLlavePrivada.ImportParameters(miLlavePrivada.ExportParameters(True))

                ' The UTF-8 bytes of the cadena original are signed with RSA and SHA256, and the
                ' base64 result becomes the Sello attribute.
                Dim bDatos As Byte() = nuevaLlavePrivada.SignData(Encoding.UTF8.GetBytes(sCadenaOriginal), "SHA256")
                Dim firmado As String = Convert.ToBase64String(bDatos)

                'lo graba como un atributo Sello en el xml
                comprobante.Sello = firmado

                ' Third write: the file now carries the seal and is the version that is sent or
                ' read back.
                CreaXML(comprobante, xmlORIGINAL, True)
                'Agrega el atributo schemaLocation del esquema CFDI
                Dim xdoc As New XmlDocument
                ' The schemaLocation attribute is added only after sealing, so it is not in the
                ' file the cadena original was taken from.
                xdoc.Load(xmlORIGINAL)
                Dim att As XmlAttribute = xdoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                att.Value = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
                ' SetAttributeNode places the xsi-namespaced schemaLocation on the root element,
                ' and the file is saved again with it.
                xdoc.DocumentElement.SetAttributeNode(att)
                xdoc.Save(xmlORIGINAL)

                Dim sBase64 As String
                Dim arrByte As Byte()

                arrByte = System.Text.Encoding.UTF8.GetBytes(xdoc.InnerXml)
                sBase64 = Convert.ToBase64String(arrByte)

                'llama al servicio para timbrar'

                'Se toma los datos del pac'

                Dim tokenfacturalo As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString
                ' The service client is created whether or not stamping happens; only the timbrar
                ' call below depends on Vemitir.
                Dim servicio As New ServicioTimbradoWSPortTypeClient

                Dim respuesta = New RespuestaTimbrado
                'ruta del archivo xml
                Dim archivoxml = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString

                ' Stamping branch: sends the configured token and the signed XML text, then saves
                ' the returned XML under APL.XMLPath with the same cfdi file name.
                If Vemitir = True Then

                    respuesta = servicio.timbrar(tokenfacturalo, xdoc.InnerXml)

                    Dim xmlDoc As New XmlDocument

                    ' respuesta.data must be well-formed XML; anything else makes LoadXml throw
                    ' and the whole run falls into the Catch.
                    xmlDoc.LoadXml(respuesta.data)

                    ' APL.XMLPath is joined by plain concatenation, so the setting must end with a
                    ' path separator.
                    xmlDoc.Save(archivoxml + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                    Dim xmlFacturaInit As New XmlDocument
                    xmlFacturaInit.Load(archivoxml + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Else
                    Dim xmlFacturaInit As New XmlDocument
                    ' This concatenation reaches the file written with Path.Combine only when
                    ' APL.BITPath ends with a separator.
                    xmlFacturaInit.Load(bitpath + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                End If


                ' xmlFactura is the document every report value is read from: the stamped reply
                ' when Vemitir is true, otherwise the locally signed file.
                Dim xmlFactura As New XmlDocument
                If Vemitir = True Then

                    xmlFactura.Load(archivoxml + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Else
                    xmlFactura.Load(bitpath + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")

                End If


                Dim nodelist As XmlNodeList
                Dim elem As XmlElement

                ' GetElementsByTagName matches the qualified name, so these lookups depend on the
                ' file using the "cfdi" prefix.
                nodelist = xmlFactura.GetElementsByTagName("cfdi:Comprobante")

                ' Every value starts as an empty string, so an element or attribute that is absent
                ' leaves "" for the report parameters.
                Dim tipocomprobante As Object = ""
                Dim SERIE As Object = ""
                Dim FOLIO As Object = ""
                Dim FECHA As Object = ""
                Dim SELLO As Object = ""
                Dim NOCERTIFICADO As Object = ""
                Dim SUBTOTAL As Object = ""
                Dim TOTAL As Object = ""
                Dim DESCUENTO As Object = ""
                Dim MONEDA As Object = ""
                Dim condicionespago As Object = ""
                Dim metododePago As Object = ""
                Dim usocfdi As Object = ""
                Dim FORMADEPAGO As Object = ""
                Dim LUGAREXPEDICION As Object = ""

                If nodelist.Count > 0 Then

                    ' If several elements match, the last one wins, because each pass overwrites
                    ' the same locals.
                    For Each elem In nodelist
                        tipocomprobante = VarXml(elem, "TipoDeComprobante")
                        SERIE = VarXml(elem, "Serie")
                        FOLIO = VarXml(elem, "Folio")
                        FECHA = VarXml(elem, "Fecha")
                        SELLO = VarXml(elem, "Sello")
                        NOCERTIFICADO = VarXml(elem, "NoCertificado")
                        SUBTOTAL = VarXml(elem, "SubTotal")
                        DESCUENTO = VarXml(elem, "Descuento")
                        TOTAL = VarXml(elem, "Total")
                        MONEDA = VarXml(elem, "Moneda")
                        condicionespago = VarXml(elem, "condicionesDePago")
                        FORMADEPAGO = VarXml(elem, "FormaPago")
                        metododePago = VarXml(elem, "MetodoPago")
                        usocfdi = VarXml(elem, "UsoCFDI")
                        LUGAREXPEDICION = VarXml(elem, "LugarExpedicion")
                    Next

                End If
                ' Issuer data shown on the report is read from the XML, not from configuration.
                nodelist = xmlFactura.GetElementsByTagName("cfdi:Emisor")
                Dim EMIRFC As Object = ""
                Dim Emirazonsocial As Object = ""
                Dim emiregimen As String = ""

                If nodelist.Count > 0 Then

                    For Each elem In nodelist
                        EMIRFC = VarXml(elem, "Rfc")
                        Emirazonsocial = VarXml(elem, "Nombre")
                        emiregimen = VarXml(elem, "RegimenFiscal")
                    Next

                End If
                Dim RECRFC As Object = ""
                Dim RECRazonSocial As Object = ""

                ' usocfdi is overwritten here, so the receiver's UsoCFDI replaces anything read
                ' from the root element.
                nodelist = xmlFactura.GetElementsByTagName("cfdi:Receptor")
                If nodelist.Count > 0 Then

                    For Each elem In nodelist
                        RECRFC = VarXml(elem, "Rfc")
                        RECRazonSocial = VarXml(elem, "Nombre")
                        usocfdi = VarXml(elem, "UsoCFDI")
                    Next

                End If
                Dim TotalImpuestosTrasladados As Object = ""
                ' The tag search covers the whole tree, so concept-level Impuestos elements match
                ' too; the loop keeps the value from the last match in document order.
                nodelist = xmlFactura.GetElementsByTagName("cfdi:Impuestos")
                If nodelist.Count > 0 Then

                    For Each elem In nodelist
                        TotalImpuestosTrasladados = VarXml(elem, "TotalImpuestosTrasladados")
                    Next

                End If
                Dim Timbre_UUID As Object = ""
                Dim Timbre_FechaTimbrado As Object = ""
                Dim Timbre_NoCertificadoSAT As Object = ""
                Dim Timbre_SelloCFD As Object = ""
                Dim Timbre_SelloSAT As Object = ""

                ' Only the first Complemento's children are scanned, and the stamp values are
                ' taken from the child whose local name is TimbreFiscalDigital. Without stamping
                ' there is no such child and the Timbre values stay empty.
                nodelist = xmlFactura.GetElementsByTagName("cfdi:Complemento")
                If nodelist.Count > 0 Then

                    For Each elem In nodelist.Item(0)
                        If (elem.LocalName Like "TimbreFiscalDigital") Then
                            Timbre_UUID = VarXml(elem, "UUID")
                            Timbre_FechaTimbrado = VarXml(elem, "FechaTimbrado")
                            Timbre_NoCertificadoSAT = VarXml(elem, "NoCertificadoSAT")
                            Timbre_SelloCFD = VarXml(elem, "SelloCFD")
                            Timbre_SelloSAT = VarXml(elem, "SelloSAT")

                        End If
                    Next

                End If

                'conceptos'
                Dim ClaveProdserv As String = ""
                Dim cantidad As String = ""
                Dim ClaveUnidad As String = ""
                Dim Descripcion As String = ""
                Dim ValorUnitario As String = ""
                Dim Importe As String = ""
                Dim DescuentoConcepto As String = ""
                Dim Base As String = ""
                Dim Impuesto As String = ""
                Dim TipoFactor As String = ""
                Dim TasaOCuota As String = ""
                Dim iImporte As String = ""

                ' Column names and types define the data the report expects. Text values read from
                ' the XML are converted to Decimal when each row is added.
                Dim dtDetalleConceptos As New DataTable
                Dim cunidad As String = ""
                With dtDetalleConceptos

                    .Columns.Add("ClaveProdser", Type.GetType("System.String"))
                    .Columns.Add("cantidad", Type.GetType("System.String"))
                    .Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                    .Columns.Add("Descripcion", Type.GetType("System.String"))
                    .Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                    .Columns.Add("Importe", Type.GetType("System.Decimal"))
                    .Columns.Add("Descuento", Type.GetType("System.Decimal"))
                    .Columns.Add("Base", Type.GetType("System.Decimal"))
                    .Columns.Add("Impuesto", Type.GetType("System.String"))
                    .Columns.Add("TipoFactor", Type.GetType("System.String"))
                    .Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                    .Columns.Add("iImporte", Type.GetType("System.Decimal"))
                    .Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                    .Columns.Add("porDes", Type.GetType("System.Decimal"))
                    .Columns.Add("nombreunidad", Type.GetType("System.String"))

                End With
                Dim i1 As Integer


                ' For each concept, i1 tracks its position among the Conceptos children so that
                ' its nested tax nodes can be reached by index.
                nodelist = xmlFactura.GetElementsByTagName("cfdi:Conceptos")
                If nodelist.Count > 0 Then

                    For Each elem In nodelist
                        If (elem.LocalName Like "Conceptos") Then
                            i1 = 0
                            For Each el In nodelist.Item(0)
                                ClaveProdserv = VarXml(el, "ClaveProdServ")
                                cantidad = VarXml(el, "Cantidad")
                                ClaveUnidad = VarXml(el, "ClaveUnidad")
                                Descripcion = VarXml(el, "Descripcion")
                                ValorUnitario = VarXml(el, "ValorUnitario")
                                Importe = VarXml(el, "Importe")
                                DescuentoConcepto = VarXml(el, "Descuento")

                                ' The path Concepto → first child → first child walks to the
                                ' transfer list. When a concept has several transfers, the last
                                ' one read fills Base, Impuesto, TipoFactor, TasaOCuota and
                                ' iImporte.
                                For Each eld In nodelist.Item(0).ChildNodes.Item(i1).ChildNodes.Item(0).ChildNodes.Item(0)
                                    Base = VarXml(eld, "Base")
                                    Impuesto = VarXml(eld, "Impuesto")
                                    TipoFactor = VarXml(eld, "TipoFactor")
                                    TasaOCuota = VarXml(eld, "TasaOCuota")
                                    iImporte = VarXml(eld, "Importe")
                                Next

                                i1 = i1 + 1
                                ' Only unit key "H87" is labelled "PIEZA"; every other key,
                                ' including the "ACT" set above, becomes "ACTIVIDAD".
                                If ClaveUnidad = "H87" Then
                                    cunidad = "PIEZA"
                                Else
                                    cunidad = "ACTIVIDAD"
                                End If
                                ' Val turns a missing or empty Descuento into 0, so ImportecDesc
                                ' is Importe less discount, e.g. "100.000000" with no discount
                                ' gives 100, and porDes is always 0. Convert.ToDecimal parses with
                                ' the current culture.
                                dtDetalleConceptos.Rows.Add(ClaveProdserv, cantidad, ClaveUnidad, Descripcion, Convert.ToDecimal(ValorUnitario), Convert.ToDecimal(Importe), Convert.ToDecimal(Val(DescuentoConcepto)), Convert.ToDecimal(Base), Impuesto, TipoFactor, Convert.ToDecimal(TasaOCuota), Convert.ToDecimal(iImporte), (Convert.ToDecimal(Importe) - Convert.ToDecimal(Val(DescuentoConcepto))), 0, cunidad)
                            Next
                            Dim porcentajedes As Decimal = Convert.ToDecimal(Val(DescuentoConcepto)) * 100 / Convert.ToDecimal(Importe)

                        End If
                    Next

                End If

                'inicia el reporte en crystal
                Dim Rptfactura As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim rptpath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString
                ' Report choice: facturaticket.rpt when stamping with ticket set,
                ' facturaAnticiponew.rpt when stamping without it, and facturamarkwater.rpt
                ' whenever Vemitir is false. APL.RPTPath must end with a separator.
                If Vemitir = True Then
                    If ticket = True Then
                        Rptfactura.Load(rptpath & "facturaticket.rpt")
                    Else
                        Rptfactura.Load(rptpath & "facturaAnticiponew.rpt")
                    End If
                Else
                    Rptfactura.Load(rptpath & "facturamarkwater.rpt")
                End If


                Dim ds As New DataSet
                Dim dtpdf As New DataTable
                dtpdf = dtDetalleConceptos.Copy
                ' The copied table is renamed DataTable1, the table name the report's data source
                ' is bound to.
                dtpdf.TableName = "DataTable1"
                ds.Tables.Add(dtpdf)

                Rptfactura.SetDataSource(ds)

                Rptfactura.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                Dim dir As String = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString
                Rptfactura.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                Rptfactura.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                Rptfactura.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString)
                Rptfactura.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString)
                Rptfactura.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)

                ' The issuing-place fields come from comprobantesDAT.FacturacionDir, the same
                ' address whose postal code became LugarExpedicion.
                Rptfactura.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                Rptfactura.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                Rptfactura.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                Rptfactura.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                Rptfactura.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                Rptfactura.SetParameterValue("titcodigoexpedicion", LUGAREXPEDICION)
                Rptfactura.SetParameterValue("tittipodocumento", "Ingreso")

                Rptfactura.SetParameterValue("titnumfacturaserie", SERIE)
                Rptfactura.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                Rptfactura.SetParameterValue("titfecha", FECHA)
                Rptfactura.SetParameterValue("titcodcomprobante", tipocomprobante)
                Rptfactura.SetParameterValue("secnombrecliente", RECRazonSocial)
                Rptfactura.SetParameterValue("secrfc", RECRFC)
                Rptfactura.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                Rptfactura.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                Rptfactura.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                Rptfactura.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                Rptfactura.SetParameterValue("seccodusocfdi", usocfdi)
                ' Same fixed-RFC test as when building the receiver, which keeps the label in line
                ' with the forced P01 use.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    Rptfactura.SetParameterValue("secnombreusocfdi", "Por Definir")
                Else
                    Rptfactura.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If


                Rptfactura.SetParameterValue("titcodrelacion", "")
                Rptfactura.SetParameterValue("titnamerelacion", "")
                Rptfactura.SetParameterValue("tituuid", "")
                Rptfactura.SetParameterValue("titfacturarelacionada", "")
                Rptfactura.SetParameterValue("seccodformapago", FORMADEPAGO)
                Rptfactura.SetParameterValue("secmoneda", MONEDA)
                Rptfactura.SetParameterValue("cformapago", comprobantesDAT.FormaPago)


                ' Total in words: the TOTAL attribute text is passed to Numalet.ToCardinal.
                Rptfactura.SetParameterValue("pieletras", Numalet.ToCardinal(TOTAL))

                Rptfactura.SetParameterValue("piefechaemision", FECHA)
                Rptfactura.SetParameterValue("pienocertificado", NOCERTIFICADO)


                Rptfactura.SetParameterValue("piefoliofiscal", Timbre_UUID)
                Rptfactura.SetParameterValue("piefechadecertificado", Timbre_FechaTimbrado)
                Rptfactura.SetParameterValue("pienocertificadosat", Timbre_NoCertificadoSAT)
                Rptfactura.SetParameterValue("piecodmetododepago", metododePago)
                Rptfactura.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                Rptfactura.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                Rptfactura.SetParameterValue("pieregimen", "General Ley de Personas Morales")


                Rptfactura.SetParameterValue("piecadenaorigina", sCadenaOriginal)
                Rptfactura.SetParameterValue("pieselloemisor", Timbre_SelloCFD)
                Rptfactura.SetParameterValue("piesellosat", Timbre_SelloSAT)


                Rptfactura.SetParameterValue("pieSubtotal", SUBTOTAL)
                Rptfactura.SetParameterValue("Piedescuento", Val(DESCUENTO))
                Rptfactura.SetParameterValue("pieiva", TotalImpuestosTrasladados)
                Rptfactura.SetParameterValue("pietotal", TOTAL)
                Rptfactura.SetParameterValue("foliofac", FOLIO)
                Rptfactura.SetParameterValue("Observaciones", "")
                Rptfactura.SetParameterValue("folioped", "")
                Rptfactura.SetParameterValue("fechaped", "")
                ' ivagra receives the TasaOCuota of the last transfer read in the concept loop.
                Rptfactura.SetParameterValue("ivagra", TasaOCuota)
                Rptfactura.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' Str reserves a leading sign space for non-negative numbers, so IdVenta 42 yields
                ' "Docto 42".
                Rptfactura.SetParameterValue("leyenda2", "Docto" + Str(comprobantesDAT.IdVenta))
                Rptfactura.SetParameterValue("leyenda3", "")

                ' Error-correction level H keeps the code readable even if part of the printed
                ' image is damaged.
                Dim qrcode = New QrEncoder(ErrorCorrectionLevel.H)

                ' The verification string joins the stamp UUID, issuer RFC, receiver RFC, total
                ' and the last 8 characters of the seal. Trim(Str(Val(TOTAL))) turns "116.00" into
                ' "116" by parsing the number and dropping Str's leading space.
                Dim qrstr As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" +
                Timbre_UUID + "&re=" + Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString + "&rr=" + RECRFC + "&tt=" + Trim(Str(Val(TOTAL))) + "&fe=" + Microsoft.VisualBasic.Right(SELLO, 8)

                Dim qrCodeImage = qrcode.Encode(qrstr)
                Dim qrpath = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString
                ' APL.QRPath is concatenated directly and must end with a separator.
                ' FileMode.Create below overwrites an earlier image with the same name.
                Dim imgpath As String = qrpath & "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".png"
                ' Each QR module is drawn 5 pixels wide with a quiet zone of two modules, black on
                ' white.
                Dim render = New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two),
                                                   Brushes.Black, Brushes.White)

                Using stream = New FileStream(imgpath, FileMode.Create)
                    render.WriteToStream(qrCodeImage.Matrix, Imaging.ImageFormat.Png, stream)
                End Using
                ' The report receives the image's file path, so the PNG must exist before the
                ' export below.
                Rptfactura.SetParameterValue("picturepath", imgpath)

                'exporta el pdf

                Dim pdfpath As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString

                ' pdffilename is the full disk path used for the export, while pdfnombre is only
                ' the bare name stored on the returned object.
                Dim pdffilename As String = pdfpath & "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"
                Dim pdfnombre As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".pdf"

                Rptfactura.ExportToDisk(ExportFormatType.PortableDocFormat, pdffilename)
                ' The report is closed and disposed only after a successful export.
                Rptfactura.Close()
                Rptfactura.Dispose()

                'datos' 

                If Vemitir = True Then
                    Dim dtinfo As New DataTable
                    dtinfo.Columns.Add("folio", Type.GetType("System.String"))
                    dtinfo.Columns.Add("serie", Type.GetType("System.String"))
                    dtinfo.Columns.Add("folioserie", Type.GetType("System.String"))
                    dtinfo.Columns.Add("fechafactura", Type.GetType("System.String"))
                    dtinfo.Columns.Add("uuidd", Type.GetType("System.String"))
                    dtinfo.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                    dtinfo.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                    dtinfo.Columns.Add("iva", Type.GetType("System.Decimal"))
                    dtinfo.Columns.Add("total", Type.GetType("System.Decimal"))
                    dtinfo.Columns.Add("filexml", Type.GetType("System.String"))
                    dtinfo.Columns.Add("filepdf", Type.GetType("System.String"))
                    dtinfo.Columns.Add("MONEDA", Type.GetType("System.String"))
                    dtinfo.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                    dtinfo.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                    dtinfo.Columns.Add("cMoneda", Type.GetType("System.String"))
                    dtinfo.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))


                    ' The XML name is stored only when stamping occurred, because only then does a
                    ' stamped file exist under APL.XMLPath.
                    Dim xmlfilename = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".xml"
                    dtinfo.Rows.Add(FOLIO, SERIE, SERIE + FOLIO.ToString, Timbre_FechaTimbrado, Timbre_UUID, SUBTOTAL, Val(DESCUENTO), TotalImpuestosTrasladados, TOTAL, xmlfilename, pdfnombre, MONEDA, "1.0", metododePago, "MXN", "")
                    ' The Timbre links the stamp's UUID and timestamp to the comprobante's Id.
                    comprobantesDAT.Timbre = New Timbre With {.UUID = Timbre_UUID,
      .Fecha = Timbre_FechaTimbrado, .IdComprobante = comprobantesDAT.Id}
                    'AGREGO EL NOMBRE DEL XML'
                    comprobantesDAT.NombreXML = xmlfilename
                End If

                ' NombrePDF is set in both modes, since a PDF is exported either way.
                comprobantesDAT.NombrePDF = pdfnombre

                Return comprobantesDAT
            Catch ex As Exception

                ' The error is logged beside the XML files as cfdi + RFC + Serie + Folio + ".bit".
                ' False means overwrite, so only the latest failure for a folio is kept.
                Dim bitpath As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                Dim objWriter As New System.IO.StreamWriter(bitpath + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, Encoding.UTF8)
                objWriter.Write(ex.Message)

                objWriter.Close()
                ' Only the message is carried on: callers see a plain Exception without the
                ' original type or stack trace.
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

End Class
