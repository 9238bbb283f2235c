' Produces a signed transfer-type CFDI for a transport order, with one concept per delivery, and
' its printed PDF. It builds a Comprobante from the header in comprobantesDAT and one concept per
' delivery in Forden.Entregas, then writes it to XML and adds the certificate. It derives the
' cadena original from the written file through an XSLT, signs it with the PFX private key and
' writes the Sello back. The signed file is reloaded and its attributes are read into strings and
' a DataTable. These feed a Crystal Reports layout, together with a QR image written to disk, and
' the report is exported to PDF, whose file name and the XML's are stored on the returned
' comprobantesDAT. Every file is named from RFC, Serie and Folio, so repeated calls with the same
' three values overwrite the same files, and any exception writes a .bit log and is rethrown.
Imports System
Imports System.IO
Imports System.Data
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Gma.QrCodeNet.Encoding
Imports System.ServiceModel
Imports System.Text
Imports Zeion.Helpers

Partial Public Class generacionfactura

    Partial Public Class clscfd
        ''' <summary>
        ''' Although optional, Forden must be supplied: its Entregas size the Conceptos array and
        ''' provide every line, so Nothing fails at the ReDim and ends in the Catch.
        ''' </summary>
        Public Shared Function CrearXmlFACTURATRASLADO2(ByVal comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ByVal ticket As Boolean = False, Optional ByVal Forden As Nyx.Entities.OrdenTransporte = Nothing)

            Try

                Dim oComprobante As New Comprobante


                With oComprobante
                    'INFORMACIÓN DEL COMPROBANTE
                    .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString
                    ' The T in the format string is a literal separator and HH gives a 24-hour
                    ' clock; no offset is written, so the local value of comprobantesDAT.Fecha is
                    ' used as it stands.
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    .FormaPagoSpecified = False
                    .LugarExpedicion = 97000
                    .MetodoPagoSpecified = False
                    .Descuento = "0.00"
                    .Moneda = c_Moneda.MXN
                    .TipoCambio = "1.00"
                    ' T marks a transfer voucher, which matches the Traslado labels printed in the
                    ' report further down.
                    .TipoDeComprobante = c_TipoDeComprobante.T

                    '''''''''''''''''''''''''''''''''''''''''''''''' EMISOR '''''''''''''''''''''''''''
                    .Emisor = New ComprobanteEmisor() With {
                        .Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString,
                        .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString,
                        .RegimenFiscal = 0
                    }

                    ' Validación para publico en general

                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        ' For RFC XAXX010101000 the receptor's UsoCFDI is forced to P01 whatever
                        ' comprobantesDAT.UsoCFDI holds; the same RFC test later chooses the
                        ' printed UsoCFDI name.
                        .Receptor = New ComprobanteReceptor With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial,
                            .UsoCFDI = c_UsoCFDI.P01
                        }
                    Else
                        .Receptor = New ComprobanteReceptor With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial,
                            .UsoCFDI = comprobantesDAT.UsoCFDI
                        }
                    End If
                    '''''''''''''''''''''''''''''''''''''''''''''' CONCEPTOS ''''''''''''''''''''''''''''''''''''
                    ReDim .Conceptos(Forden.Entregas.Count - 1)
                    ' in1 indexes Conceptos in step with the For Each, so array slots follow the
                    ' order of Entregas and in1 ends equal to Entregas.Count; an empty Entregas
                    ' leaves an empty array and zero totals.
                    Dim in1 As Integer = 0
                    Dim Total_Impuesto As Decimal = 0
                    Dim Total_SubImporte As Decimal = 0
                    For Each row As Nyx.Entities.EntregaOrigen In Forden.Entregas

                        .Conceptos(in1) = New ComprobanteConcepto()
                        .Conceptos(in1).Cantidad = row.Cantidad
                        .Conceptos(in1).ClaveProdServ = row.CveProdServ
                        .Conceptos(in1).Descripcion = row.Descripcion
                        .Conceptos(in1).ClaveUnidad = "H87"
                        .Conceptos(in1).DescuentoSpecified = False
                        .Conceptos(in1).ValorUnitario = row.costo
                        ' Importe is costo times Cantidad unrounded, while the tax node below and
                        ' the running totals use the FormatCurrency-rounded figure.
                        .Conceptos(in1).Importe = row.costo * row.Cantidad

                        ' Each concept carries one 16% IVA transfer. The expression x + x*0.16 - x
                        ' reduces to 0.16x: for costo 10.5 and Cantidad 3, x is 31.5 and the tax
                        ' is 5.04. FormatCurrency rounds to 6 decimals and returns a currency
                        ' string in the current culture, which is converted implicitly on
                        ' assignment.
                        .Conceptos(in1).Impuestos = New ComprobanteConceptoImpuestos With {
                            .Traslados = New ComprobanteConceptoImpuestosTraslado() {
                                New ComprobanteConceptoImpuestosTraslado With {
                                    .Base = FormatCurrency(row.costo * row.Cantidad, 6),
                                    .ImporteSpecified = True,
                                    .Importe = FormatCurrency((row.costo * row.Cantidad) + (row.costo * row.Cantidad) * 0.16 - (row.costo * row.Cantidad), 6),
                                    .TasaOCuotaSpecified = True,
                                    .TasaOCuota = FormatCurrency(0.16, 6),
                                    .Impuesto = c_Impuesto.Item002
                                }
                            }
                        }
                        ' The totals accumulate the same 6-decimal rounded strings converted back
                        ' to Decimal, so they equal the sum of the per-concept Base and Importe
                        ' values rather than one figure rounded at the end.
                        Total_Impuesto += FormatCurrency((row.costo * row.Cantidad) + (row.costo * row.Cantidad) * 0.16 - (row.costo * row.Cantidad), 6)
                        Total_SubImporte += FormatCurrency(row.costo * row.Cantidad, 6)

                        in1 += 1
                    Next
                    ' The document-level transfer repeats the 16% rate and rounds the accumulated
                    ' tax to 2 decimals; TotalImpuestosTrasladados gets the same rounding of the
                    ' same sum, so the two stay equal.
                    .Impuestos = New ComprobanteImpuestos With {
                        .Traslados = New ComprobanteImpuestosTraslado() {
                            New ComprobanteImpuestosTraslado With {
                                .Impuesto = c_Impuesto.Item002,
                                .TasaOCuotaSpecified = True, .ImporteSpecified = True,
                                .TasaOCuota = FormatCurrency(0.16, 6),
                                .Importe = FormatCurrency(Total_Impuesto, 2),
                                .TipoFactor = c_TipoFactor.Tasa
                            }
                        }
                    }
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(Total_Impuesto, 2)
                    .DescuentoSpecified = False
                    ' SubTotal receives the unrounded 6-decimal sum; only Total is assembled from
                    ' 2-decimal figures.
                    .SubTotal = Total_SubImporte
                    Dim total_final2 As Decimal = FormatCurrency(Total_SubImporte, 2)
                    ' Example: bases 31.5 and 12.345 give a subtotal of 43.845 and tax 5.04 +
                    ' 1.9752 = 7.0152; rounded away from zero these become 43.85 and 7.02, so
                    ' Total is 50.87 while SubTotal stays 43.845.
                    Dim redsubtotal As Decimal = Math.Round(Total_SubImporte, 2, MidpointRounding.AwayFromZero)
                    Dim redimpuesto As Decimal = Math.Round(Total_Impuesto, 2, MidpointRounding.AwayFromZero)
                    .Total = redsubtotal + redimpuesto
                    Dim redtotal As Decimal = FormatCurrency(redsubtotal + redimpuesto, 2)

                End With

                'guarda la ruta donde se guardara el XML
                Dim EnvioXML As String
                EnvioXML = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                Dim Origen As String
                ' This first write, before the certificate is attached, uses the prefix Repcfdi,
                ' which differs from destinoo's repcfdi only in letter case; on a case-insensitive
                ' file system both name the same file.
                Origen = Path.Combine(EnvioXML, "Repcfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                'guarda el XML
                CreaXML(oComprobante, Origen, True)

                ' Asignar certificado
                Dim Certificado As New X509Certificate2
                Dim Certifica = ResourceHelper.GetAppSetting("APL.CertFile").ToString
                ' The public certificate file is read as raw bytes and its DER content is
                ' Base64-encoded into Certificado; NoCertificado is taken from settings, not from
                ' the certificate.
                Dim Data() As Byte = ReadFile(Certifica)
                Certificado = New X509Certificate2(Data)
                oComprobante.Certificado = Convert.ToBase64String(Certificado.GetRawCertData)

                oComprobante.NoCertificado = ResourceHelper.GetAppSetting("APL.CertNumber").ToString

                Dim destinoo As String

                ' destinoo is the single file that receives the certificate, the Sello and the
                ' schemaLocation in turn, and it is the one reread for the report.
                destinoo = Path.Combine(EnvioXML, "repcfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                'Guardamos el XML con certificado
                CreaXML(oComprobante, destinoo, True)

                '****************************** FIRMAR Y GENERAR SELLO ***********************

                ' Obtener cadena original
                Dim xslt As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString
                ' The cadena original is derived from the file on disk, not from oComprobante, so it must
                ' run after the write that added Certificado and NoCertificado and before Sello is
                ' set. Moving this call, or any CreaXML call, changes the string being signed.
                Dim CadenaOriginal = GetCadenaOriginal(destinoo, xslt)


                ' Firmar cadena original con llave privada para obtener sello
                Dim SelloDigital As String
                Dim RutaArchivo = ResourceHelper.GetAppSetting("APL.PFXFile").ToString
                Dim Pass = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString
                ' The PFX must be loaded with Exportable so that ExportParameters(True) can read
                ' the private key; a wrong path or password throws here and ends in the Catch.
                Dim Certificadoo As New X509Certificate2(RutaArchivo, Pass, X509KeyStorageFlags.Exportable)
                ' DirectCast throws InvalidCastException if the PFX key is not held by an
                ' RSACryptoServiceProvider.
                Dim FirmaDigital As RSACryptoServiceProvider = DirectCast(Certificadoo.PrivateKey, RSACryptoServiceProvider)
                Dim Firma As New RSACryptoServiceProvider()
                ' The private parameters are copied into a new provider, and that new instance
                ' does the signing rather than the one tied to the certificate.
                Firma.ImportParameters(FirmaDigital.ExportParameters(True))
                ' SignData hashes the UTF-8 bytes of the cadena original with SHA-256 and signs
                ' the hash with PKCS#1 v1.5 padding; the Base64 of the signature becomes the
                ' Sello.
                Dim DataSello() As Byte = Firma.SignData(System.Text.Encoding.UTF8.GetBytes(CadenaOriginal), "SHA256")
                SelloDigital = Convert.ToBase64String(DataSello)

                ' Anexar sello al comprobante
                oComprobante.Sello = SelloDigital
                ' This third write adds Sello to the file that was signed. Sello is applied to
                ' oComprobante only after signing, so it is not part of the cadena original.
                CreaXML(oComprobante, destinoo, True)

                'carga el XML para agregar al namespace
                Dim doc As New XmlDocument
                doc.Load(destinoo)
                ' xsi:schemaLocation is added only after signing, by editing the saved file
                ' directly, so it was absent from the file the cadena original was taken from.
                Dim attr As XmlAttribute = doc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                attr.Value = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd"
                doc.DocumentElement.SetAttributeNode(attr)
                doc.Save(destinoo)

                Dim DestinoXML As String
                DestinoXML = ResourceHelper.GetAppSetting("APL.XMLPath").ToString

                Dim usuario As String = ResourceHelper.GetAppSetting("Facturacion.Usuario").ToString
                Dim clave As String = ResourceHelper.GetAppSetting("Facturacion.Password").ToString


                Dim elXML2 As XmlDocument
                elXML2 = New XmlDocument
                elXML2.Load(EnvioXML & "repcfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")

                Dim DocXML As New XmlDocument
                ' The reread path is built by plain concatenation, not Path.Combine, so it names
                ' destinoo only when the APL.BITPath setting ends with a directory separator.
                DocXML.Load(EnvioXML & "repcfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")


                Dim nodos As XmlNodeList

                Dim nodoXML As XmlElement
                ' Buscamos el valor del atributo que queremos obtener
                nodos = DocXML.GetElementsByTagName("cfdi:Comprobante")

                ' These strings receive attribute values read back from the saved XML, so the
                ' report prints what is in the file rather than the values held in oComprobante.
                Dim TipoComprobante As String = ""
                Dim serie As String = ""
                Dim folio As String = ""
                Dim FechaFactura As String = ""
                Dim Sello As String = ""
                Dim sercertificado As String = ""
                Dim subtotall As String = ""
                Dim TOTAL As String = ""
                Dim moneda As String = ""
                Dim condipago As String = ""
                Dim formapago As String = ""
                Dim metododepago As String = ""
                Dim UsoCFDI = ""
                Dim LugarExpedicion = ""
                Dim Descuento = ""


                ' GetElementsByTagName matches the qualified name, so these lookups depend on the
                ' file using the cfdi prefix. When several nodes match, each pass overwrites the
                ' variables and the last one wins; when none match they keep their initial empty
                ' values.
                If nodos.Count > 0 Then
                    For Each nodoXML In nodos
                        TipoComprobante = VarXml(nodoXML, "TipoDeComprobante")
                        serie = VarXml(nodoXML, "Serie")
                        folio = VarXml(nodoXML, "Folio")
                        FechaFactura = VarXml(nodoXML, "Fecha")
                        Sello = VarXml(nodoXML, "Sello")
                        sercertificado = VarXml(nodoXML, "NoCertificado")
                        subtotall = VarXml(nodoXML, "SubTotal")
                        Descuento = VarXml(nodoXML, "Descuento")
                        TOTAL = VarXml(nodoXML, "Total")
                        moneda = VarXml(nodoXML, "Moneda")
                        condipago = VarXml(nodoXML, "condicionesDePago")
                        formapago = VarXml(nodoXML, "FormaPago")
                        metododepago = VarXml(nodoXML, "MetodoPago")
                        UsoCFDI = VarXml(nodoXML, "UsoCFDI")
                        LugarExpedicion = VarXml(nodoXML, "LugarExpedicion")
                    Next
                End If

                nodos = DocXML.GetElementsByTagName("cfdi:Emisor")

                Dim rfc1 As String = ""
                Dim nombre1 As String = ""
                Dim regimen1 As String = ""
                If nodos.Count > 0 Then
                    For Each nodoXML In nodos
                        rfc1 = VarXml(nodoXML, "Rfc")
                        nombre1 = VarXml(nodoXML, "Nombre")
                        regimen1 = VarXml(nodoXML, "RegimenFiscal")
                    Next
                End If

                Dim nombre2 As String = ""
                Dim rfc2 As String = ""
                nodos = DocXML.GetElementsByTagName("cfdi:Receptor")
                If nodos.Count > 0 Then
                    For Each nodoXML In nodos
                        ' nombre2 receives the receptor's Nombre attribute and rfc2 its Rfc. The
                        ' QR code and the vault link below use rfc2. UsoCFDI read from the
                        ' Comprobante node above is replaced by the receptor's value.
                        nombre2 = VarXml(nodoXML, "Nombre")
                        rfc2 = VarXml(nodoXML, "Rfc")
                        UsoCFDI = VarXml(nodoXML, "UsoCFDI")
                    Next
                End If
                Dim TotalImpuestosTrasladados As String = ""
                'PARA IMPUESTOS
                nodos = DocXML.GetElementsByTagName("cfdi:Impuestos")
                ' The tag name also matches the cfdi:Impuestos inside each concept, which carries
                ' no TotalImpuestosTrasladados; because the loop keeps the last match, the result
                ' relies on the document-level node coming after the Conceptos in the file.
                If nodos.Count > 0 Then
                    For Each nodoXML In nodos
                        TotalImpuestosTrasladados = VarXml(nodoXML, "TotalImpuestosTrasladados")
                    Next
                End If

                Dim fechatimbre As String = ""
                Dim UUID As String = ""
                Dim nocertsat As String = ""
                Dim selloemisor As String = ""
                Dim sellosat As String = ""


                'Para el Timbre
                nodos = DocXML.GetElementsByTagName("cfdi:Complemento")
                ' Only the first Complemento is scanned, and only its TimbreFiscalDigital child
                ' supplies UUID and certification data; without that child these stay empty, and
                ' the empty UUID then reaches the printed folio and the QR URL.
                If nodos.Count > 0 Then
                    For Each nodoXML In nodos.Item(0)
                        ' With no wildcard characters in the pattern, Like acts as a whole-string
                        ' comparison of LocalName.
                        If (nodoXML.LocalName Like "TimbreFiscalDigital") Then
                            UUID = VarXml(nodoXML, "UUID")
                            fechatimbre = VarXml(nodoXML, "FechaTimbrado")
                            nocertsat = VarXml(nodoXML, "NoCertificadoSAT")
                            selloemisor = VarXml(nodoXML, "SelloCFD")
                            sellosat = VarXml(nodoXML, "SelloSAT")
                        End If
                    Next
                End If

                Dim TipoRelacion As String = ""
                Dim UUIDrelacion As String = ""
                ' Buscamos los nodos relacionados que queremos agrupar

                nodos = DocXML.GetElementsByTagName("cfdi:CfdiRelacionados")
                ' TipoRelacion is read from each CfdiRelacionados node, but the inner loop always
                ' walks the children of the first one, so UUIDrelacion ends as the UUID of that
                ' node's last CfdiRelacionado.
                If nodos.Count > 0 Then 'Hacer ciclo si tuviera varios relacionados
                    For Each nodoXML In nodos
                        TipoRelacion = VarXml(nodoXML, "TipoRelacion")

                        Dim a As String
                        For Each Relaciones As Object In nodos.Item(0)
                            If (Relaciones.LocalName Like "CfdiRelacionado") Then
                                Dim myRelacion As XmlElement = CType(Relaciones, XmlElement)
                                a = VarXml(myRelacion, "UUID")
                                Relaciones = myRelacion
                                UUIDrelacion = a
                            End If
                        Next
                    Next
                End If

                Dim ClaveProdser As String = ""
                Dim cantidad As String = ""
                Dim ClaveUnidad As String = ""
                Dim Descripcion As String = ""
                Dim ValorUnitario As String = ""
                Dim Importe As String = ""
                Dim DescuentoC As String = ""

                Dim base As String = ""
                Dim Impuesto As String = ""
                Dim TipoFactor As String = ""
                Dim TasaOCuota As String = ""
                Dim iImporte As String = ""

                'Para llenar datatable


                Dim dt As New DataTable
                Dim nombreunidad As String = ""
                ' Decimal columns accept only values that convert, which is why every numeric
                ' attribute passes through Convert.ToDecimal or Val in the Rows.Add below.
                dt.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                dt.Columns.Add("cantidad", Type.GetType("System.String"))
                dt.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                dt.Columns.Add("Descripcion", Type.GetType("System.String"))
                dt.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                dt.Columns.Add("Importe", Type.GetType("System.Decimal"))
                dt.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                dt.Columns.Add("Base", Type.GetType("System.Decimal"))
                dt.Columns.Add("Impuesto", Type.GetType("System.String"))
                dt.Columns.Add("TipoFactor", Type.GetType("System.String"))
                dt.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                dt.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                dt.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                dt.Columns.Add("porDes", Type.GetType("System.Decimal"))
                dt.Columns.Add("nombreunidad", Type.GetType("System.String"))

                nodos = DocXML.GetElementsByTagName("cfdi:Conceptos")
                If nodos.Count > 0 Then

                    ' Only the first cfdi:Conceptos node is walked, through nodos.Item(0), however
                    ' many the outer loop visits; each of its children is cast to XmlElement, so
                    ' it must contain only element children.
                    For Each nodoXML In nodos
                        If (nodoXML.LocalName Like "Conceptos") Then
                            Dim a As Integer = 0
                            For Each Conceptos As Object In nodos.Item(0)
                                Dim myRelacion As XmlElement = CType(Conceptos, XmlElement)
                                ClaveProdser = VarXml(myRelacion, "ClaveProdServ")
                                Conceptos = myRelacion
                                myRelacion = CType(Conceptos, XmlElement)
                                cantidad = VarXml(myRelacion, "Cantidad")
                                Conceptos = myRelacion
                                myRelacion = CType(Conceptos, XmlElement)
                                ClaveUnidad = VarXml(myRelacion, "ClaveUnidad")
                                Conceptos = myRelacion
                                myRelacion = CType(Conceptos, XmlElement)
                                Descripcion = VarXml(myRelacion, "Descripcion")
                                Conceptos = myRelacion
                                myRelacion = CType(Conceptos, XmlElement)
                                ValorUnitario = VarXml(myRelacion, "ValorUnitario")
                                Conceptos = myRelacion
                                myRelacion = CType(Conceptos, XmlElement)
                                Importe = VarXml(myRelacion, "Importe")
                                Conceptos = myRelacion
                                myRelacion = CType(Conceptos, XmlElement)
                                DescuentoC = VarXml(myRelacion, "Descuento")
                                Conceptos = myRelacion

                                ' a is the position of the current Concepto. The path through
                                ' ChildNodes(a), then its first child, then that child's first
                                ' child, assumes each Concepto's first child is Impuestos and that
                                ' node's first child is Traslados, as built above. Every Traslado
                                ' is read and the last one's values are kept; a Concepto without
                                ' that structure yields Nothing and the loop throws.
                                For Each iConceptos As Object In nodos.Item(0).ChildNodes.Item(a).ChildNodes.Item(0).ChildNodes.Item(0)
                                    myRelacion = CType(iConceptos, XmlElement)
                                    base = VarXml(myRelacion, "Base")
                                    iConceptos = myRelacion
                                    myRelacion = CType(iConceptos, XmlElement)
                                    Impuesto = VarXml(myRelacion, "Impuesto")
                                    iConceptos = myRelacion
                                    myRelacion = CType(iConceptos, XmlElement)
                                    TipoFactor = VarXml(myRelacion, "TipoFactor")
                                    iConceptos = myRelacion
                                    myRelacion = CType(iConceptos, XmlElement)
                                    TasaOCuota = VarXml(myRelacion, "TasaOCuota")
                                    iConceptos = myRelacion
                                    myRelacion = CType(iConceptos, XmlElement)
                                    iImporte = VarXml(myRelacion, "Importe")
                                    iConceptos = myRelacion
                                Next
                                ' a must advance exactly once per Concepto so the index path above
                                ' stays on the concept the outer loop is reading.
                                a = a + 1

                                ' Every concept built above uses ClaveUnidad H87, so this branch
                                ' prints PIEZA for them; any other key is labelled SERVICIO.
                                If ClaveUnidad = "H87" Then
                                    nombreunidad = "PIEZA"
                                Else
                                    nombreunidad = "SERVICIO"
                                End If

                                ' Val gives 0 for an empty string, so Descuento, Base and the tax
                                ' amounts default to zero. ValorUnitario and Importe go straight
                                ' to Convert.ToDecimal and must be present and numeric. Val turns
                                ' a tax code such as 002 into 2 before it is stored in the string
                                ' column. ImportecDesc is Importe less Descuento, so 31.5 with no
                                ' discount stays 31.5, and porDes is always 0.
                                dt.Rows.Add(ClaveProdser, cantidad, ClaveUnidad, Descripcion, Convert.ToDecimal(ValorUnitario), Convert.ToDecimal(Importe), Convert.ToDecimal(Val(DescuentoC)), Convert.ToDecimal(Val(base)), Val(Impuesto), TipoFactor, Convert.ToDecimal(Val(TasaOCuota)), Convert.ToDecimal(Val(iImporte)), Convert.ToDecimal(Importe) - Convert.ToDecimal(Val(DescuentoC)), 0, nombreunidad)
                            Next
                            Dim xi As Decimal
                            xi = 0
                        End If
                    Next
                End If

                Dim doctoReporte = New ReportDocument

                'Aquí todo lo necesario para mandar a imprimir la representación impresa
                Dim repor As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString

                ' The report path is concatenated, so APL.RPTPath must end with a directory
                ' separator; factura.rpt is the fixed layout name.
                doctoReporte.Load(repor & "factura.rpt")

                Dim ds As New DataSet
                Dim dtu As New DataTable

                dtu = dt.Copy

                ' The copy is renamed DataTable1 before it is added to the DataSet, since
                ' SetDataSource matches DataSet tables to the report's tables by name.
                dtu.TableName = "DataTable1"

                ds.Tables.Add(dtu)
                doctoReporte.SetDataSource(ds)

                ' Company name, RFC and address come from settings, not from the Emisor node read
                ' above. The expedition-place fields are blanked, and only titcodigoexpedicion
                ' carries the LugarExpedicion value read from the file.
                doctoReporte.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                doctoReporte.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                doctoReporte.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                doctoReporte.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString)
                doctoReporte.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString)
                doctoReporte.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)
                doctoReporte.SetParameterValue("titnombreexpide", "")
                doctoReporte.SetParameterValue("titdireccionexpide", "")
                doctoReporte.SetParameterValue("titciudadexpide", "")
                doctoReporte.SetParameterValue("titestadoexpide", "")
                doctoReporte.SetParameterValue("titcpexpide", "")
                doctoReporte.SetParameterValue("titcodigoexpedicion", LugarExpedicion)
                doctoReporte.SetParameterValue("tittipodocumento", "Traslado")
                doctoReporte.SetParameterValue("titnumfacturaserie", serie)
                doctoReporte.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                doctoReporte.SetParameterValue("titfecha", FechaFactura)
                doctoReporte.SetParameterValue("titcodcomprobante", TipoComprobante)
                doctoReporte.SetParameterValue("secnombrecliente", nombre2)
                doctoReporte.SetParameterValue("secrfc", rfc2)
                ' The receptor's address is not part of the CFDI, so it is taken from
                ' comprobantesDAT.Direccion; a Direccion, Ciudad or Estado of Nothing throws here.
                doctoReporte.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                doctoReporte.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                doctoReporte.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                doctoReporte.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                doctoReporte.SetParameterValue("seccodusocfdi", UsoCFDI)
                doctoReporte.SetParameterValue("titcodrelacion", "")
                doctoReporte.SetParameterValue("titnamerelacion", "")
                doctoReporte.SetParameterValue("tituuid", "")
                doctoReporte.SetParameterValue("titfacturarelacionada", "")
                ' This is the same generic-RFC test as for the Receptor: that RFC prints a fixed
                ' description instead of comprobantesDAT.NombreUsoCFDI.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    doctoReporte.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal")
                Else
                    doctoReporte.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If

                ' seccodformapago prints the FormaPago code read back from the XML, while
                ' cformapago takes comprobantesDAT.FormaPago directly.
                doctoReporte.SetParameterValue("seccodformapago", formapago)
                doctoReporte.SetParameterValue("secmoneda", moneda)
                doctoReporte.SetParameterValue("cformapago", comprobantesDAT.FormaPago)


                ' pieletras prefixes Son to the result of Numalet.ToCardinal applied to the Total
                ' string read back from the XML.
                doctoReporte.SetParameterValue("pieletras", "Son " & Numalet.ToCardinal(TOTAL))
                doctoReporte.SetParameterValue("piefechaemision", FechaFactura)
                doctoReporte.SetParameterValue("pienocertificado", sercertificado)
                doctoReporte.SetParameterValue("piefoliofiscal", UUID)
                doctoReporte.SetParameterValue("piefechadecertificado", fechatimbre)
                doctoReporte.SetParameterValue("pienocertificadosat", nocertsat)
                doctoReporte.SetParameterValue("piecodmetododepago", metododepago)
                doctoReporte.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                doctoReporte.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                doctoReporte.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                doctoReporte.SetParameterValue("piecadenaorigina", CadenaOriginal)
                doctoReporte.SetParameterValue("pieselloemisor", selloemisor)
                doctoReporte.SetParameterValue("piesellosat", sellosat)
                doctoReporte.SetParameterValue("pieSubtotal", subtotall)
                ' Val returns 0 for an empty Descuento or TotalImpuestosTrasladados, so the report
                ' shows zero instead of failing on conversion.
                doctoReporte.SetParameterValue("Piedescuento", Val(Descuento))
                doctoReporte.SetParameterValue("pieiva", Val(TotalImpuestosTrasladados))
                doctoReporte.SetParameterValue("pietotal", TOTAL)
                doctoReporte.SetParameterValue("foliofac", folio)
                doctoReporte.SetParameterValue("Observaciones", "")
                doctoReporte.SetParameterValue("folioped", "")
                doctoReporte.SetParameterValue("fechaped", "")
                ' ivagra receives TasaOCuota from the last Traslado of the last concept processed
                ' above, not a document-level value.
                doctoReporte.SetParameterValue("ivagra", TasaOCuota)
                doctoReporte.SetParameterValue("Leyenda1", "Traslado")
                ' Str keeps its leading sign space and no Trim is applied, so IdVenta 15 prints as
                ' Docto 15 with one space.
                doctoReporte.SetParameterValue("leyenda2", "Docto" & Str(comprobantesDAT.IdVenta))
                Dim dir As String
                Dim urlbase As String
                Dim cadenaacod As String
                dir = "https://nyx.example/Vault/"

                ' leyenda3 is the CFD.PDFFormByKey setting followed by the Base64 of receptor RFC,
                ' a colon and the serie. For rfc2 ABC and serie T, the key is ABC:T, encoded as
                ' QUJDOlQ=.
                urlbase = ResourceHelper.GetAppSetting("CFD.PDFFormByKey").ToString
                cadenaacod = rfc2 & ":" & serie

                Dim cadenabytes As Byte() = Encoding.UTF8.GetBytes(cadenaacod)
                Dim codificada As String = Convert.ToBase64String(cadenabytes)
                Dim url As String
                url = urlbase & codificada

                doctoReporte.SetParameterValue("leyenda3", url)

                ' Level H is the strongest QR error correction, keeping the code readable under
                ' more damage at the cost of a denser matrix. The URL carries UUID, issuer RFC
                ' from settings, receptor RFC, total and the tail of the Sello read from the file;
                ' for TOTAL 50.87, tt becomes 50.87.
                Dim qr = New QrEncoder(ErrorCorrectionLevel.H)
                ' Str reserves a leading space for the sign, which Trim removes. Only the last 8
                ' characters of Sello are appended.
                Dim code = qr.Encode("https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx" & "?" & "id=" & UUID & "&re=" & ResourceHelper.GetAppSetting("Facturacion.RFC").ToString & "&rr=" & rfc2 & "&tt=" & Trim(Str(Val(TOTAL))) & "&fe=" & Trim(Microsoft.VisualBasic.Right(Sello, 8)))

                Dim picturepath As String
                Dim dirqr As String
                dirqr = ResourceHelper.GetAppSetting("APL.QRPath").ToString

                ' The QR file uses the prefix cfdi plus RFC, Serie and Folio and is built by
                ' concatenation, so APL.QRPath must end with a directory separator.
                picturepath = dirqr & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString & ".png"

                ' Each QR module is drawn 5 pixels square with a two-module margin, black on
                ' white.
                Dim renderer = New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), Brushes.Black, Brushes.White)
                ' FileMode.Create replaces an earlier image for the same document, and the Using
                ' block closes the file before the report reads it through picturepath at export.
                Using stream = New FileStream(picturepath, FileMode.Create)
                    renderer.WriteToStream(code.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using
                doctoReporte.SetParameterValue("picturepath", picturepath)

                'Guarda la ruta donde se va a guardar el PDF
                Dim ruta = ResourceHelper.GetAppSetting("APL.PDFPath").ToString
                ' destino is the full PDF path used for export, while archPDF is only the file
                ' name, which is what goes back to the caller.
                Dim destino As String = ruta & "repcfdi" & (comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString) & ".pdf"
                Dim archPDF As String = "repcfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"

                ' All data and parameters must be set before this export; the report object is
                ' closed and disposed right after and is not used again.
                doctoReporte.ExportToDisk(ExportFormatType.PortableDocFormat, destino)
                doctoReporte.Close()
                doctoReporte.Dispose()

                Dim dtResultrr As New DataTable
                dtResultrr.Columns.Add("folio", Type.GetType("System.String"))
                dtResultrr.Columns.Add("serie", Type.GetType("System.String"))
                dtResultrr.Columns.Add("folioserie", Type.GetType("System.String"))
                dtResultrr.Columns.Add("fechafactura", Type.GetType("System.String"))
                dtResultrr.Columns.Add("uuidd", Type.GetType("System.String"))
                dtResultrr.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                dtResultrr.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                dtResultrr.Columns.Add("iva", Type.GetType("System.Decimal"))
                dtResultrr.Columns.Add("total", Type.GetType("System.Decimal"))
                dtResultrr.Columns.Add("filexml", Type.GetType("System.String"))
                dtResultrr.Columns.Add("filepdf", Type.GetType("System.String"))
                dtResultrr.Columns.Add("MONEDA", Type.GetType("System.String"))
                dtResultrr.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                dtResultrr.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                dtResultrr.Columns.Add("cMoneda", Type.GetType("System.String"))
                dtResultrr.Columns.Add("cMETODODEPAGO", Type.GetType("System.String"))


                Dim nombrexmlgen As String = "repcfdi" & (comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString) & ".xml"

                dtResultrr.Rows.Add(folio, serie, serie + folio.ToString, Today.Date, UUID, Val(subtotall), Val(DescuentoC), Val(TotalImpuestosTrasladados), Val(TOTAL), nombrexmlgen, archPDF, moneda, "1.0", metododepago, "MXN", "")

                ' NombreXML and NombrePDF receive bare file names; the files themselves sit under
                ' APL.BITPath and APL.PDFPath respectively.
                comprobantesDAT.NombreXML = nombrexmlgen
                comprobantesDAT.NombrePDF = archPDF
                ' The same comprobantesDAT instance passed in is returned, now carrying the two
                ' file names.
                Return comprobantesDAT


            Catch ex As Exception


                Dim rutabit As String
                rutabit = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' The log is named like the XML but with .bit, is overwritten on each failure, and
                ' holds the PFX path followed directly by the exception message with no separator.
                Dim sw As New StreamWriter(rutabit & "repcfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".bit", False, System.Text.Encoding.UTF8)
                sw.Write(ResourceHelper.GetAppSetting("APL.PFXFile").ToString)
                sw.Write(ex.Message)
                sw.Close()
                ' Callers receive a new Exception carrying only the message; the original
                ' exception's type and stack trace are not attached.
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

End Class
