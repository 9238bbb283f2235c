' Builds, seals, optionally stamps and prints a CFDI 4.0 advance-payment invoice for one
' EmisionComprobante. One function fills a Comprobante object from the input entity and app
' settings and writes it as XML to the BIT folder. It then adds the certificate, builds the cadena
' original through an XSLT, signs it with the PFX private key and writes the sealed file again.
' When Vemitir is true, the XML goes to the stamping web service and the returned document is
' saved to the XML folder; otherwise the sealed BIT file is used from then on. That file is parsed
' back into header values and a concept table that feed a Crystal Reports template, a QR image and
' a PDF, and the stamp data and file names are written back onto the input entity, which is
' returned.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Web.Services
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Nyx.Entities
Imports Zeion.Helpers
Imports Gma.QrCodeNet.Encoding

Partial Public Class generacionfactura
    Partial Public Class clscfd
        ''' <summary>
        ''' Returns the same comprobantesDAT instance it receives, with NombrePDF always set and
        ''' Timbre and NombreXML set only when Vemitir is true. Vemitir (default True) selects
        ''' between stamping and a preview that is sealed but not stamped. ticket (default False)
        ''' only picks the ticket template, and only when stamping. Every file it writes is named
        ''' "cfdi" + RFC + Serie + Folio plus an extension, so two calls with the same RFC, serie
        ''' and folio overwrite each other's files.
        ''' </summary>
        Public Shared Function CrearXmlFACTURAANTICIPO(comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional Vemitir As Boolean = True, Optional ticket As Boolean = False)
            Try
                Dim objCFDi As Comprobante
                objCFDi = New Comprobante
                With objCFDi
                    '//version del comprobante
                    .Version = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()
                    '//fecha y hora de la generacion de la factura
                    Dim TDate As DateTime
                    TDate = comprobantesDAT.Fecha
                    Dim TTime As String
                    ' The custom pattern keeps "T" as a literal and adds no time zone or
                    ' fractional seconds. A 9:05:07 time comes out as "…T09:05:07".
                    TTime = TDate.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Fecha = TTime
                    .Serie = comprobantesDAT.Serie
                    .Folio = comprobantesDAT.Folio
                    '//codigo de la forma de pago
                    .FormaPagoSpecified = True
                    ' Both FormaPago and MetodoPago are copied from the input entity as they are.
                    ' Their *Specified flags are set so the serializer emits the attributes.
                    .FormaPago = comprobantesDAT.FormaPagoEnum
                    '//asignacion del lugar de expedicion
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    '//metodo de pago tipo de pagos
                    .MetodoPagoSpecified = True
                    .MetodoPago = comprobantesDAT.MetodoPago
                    ' This value is set, but DescuentoSpecified is turned off below, so no
                    ' Descuento attribute is written for the comprobante.
                    .Descuento = "0.00"
                    '//moneda o divisa
                    .Moneda = c_Moneda.MXN
                    '//tipo de cambio si la moneda fuera otra
                    .TipoCambio = "1.00"
                    '//emisor
                    .Emisor = New ComprobanteEmisor
                    With .Emisor
                        .Rfc = Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString()
                        .Nombre = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString()
                        ' The emitter RFC and name come from settings, while the regime code is
                        ' fixed in code. The report footer prints its own fixed regime text, which
                        ' is not derived from this value.
                        .RegimenFiscal = "601"
                    End With
                    '//receptor
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor
                        With .Receptor
                            .Rfc = comprobantesDAT.RFC
                            .Nombre = comprobantesDAT.RazonSocial.ToUpper
                            .UsoCFDI = c_UsoCFDI.S01
                            .RegimenFiscalReceptor = "616"
                            .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal
                        End With
                    Else
                        ' Any other RFC takes usage, regime and domicile from the input entity.
                        .Receptor = New ComprobanteReceptor With {
                            .Rfc = comprobantesDAT.RFC,
                            .Nombre = comprobantesDAT.RazonSocial.ToUpper,
                            .UsoCFDI = comprobantesDAT.UsoCFDI,
                            .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                            .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString().PadLeft(5, "0")
                        }
                    End If
                    'items del comprobante
                    ReDim .Conceptos(comprobantesDAT.Conceptos.Count - 1)
                    Dim i As Integer
                    i = 0
                    Dim NumeroConceptos As Object
                    NumeroConceptos = 16
                    Dim nsubtotal, ndescuento, ivacantidad, ivagra, niva, ntotal As Decimal
                    nsubtotal = 0.0
                    ndescuento = 0.0
                    ivacantidad = 0
                    ivagra = 0
                    niva = 0.0
                    ntotal = 0.0

                    ' From here on, i stays 0, so every .Conceptos(i) reference points to the only
                    ' concept.
                    ReDim .Conceptos(0)
                    .Conceptos(i) = New ComprobanteConcepto()
                    .Conceptos(i).Cantidad = 1.0
                    .Conceptos(i).ObjetoImp = c_ObjetoImp.Item02
                    ' Product key, description "Anticipo", unit "ACT", quantity 1 and taxable
                    ' object 02 are fixed. Only the amounts depend on the input.
                    .Conceptos(i).ClaveProdServ = "84111506"
                    .Conceptos(i).Descripcion = "Anticipo"
                    .Conceptos(i).ClaveUnidad = "ACT"
                    .Conceptos(i).DescuentoSpecified = False
                    ' The input Importe is treated as tax-inclusive, so the pre-tax value is
                    ' Importe / (1 + rate). With Importe 116 and PorcentajeImpuesto 0.16, this
                    ' gives 100.000000. The extra "/ 1" divides by the quantity of one.
                    .Conceptos(i).ValorUnitario = FormatCurrency(((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)) / 1), 6)
                    ' Importe equals ValorUnitario because the quantity is 1. Both use six
                    ' decimals through FormatCurrency.
                    .Conceptos(i).Importe = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6)

                    Dim impuestosConcepto As ComprobanteConceptoImpuestos
                    impuestosConcepto = New ComprobanteConceptoImpuestos
                    With impuestosConcepto
                        ReDim .Traslados(0)

                        'se calcula el iva del concepto solamente es iva 002
                        Dim iva As ComprobanteConceptoImpuestosTraslado
                        iva = New ComprobanteConceptoImpuestosTraslado
                        ' The concept's tax base is the same pre-tax amount, for example
                        ' 100.000000 for Importe 116 at 0.16.
                        iva.Base = FormatCurrency((comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)), 6)
                        iva.ImporteSpecified = True
                        ' The tax is the inclusive amount minus its pre-tax part: 116 − 100 =
                        ' 16.000000. Deriving it by subtraction keeps base + tax equal to the
                        ' input Importe before rounding.
                        iva.Importe = FormatCurrency((comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))), 6)
                        iva.TasaOCuotaSpecified = True
                        ' PorcentajeImpuesto is used directly as the rate, so it must be a
                        ' fraction such as 0.16, not 16. A value of −1 would make every division
                        ' here fail.
                        iva.TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                        iva.Impuesto = c_Impuesto.Item002
                        .Traslados(0) = iva
                    End With
                    .Conceptos(i).Impuestos = impuestosConcepto

                    'se acumulan los ivas
                    ivacantidad = ivacantidad + (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1)))
                    'Precio SIN IVA
                    ivagra = ivagra + (comprobantesDAT.Importe - (comprobantesDAT.Importe - (comprobantesDAT.Importe / (comprobantesDAT.PorcentajeImpuesto + 1))))
                    'impuestos globales del comprobante
                    .Impuestos = New ComprobanteImpuestos
                    With .Impuestos
                        ReDim .Traslados(0)

                        Dim iva As ComprobanteImpuestosTraslado
                        iva = New ComprobanteImpuestosTraslado
                        ' Document-level amounts are rounded to two decimals, while concept
                        ' amounts keep six. For Importe 100 at 0.16, the base is 86.206896… and
                        ' shows as 86.21, and the tax of 13.793103… shows as 13.79.
                        iva.Base = FormatCurrency(ivagra, 2)
                        iva.TasaOCuotaSpecified = True
                        iva.ImporteSpecified = True
                        iva.Impuesto = c_Impuesto.Item002
                        iva.TasaOCuota = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                        iva.Importe = FormatCurrency(ivacantidad, 2)
                        iva.TipoFactor = c_TipoFactor.Tasa

                        .Traslados(0) = iva
                    End With
                    ' TotalImpuestosTrasladados repeats the single IVA transfer amount, so it
                    ' equals the Importe of the document-level traslado.
                    .Impuestos.TotalImpuestosTrasladadosSpecified = True
                    .Impuestos.TotalImpuestosTrasladados = FormatCurrency(ivacantidad, 2)
                    .DescuentoSpecified = False ' se cambio a false, ya que los items no llevan descuento
                    ' - De acuerdo a la nueva versión CFDI 4.0, los importes en los comprobantes se calculan con 2 decimales.
                    .SubTotal = FormatCurrency(ivagra, 2)

                    ' Total is rounded from the unrounded sum, which gives back the original
                    ' inclusive Importe. In the example, 86.2068… + 13.7931… gives 100.00,
                    ' matching 86.21 + 13.79.
                    .Total = FormatCurrency(ivagra + ivacantidad, 2)
                End With

                Dim rutaBit As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                ' Path.Combine is used for the BIT folder here, while later string concatenations
                ' with the same setting need it to end in a path separator.
                Dim FileXML2 As String = Path.Combine(rutaBit, "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                ' The unsealed comprobante is written first. The same file name is rewritten after
                ' the certificate data and again after the seal, so the file on disk always
                ' reflects the latest stage.
                CreaXML(objCFDi, FileXML2, True)
                '//complemento la información del emisor
                Dim certificado As X509Certificate2
                certificado = New X509Certificate2

                Dim rutaCertificado As String
                rutaCertificado = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertFile").ToString()

                Dim BufferCertificado As Byte()
                BufferCertificado = ReadFile(rutaCertificado)
                ' ReadFile supplies the raw bytes of the certificate file named in settings. The
                ' certificate is built from those bytes and then serialized to base64 DER for the
                ' Certificado attribute.
                certificado = New X509Certificate2(BufferCertificado)

                Dim base64Certificado As Object
                base64Certificado = Convert.ToBase64String(certificado.GetRawCertData())

                objCFDi.Certificado = base64Certificado
                Dim numeroCertificado As String
                ' The certificate number comes from settings and is not read from the loaded
                ' certificate, so the setting has to match the file in APL.CertFile.
                numeroCertificado = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertNumber").ToString()
                objCFDi.NoCertificado = numeroCertificado


                Dim FileXML As String = Path.Combine(rutaBit, "cfdi" & comprobantesDAT.RFC.ToString & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".xml")
                ' The file is rewritten after Certificado and NoCertificado are set, so the cadena
                ' original built from it reflects them.
                CreaXML(objCFDi, FileXML, True)
                'crear cadena Original
                Dim rutaxslt As String
                rutaxslt = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()
                Dim cadenaXml As String


                ' GetCadenaOriginal takes the saved XML path and the XSLT path and returns the
                ' string that is signed below. The same string is printed on the report footer.
                cadenaXml = GetCadenaOriginal(FileXML, rutaxslt)

                'crear sello digital
                Dim ArchivoCertificado As String
                ArchivoCertificado = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                Dim ClaveCertificado As String
                ClaveCertificado = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
                Dim certificado2 As X509Certificate2
                ' The PFX must contain the private key matching the certificate loaded above.
                ' Exportable is required because the key parameters, including private ones, are
                ' exported on the next lines.
                certificado2 = New X509Certificate2(ArchivoCertificado, ClaveCertificado, X509KeyStorageFlags.Exportable)
                '//me aseguro de usar el certificado correcto RSA

                Dim krsa As System.Security.Cryptography.RSACryptoServiceProvider
                ' PrivateKey is taken as an RSACryptoServiceProvider, so the PFX key must be RSA.
                krsa = certificado2.PrivateKey
                Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider()
                ' The full key parameters are copied into a newly created provider, and the
                ' signature is produced from that instance, not from the certificate's own key
                ' object.
                rsa.ImportParameters(krsa.ExportParameters(True))


                Dim firma As Byte()


                ' The seal is an RSA signature with SHA-256 over the UTF-8 bytes of the cadena
                ' original, stored as base64 in Sello. Any change to the comprobante after this
                ' point that alters the cadena original would invalidate the seal.
                firma = rsa.SignData(System.Text.Encoding.UTF8.GetBytes(cadenaXml), "SHA256")

                Dim base64SealFirma As String
                base64SealFirma = Convert.ToBase64String(firma)
                Dim formaaprobacion As String
                formaaprobacion = "1"
                objCFDi.Sello = base64SealFirma

                ' This third write puts the seal into the file. The reload that follows adds only
                ' the schema location attribute to the root element.
                CreaXML(objCFDi, FileXML, True)

                Dim documentoxml As New XmlDocument
                documentoxml.Load(FileXML)
                Dim atributoschema As XmlAttribute
                atributoschema = documentoxml.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                atributoschema.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd"

                ' SetAttributeNode places the xsi:schemaLocation attribute on the root element,
                ' and the document is saved back to the same BIT file.
                documentoxml.DocumentElement.SetAttributeNode(atributoschema)
                documentoxml.Save(FileXML)
                Dim documentoxmlBytes As Byte()
                documentoxmlBytes = System.Text.Encoding.UTF8.GetBytes(documentoxml.InnerXml)

                'envio del documento al servicio de timbrado
                Dim base64XmlDocument As String
                base64XmlDocument = Convert.ToBase64String(documentoxmlBytes)
                Dim usuariofacturalo As String
                usuariofacturalo = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
                ' The response object is created up front, so it exists even when the stamping
                ' call is skipped.
                Dim clienteWs As New facturaloplus.ServicioTimbradoWSPortTypeClient
                Dim respuesta As New facturaloplus.RespuestaTimbrado

                ' The stamping call is made only when Vemitir is set.
                If Vemitir = True Then respuesta = clienteWs.timbrar(usuariofacturalo, documentoxml.InnerXml)
                Dim pathSalidaXml As String

                pathSalidaXml = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.XMLPath").ToString

                ' When stamping, an empty data field in the response counts as a rejection.
                If Vemitir = True Then
                    Dim rest As Object
                    rest = respuesta
                    If respuesta.data.Length = 0 Then
                        Dim fl As StreamWriter

                        Dim Pathbit As String
                        Pathbit = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString

                        ' This concatenation needs APL.BITPath to end with a separator. The .bit
                        ' file gets the service message followed by "Error", and False truncates
                        ' any earlier content.
                        fl = New StreamWriter(Pathbit + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, System.Text.Encoding.UTF8)
                        fl.Write(respuesta.message)
                        fl.Write("Error")
                        fl.Close()
                        ' The exception thrown here is caught by the method's own Catch, which
                        ' rewrites the same .bit file with only the message. The "Error" suffix
                        ' therefore does not survive.
                        Throw New Exception(respuesta.message)
                    End If

                    Dim documenfinal As New XmlDocument

                    ' The service returns the stamped XML as text. It is parsed and saved to
                    ' APL.XMLPath, which must end with a separator, under the same cfdi file name.
                    documenfinal.LoadXml(respuesta.data)
                    documenfinal.Save(pathSalidaXml & "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                    Dim doctimbrado As New XmlDocument
                    doctimbrado.Load(pathSalidaXml & "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Else
                    ' Without stamping, the sealed but unstamped BIT file is the one read back.
                    Dim doctimbrado As New XmlDocument
                    doctimbrado.Load(rutaBit & "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                End If
                'TRAER LOS DATOS DE TIMBRE
                Dim listaComprobante As XmlNodeList
                Dim nodoactual As XmlElement

                'GUARDAR DATOS DE XML A TABLA de TIMBRES y asignar el CFDI GENERADO AL COMPROBANTE
                Dim documenfinal2 As New XmlDocument
                ' The parse that follows always reads from disk: the stamped copy when emitting,
                ' the sealed BIT copy otherwise. The report therefore shows exactly what was
                ' written.
                If Vemitir = True Then
                    documenfinal2.Load(pathSalidaXml & "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Else
                    documenfinal2.Load(rutaBit & "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                End If
                listaComprobante = documenfinal2.GetElementsByTagName("cfdi:Comprobante")

                '//**** DATOS GENERALES DE ENCABEZADO
                Dim TipodeComprobante, Serie, Folio, Fecha, Sello, NoCertificado, SubTotal, Total As Object
                Dim Moneda, condicionesDePago, FormaPago, MetodoPago, LugarExpedicion, UsoCFDI, Descuento As Object

                '//**** DATOS GENERALES DE EMISOR
                Dim RfcEmisor, NombreEmisor As Object
                Dim RegimenFiscalEmisor As String

                '//**** DATOS GENERALES DE RECEPTOR
                Dim RfcReceptor, NombreReceptor As Object

                '//**** DATOS GENERALES DE IMPUESTOS
                Dim TotalImpuestosTrasladados As Object

                '//COMPLEMENTO TIMBRE FISCAL DIGITAL
                Dim TimbreFIscalDigital_UUID, TimbreFiscalDigital_FechaTimbrado, TimbreFiscalDigital_NoCertificadoSAT, selloSAT, SelloCFD, RegimenFiscal As Object

                ' Header values start as empty strings, so any attribute or element missing from
                ' the file leaves an empty value on the report instead of an earlier value.
                TipodeComprobante = ""
                Serie = ""
                Folio = ""
                Fecha = ""
                Sello = ""
                NoCertificado = ""
                SubTotal = ""
                Total = ""
                Moneda = ""
                condicionesDePago = ""
                FormaPago = ""
                MetodoPago = ""
                UsoCFDI = ""
                LugarExpedicion = ""
                Descuento = ""
                RegimenFiscal = ""

                If listaComprobante.Count > 0 Then
                    ' Each loop over a node list keeps the values of the last matching element.
                    ' VarXml pulls each named value from the current node.
                    For Each nodoactual In listaComprobante
                        TipodeComprobante = VarXml(nodoactual, "TipoDeComprobante")
                        Serie = VarXml(nodoactual, "Serie")
                        Folio = VarXml(nodoactual, "Folio")
                        Fecha = VarXml(nodoactual, "Fecha")
                        Sello = VarXml(nodoactual, "Sello")
                        NoCertificado = VarXml(nodoactual, "NoCertificado")
                        SubTotal = VarXml(nodoactual, "SubTotal")
                        Descuento = VarXml(nodoactual, "Descuento")
                        Total = VarXml(nodoactual, "Total")
                        Moneda = VarXml(nodoactual, "Moneda")
                        condicionesDePago = VarXml(nodoactual, "condicionesDePago")
                        FormaPago = VarXml(nodoactual, "FormaPago")
                        MetodoPago = VarXml(nodoactual, "MetodoPago")
                        UsoCFDI = VarXml(nodoactual, "UsoCFDI")
                        LugarExpedicion = VarXml(nodoactual, "LugarExpedicion")
                    Next
                End If

                '//**** DATOS GENERALES DE EMISOR
                listaComprobante = documenfinal2.GetElementsByTagName("cfdi:Emisor")
                RfcEmisor = ""
                NombreEmisor = ""
                RegimenFiscalEmisor = ""
                If listaComprobante.Count > 0 Then
                    For Each nodoactual In listaComprobante
                        ' Emitter values are read from the XML rather than from settings, so the
                        ' report shows what was actually sealed.
                        RfcEmisor = VarXml(nodoactual, "Rfc")
                        NombreEmisor = VarXml(nodoactual, "Nombre")
                        RegimenFiscalEmisor = VarXml(nodoactual, "RegimenFiscal")
                    Next
                End If

                '//**** DATOS GENERALES DE RECEPTOR
                RfcReceptor = ""
                NombreReceptor = ""
                listaComprobante = documenfinal2.GetElementsByTagName("cfdi:Receptor")
                If listaComprobante.Count > 0 Then
                    For Each nodoactual In listaComprobante
                        RfcReceptor = VarXml(nodoactual, "Rfc")
                        NombreReceptor = VarXml(nodoactual, "Nombre")
                        ' The receptor's UsoCFDI replaces whatever was read from the root element,
                        ' because CFDI 4.0 carries the usage on the receptor.
                        UsoCFDI = VarXml(nodoactual, "UsoCFDI")
                    Next
                End If

                '//**** DATOS GENERALES DE IMPUESTOS
                TotalImpuestosTrasladados = ""
                ' GetElementsByTagName returns both concept-level and document-level Impuestos
                ' elements in document order. Only the last one's TotalImpuestosTrasladados
                ' survives the loop, and concept-level nodes do not carry that attribute.
                listaComprobante = documenfinal2.GetElementsByTagName("cfdi:Impuestos")
                If listaComprobante.Count > 0 Then
                    For Each nodoactual In listaComprobante
                        TotalImpuestosTrasladados = VarXml(nodoactual, "TotalImpuestosTrasladados")
                    Next
                End If

                '//COMPLEMENTO TIMBRE FISCAL DIGITAL
                TimbreFIscalDigital_UUID = ""
                TimbreFiscalDigital_FechaTimbrado = ""
                TimbreFiscalDigital_NoCertificadoSAT = ""
                selloSAT = ""
                SelloCFD = ""
                ' Only the first Complemento's children are scanned. Without a stamp, none is a
                ' TimbreFiscalDigital, so UUID, stamp date, SAT certificate and both seals stay
                ' empty.
                listaComprobante = documenfinal2.GetElementsByTagName("cfdi:Complemento")

                If listaComprobante.Count > 0 Then
                    For Each nodoactual In listaComprobante.Item(0)
                        ' Like with no wildcard characters acts as a whole-name match against the
                        ' local name, ignoring the namespace prefix.
                        If (nodoactual.LocalName Like "TimbreFiscalDigital") Then
                            TimbreFIscalDigital_UUID = VarXml(nodoactual, "UUID")
                            TimbreFiscalDigital_FechaTimbrado = VarXml(nodoactual, "FechaTimbrado")
                            TimbreFiscalDigital_NoCertificadoSAT = VarXml(nodoactual, "NoCertificadoSAT")
                            SelloCFD = VarXml(nodoactual, "SelloCFD")
                            selloSAT = VarXml(nodoactual, "SelloSAT")

                        End If

                    Next
                End If


                Dim clave As String = ""
                Dim cantidad As String = ""
                Dim unidad As String = ""
                Dim descripcion As String = ""
                Dim valorunitario As String = ""
                Dim importe As String = ""
                Dim descuento2 As String = ""
                Dim base As String = ""
                Dim imp As String = ""
                Dim TipoFactor As String = ""
                Dim TasaOCuota As String = ""
                Dim iImporte As String = ""
                Dim porDes As Decimal
                ' The column order must match the positional values passed to Rows.Add below: 15
                ' columns and 15 values.
                Dim dtConceptos As New DataTable
                Dim Nombreunidad As String = ""


                dtConceptos.Columns.Add("ClaveProdser", System.Type.GetType("System.String"))
                dtConceptos.Columns.Add("cantidad", System.Type.GetType("System.String"))
                dtConceptos.Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))
                dtConceptos.Columns.Add("Descripcion", System.Type.GetType("System.String"))
                dtConceptos.Columns.Add("ValorUnitario", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Importe", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Base", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("Impuesto", System.Type.GetType("System.String"))
                dtConceptos.Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                dtConceptos.Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("iImporte", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("ImportecDesc", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("porDes", System.Type.GetType("System.Decimal"))
                dtConceptos.Columns.Add("nombreunidad", System.Type.GetType("System.String"))


                listaComprobante = documenfinal2.GetElementsByTagName("cfdi:Conceptos")
                If listaComprobante.Count > 0 Then
                    For Each nodoactual In listaComprobante
                        If (nodoactual.LocalName Like "Conceptos") Then
                            Dim i As Integer
                            Dim childNode
                            Dim impuestoNode
                            i = 0
                            ' i counts the Concepto children of the first Conceptos element, so
                            ' ChildNodes.Item(i) is always the concept currently being read.
                            For Each childNode In listaComprobante.Item(0)
                                clave = VarXml(childNode, "ClaveProdServ")
                                cantidad = VarXml(childNode, "Cantidad")
                                unidad = VarXml(childNode, "ClaveUnidad")
                                descripcion = VarXml(childNode, "Descripcion")
                                valorunitario = VarXml(childNode, "ValorUnitario")
                                importe = VarXml(childNode, "Importe")
                                descuento2 = VarXml(childNode, "Descuento")

                                ' The path assumes each Concepto's first child is Impuestos and
                                ' that element's first child is Traslados. Each Traslado is
                                ' visited, and the last one's base, tax, factor, rate and amount
                                ' are kept.
                                For Each impuestoNode In listaComprobante.Item(0).ChildNodes.Item(i).ChildNodes.Item(0).ChildNodes.Item(0)
                                    base = VarXml(impuestoNode, "Base")
                                    imp = VarXml(impuestoNode, "Impuesto")
                                    TipoFactor = VarXml(impuestoNode, "TipoFactor")
                                    TasaOCuota = VarXml(impuestoNode, "TasaOCuota")
                                    iImporte = VarXml(impuestoNode, "Importe")
                                Next
                                i = i + 1

                                ' Only unit "H87" is labelled PIEZA. Any other key, including the
                                ' "ACT" used here, is labelled ACTIVIDAD.
                                If unidad = "H87" Then
                                    Nombreunidad = "PIEZA"
                                Else
                                    Nombreunidad = "ACTIVIDAD"
                                End If

                                ' Val turns a missing Descuento into 0, so ImportecDesc equals
                                ' Importe when there is no discount. The porDes column is always 0
                                ' in the row.
                                dtConceptos.Rows.Add(clave, cantidad, unidad, descripcion, Convert.ToDecimal(valorunitario), Convert.ToDecimal(importe), Convert.ToDecimal(Val(descuento2)) _
                                    , Convert.ToDecimal(base), imp, TipoFactor, Convert.ToDecimal(TasaOCuota), Convert.ToDecimal(iImporte), Convert.ToDecimal(importe) - Convert.ToDecimal(Val(descuento2)) _
                                    , 0, Nombreunidad)
                            Next
                            ' This uses the discount and amount of the last concept read, for
                            ' example 0 × 100 / 100 = 0 for the undiscounted anticipo.
                            porDes = (Convert.ToDecimal(Val(descuento2)) * 100) / Convert.ToDecimal(importe)

                        End If
                    Next
                End If

                'FIN DE GUARDAR DATOS DE XML A TABLA DE TIMBRES
                Dim rpt As New ReportDocument
                Dim ruta As String
                ruta = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString
                ' Three templates are used: the ticket layout when stamping with ticket, the
                ' anticipo CFDI 4.0 layout when stamping without it, and a separate template for
                ' the unstamped preview, where ticket is ignored.
                If Vemitir = True Then
                    If ticket = True Then
                        rpt.Load(ruta + "facturaticket.rpt")
                    Else
                        rpt.Load(ruta + "facturaAnticiponewcfdi40.rpt")
                    End If
                Else
                    rpt.Load(ruta + "facturamarkwater.rpt")
                End If

                ' DataSet que se genera y recibe los elementos del reporte
                Dim DS As New Data.DataSet()
                Dim DT1 As New Data.DataTable

                DT1 = dtConceptos.Copy

                ' The copied table is renamed DataTable1 before being bound, and the template's
                ' data source must expect that name.
                DT1.TableName = "DataTable1"
                DS.Tables.Add(DT1)

                rpt.SetDataSource(DS)


                'parametros del encabezado
                rpt.SetParameterValue("titempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString())
                Dim titsdireccion As String
                titsdireccion = Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString

                rpt.SetParameterValue("titrfc", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString())
                rpt.SetParameterValue("titdireccion", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Address").ToString())
                rpt.SetParameterValue("titciudad", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.City").ToString)
                rpt.SetParameterValue("titestado", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.State").ToString())
                rpt.SetParameterValue("titcp", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString())
                ' Both the issuer name and issuer address parameters receive
                ' FacturacionDir.Descripcion.
                rpt.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                rpt.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)

                rpt.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                rpt.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                ' LugarExpedicion is the value read back from the XML, which was taken from
                ' FacturacionDir.CodigoPostal when building.
                rpt.SetParameterValue("titcodigoexpedicion", LugarExpedicion)
                ' The document type label is fixed to "Ingreso", independent of the
                ' TipoDeComprobante read from the XML.
                rpt.SetParameterValue("tittipodocumento", "Ingreso")
                rpt.SetParameterValue("titnumfacturaserie", Serie)

                rpt.SetParameterValue("titversion", Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString())
                rpt.SetParameterValue("titfecha", Fecha)
                rpt.SetParameterValue("titcodcomprobante", TipodeComprobante)


                rpt.SetParameterValue("secnombrecliente", NombreReceptor)
                rpt.SetParameterValue("secrfc", RfcReceptor)
                rpt.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Indicaciones)
                rpt.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                rpt.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                rpt.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                rpt.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen)
                rpt.SetParameterValue("seccodusocfdi", UsoCFDI)
                ' This repeats the generic-RFC test used when building the receptor, so the usage
                ' name matches the S01 usage forced there.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    rpt.SetParameterValue("secnombreusocfdi", "Sin Obligacion Fiscal")
                Else
                    rpt.SetParameterValue("secnombreusocfdi", comprobantesDAT.NombreUsoCFDI)
                End If

                ' The anticipo carries no related CFDI, so all relation parameters are blank.
                rpt.SetParameterValue("titcodrelacion", "")
                rpt.SetParameterValue("titnamerelacion", "")
                rpt.SetParameterValue("tituuid", "")
                rpt.SetParameterValue("titfacturarelacionada", "")

                rpt.SetParameterValue("seccodformapago", FormaPago)
                rpt.SetParameterValue("secmoneda", Moneda)
                rpt.SetParameterValue("cformapago", comprobantesDAT.FormaPago)


                'parametros del pie
                rpt.SetParameterValue("pieletras", Numalet.ToCardinal(Total))
                rpt.SetParameterValue("piefechaemision", Fecha)
                rpt.SetParameterValue("pienocertificado", NoCertificado)
                rpt.SetParameterValue("piefoliofiscal", TimbreFIscalDigital_UUID)
                rpt.SetParameterValue("piefechadecertificado", TimbreFiscalDigital_FechaTimbrado)
                rpt.SetParameterValue("pienocertificadosat", TimbreFiscalDigital_NoCertificadoSAT)
                rpt.SetParameterValue("piecodmetododepago", MetodoPago)
                rpt.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                rpt.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                rpt.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                rpt.SetParameterValue("piecadenaorigina", cadenaXml)
                rpt.SetParameterValue("pieselloemisor", SelloCFD)
                rpt.SetParameterValue("piesellosat", selloSAT)
                rpt.SetParameterValue("pieSubtotal", SubTotal)
                ' Descuento is usually absent because DescuentoSpecified is false, so Val yields
                ' 0.
                rpt.SetParameterValue("Piedescuento", Val(Descuento))
                rpt.SetParameterValue("pieiva", TotalImpuestosTrasladados)
                rpt.SetParameterValue("pietotal", Total)
                rpt.SetParameterValue("foliofac", Folio)
                rpt.SetParameterValue("Observaciones", "")
                rpt.SetParameterValue("folioped", "")
                rpt.SetParameterValue("fechaped", "")
                ' The "ivagra" report parameter receives the rate from the last traslado read,
                ' such as 0.160000, not the accumulated ivagra amount.
                rpt.SetParameterValue("ivagra", TasaOCuota)
                rpt.SetParameterValue("Leyenda1", comprobantesDAT.FormaCredito.Nombre)
                ' Str adds a leading space for non-negative numbers, so IdVenta 42 produces "Docto
                ' 42".
                rpt.SetParameterValue("leyenda2", "Docto" + Str(comprobantesDAT.IdVenta))
                rpt.SetParameterValue("leyenda3", "")

                'CrearQR
                Dim cadenaqr As String

                ' The verification string joins the UUID, emitter RFC, receptor RFC, total and the
                ' last eight characters of the seal. tt goes through Val, Str and Trim, so
                ' "116.00" becomes "116".
                cadenaqr = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx" & "?id=" & TimbreFIscalDigital_UUID & "&re=" & Zeion.Helpers.ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() & "&rr=" & RfcReceptor & "&tt=" + Trim(Str((Val(Total)))) & "&fe=" & Right(Sello, 8)

                Dim qr As QrCode
                ' Error correction level H is used, and each module is rendered at 5 pixels with a
                ' two-module quiet zone below.
                Dim qrencoder As New QrEncoder(ErrorCorrectionLevel.H)
                qr = qrencoder.Encode(cadenaqr)
                Dim pathImgQR As String
                pathImgQR = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.QRPath").ToString()

                Dim qrimg As String = String.Concat(pathImgQR, "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".png")


                Dim render As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(
          New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two),
          System.Drawing.Brushes.Black, System.Drawing.Brushes.White)

                ' FileMode.Create overwrites any earlier image with the same cfdi name. The Using
                ' block closes the file before the report reads it through the picturepath
                ' parameter.
                Using stream As FileStream = New FileStream(qrimg, FileMode.Create)
                    render.WriteToStream(qr.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using
                rpt.SetParameterValue("picturepath", qrimg)


                Dim Pathsalidas As String
                Pathsalidas = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString



                Dim nombretmppdf As Object, pdfnombre As String
                Dim pdfnombre5 As String
                nombretmppdf = "Fact"
                ' pdfnombre is the full output path, which needs APL.PDFPath to end with a
                ' separator. pdfnombre5 is the bare file name stored on the entity.
                pdfnombre = Pathsalidas + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".pdf"
                pdfnombre5 = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"
                Dim pdfnombre2 As String
                pdfnombre2 = Pathsalidas + "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString & comprobantesDAT.Folio.ToString & ".pdf"


                ' The report is closed and disposed right after export, so nothing below may use
                ' rpt.
                rpt.ExportToDisk(ExportFormatType.PortableDocFormat, pdfnombre)
                rpt.Close()
                rpt.Dispose()

                If Vemitir = True Then

                    Dim datos As New Data.DataTable
                    '* ENCABEZADO folio
                    datos.Columns.Add("folio", System.Type.GetType("System.String"))
                    datos.Columns.Add("serie", System.Type.GetType("System.String"))
                    datos.Columns.Add("folioserie", System.Type.GetType("System.String"))
                    datos.Columns.Add("fechafactura", System.Type.GetType("System.String"))
                    datos.Columns.Add("uuidd", System.Type.GetType("System.String"))
                    datos.Columns.Add("subtotal", System.Type.GetType("System.Decimal"))
                    datos.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                    datos.Columns.Add("iva", System.Type.GetType("System.Decimal"))
                    datos.Columns.Add("total", System.Type.GetType("System.Decimal"))
                    datos.Columns.Add("filexml", System.Type.GetType("System.String"))
                    datos.Columns.Add("filepdf", System.Type.GetType("System.String"))
                    datos.Columns.Add("MONEDA", System.Type.GetType("System.String"))
                    datos.Columns.Add("TIPODECAMBIO", System.Type.GetType("System.String"))
                    datos.Columns.Add("METODODEPAGO", System.Type.GetType("System.String"))
                    datos.Columns.Add("cMoneda", System.Type.GetType("System.String"))
                    datos.Columns.Add("cMETODODEPAGO", System.Type.GetType("System.String"))

                    Dim filexmlnombre As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".xml"
                    ' The single row combines the parsed header values. folioserie concatenates
                    ' Serie and Folio, for example "A" and "15" give "A15". The exchange rate is
                    ' written as "1.0" and the currency code as "MXN".
                    datos.Rows.Add(Folio, Serie, Serie + Folio.ToString, TimbreFiscalDigital_FechaTimbrado, TimbreFIscalDigital_UUID, SubTotal, Val(Descuento), TotalImpuestosTrasladados, Total, filexmlnombre, pdfnombre5, Moneda, "1.0", MetodoPago, "MXN", "")
                    ' The Timbre links the UUID and stamp date from the TimbreFiscalDigital to the
                    ' comprobante's Id, and it is created only on the stamping path.
                    comprobantesDAT.Timbre = New Nyx.Entities.Timbre With {
                        .UUID = TimbreFIscalDigital_UUID,
                        .Fecha = TimbreFiscalDigital_FechaTimbrado,
                        .IdComprobante = comprobantesDAT.Id
                    }
                    comprobantesDAT.NombreXML = filexmlnombre
                End If
                ' NombrePDF is set in both modes, so a preview still reports its watermark PDF.
                ' NombreXML is left as it was.
                comprobantesDAT.NombrePDF = pdfnombre5

                Return comprobantesDAT

            Catch ex As Exception
                ' Any failure, including the service rejection above, ends here. The message is
                ' written to the same-named .bit file, replacing earlier content, and a new
                ' Exception carrying only that message is thrown to the caller.
                Dim Pathbit As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.BITPath").ToString

                Dim fl As New StreamWriter(Pathbit + "cfdi" + comprobantesDAT.RFC.ToString + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, System.Text.Encoding.UTF8)
                fl.Write(ex.Message)
                fl.Close()
                Throw New Exception(ex.Message)
            End Try

        End Function


    End Class
End Class
