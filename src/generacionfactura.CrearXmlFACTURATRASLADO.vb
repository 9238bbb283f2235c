' Builds, seals and stamps a transfer-type (T) CFDI from the deliveries of a transport order, then
' renders its PDF and QR image and records the stamp on the incoming entity. An in-memory
' Comprobante is filled from comprobantesDAT and Forden and written to disk by CreaXML.
' GetCadenaOriginal turns that file into the original chain using the configured XSLT, the chain
' is signed with the PFX key, and the sealed XML goes to the stamping web service. The stamped XML
' that comes back is parsed with VarXml to fill a Crystal Reports document. Every output file
' (unsigned and stamped XML, QR PNG, PDF, .bit log) is named "cfdi" + RFC + Serie + Folio, and
' paths, certificates, token and company data all come from application settings read through
' ResourceHelper.
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports LanleVio.facturaloplus
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports System.Web
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing
Imports Newtonsoft.Json

Partial Public Class generacionfactura

#Region "Clases"
    Partial Public Class clscfd
        ''' <summary>
        ''' Returns the same comprobantesDAT instance, typed as Object, with Timbre, NombreXML and
        ''' NombrePDF filled in. Forden is required even though it is Optional: its Entregas list
        ''' supplies the concepts, and a Nothing value fails on first access and comes out of the
        ''' Catch as a plain Exception.
        ''' </summary>
        Public Shared Function CrearXmlFACTURATRASLADO(ByVal comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ByVal ticket As Boolean = False, Optional ByVal Forden As Nyx.Entities.OrdenTransporte = Nothing) As Object
            ' Any failure below, including a rejection by the stamping service, ends in the Catch,
            ' which writes a .bit log and rethrows.
            Try
                Dim oComprobante = New Comprobante
                With oComprobante
                    ' Version comes from configuration, while the schema location and report file
                    ' used later are fixed to CFDI 4.0 (cfdv40.xsd, facturacfdi40.rpt).
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString
                    Dim fechaOriginal = comprobantesDAT.Fecha
                    ' Formatting to yyyy-MM-ddTHH:mm:ss and converting back drops fractional
                    ' seconds, so 10:15:30.750 becomes 10:15:30.
                    .Fecha = CDate(fechaOriginal.ToString("yyyy-MM-ddTHH:mm:ss"))
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    ' FormaPago and MetodoPago are marked as not specified, and currency, exchange
                    ' rate and place of issue are fixed here rather than taken from
                    ' comprobantesDAT.
                    .FormaPagoSpecified = False
                    .LugarExpedicion = 97000
                    .MetodoPagoSpecified = False
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    ' Type T marks the document as a transfer, which is why every amount set below
                    ' is zero.
                    .TipoDeComprobante = c_TipoDeComprobante.T
                    'datos del emisor
                    .Emisor = New ComprobanteEmisor() With {
                        .Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString,
                        .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString,
                        .RegimenFiscal = "601"
                    }
                    'datos del receptor
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor() With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial,
                            .UsoCFDI = c_UsoCFDI.S01,
                            .RegimenFiscalReceptor = "616",
                            .DomicilioFiscalReceptor = "97000"
                        }
                    Else
                        .Receptor = New ComprobanteReceptor() With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial,
                            .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                            .UsoCFDI = comprobantesDAT.UsoCFDI
                            }
                    End If

                    ' One concept per delivery: the array is sized to Entregas.Count, and an order
                    ' with no deliveries gives a zero-length array.
                    ReDim oComprobante.Conceptos(Forden.Entregas.Count - 1)
                    Dim i = 0
                    Dim Vvalue As Decimal = 0
                    Dim Subtotal As Decimal = 0
                    ' i is the write index into Conceptos and advances once per delivery, so array
                    ' slots follow the order of Forden.Entregas.
                    For Each c As Nyx.Entities.EntregaOrigen In Forden.Entregas
                        oComprobante.Conceptos(i) = New ComprobanteConcepto()
                        With oComprobante.Conceptos(i)
                            .Cantidad = c.Cantidad
                            .ClaveProdServ = c.CveProdServ
                            .Descripcion = c.Descripcion
                            ' Every concept uses unit H87; the parsing loop further down maps that
                            ' same code back to the label PIEZA for the report.
                            .ClaveUnidad = "H87" ' "PIEZA"
                            .ObjetoImp = c_ObjetoImp.Item01
                            .DescuentoSpecified = False
                            ' Unit value and amount are zero for a transfer, so quantity, product
                            ' key and description are the only data each concept carries.
                            .ValorUnitario = 0.0
                            .Importe = 0.0
                            i += 1
                        End With
                    Next

                    ' SubTotal and Total are set to zero to agree with the zero concept amounts.
                    .DescuentoSpecified = False
                    .SubTotal = 0
                    Dim vensubtotal As Decimal = FormatCurrency(Subtotal, 2)
                    Dim redsubtotal = Math.Round(Subtotal, 2, MidpointRounding.AwayFromZero)
                    Dim reddctos = Math.Round(Vvalue, 2, MidpointRounding.AwayFromZero)
                    .Total = 0
                    Dim venTotal As Decimal = FormatCurrency(redsubtotal + reddctos, 2)

                End With
                Dim rutaBIT As String
                rutaBIT = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' Name parts are joined with no separator, e.g. RFC AAA, serie T and folio 15 give
                ' cfdiAAAT15.xml. This first write happens before the certificate and seal exist;
                ' the same path is written again at each later stage.
                Dim rutaXMLSinTimbrar As String = Path.Combine(rutaBIT, "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Call CreaXML(oComprobante, rutaXMLSinTimbrar, True)
                'Signature
                'SELLO
                Dim certFile = New X509Certificate2
                Dim vcertificados As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString
                ' The public certificate is read from its own file, separate from the PFX used for
                ' signing, and its raw DER bytes become the base64 Certificado attribute.
                Dim bytescertificado As Byte() = ReadFile(vcertificados)
                certFile = New X509Certificate2(bytescertificado) 'Clave en tu certificado
                Dim certText As Object
                certText = Convert.ToBase64String(certFile.GetRawCertData()) 'extrae certificado
                oComprobante.Certificado = certText  'debe estar el certificado previamente!!
                ' NoCertificado comes from configuration, not from the loaded certificate, so the
                ' APL.CertNumber setting has to be kept in step with APL.CertFile.
                oComprobante.NoCertificado = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString

                Dim rutaXMLFechaCertif As String = Path.Combine(rutaBIT, "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                ' This rewrite matters because GetCadenaOriginal reads from disk: the chain is
                ' built from this version, which carries Certificado and NoCertificado but not yet
                ' Sello.
                Call CreaXML(oComprobante, rutaXMLFechaCertif, True) 'guarda la factura siN timbrar

                'creamos cadena original y sellamos CFD

                Dim XSLT_file As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString
                ' The original chain is the XSLT output over the saved XML. It is the exact text
                ' that gets signed, and it is also printed on the PDF.
                Dim CadenaOriginal As String = GetCadenaOriginal(rutaXMLFechaCertif, XSLT_file)
                'cadena original

                Dim certFil As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString
                Dim certPas As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString


                ' Exportable is needed because ExportParameters(True) below requires an exportable
                ' private key; without the flag the export throws.
                Dim certx = New X509Certificate2(certFil, certPas, X509KeyStorageFlags.Exportable) 'cargamos el certificado en formato PFX


                ' The cast expects the PFX key to be exposed as an RSACryptoServiceProvider. Its
                ' full parameters, private part included, are copied into a new provider, and that
                ' provider does the signing.
                Dim key = CType(certx.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
                Dim rsa = New System.Security.Cryptography.RSACryptoServiceProvider
                rsa.ImportParameters(key.ExportParameters(True))
                ' The seal is an RSA PKCS#1 v1.5 signature over the SHA-256 hash of the UTF-8
                ' chain, then base64-encoded.
                Dim msg As Byte() = rsa.SignData(System.Text.Encoding.UTF8.GetBytes(CadenaOriginal), "SHA256")
                Dim txtSellado = Convert.ToBase64String(msg)


                oComprobante.Sello = txtSellado  ' debe estar el sello previamente

                ' Third write of the same file, now with Sello. The stamping request is built from
                ' this file, so the seal has to be set before this call.
                Call CreaXML(oComprobante, rutaXMLFechaCertif, True)

                'Timbramos la factura
                ' GENERACION DEL XML Y CONTROL DE CADENAS
                ' creamos un objeto xmldocument para agregar atributos marcados por el sat pero que el
                ' .net no incluye corregimos aquí este detalle
                Dim xmldoc As XmlDocument = New XmlDocument ' y lo cargamos con la cadena del xml
                ' The file is reloaded so that xsi:schemaLocation can be added to the root after
                ' the seal is computed. It is then saved again, so the file on disk matches the
                ' XML text that is sent.
                xmldoc.Load(rutaXMLFechaCertif)
                Dim atributo As XmlAttribute = xmldoc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                atributo.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"
                xmldoc.DocumentElement.SetAttributeNode(atributo)
                xmldoc.Save(rutaXMLFechaCertif)
                'creamos la variable binaria filecontent para alojar al archivo convertido en byte()
                Dim filecontent() As Byte = System.Text.Encoding.UTF8.GetBytes(xmldoc.InnerXml)
                'convertimos el arreglo en base64string para enviarlo al sat
                Dim datobase64 As String
                datobase64 = Convert.ToBase64String(filecontent)
                Dim tokenfacturalo = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString 'token de facturalo +

                ' The stamping client receives the configured token and the InnerXml of the sealed
                ' document.
                Dim TimbradoSWClient As New facturaloplus.ServicioTimbradoWSPortTypeClient
                Dim respuestawstimbre As New facturaloplus.RespuestaTimbrado
                'enviasmos la informasion al ws facturalo+

                respuestawstimbre = TimbradoSWClient.timbrar(tokenfacturalo, xmldoc.InnerXml)
                ' APL.XMLPath is joined by plain concatenation, so it must end with a directory
                ' separator. The same holds for the BIT, RPT, QR and PDF paths used below.
                Dim rutaXMLCfdiTimbrado As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString
                Dim xmlDoc1 As XmlDocument
                'validamos respuesta del ws facturalo+
                If String.IsNullOrEmpty(respuestawstimbre.data) Then
                    ' An empty data field means the service returned no stamped XML, so its
                    ' message is written to the .bit file and thrown. The Catch then reopens the
                    ' same .bit file without append, so the file left on disk holds the PFX path
                    ' setting followed by that message.
                    Dim rutaBITError As String
                    rutaBITError = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                    Dim fsError1 As New StreamWriter(rutaBITError + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, System.Text.Encoding.UTF8)
                    fsError1.Write(respuestawstimbre.message)
                    fsError1.Write("Error")

                    fsError1.Close()
                    Throw New Exception(respuestawstimbre.message)
                End If

                ' creamos el objeto xmlDocument para almacenar el cfdi timbrado
                xmlDoc1 = New XmlDocument
                ' The stamped XML from data is saved under APL.XMLPath and then reloaded from that
                ' file, so the saved copy is what gets parsed for the report.
                xmlDoc1.LoadXml(respuestawstimbre.data)
                xmlDoc1.Save(rutaXMLCfdiTimbrado + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")

                'abrimos el archivo xml timbrado previamente
                Dim xmlDOCtimbrado As New XmlDocument
                xmlDOCtimbrado.Load(rutaXMLCfdiTimbrado + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")

                '==================================================================================================================================
                ' RESPUESTA WS Facturalo+                               RECEPCION DE DATOS PARA GUARDAR EN LA BASE DE DATOS
                '==================================================================================================================================

                ' Creamos un objeto XmlDocument para buscar nodos Xml timbrado
                Dim Xmldoctimbre As New XmlDocument

                ' Cargamos 
                Xmldoctimbre.Load(rutaXMLCfdiTimbrado + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml") 'TIMBRE FISCAL

                ' Each section below finds elements by qualified tag name, so the returned XML
                ' must use the cfdi prefix, and reads their attributes with VarXml. When several
                ' elements match, the last one's values are kept.
                Dim Nodo As XmlNodeList
                Dim elem As XmlElement
                Dim vcTipoDeComprobante As Object
                Dim vcSerie As Object
                Dim vcfolio As Object
                Dim vcFecha As Object
                Dim vcSello As Object
                Dim vcNoCertificado As Object
                Dim vcSubTotal As Object
                Dim vcTotal As Object
                Dim vcMoneda As Object
                Dim condicionesDePago As Object
                Dim vcFormaPago As Object
                Dim vcMetodoPago As Object
                Dim vcUsoCFDI As Object
                Dim vcExpLugar As Object
                Dim vvfVersion As Object
                Dim vcDescuento As Object
                ' datos del comprobante
                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:Comprobante")
                ' Defaults are empty strings, so any section missing from the stamped XML reaches
                ' the report as blanks rather than Nothing.
                vcTipoDeComprobante = ""
                vcSerie = ""
                vcfolio = ""
                vcFecha = ""
                vcSello = ""
                vcNoCertificado = ""
                vcSubTotal = ""
                vcTotal = ""
                vcMoneda = ""
                condicionesDePago = ""
                vcFormaPago = ""
                vcMetodoPago = ""
                vcUsoCFDI = ""
                vcExpLugar = ""
                vcDescuento = ""
                vvfVersion = ""
                If Nodo.Count > 0 Then
                    For Each elem In Nodo

                        vcTipoDeComprobante = VarXml(elem, "TipoDeComprobante")
                        vcSerie = VarXml(elem, "Serie")
                        vcfolio = VarXml(elem, "Folio")
                        vcFecha = VarXml(elem, "Fecha")
                        vcSello = VarXml(elem, "Sello")
                        vcNoCertificado = VarXml(elem, "NoCertificado")
                        vcSubTotal = VarXml(elem, "SubTotal")
                        vcDescuento = VarXml(elem, "Descuento")
                        vcTotal = VarXml(elem, "Total")
                        vcMoneda = VarXml(elem, "Moneda")
                        condicionesDePago = VarXml(elem, "condicionesDePago")
                        vcFormaPago = VarXml(elem, "FormaPago")
                        vcMetodoPago = VarXml(elem, "MetodoPago")
                        ' UsoCFDI read from the Comprobante element is overwritten in the Receptor
                        ' section, so the Receptor value is the one that reaches the report.
                        vcUsoCFDI = VarXml(elem, "UsoCFDI")
                        vcExpLugar = VarXml(elem, "LugarExpedicion")

                    Next
                End If
                'datos del emisor
                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:Emisor")
                Dim vemRfcEmisor As Object
                Dim vemNombreEmisor As Object
                Dim vemRegimenEmisor As String
                vemRfcEmisor = ""
                vemNombreEmisor = ""
                vemRegimenEmisor = ""
                If Nodo.Count > 0 Then
                    For Each elem In Nodo
                        vemRfcEmisor = VarXml(elem, "Rfc")
                        vemNombreEmisor = VarXml(elem, "Nombre")
                        vemRegimenEmisor = VarXml(elem, "RegimenFiscal")

                    Next
                End If
                'datos del receptor

                Dim vRfcReceptor As Object = ""
                Dim vNombreReceptor As Object = ""

                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:Receptor")
                If Nodo.Count > 0 Then
                    For Each elem In Nodo
                        vRfcReceptor = VarXml(elem, "Rfc")
                        vNombreReceptor = VarXml(elem, "Nombre")
                        vcUsoCFDI = VarXml(elem, "UsoCFDI")
                    Next
                End If

                'Impuestos
                Dim vTotalImpuestosTrasladados As Object = ""
                ' GetElementsByTagName returns every cfdi:Impuestos in document order, including
                ' any nested in concepts, and the loop keeps the last one. With no Impuestos node
                ' the value stays empty and Val turns it into 0 for the pieiva parameter.
                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:Impuestos")
                If Nodo.Count > 0 Then
                    For Each elem In Nodo
                        vTotalImpuestosTrasladados = VarXml(elem, "TotalImpuestosTrasladados")
                    Next
                End If


                'datos timbre fiscal
                Dim vUUID As Object = ""
                Dim vFechaTimbrado As Object = ""
                Dim vNoCertificadoSAT As Object = ""
                Dim vSelloCFD As Object = ""
                Dim vSelloSAT As Object = ""
                ' Only the children of the first cfdi:Complemento are scanned, and they are
                ' matched by local name, so the timbre element is found whatever prefix it
                ' carries. Like with no wildcard characters compares the whole name.
                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:Complemento")
                If Nodo.Count > 0 Then
                    For Each elem In Nodo.Item(0)
                        If elem.LocalName Like "TimbreFiscalDigital" Then
                            vUUID = VarXml(elem, "UUID")
                            vFechaTimbrado = VarXml(elem, "FechaTimbrado")
                            vNoCertificadoSAT = VarXml(elem, "NoCertificadoSAT")
                            vSelloCFD = VarXml(elem, "SelloCFD")
                            vSelloSAT = VarXml(elem, "SelloSAT")
                        End If
                    Next
                End If


                'datos relacionados
                Dim vvcTipoRel As Object = ""
                Dim vvcUuidFactura As Object = ""
                ' Relation type comes from each CfdiRelacionados node, but the inner loop always
                ' scans the first node's children, so the last CfdiRelacionado found there
                ' supplies the UUID.
                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:CfdiRelacionados")
                If Nodo.Count > 0 Then
                    For Each elem In Nodo
                        vvcTipoRel = VarXml(elem, "TipoRelacion")
                        For Each NodeCfdiRelacionado In Nodo.Item(0)
                            If NodeCfdiRelacionado.LocalName Like "CfdiRelacionado" Then
                                vvcUuidFactura = VarXml(NodeCfdiRelacionado, "UUID")
                            End If
                        Next

                    Next
                End If

                'conceptos

                Dim vvcClaveprodser = ""
                Dim vvcCantidad = ""
                Dim vvcClaveunidad = ""
                Dim vvcDescripcion = ""
                Dim vvcValorunitario = ""
                Dim vvcImporte = ""
                Dim vvcDescuento = ""
                Dim vvcImp_base = ""
                Dim vvcImp_impuesto = ""
                Dim vvcImp_tipofactor = ""
                Dim vvcImp_tasaocuota = ""
                Dim vvcImp_importe = ""
                ' These column names and types form the schema the report's table binds to. The
                ' values in Rows.Add below must follow this column order exactly.
                Dim tablaconceptos As New DataTable
                Dim vcconcepto As String = ""
                tablaconceptos.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                tablaconceptos.Columns.Add("cantidad", Type.GetType("System.String"))
                tablaconceptos.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                tablaconceptos.Columns.Add("Descripcion", Type.GetType("System.String"))
                tablaconceptos.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("Importe", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("Base", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("Impuesto", Type.GetType("System.String"))
                tablaconceptos.Columns.Add("TipoFactor", Type.GetType("System.String"))
                tablaconceptos.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("porDes", Type.GetType("System.Decimal"))
                tablaconceptos.Columns.Add("nombreunidad", Type.GetType("System.String"))
                Nodo = Xmldoctimbre.GetElementsByTagName("cfdi:Conceptos")
                If Nodo.Count > 0 Then
                    For Each elem In Nodo
                        If elem.LocalName Like "Conceptos" Then

                            Dim nParidadc As Integer = 0
                            ' Rows come from the children of the first cfdi:Conceptos node, one
                            ' row per concept in document order.
                            For Each NodoConcepto In Nodo.Item(0)
                                vvcClaveprodser = VarXml(NodoConcepto, "ClaveProdServ")
                                vvcCantidad = VarXml(NodoConcepto, "Cantidad")
                                vvcClaveunidad = VarXml(NodoConcepto, "ClaveUnidad")
                                vvcDescripcion = VarXml(NodoConcepto, "Descripcion")
                                vvcValorunitario = VarXml(NodoConcepto, "ValorUnitario")
                                vvcImporte = VarXml(NodoConcepto, "Importe")
                                vvcDescuento = VarXml(NodoConcepto, "Descuento")


                                nParidadc = nParidadc + 1
                                ' Unit H87 is labelled PIEZA and every other unit SERVICIO in the
                                ' nombreunidad column.
                                If vvcClaveunidad = "H87" Then
                                    vcconcepto = "PIEZA"
                                Else
                                    vcconcepto = "SERVICIO"
                                End If
                                ' ValorUnitario and Importe go through Convert.ToDecimal, while
                                ' discount and tax fields go through Val, so absent text becomes
                                ' 0. ImportecDesc is Importe minus discount, e.g. Importe 0 with
                                ' no Descuento gives 0, and porDes is always 0. The tax locals
                                ' keep their empty initial values, so Base, TasaOCuota and
                                ' iImporte come out as 0.
                                tablaconceptos.Rows.Add(vvcClaveprodser, vvcCantidad, vvcClaveunidad, vvcDescripcion, Convert.ToDecimal(vvcValorunitario), Convert.ToDecimal(vvcImporte), CDec(Val(vvcDescuento)), CDec(Val(vvcImp_base)), Val(vvcImp_impuesto), vvcImp_tipofactor, CDec(Val(vvcImp_tasaocuota)), CDec(Val(vvcImp_importe)), Convert.ToDecimal(vvcImporte) - CDec(Val(vvcDescuento)), 0, vcconcepto)
                            Next

                        End If
                    Next
                End If
                Dim reporteFactura As New ReportDocument
                Dim rutaRPT As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString

                ' The .rpt file name is appended directly to APL.RPTPath.
                reporteFactura.Load(rutaRPT + "facturacfdi40.rpt")
                Dim dsFactura As New DataSet
                Dim dt As New DataTable
                ' The concepts table is copied and renamed DataTable1, the table name the report's
                ' data source uses, before it goes into the DataSet.
                dt = tablaconceptos.Copy()
                dt.TableName = "DataTable1"
                dsFactura.Tables.Add(dt)
                reporteFactura.SetDataSource(dsFactura)
                ' Issuer header fields come from the same settings used for the XML Emisor, so the
                ' printed company name and RFC match the stamped ones.
                reporteFactura.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                reporteFactura.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                reporteFactura.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                reporteFactura.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString)
                reporteFactura.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString)
                reporteFactura.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)
                reporteFactura.SetParameterValue("titnombreexpide", "")
                reporteFactura.SetParameterValue("titdireccionexpide", "")
                reporteFactura.SetParameterValue("titciudadexpide", "")
                reporteFactura.SetParameterValue("titestadoexpide", "")
                reporteFactura.SetParameterValue("titcpexpide", "")
                ' Most parameters take values parsed from the stamped XML. Client address, regime
                ' name, payment names and account come from comprobantesDAT, so its Direccion,
                ' Ciudad and Estado must not be Nothing.
                reporteFactura.SetParameterValue("titcodigoexpedicion", vcExpLugar)

                reporteFactura.SetParameterValue("tittipodocumento", "Traslado")
                reporteFactura.SetParameterValue("titnumfacturaserie", vcSerie)
                reporteFactura.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                reporteFactura.SetParameterValue("titfecha", vcFecha)
                reporteFactura.SetParameterValue("titcodcomprobante", vcTipoDeComprobante)
                reporteFactura.SetParameterValue("secnombrecliente", vNombreReceptor)
                reporteFactura.SetParameterValue("secrfc", vRfcReceptor)
                reporteFactura.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                reporteFactura.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                reporteFactura.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                reporteFactura.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                reporteFactura.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen)
                reporteFactura.SetParameterValue("seccodusocfdi", vcUsoCFDI)

                reporteFactura.SetParameterValue("titcodrelacion", "")
                reporteFactura.SetParameterValue("titnamerelacion", "")
                reporteFactura.SetParameterValue("tituuid", "")
                reporteFactura.SetParameterValue("titfacturarelacionada", "")
                ' The fixed RFC shows "Por Definir" as the use name, pairing with the hardcoded
                ' UsoCFDI chosen for it in the XML.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    reporteFactura.SetParameterValue("secnombreusocfdi", "Por Definir")
                Else
                    reporteFactura.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If
                reporteFactura.SetParameterValue("seccodformapago", vcFormaPago)
                reporteFactura.SetParameterValue("secmoneda", vcMoneda)
                reporteFactura.SetParameterValue("cformapago", comprobantesDAT.FormaPago)

                ' The amount in words is built from the Total text read back from the stamped XML,
                ' with "Son " in front.
                reporteFactura.SetParameterValue("pieletras", "Son " + Numalet.ToCardinal(vcTotal))
                reporteFactura.SetParameterValue("piefechaemision", vcFecha)
                reporteFactura.SetParameterValue("pienocertificado", vcNoCertificado)
                reporteFactura.SetParameterValue("piefoliofiscal", vUUID)
                reporteFactura.SetParameterValue("piefechadecertificado", vFechaTimbrado)
                reporteFactura.SetParameterValue("pienocertificadosat", vNoCertificadoSAT)
                reporteFactura.SetParameterValue("piecodmetododepago", vcMetodoPago)
                reporteFactura.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                reporteFactura.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                reporteFactura.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The printed chain is the one computed before stamping, not one rebuilt from the
                ' stamped XML.
                reporteFactura.SetParameterValue("piecadenaorigina", CadenaOriginal)
                reporteFactura.SetParameterValue("pieselloemisor", vSelloCFD)
                reporteFactura.SetParameterValue("piesellosat", vSelloSAT)
                reporteFactura.SetParameterValue("pieSubtotal", vcSubTotal)
                ' Val turns a missing discount or tax attribute into 0 for these numeric
                ' parameters.
                reporteFactura.SetParameterValue("Piedescuento", Val(vcDescuento))
                reporteFactura.SetParameterValue("pieiva", Val(vTotalImpuestosTrasladados))
                reporteFactura.SetParameterValue("pietotal", vcTotal)
                reporteFactura.SetParameterValue("foliofac", vcfolio)
                reporteFactura.SetParameterValue("Observaciones", "")
                reporteFactura.SetParameterValue("folioped", "")
                reporteFactura.SetParameterValue("fechaped", "")
                ' ivagra receives the tax-rate local, which no code here assigns, so the report
                ' gets an empty string.
                reporteFactura.SetParameterValue("ivagra", vvcImp_tasaocuota)

                reporteFactura.SetParameterValue("Leyenda1", "Traslado")
                ' Str puts a leading space before non-negative numbers, so IdVenta 15 gives "Docto
                ' 15".
                reporteFactura.SetParameterValue("leyenda2", "Docto" & Str(comprobantesDAT.IdVenta))

                Dim PDFKey = Zeion.Helpers.ResourceHelper.GetAppSetting("CFD.PDFFormByKey").ToString
                ' leyenda3 is the CFD.PDFFormByKey prefix plus the base64 of the receiver RFC and
                ' serie joined by a colon. For example, receiver ABC and serie T give ABC:T, which
                ' encodes as QUJDOlQ=.
                Dim dataFromBase64 As String = vRfcReceptor + ":" + vcSerie
                Dim dataAsBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(dataFromBase64)
                Dim base64 As String = Convert.ToBase64String(dataAsBytes)
                Dim linkFromBase64 As String = PDFKey + base64

                reporteFactura.SetParameterValue("leyenda3", linkFromBase64)
                ' Level H is the highest QR error-correction level, so the printed code tolerates
                ' more damage at the cost of a denser symbol.
                Dim codificadorQR As QrEncoder = New QrEncoder(ErrorCorrectionLevel.H)
                Dim codigoQR As QrCode

                ' The verification text uses the stamp UUID, both RFCs, the total and the last 8
                ' characters of the issuer's sello. Str puts a leading space before non-negative
                ' numbers, which Trim removes, so a total of 0 contributes "0".
                Dim qrtext As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + vUUID + "&re=" + Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString + "&rr=" + vRfcReceptor + "&tt=" + Trim(Str(Val(vcTotal))) + "&fe=" + Trim(Right(vcSello, 8)) 'recupera los ultimos 8 caracteres del sello
                codigoQR = codificadorQR.Encode(qrtext)

                Dim rutaQR As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString
                Dim Fileqr As String = rutaQR + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".png"
                ' Each QR module is drawn 5 pixels square, black on white, with a 2-module quiet
                ' zone around the symbol.
                Dim renderer As GraphicsRenderer = New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)
                ' The Using block closes the PNG before picturepath is handed to the report, so
                ' the export reads a complete file.
                Using stream As FileStream = New FileStream(Fileqr, FileMode.Create)
                    renderer.WriteToStream(codigoQR.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using
                reporteFactura.SetParameterValue("picturepath", Fileqr)

                Dim rutapdf As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString
                ' The PDF is written under APL.PDFPath with the same base name as the XML. The
                ' entity receives only the bare name from namepdffile.
                Dim pdffile As String = rutapdf & "cfdi" & comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString & ".pdf"
                Dim namepdffile = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".pdf"
                reporteFactura.ExportToDisk(CrystalDecisions.[Shared].ExportFormatType.[PortableDocFormat], pdffile)
                ' Close and Dispose release the loaded report once the PDF is on disk.
                reporteFactura.Close()
                reporteFactura.Dispose()

                Dim tablaDocFact As New DataTable
                tablaDocFact.Columns.Add("folio", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("serie", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("folioserie", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("fechafactura", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("uuidd", Type.GetType("System.String"))

                tablaDocFact.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                tablaDocFact.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                tablaDocFact.Columns.Add("iva", Type.GetType("System.Decimal"))
                tablaDocFact.Columns.Add("total", Type.GetType("System.Decimal"))
                tablaDocFact.Columns.Add("filexml", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("filepdf", Type.GetType("System.String"))

                tablaDocFact.Columns.Add("MONEDA", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))

                tablaDocFact.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                tablaDocFact.Columns.Add("cMoneda", Type.GetType("System.String"))

                tablaDocFact.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))

                Dim namexmlfile = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml"

                tablaDocFact.Rows.Add(vcfolio, vcSerie, vcSerie + vcfolio.ToString, vFechaTimbrado, vUUID, Val(vcSubTotal), Val(vvcDescuento), Val(vTotalImpuestosTrasladados), Val(vcTotal), namexmlfile, namepdffile, vcMoneda, "1.0", vcMetodoPago, "MXN", "")
                ' The timbre takes UUID and FechaTimbrado from the stamped XML and points back to
                ' comprobantesDAT.Id.
                comprobantesDAT.Timbre = New Nyx.Entities.Timbre() With {
                    .UUID = vUUID,
                    .Fecha = vFechaTimbrado,
                    .IdComprobante = comprobantesDAT.Id
                }
                ' NombreXML and NombrePDF hold file names without directories; the folders are set
                ' by the XML and PDF path settings.
                comprobantesDAT.NombreXML = namexmlfile
                comprobantesDAT.NombrePDF = namepdffile

                ' The caller gets back the entity it passed in, now carrying the stamp and file
                ' names.
                Return comprobantesDAT
            Catch ex As Exception
                Dim rutaBITError As String
                rutaBITError = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' The .bit log is overwritten, not appended, and holds the APL.PFXFile setting
                ' followed by the exception message. If RFC, Serie or Folio is Nothing, building
                ' this path throws from inside the Catch itself.
                Dim fsError1 As New StreamWriter(rutaBITError + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, System.Text.Encoding.UTF8)
                fsError1.Write(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString)
                fsError1.Write(ex.Message)
                fsError1.Close()
                ' The new Exception carries only the message text of the failure.
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

#End Region

End Class
