' Builds a CFDI payment receipt of type P with a Pagos 2.0 complement from one EmisionComprobante,
' signs it with the configured certificate and key, sends it to a stamping web service, and
' renders the stamped result to a PDF through a Crystal report. The comprobante and its complement
' are serialized several times to one file in the BIT folder, each write replacing the previous
' one, so that the complement can be embedded, the original string computed and the seal added in
' that order. The stamped XML returned by the service is saved to the XML folder and then read
' back both by deserialization and by attribute lookups, and those values fill two DataTables and
' the report parameters. A QR image is written to disk before the PDF export, because the report
' loads it from that path. The same EmisionComprobante is returned with its timbre and file names
' set, and any failure is logged to a .bit file before being thrown again.
Option Explicit On

Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Nyx
Imports Nyx.Entities
Imports Nyx.LN.Caja
Imports Nyx.LN.Distribucion
Imports Nyx.LN.Politicas
Imports Nyx.LN.Sucursal
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceModel
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports System.Drawing.Imaging
Imports Zeion.Helpers


Partial Public Class generacionfactura

    Partial Public Class clscfd
        ''' <summary>
        ''' Returns Object: False when Vemitir is False, otherwise the same comprobantesDAT instance
        ''' with Timbre, NombrePDF and NombreXML filled in. Pagos is read by the same index as
        ''' Relacionado, so it needs at least as many entries, and Pagos(0) alone supplies the
        ''' header payment date, method and bank data. FacturacionDir and Direccion, with their
        ''' Ciudad and Estado, are dereferenced for the report, so a missing one ends in the Catch
        ''' block.
        ''' </summary>
        Public Shared Function CrearXmlpagosvarios(ByVal comprobantesDAT As EmisionComprobante, Optional ByVal Vemitir As Boolean = True, Optional ByVal ticket As Boolean = False)

            ' Declared outside the Try, but it only gets its columns and rows when the stamped XML
            ' has a cfdi:Complemento element.
            Dim DTRelacionado As New DataTable
            Dim wcomprobante As New Comprobante

            Try
                ' Returns before any file is written or any service is called, so a False result
                ' leaves no trace on disk.
                If Vemitir = False Then
                    Return False
                End If

                ''Carga de XMl
                Dim wpagos As Pagos

                ' The same setting is printed again in the report as titversion, so the XML and
                ' the PDF always show one version value.
                wcomprobante.Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString()

                ' Formatted to whole seconds with no time zone offset; fractions of a second are
                ' dropped.
                wcomprobante.Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                wcomprobante.Serie = comprobantesDAT.Serie
                wcomprobante.Folio = comprobantesDAT.Folio
                ' A False Specified flag makes XmlSerializer leave the attribute out, so the
                ' header carries neither FormaPago nor MetodoPago; the payment form travels only
                ' in the complement as FormaDePagoP.
                wcomprobante.FormaPagoSpecified = False


                wcomprobante.LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal


                wcomprobante.MetodoPagoSpecified = False

                ' Header amounts on this receipt are placeholders: descuento here and subtotal and
                ' total below are zero, and the real amounts live only in the Pagos complement.
                wcomprobante.Descuento = "0.00"
                wcomprobante.Moneda = c_Moneda.XXX

                ' Issuer RFC and name come from app settings, and the regime is the literal 601,
                ' which the report also prints as fixed text in pieregimen.
                wcomprobante.Emisor = New ComprobanteEmisor() With {.Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString(), .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString, .RegimenFiscal = "601"}


                ' For this one literal RFC the receiver regime is fixed at 616, the domicile is
                ' the issuer's own FacturacionDir postal code and the name keeps its original
                ' case; every other RFC takes the values supplied with the client.
                If comprobantesDAT.RFC = "XAXX010101000" Then
                    wcomprobante.Receptor = New ComprobanteReceptor() With {.Rfc = comprobantesDAT.RFC, .Nombre = comprobantesDAT.RazonSocial, .UsoCFDI = c_UsoCFDI.CP01, .RegimenFiscalReceptor = "616",
                                                                                               .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal}

                Else
                    ' Name is upper-cased and the client postal code is left-padded to five
                    ' digits, so a stored 6700 is sent as 06700.
                    wcomprobante.Receptor = New ComprobanteReceptor() With {.Rfc = comprobantesDAT.RFC, .Nombre = comprobantesDAT.RazonSocial.ToUpper(), .UsoCFDI = c_UsoCFDI.CP01, .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                                                                                               .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString.PadLeft(5, "0"c)}

                End If

                ' Type P marks the document as a payment receipt, which is why the concept and
                ' totals below are all zero.
                wcomprobante.TipoDeComprobante = c_TipoDeComprobante.P


                Dim i As Integer = 0
                Dim Descuento As Decimal = 0

                ' Exactly one concept is written: quantity 1, unit value and amount 0, with fixed
                ' product and unit keys and no discount attribute.
                ReDim wcomprobante.Conceptos(0)
                wcomprobante.Conceptos(i) = New ComprobanteConcepto
                wcomprobante.Conceptos(i).Cantidad = CDec("1")
                wcomprobante.Conceptos(i).ClaveProdServ = "84111506"

                wcomprobante.Conceptos(i).Descripcion = "Pago"
                wcomprobante.Conceptos(i).ClaveUnidad = "ACT"

                wcomprobante.Conceptos(i).DescuentoSpecified = False
                wcomprobante.Conceptos(i).ValorUnitario = CDec("0")

                wcomprobante.Conceptos(i).Importe = CDec("0")

                ' Descuento is overwritten with FormatCurrency(0, 2), but DescuentoSpecified stays
                ' False, so the serializer still omits it from the header.
                wcomprobante.Descuento = FormatCurrency(Descuento, 2)
                wcomprobante.DescuentoSpecified = False


                'si sustituye
                wcomprobante.SubTotal = "0"
                ' These zeros come back through the stamped XML and reach pieSubtotal, pieletras
                ' and the tt value of the QR text.
                wcomprobante.Total = "0"
                ' A relation is written only when Sustituye exists and its UUID is not empty: one
                ' CfdiRelacionados with TipoRelacion Item04 and one UUID. If Sustituye exists with
                ' an empty UUID, no node is written, yet the report still takes its Sustituye
                ' branch and prints empty relation code and UUID.
                If comprobantesDAT.Sustituye IsNot Nothing Then
                    If comprobantesDAT.Sustituye.Timbre.UUID <> "" Then
                        ReDim wcomprobante.CfdiRelacionados(0)
                        wcomprobante.CfdiRelacionados(0) = New ComprobanteCfdiRelacionados
                        wcomprobante.CfdiRelacionados(0).TipoRelacion = c_TipoRelacion.Item04
                        ReDim wcomprobante.CfdiRelacionados(0).CfdiRelacionado(0)
                        wcomprobante.CfdiRelacionados(0).CfdiRelacionado(0) = New ComprobanteCfdiRelacionadosCfdiRelacionado
                        wcomprobante.CfdiRelacionados(0).CfdiRelacionado(0).UUID = comprobantesDAT.Sustituye.Timbre.UUID
                    End If
                End If

                'Pagos
                wpagos = New Pagos
                ' One Pago element carries every related document, so a single receipt settles all
                ' of Relacionado at once.
                wpagos.Version = "2.0"
                ReDim wpagos.Pago(0)
                wpagos.Pago(0) = New PagosPago
                Dim idcomprobante As UInteger
                ' Used below to find, in each related document's payment list, the entry that
                ' belongs to this receipt.
                idcomprobante = comprobantesDAT.Id
                'Validacion de cheque
                Dim wfecha As Object
                ' Method id 1 takes the date from the payment itself; every other id reads
                ' Cheque.Fecha, so Cheque must be present for those payments or the Catch block
                ' runs.
                Select Case comprobantesDAT.Pagos(0).IdMetodoPago
                    Case 1
                        wfecha = comprobantesDAT.Pagos(0).FechaPago
                    Case Else
                        wfecha = comprobantesDAT.Pagos(0).Cheque.Fecha
                End Select

                ' CStr renders the date with its time part, and only the text before the first
                ' space is kept; CDate parses it back under the current culture, so FechaPago
                ' carries the date at midnight.
                Dim fechapartes As String() = Split(CStr(wfecha), " ")
                Dim fechacorta As String = fechapartes(0).ToString()

                wpagos.Pago(0).FechaPago = CDate(fechacorta)
                ' Relies on FormaPagoEnum having the same numeric values as c_FormaPagop; the cast
                ' does not check names.
                wpagos.Pago(0).FormaDePagoP = CType(comprobantesDAT.FormaPagoEnum, c_FormaPagop)
                wpagos.Pago(0).MonedaP = c_MonedaP.MXN
                ' The Pago Monto is the receipt's whole Importe, while each related document below
                ' takes its own amount from Pagos(iRel).
                wpagos.Pago(0).Monto = ((comprobantesDAT.Importe))
                Dim montoPago As Decimal = ((comprobantesDAT.Importe))
                ' Only method ids 9 and 19 add bank data: NumOperacion becomes the first payment's
                ' Id, and both RFCs and accounts come from its Cheque, which must not be Nothing
                ' here.
                If comprobantesDAT.Pagos(0).IdMetodoPago = 9 Or comprobantesDAT.Pagos(0).IdMetodoPago = 19 Then 'Si no es efectivo llevan el numero de operacion Transferencia
                    ''I- SI PAGO CON CHEQUE NACIONAL'

                    wpagos.Pago(0).NumOperacion = comprobantesDAT.Pagos(0).Id
                    'ordenante ,beneficiario
                    wpagos.Pago(0).RfcEmisorCtaOrd = (comprobantesDAT.Pagos(0).Cheque.RFCOrigen)
                    wpagos.Pago(0).CtaOrdenante = comprobantesDAT.Pagos(0).Cheque.Cuenta
                    wpagos.Pago(0).RfcEmisorCtaBen = comprobantesDAT.Pagos(0).Cheque.RFCDestino


                    wpagos.Pago(0).CtaBeneficiario = comprobantesDAT.Pagos(0).Cheque.CuentaDestino

                End If
                ' Exchange rate 1 matches MonedaP MXN, and the report prints a fixed 1.00 for it
                ' as well.
                wpagos.Pago(0).TipoCambioPSpecified = True
                wpagos.Pago(0).TipoCambioP = CDec("1")

                ' Running totals across related documents: ttot sums paid amounts, montodist sums
                ' tax bases and totaldist sums each document's rounded tax, so the header tax
                ' equals the sum of the per-document taxes.
                Dim importepago As Decimal = 0
                Dim TIVA As Decimal = 0
                Dim ttot As Decimal = 0
                Dim importebase As Decimal = 0
                Dim montodist As Decimal = 0
                Dim totaldist As Decimal = 0
                Dim iRel As Integer = 0

                ' Sized to Relacionado.Count; an empty list gives a zero-length array, the loop is
                ' skipped and the tax block and Totales all come out as zero.
                ReDim wpagos.Pago(0).DoctoRelacionado(comprobantesDAT.Relacionado.Count - 1)
                ' iRel pairs each related document r with Pagos(iRel), so both lists must be in
                ' matching order.
                For Each r In comprobantesDAT.Relacionado
                    wpagos.Pago(0).DoctoRelacionado(iRel) = New PagosPagoDoctoRelacionado
                    wpagos.Pago(0).DoctoRelacionado(iRel).IdDocumento = r.Timbre.UUID
                    wpagos.Pago(0).DoctoRelacionado(iRel).Serie = r.Serie
                    wpagos.Pago(0).DoctoRelacionado(iRel).Folio = r.Folio
                    wpagos.Pago(0).DoctoRelacionado(iRel).MonedaDR = c_Moneda.MXN
                    Dim metodo As Object
                    Dim IdPago As UInteger
                    Dim importenc As Object

                    If comprobantesDAT.Relacionado(iRel).MetodoPago = "" Then
                        metodo = "2"
                    Else
                        metodo = comprobantesDAT.Relacionado(iRel).MetodoPago
                    End If
                    ' The payment Id for this document, used below to find its position among the
                    ' document's payments.
                    IdPago = comprobantesDAT.Pagos(iRel).Id

                    Dim acumulado As Decimal = 0
                    ' For EsUltracredito acumulado stays 0; otherwise it is the sum of every
                    ' payment recorded on document r, including the current one.
                    If comprobantesDAT.EsUltracredito Then
                    Else
                        acumulado = r.Pagos.Sum(Function(o) o.Importe)
                    End If


                    ' Balance before this payment: with a document Importe of 1160, acumulado 700
                    ' and this payment 400, importenc is 1160 - (700 - 400) = 860.
                    importenc = comprobantesDAT.Relacionado(iRel).Importe - (acumulado - comprobantesDAT.Pagos(iRel).Importe)

                    montoPago = comprobantesDAT.Pagos(iRel).Importe

                    If montoPago > importenc Or montoPago - importenc < 0.9 Then
                        ' When the payment and the prior balance have the same integer part, or
                        ' the balance exceeds the payment by less than 0.9, the document is shown
                        ' as settled: saldo anterior equals the payment and saldo insoluto is
                        ' 0.00. With importenc 860.50 and a payment of 860.00, saldo anterior
                        ' 860.00, pagado 860.00, insoluto 0.00.
                        If Int(montoPago) = Int(importenc) Or importenc - montoPago < 0.9 Then
                            wpagos.Pago(0).DoctoRelacionado(iRel).ImpSaldoAnt = CDec(montoPago)

                            wpagos.Pago(0).DoctoRelacionado(iRel).ImpPagado = FormatCurrency(comprobantesDAT.Pagos(iRel).Importe, 2)
                            wpagos.Pago(0).DoctoRelacionado(iRel).ImpSaldoInsoluto = FormatCurrency(CDec(montoPago - montoPago), 2)
                        Else
                            ' Partial payment: with importenc 860 and a payment of 400, saldo
                            ' anterior is 860 and insoluto is the document Importe minus
                            ' acumulado, 1160 - 700 = 460.
                            wpagos.Pago(0).DoctoRelacionado(iRel).ImpSaldoAnt = CDec(importenc)

                            wpagos.Pago(0).DoctoRelacionado(iRel).ImpPagado = FormatCurrency(comprobantesDAT.Pagos(iRel).Importe, 2)
                            wpagos.Pago(0).DoctoRelacionado(iRel).ImpSaldoInsoluto = FormatCurrency(CDec(comprobantesDAT.Relacionado(iRel).Importe - acumulado), 2)
                        End If
                    Else
                        wpagos.Pago(0).DoctoRelacionado(iRel).ImpSaldoAnt = CDec(importenc)
                        wpagos.Pago(0).DoctoRelacionado(iRel).ImpPagado = FormatCurrency(comprobantesDAT.Pagos(iRel).Importe, 2)
                        wpagos.Pago(0).DoctoRelacionado(iRel).ImpSaldoInsoluto = FormatCurrency(importenc - comprobantesDAT.Pagos(iRel).Importe, 2)
                    End If
                    ' Base is the paid amount taken out of the tax rate and kept to two decimals,
                    ' then tax is base times rate; a payment of 1160 at 0.16 gives base 1000.00
                    ' and tax 160.
                    importepago = FormatCurrency(comprobantesDAT.Pagos(iRel).Importe, 2)
                    importebase = FormatCurrency(comprobantesDAT.Pagos(iRel).Importe / (1 + comprobantesDAT.PorcentajeImpuesto), 2)
                    TIVA = importebase * comprobantesDAT.PorcentajeImpuesto

                    ' Every related document gets ObjetoImpDR Item02, equivalence 1 and exactly
                    ' one transferred tax.
                    wpagos.Pago(0).DoctoRelacionado(iRel).ObjetoImpDR = c_ObjetoImpp.Item02
                    wpagos.Pago(0).DoctoRelacionado(iRel).EquivalenciaDRSpecified = True
                    wpagos.Pago(0).DoctoRelacionado(iRel).EquivalenciaDR = 1
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR = New PagosPagoDoctoRelacionadoImpuestosDR
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR = New PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR(0) {}
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0) = New PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR

                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).BaseDR = importebase
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).ImporteDRSpecified = True
                    ' Rounded away from zero to two places: a payment of 160.00 gives base 137.93,
                    ' and 137.93 × 0.16 = 22.0688 is written as 22.07.
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).ImporteDR = Math.Round(CDec(TIVA), 2, MidpointRounding.AwayFromZero)
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).ImpuestoDR = c_Impuestop.Item002

                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).TasaOCuotaDRSpecified = True
                    ' The rate is written with six decimals, so 0.16 is formatted as 0.160000.
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).TasaOCuotaDR = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                    wpagos.Pago(0).DoctoRelacionado(iRel).ImpuestosDR.TrasladosDR(0).TipoFactorDR = c_TipoFactorp.Tasa
                    ' Worked totals for payments of 1160 and 580 at 0.16: bases 1000 and 500,
                    ' taxes 160 and 80, giving montodist 1500, totaldist 240 and ttot 1740.
                    ttot = ttot + importepago

                    montodist = montodist + importebase
                    totaldist = totaldist + Math.Round(CDec(TIVA), 2, MidpointRounding.AwayFromZero)
                    ' Indexing the query with (0) needs at least one payment on r whose
                    ' IdComprobante equals this receipt's Id; otherwise an exception is raised and
                    ' the Catch block logs it.
                    Dim IDPAGOPARCIALIDAD = (From o In r.Pagos Where o.IdComprobante = idcomprobante)(0).Id
                    Dim iCont = 0
                    ' NumParcialidad is the 1-based position of IdPago among r's payments sorted
                    ' by Id: with Ids 5, 9 and 12 and IdPago 9 the count stops at 2. If IdPago is
                    ' not in the list, the count ends at the number of payments.
                    For Each pago In (From o In r.Pagos Order By o.Id).ToList
                        If pago.Id = IdPago Then
                            iCont = iCont + 1
                            Exit For
                        Else
                            iCont = iCont + 1
                        End If
                    Next

                    wpagos.Pago(0).DoctoRelacionado(iRel).NumParcialidad = CStr(iCont)
                    iRel = iRel + 1
                Next
                ' Header tax block for the Pago: one transferred tax whose base and amount are the
                ' rounded sums of the per-document values, with the same rate and factor.
                wpagos.Pago(0).ImpuestosP = New PagosPagoImpuestosP
                wpagos.Pago(0).ImpuestosP.TrasladosP = New PagosPagoImpuestosPTrasladoP(0) {}
                wpagos.Pago(0).ImpuestosP.TrasladosP(0) = New PagosPagoImpuestosPTrasladoP

                wpagos.Pago(0).ImpuestosP.TrasladosP(0).BaseP = Math.Round(CDec(montodist), 2, MidpointRounding.AwayFromZero)
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).ImportePSpecified = True
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).ImporteP = Math.Round(CDec(totaldist), 2, MidpointRounding.AwayFromZero)
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaPSpecified = True
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaP = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).TipoFactorP = c_TipoFactorp.Tasa
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).ImpuestoP = c_Impuestop.Item002

                wpagos.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaP = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6)
                wpagos.Pago(0).ImpuestosP.TrasladosP(0).TipoFactorP = c_TipoFactorp.Tasa

                ' Totales reuse the same sums, and MontoTotalPagos is the sum of the paid amounts,
                ' not the receipt's Importe used for Monto.
                wpagos.Totales = New PagosTotales
                wpagos.Totales.TotalTrasladosBaseIVA16Specified = True
                wpagos.Totales.TotalTrasladosBaseIVA16 = Math.Round(CDec(montodist), 2, MidpointRounding.AwayFromZero)


                wpagos.Totales.TotalTrasladosImpuestoIVA16Specified = True
                wpagos.Totales.TotalTrasladosImpuestoIVA16 = Math.Round(CDec(totaldist), 2, MidpointRounding.AwayFromZero)
                wpagos.Totales.MontoTotalPagos = Math.Round(CDec(ttot), 2, MidpointRounding.AwayFromZero)

                Dim filepathxml As String
                ' Working folder for every intermediate write; the name is cfdi followed by RFC,
                ' Serie and Folio, so a second receipt with the same three values replaces these
                ' files.
                filepathxml = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                Dim xmlFilename As String = Path.Combine(filepathxml, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                ' First write of the comprobante, still without a complement.
                CreaXMLFP(wcomprobante, xmlFilename, True)

                ' The payments complement is written to the same path as the comprobante file and
                ' replaces it. It is read back into docPagos before the comprobante is serialized
                ' again, because that second write overwrites the payments file with the full
                ' comprobante.
                Dim xmlpagosFilename As String = Path.Combine(filepathxml, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                CreaXMLpagos(wpagos, xmlpagosFilename, True)


                'Leemos el XMl Comprobante
                Dim doc = New XmlDocument()
                doc.Load(xmlFilename)

                Dim docPagos = New XmlDocument()
                docPagos.Load(xmlpagosFilename)
                ' The root of the serialized payments file becomes the only element of
                ' Complemento.Any, so the next serialization embeds the complement inside the
                ' comprobante.
                wcomprobante.Complemento = New ComprobanteComplemento() With {.Any = {TryCast(docPagos.ImportNode(docPagos.DocumentElement, True), XmlElement)}}

                ' Rewrites the shared file, now holding the full comprobante with its complement.
                CreaXMLFP(wcomprobante, xmlFilename, True)
                '------------------------------------------------------------------------------
                'Leer el certificado para extraer la llave pública
                Dim WX509Certificate2 As New X509Certificate2
                ' Certificate path from settings; the file bytes are loaded into an
                ' X509Certificate2 only to take its raw data.
                Dim Rutacert As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString()

                Dim bytCer() As Byte
                'leer archivo certificado
                bytCer = ReadFile(Rutacert)
                WX509Certificate2 = New X509Certificate2(bytCer)
                ' Certificado holds the Base64 text of the certificate's raw encoded bytes.
                Dim LlavePublica As Object = Convert.ToBase64String(WX509Certificate2.GetRawCertData)
                wcomprobante.Certificado = LlavePublica

                ' NoCertificado comes straight from settings and is not read from the certificate,
                ' so the two settings must refer to the same certificate.
                Dim numcert As String = ResourceHelper.GetAppSetting("APL.CertNumber").ToString()
                wcomprobante.NoCertificado = numcert

                'Obteniendo cadena original
                Dim cadenaOriginal As String
                ' Certificado and NoCertificado are set before this write because the original
                ' string is computed from the file exactly as written here.
                Dim xslFilename As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString()
                Dim xmlParsed As String = Path.Combine(filepathxml, "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                CreaXMLFP(wcomprobante, xmlParsed, True)
                ' GetCadenaOriginal applies the configured XSLT to the file just written; the
                ' result is both signed and printed on the report.
                cadenaOriginal = GetCadenaOriginal(xmlParsed, xslFilename)

                'Generando sello digital
                Dim selloDigital As String
                Dim digitalSeal As Byte()
                ' The PFX is opened with the Exportable flag because ExportParameters(True) needs
                ' the private key parameters.
                Dim pfxFilename = ResourceHelper.GetAppSetting("APL.PFXFile").ToString()
                Dim password = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
                Dim certKEY As X509Certificate2 = New X509Certificate2(pfxFilename, password, X509KeyStorageFlags.Exportable)
                ' The cast requires the PFX private key to be an RSACryptoServiceProvider; the
                ' parameters are then copied into a new provider that does the signing.
                Dim rsaCsp As RSACryptoServiceProvider = CType(certKEY.PrivateKey, RSACryptoServiceProvider)
                Dim rsa As RSACryptoServiceProvider = New RSACryptoServiceProvider
                rsa.ImportParameters(rsaCsp.ExportParameters(True))
                ' SHA256 signature over the UTF-8 bytes of the original string, stored
                ' Base64-encoded as Sello.
                digitalSeal = rsa.SignData(Encoding.UTF8.GetBytes(cadenaOriginal), "SHA256")
                selloDigital = Convert.ToBase64String(digitalSeal)
                wcomprobante.Sello = selloDigital
                '--------------------------------------------------------------------------------------------
                CreaXMLFP(wcomprobante, xmlParsed, True)
                'Guardamos el XML - Sello
                Dim docGen = New XmlDocument()
                ' Loaded after the last serialization, so the document already holds Sello,
                ' Certificado and NoCertificado.
                docGen.Load(xmlParsed)
                Dim attr As XmlAttribute
                ' Adds schemaLocation in the XML Schema instance namespace on the root, naming the
                ' CFDI 4.0 and Pagos 2.0 schema locations, after the seal has been computed.
                attr = docGen.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                attr.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd http://www.sat.gob.mx/Pagos20 http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos20.xsd   "
                docGen.DocumentElement.SetAttributeNode(attr)

                ' Saved so the working file matches the exact text sent to the stamping service.
                docGen.Save(xmlParsed)

                'PAC
                '-------------
                'Llamada al web service para que nos devuelva el timbrado de los atributos del timbrado

                Dim apifacturalo As String = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()

                Dim clientfact = New facturaloplus.ServicioTimbradoWSPortTypeClient
                Dim RespuestaTimbrado As New facturaloplus.RespuestaTimbrado

                ' Sends the configured key value and the whole document text to the stamping
                ' service; the response carries the stamped XML in data or an explanation in
                ' message.
                RespuestaTimbrado = clientfact.timbrar(apifacturalo, docGen.InnerXml)


                ' Joined by plain concatenation, so the XMLPath setting must end with a path
                ' separator.
                Dim pathgeneraxml As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()


                ' An empty data means no stamp: the message and the word Error are written to a
                ' .bit file, then an exception is thrown. The Catch block then rewrites the same
                ' .bit file with only the message, so the word Error does not remain. A data of
                ' Nothing fails on Length and also ends in the Catch block.
                If RespuestaTimbrado.data.Length = 0 Then
                    Dim pathgeneraxmlbit As String
                    pathgeneraxmlbit = ResourceHelper.GetAppSetting("APL.BITPath").ToString()

                    Dim SWBIT As New System.IO.StreamWriter(pathgeneraxmlbit & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                    ' Finalmente, grabamos y cerramos.
                    SWBIT.Write(RespuestaTimbrado.message)
                    SWBIT.Write("Error")
                    SWBIT.Close()
                    Throw New Exception(RespuestaTimbrado.message)
                End If

                Dim Docu = New XmlDocument()
                ' The service returns the stamped document as text; it is parsed and saved under
                ' the same cfdi name in the XML folder.
                Docu.LoadXml(RespuestaTimbrado.data)
                Docu.Save(pathgeneraxml & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                Dim doctimbre = New XmlDocument()
                doctimbre.Load(pathgeneraxml & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")

                '********************************************************************
                Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(Comprobante))
                Dim myStream As New FileStream(pathgeneraxml & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml", FileMode.Open)
                ' Deserialized from the saved file so the stamped complement can be reached as
                ' typed objects.
                Dim Timbrado = CType(xmlSerializer.Deserialize(myStream), Comprobante)
                myStream.Close()

                ' Complemento.Any(0) is taken as the Pagos element, which holds only while the
                ' stamped complement keeps Pagos as its first child.
                Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Timbrado.Complemento.Any(0).OuterXml)

                Dim mstream As New MemoryStream(byteArray)

                Dim serialPagos As New System.Xml.Serialization.XmlSerializer(GetType(Pagos))
                ' deserializamos nuestro objeto
                Dim docpago As Pagos
                ' docpago supplies the per-document rows and the header tax values for the report.
                docpago = CType(serialPagos.Deserialize(mstream), Pagos)

                Dim docestamp = New XmlDocument()
                docestamp.Load(pathgeneraxml & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml")
                ' GetElementsByTagName matches the qualified name, so every lookup below depends
                ' on the stamped XML using the cfdi prefix; inside each loop the last match wins.
                Dim nodoObtenido As System.Xml.XmlNodeList = docestamp.GetElementsByTagName("cfdi:Comprobante")
                Dim CFDITipoComprobante As Object = ""
                Dim CFDISerie As Object = ""
                Dim CFDIFolio As Object = ""
                Dim Cfecha As Object = ""

                Dim CFDISello As Object = ""
                Dim certificado As Object = ""
                Dim CFDISubtotal As Object = ""
                Dim CFDITotal As Object = ""
                Dim _cfdimoneda As Object = ""
                Dim condiciones As Object = ""
                Dim CFDIFormaPago As Object = ""
                Dim CFDIMetodoPago As Object = ""
                Dim UsoCfdi As Object = ""
                Dim Lugarexp As Object = ""
                Dim cdescuento As Object = ""

                If nodoObtenido.Count > 0 Then
                    'Se obtiene la informacion del comprobante.-----------------
                    For Each node As XmlElement In nodoObtenido
                        ' CFDITipoComprobante feeds titcodcomprobante in the report.
                        CFDITipoComprobante = VarXml(node, "TipoDeComprobante")
                        CFDISerie = VarXml(node, "Serie")
                        CFDIFolio = VarXml(node, "Folio")
                        Cfecha = VarXml(node, "Fecha")
                        CFDISello = VarXml(node, "Sello")

                        certificado = VarXml(node, "NoCertificado")
                        CFDISubtotal = VarXml(node, "SubTotal")
                        cdescuento = VarXml(node, "Descuento")
                        CFDITotal = VarXml(node, "Total")

                        _cfdimoneda = VarXml(node, "Moneda")
                        condiciones = VarXml(node, "condicionesDePago")
                        CFDIFormaPago = VarXml(node, "FormaPago")
                        CFDIMetodoPago = VarXml(node, "MetodoPago")
                        UsoCfdi = VarXml(node, "UsoCFDI")
                        Lugarexp = VarXml(node, "LugarExpedicion")
                    Next
                End If


                Dim CFDIEmisorRFC As Object = ""
                Dim CFDIEmisor As Object = ""
                Dim RegimenFiscal As String = ""
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'Obtenemos los datos del RFC DEL EMISOR
                nodoObtenido = docestamp.GetElementsByTagName("cfdi:Emisor")
                If nodoObtenido.Count > 0 Then
                    'Se obtiene la informacion del comprobante.-----------------
                    For Each node As XmlElement In nodoObtenido
                        CFDIEmisorRFC = VarXml(node, "Rfc")
                        CFDIEmisor = VarXml(node, "Nombre")
                        RegimenFiscal = VarXml(node, "RegimenFiscal")
                    Next
                End If

                Dim CFDIReceptorRFC As Object = ""
                Dim Receptor As Object = ""
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                nodoObtenido = docestamp.GetElementsByTagName("cfdi:Receptor")

                If nodoObtenido.Count > 0 Then
                    'Se obtiene la informacion del comprobante.-----------------
                    For Each node As XmlElement In nodoObtenido
                        CFDIReceptorRFC = VarXml(node, "Rfc")
                        Receptor = VarXml(node, "Nombre")
                        ' The Receptor's UsoCFDI replaces whatever was read from the Comprobante
                        ' element, and this value is what the report prints.
                        UsoCfdi = VarXml(node, "UsoCFDI")
                    Next
                End If

                Dim CFDIImpuesto As Object = ""

                nodoObtenido = docestamp.GetElementsByTagName("cfdi:Impuestos")
                If nodoObtenido.Count > 0 Then
                    'Se obtiene la informacion del comprobante.-----------------
                    For Each node As XmlElement In nodoObtenido.Item(1).ChildNodes(0)
                        CFDIImpuesto = VarXml(node, "Importe")

                    Next
                End If

                '*****DATOS DEL COMPLEMENTO*****************************************************************************
                'Inicio del COMPLEMENTO-----------------------------

                ' Datos PAGO2 del complemento-------------

                Dim uid As Object = ""
                Dim fechatim As Object = ""
                Dim nocertsat As Object = ""
                Dim cfdisello2 As Object = ""
                Dim SelloSAT As Object = ""

                'Variables Pagos-----------------------------------------------------------------------

                Dim FechaPago As String = ""
                Dim Monto As String = ""
                Dim TipoCambioP As String = ""
                Dim MonedaP As String = ""
                Dim FormaDePago As String = ""
                Dim formapagost As String = ""

                Dim NumOperacion As String = ""

                'Datos del emisor-------------------------------------------------------------------------
                Dim RFCEmisorCtaOrdenante As String = ""
                Dim CtaBeneficiario As String = ""

                Dim RfcEmisorCtaBen As String = ""
                Dim CtaOrdenante As String = ""
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                Dim idDocumento As String = ""
                Dim Serie As String = ""
                Dim Folio As String = ""
                Dim TipoCambioDR As String = ""
                Dim MetodoDePagoDR As String = ""
                Dim NumParcialidad As String = ""

                Dim ImpSaldoAnt As String = ""
                Dim ImpPagado As String = ""
                Dim ImpSaldoInsoluto As String = ""
                Dim MonedaDR = ""

                Dim TipoCadPago As String = ""
                Dim CertPago As String = ""
                Dim CadPago As String = ""
                Dim SelloPago As String = ""

                Dim BaseDR As Double
                Dim ImporteDR As Double
                Dim ImpuestoDR As Double
                Dim TipoFactorDR As String = ""
                Dim TasaOCuotaDR As Double

                Dim Bas As Double

                Dim Imp As Double
                Dim Tipo As String = ""
                Dim Tas As Double
                Dim ImporP As Double
                ' Complement data comes from the stamped file: the stamp attributes from
                ' TimbreFiscalDigital and the bank data from the Pago element.
                nodoObtenido = docestamp.GetElementsByTagName("cfdi:Complemento")
                If nodoObtenido.Count > 0 Then
                    'PRIMER NODO PARA CFDI
                    For Each node As XmlElement In nodoObtenido.Item(0)

                        If node.LocalName Like "TimbreFiscalDigital" Then


                            uid = VarXml(node, "UUID")
                            fechatim = VarXml(node, "FechaTimbrado")
                            nocertsat = VarXml(node, "NoCertificadoSAT")
                            cfdisello2 = VarXml(node, "SelloCFD")
                            SelloSAT = VarXml(node, "SelloSAT")
                        End If
                    Next

                    'SEGUNDO NODO PARA PAGOS-----------------------------------------------------------
                    For Each node As XmlElement In nodoObtenido.Item(0).ChildNodes(0)
                        If node.LocalName Like "Pago" Then

                            FechaPago = VarXml(node, "FechaPago")
                            Monto = VarXml(node, "Monto")
                            ' The exchange rate is printed as a fixed 1.00, and the payment form
                            ' name comes from comprobantesDAT rather than from the XML.
                            TipoCambioP = "1.00"
                            MonedaP = VarXml(node, "MonedaP")
                            FormaDePago = VarXml(node, "FormaDePagoP")
                            formapagost = comprobantesDAT.FormaPago
                            NumOperacion = VarXml(node, "NumOperacion")

                            ''***datos relacionado
                            RFCEmisorCtaOrdenante = VarXml(node, "RfcEmisorCtaOrd")
                            CtaBeneficiario = VarXml(node, "CtaBeneficiario")
                            RfcEmisorCtaBen = VarXml(node, "RfcEmisorCtaBen")
                            CtaOrdenante = VarXml(node, "CtaOrdenante")
                            ''****************---------------------------------------

                            TipoCadPago = VarXml(node, "TipoCadPago")
                            CertPago = VarXml(node, "CertPago")
                            CadPago = VarXml(node, "CadPago")
                            SelloPago = VarXml(node, "SelloPago ")

                        End If
                    Next

                    ' Rows.Add fills columns by position, so the column order here must match the
                    ' argument order of the Rows.Add call below.
                    DTRelacionado.Columns.Add("DoctoRelacionado", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("IdDocumento", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("Serie", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("Folio", Type.GetType("System.String"))

                    DTRelacionado.Columns.Add("TipodeCambio", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("MetodoDepagoDr", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("Numparcialidad", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("ImpSaldoAnt", Type.GetType("System.Decimal"))

                    DTRelacionado.Columns.Add("ImpPagado", Type.GetType("System.Decimal"))
                    DTRelacionado.Columns.Add("ImpSaldoInsoluto", Type.GetType("System.Decimal"))
                    DTRelacionado.Columns.Add("MonedaDr", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("BaseDr", Type.GetType("System.Decimal"))

                    DTRelacionado.Columns.Add("ImpuestoDr", Type.GetType("System.Decimal"))
                    DTRelacionado.Columns.Add("TipofactorDr", Type.GetType("System.String"))
                    DTRelacionado.Columns.Add("tasaocuotaDr", Type.GetType("System.Decimal"))
                    DTRelacionado.Columns.Add("ImporteDr", Type.GetType("System.Decimal"))

                    ' One row per related document, taken from the deserialized complement. The
                    ' scalar variables keep the last document's values after the loop, and those
                    ' values feed the single-document rel parameters of the report.
                    For Each drel In docpago.Pago
                        For Each drelb In drel.DoctoRelacionado


                            idDocumento = drelb.IdDocumento
                            Serie = drelb.Serie
                            Folio = drelb.Folio
                            TipoCambioDR = "1.00"
                            NumParcialidad = drelb.NumParcialidad
                            ImpSaldoAnt = drelb.ImpSaldoAnt
                            ImpPagado = drelb.ImpPagado
                            ImpSaldoInsoluto = drelb.ImpSaldoInsoluto
                            MonedaDR = CStr(drelb.MonedaDR)

                            BaseDR = CDbl(drelb.ImpuestosDR.TrasladosDR(0).BaseDR)
                            ' The enum name's last three characters are converted to a number, so
                            ' Item002 becomes 002 and then 2.
                            ImpuestoDR = CDbl(Right(drelb.ImpuestosDR.TrasladosDR(0).ImpuestoDR.ToString(), 3))
                            TipoFactorDR = CStr(drelb.ImpuestosDR.TrasladosDR(0).TipoFactorDR)
                            TasaOCuotaDR = CDbl(drelb.ImpuestosDR.TrasladosDR(0).TasaOCuotaDR)
                            ImporteDR = CDbl(drelb.ImpuestosDR.TrasladosDR(0).ImporteDR)

                            ' Walks the Pago's header taxes and keeps the last one in Bas, Imp,
                            ' Tipo, Tas and ImporP; these values are not placed in the row.
                            For Each traslado In drel.ImpuestosP.TrasladosP
                                Bas = CDbl(traslado.BaseP)
                                Imp = CDbl(traslado.ImpuestoP)
                                Tipo = CStr(traslado.TipoFactorP)
                                Tas = CDbl(traslado.TasaOCuotaP)
                                ImporP = CDbl(traslado.ImporteP)

                            Next

                            ' The DoctoRelacionado column is always empty.
                            DTRelacionado.Rows.Add("", idDocumento, Serie, Folio, TipoCambioDR, MetodoDePagoDR, NumParcialidad, ImpSaldoAnt, ImpPagado,
                                              ImpSaldoInsoluto, MonedaDR, BaseDR, ImpuestoDR, TipoFactorDR, TasaOCuotaDR, ImporteDR)
                        Next
                    Next
                End If

                Dim tiporel As Object = ""
                Dim uuidorre As Object = ""
                ' Relation code and UUID read back from the stamped XML, used by the report only
                ' in its Sustituye branch.
                nodoObtenido = docestamp.GetElementsByTagName("cfdi:CfdiRelacionados")
                If nodoObtenido.Count > 0 Then
                    'Se obtiene la informacion del comprobante.-----------------
                    For Each node As XmlElement In nodoObtenido
                        tiporel = VarXml(node, "TipoRelacion")

                        ' Walks the children of the first cfdi:CfdiRelacionados and keeps the UUID
                        ' of the last CfdiRelacionado found.
                        For Each xnodo In nodoObtenido.Item(0)
                            If xnodo.LocalName Like "CfdiRelacionado" Then
                                uuidorre = VarXml(CType(xnodo, XmlElement), "UUID")
                            End If
                        Next
                    Next

                End If

                Dim codigoP As String = ""
                Dim cant As String = ""
                Dim uni As String = ""
                Dim desc As String = ""
                Dim pvalu As String = ""
                Dim Imp2 As String = ""
                Dim idesc As String = ""

                ' Concept table for the report's first data source; it receives a single row.
                Dim DTConceptos As New DataTable
                DTConceptos.Columns.Add("ClaveProdser", Type.GetType("System.String"))
                DTConceptos.Columns.Add("cantidad", Type.GetType("System.String"))
                DTConceptos.Columns.Add("ClaveUnidad", Type.GetType("System.String"))
                DTConceptos.Columns.Add("Descripcion", Type.GetType("System.String"))
                DTConceptos.Columns.Add("ValorUnitario", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("Importe", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("Base", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("Impuesto", Type.GetType("System.String"))
                DTConceptos.Columns.Add("TipoFactor", Type.GetType("System.String"))
                DTConceptos.Columns.Add("TasaOCuota", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("iImporte", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("ImportecDesc", Type.GetType("System.Decimal"))
                DTConceptos.Columns.Add("porDes", Type.GetType("System.Decimal"))

                nodoObtenido = docestamp.GetElementsByTagName("cfdi:Conceptos")
                '-----------------------------------------------------------------------------
                'PRIMER NODO PARA CFDI
                If nodoObtenido.Count > 0 Then
                    For Each node As XmlElement In nodoObtenido
                        If node.LocalName Like "Conceptos" Then
                            'Se obtiene la informacion

                            For Each hijos In nodoObtenido.Item(0)

                                codigoP = VarXml(hijos, "ClaveProdServ")
                                cant = VarXml(hijos, "Cantidad")
                                uni = VarXml(hijos, "ClaveUnidad")
                                desc = VarXml(hijos, "Descripcion")

                                pvalu = VarXml(hijos, "ValorUnitario")
                                Imp2 = VarXml(hijos, "Importe")
                                idesc = VarXml(hijos, "Descuento")

                            Next

                            ' Only the key, quantity, unit and description come from the XML;
                            ' every numeric column is added as 0.
                            DTConceptos.Rows.Add(codigoP, cant, uni, desc, 0, 0, 0, 0, 0, "", 0, 0, 0, 0)

                        End If
                    Next
                End If

                ' RPTPath is joined by concatenation, so it must end with a separator for the
                ' report file to be found.
                Dim localReportPie As New ReportDocument
                Dim rutareportes As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString()

                localReportPie.Load(rutareportes & "pagos2cfdi40.rpt")

                'Pasando valores al reporte desde el DataTable
                Dim ds As New DataSet
                Dim DTA As New DataTable
                Dim dtc As New DataTable

                ' The report binds its data by table name, so these copies must keep the names
                ' DataTable1 and DataTable1_1.
                DTA = DTConceptos.Copy
                DTA.TableName = "DataTable1"
                ds.Tables.Add(DTA)

                ' The related-document table is added only when Relacionado has items; with none,
                ' the report receives only the concept table.
                If comprobantesDAT.Relacionado.Count > 0 Then
                    dtc = DTRelacionado.Copy
                    dtc.TableName = "DataTable1_1"
                    ds.Tables.Add(dtc)


                End If


                localReportPie.SetDataSource(ds)
                'titulo
                localReportPie.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                localReportPie.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                localReportPie.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString)

                localReportPie.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString)
                localReportPie.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString)
                localReportPie.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)

                ' Str puts a leading space before a non-negative number, so Serie A with Folio 123
                ' prints as A 123.
                If comprobantesDAT.Sustituye IsNot Nothing Then
                    localReportPie.SetParameterValue("titcodrelacion", tiporel)
                    localReportPie.SetParameterValue("titnamerelacion", "Sustitucion de Cfdi previos")
                    localReportPie.SetParameterValue("tituuid", uuidorre)
                    localReportPie.SetParameterValue("titfacturarelacionada", comprobantesDAT.Sustituye.Serie & Str(comprobantesDAT.Sustituye.Folio))
                Else
                    localReportPie.SetParameterValue("titcodrelacion", "")
                    localReportPie.SetParameterValue("titnamerelacion", "")
                    localReportPie.SetParameterValue("tituuid", "")
                    localReportPie.SetParameterValue("titfacturarelacionada", "")
                End If
                localReportPie.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                localReportPie.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)

                localReportPie.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                localReportPie.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                localReportPie.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)
                ' The expedition code comes from LugarExpedicion in the stamped XML, which was set
                ' from FacturacionDir.CodigoPostal.
                localReportPie.SetParameterValue("titcodigoexpedicion", Lugarexp)

                localReportPie.SetParameterValue("tittipodocumento", "Pago")
                localReportPie.SetParameterValue("titnumfacturaserie", CFDISerie)
                localReportPie.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)

                localReportPie.SetParameterValue("titfecha", Cfecha)

                localReportPie.SetParameterValue("titcodcomprobante", CFDITipoComprobante)
                'Cliente
                localReportPie.SetParameterValue("secnombrecliente", Receptor)
                localReportPie.SetParameterValue("secrfc", CFDIReceptorRFC)

                ' Client address lines come from comprobantesDAT.Direccion, not from the XML,
                ' which carries only the receiver's postal code.
                localReportPie.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                localReportPie.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                localReportPie.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                localReportPie.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)


                localReportPie.SetParameterValue("seccodusocfdi", UsoCfdi)
                localReportPie.SetParameterValue("secnombreusocfdi", "Pagos")
                localReportPie.SetParameterValue("seccodformapago", CFDIFormaPago)
                localReportPie.SetParameterValue("secmoneda", _cfdimoneda)


                '********************************************************************************************
                'Complemento

                localReportPie.SetParameterValue("SecRfcemisor", RFCEmisorCtaOrdenante)
                localReportPie.SetParameterValue("SecCuentaBeneficiaria", CtaBeneficiario)
                localReportPie.SetParameterValue("SecEmisorCuentaBeneficiario", RfcEmisorCtaBen)
                localReportPie.SetParameterValue("seccuentaordenante", CtaOrdenante)
                localReportPie.SetParameterValue("secfechapago", FechaPago)
                localReportPie.SetParameterValue("secmonto", Monto)

                localReportPie.SetParameterValue("sectipocambio", TipoCambioP)
                localReportPie.SetParameterValue("secmonedadep", MonedaP)
                localReportPie.SetParameterValue("seccodformapagodep", FormaDePago)
                localReportPie.SetParameterValue("secnomformapagodep", formapagost)
                localReportPie.SetParameterValue("secnumoperacion", NumOperacion)
                'relacionado
                localReportPie.SetParameterValue("reliddocumento", idDocumento)
                localReportPie.SetParameterValue("relserie", Serie)
                localReportPie.SetParameterValue("relfolio", Folio)
                localReportPie.SetParameterValue("relmoneda", MonedaDR) 'Debe ser el codigo de la moneda y no el nombre
                localReportPie.SetParameterValue("reltipodecambio", "1")
                localReportPie.SetParameterValue("relmetododepago", MetodoDePagoDR)
                localReportPie.SetParameterValue("relparcialidad", NumParcialidad)
                localReportPie.SetParameterValue("relimpsaldant", ImpSaldoAnt)
                localReportPie.SetParameterValue("relimpsaldpagado", ImpPagado)
                localReportPie.SetParameterValue("relimpsaldinsoluto", ImpSaldoInsoluto)
                localReportPie.SetParameterValue("cformapago", "")

                ' The total in words is built from the stamped Total attribute, which this receipt
                ' sets to 0.
                localReportPie.SetParameterValue("pieletras", Numalet.ToCardinal(CFDITotal))
                'pie
                localReportPie.SetParameterValue("piefechaemision", Cfecha)

                localReportPie.SetParameterValue("pienocertificado", certificado)
                localReportPie.SetParameterValue("piefoliofiscal", uid)
                localReportPie.SetParameterValue("piefechadecertificado", fechatim)
                localReportPie.SetParameterValue("pienocertificadosat", nocertsat)

                localReportPie.SetParameterValue("piecodmetododepago", CFDIFormaPago)
                localReportPie.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                localReportPie.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                localReportPie.SetParameterValue("pieregimen", "601 General Ley de Personas Morales")

                localReportPie.SetParameterValue("piecadenaorigina", cadenaOriginal)

                localReportPie.SetParameterValue("pieselloemisor", cfdisello2)
                localReportPie.SetParameterValue("piesellosat", SelloSAT)

                localReportPie.SetParameterValue("pieSubtotal", CFDISubtotal)
                localReportPie.SetParameterValue("Piedescuento", cdescuento)
                localReportPie.SetParameterValue("pieiva", CFDIImpuesto)
                ' secmonto has already received the payment amount, so this reset changes only
                ' pietotal, which the report receives as 0.
                Monto = 0
                localReportPie.SetParameterValue("pietotal", Monto)
                localReportPie.SetParameterValue("foliofac", CFDIFolio)

                ' Header tax values come from the deserialized complement, which needs at least
                ' one Pago holding one transferred tax.
                localReportPie.SetParameterValue("varBasep", docpago.Pago(0).ImpuestosP.TrasladosP(0).BaseP)
                localReportPie.SetParameterValue("varimporteP", docpago.Pago(0).ImpuestosP.TrasladosP(0).ImporteP)
                localReportPie.SetParameterValue("vartasaocuotaP", docpago.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaP)
                ' The value 16 is passed as the tax parameter whatever PorcentajeImpuesto holds.
                Dim implic = "16"

                localReportPie.SetParameterValue("varimpuestoP", implic)
                localReportPie.SetParameterValue("vartipofactorP", docpago.Pago(0).ImpuestosP.TrasladosP(0).TipoFactorP)
                localReportPie.SetParameterValue("vartotalbaseiva16", docpago.Totales.TotalTrasladosBaseIVA16)
                localReportPie.SetParameterValue("vartotalimpuestoiva16", docpago.Totales.TotalTrasladosImpuestoIVA16)

                'Creando el codigo QR
                '-------------------------------------------------------
                Dim mystring As String = "https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + uid + "&re=" + ResourceHelper.GetAppSetting("Facturacion.RFC").ToString() + "&rr=" + CFDIReceptorRFC + "&tt=" + Trim(Str(Val(CFDITotal))) + "&fe=" + Right(CFDISello, 8)

                ' Error correction level H gives the highest redundancy the encoder offers.
                Dim qrencoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
                Dim qrcode = qrencoder.Encode(mystring)
                'Save QR to disk
                Dim pathcode As String = ResourceHelper.GetAppSetting("APL.QRPath").ToString()
                Dim qrFilename = pathcode + "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString() & ".png"

                ' Each QR module is drawn 5 pixels wide with a two-module quiet zone, black on
                ' white; the Using block closes the file before the report reads it.
                Dim g As New GraphicsRenderer(New FixedModuleSize(5, QuietZoneModules.Two), System.Drawing.Brushes.Black, System.Drawing.Brushes.White)
                Using stream = New FileStream(qrFilename, FileMode.Create)
                    g.WriteToStream(qrcode.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using

                ' The report loads the image from this path at export time, so the PNG must
                ' already exist on disk.
                localReportPie.SetParameterValue("picturepath", qrFilename)

                'Guarda el PDF----------------------------------------------
                Dim pathpdf As Object

                pathpdf = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()

                ' rutapdf is the full export path built by concatenation, so PDFPath must end with
                ' a separator; nombrepdf is only the file name stored on the comprobante.
                Dim rutapdf As String = pathpdf & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".pdf"
                Dim nombrepdf As String = "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".pdf"
                ' The report is closed and disposed right after export so its files are released.
                localReportPie.ExportToDisk(ExportFormatType.PortableDocFormat, rutapdf)

                localReportPie.Close()
                localReportPie.Dispose()

                Dim DTRE As New DataTable
                DTRE.Columns.Add("folio", Type.GetType("System.String"))
                DTRE.Columns.Add("serie", Type.GetType("System.String"))
                DTRE.Columns.Add("folioserie", Type.GetType("System.String"))
                DTRE.Columns.Add("fechafactura", Type.GetType("System.String"))
                DTRE.Columns.Add("uuidd", Type.GetType("System.String"))
                DTRE.Columns.Add("subtotal", Type.GetType("System.Decimal"))
                DTRE.Columns.Add("Descuento", Type.GetType("System.Decimal"))
                DTRE.Columns.Add("iva", Type.GetType("System.Decimal"))
                DTRE.Columns.Add("tot66666al", Type.GetType("System.Decimal"))
                DTRE.Columns.Add("filexml", Type.GetType("System.String"))
                DTRE.Columns.Add("filepdf", Type.GetType("System.String"))
                DTRE.Columns.Add("MONEDA", Type.GetType("System.String"))
                DTRE.Columns.Add("TIPODECAMBIO", Type.GetType("System.String"))
                DTRE.Columns.Add("METODODEPAGO", Type.GetType("System.String"))
                Dim strxml As String = "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".xml"

                DTRE.Rows.Add(CFDIFolio, CFDISerie, CFDISerie + CFDIFolio.ToString(), fechatim, uid, 0, 0, 0, 0, strxml, nombrepdf, _cfdimoneda, "1.0", CFDIMetodoPago)
                'Guardar el timbre del documento
                comprobantesDAT.Timbre = New Timbre() With {.UUID = uid, .Fecha = fechatim, .IdComprobante = comprobantesDAT.Id}
                comprobantesDAT.NombrePDF = nombrepdf
                comprobantesDAT.NombreXML = strxml
                ' The caller gets back the same object it passed in, now holding the timbre and
                ' both file names.
                Return comprobantesDAT
            Catch ex As Exception

                Dim filepathxml As String
                filepathxml = ResourceHelper.GetAppSetting("APL.BITPath").ToString()
                ' Any failure, including the empty-response case, overwrites the .bit file with
                ' the exception message, and the new exception carries only that message text.
                Dim SW As New System.IO.StreamWriter(filepathxml & "cfdi" & comprobantesDAT.RFC.ToString() & comprobantesDAT.Serie.ToString() & comprobantesDAT.Folio.ToString() & ".bit", False, System.Text.Encoding.UTF8)
                SW.Write(ex.Message)
                SW.Close()
                Throw New Exception(ex.Message)
            End Try

        End Function

    End Class

End Class
