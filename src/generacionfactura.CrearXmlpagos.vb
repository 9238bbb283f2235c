Imports System.Data.SqlClient
Imports System.Xml
Imports System
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports System.Text
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing
Imports LanleVio.facturaloplus
Imports Nyx.Entities
Imports Zeion.Helpers


Partial Public Class generacionfactura

    Partial Public Class clscfd

        ''' <summary>
        ''' This builds a CFDI 4.0 type P receipt with a Pagos 2.0 complement for the single payment
        ''' attached to comprobantesDAT. With Vemitir True it is signed, stamped and saved under
        ''' XMLPath. Otherwise, a signed but unstamped XML and a preview PDF are produced. In both
        ''' modes the same comprobantesDAT is returned with its PDF and XML file names set.
        ''' </summary>
        Public Shared Function CrearXmlpagos(comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional Vemitir As Boolean = True, Optional ticket As Boolean = False)
            ' comprobante is serialized to one BITPath file several times as it grows: first bare,
            ' then with the Pagos complement, then with Certificado and NoCertificado, and finally
            ' with Sello. Each CreaXMLFP call overwrites the previous content. The Pagos object is
            ' also written to that same path in between, so what is on disk at any moment is only
            ' the latest stage.
            Dim comprobante As New Comprobante
            ' Every failure from here to the Return is handled by the Catch at the end. That
            ' includes a rejected stamp, a missing Cheque and an absent related document. The
            ' Catch writes the message to the .bit file and rethrows it as a plain Exception.
            Try
                With comprobante

                    ' The same setting is printed as titversion in the report, so the XML and the
                    ' PDF always show one value. The schemaLocation added after signing names the
                    ' version 4 schemas.
                    .Version = ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString
                    ' HH gives a 24-hour clock, and the literal T separates date from time. No
                    ' offset or fractional seconds are written, so the value is the local issue
                    ' time as it stands in comprobantesDAT.Fecha.
                    .Fecha = comprobantesDAT.Fecha.ToString("yyyy-MM-ddTHH:mm:ss")
                    .Serie = comprobantesDAT.Serie
                    ' Serie and Folio, together with RFC, make up the name of every file this
                    ' method writes: the draft and stamped XML, the .bit log, the QR PNG and the
                    ' PDF.
                    .Folio = comprobantesDAT.Folio
                    ' A payment receipt omits FormaPago and MetodoPago at the comprobante level.
                    ' The payment form travels in FormaDePagoP instead.
                    .FormaPagoSpecified = False
                    ' The billing address postal code is used as is, without the PadLeft applied
                    ' to the customer's code further down. A numeric value below five digits would
                    ' therefore be written without its leading zero.
                    .LugarExpedicion = comprobantesDAT.FacturacionDir.CodigoPostal
                    .MetodoPagoSpecified = False
                    ' This value is replaced when Descuento is assigned again further down.
                    ' DescuentoSpecified False then keeps the attribute out of the serialized XML
                    ' in either case.
                    .Descuento = CDec("0.00")
                    ' XXX is the ISO 4217 code for no currency. The comprobante itself carries no
                    ' amount, and the currency of the money actually paid is given by MonedaP in
                    ' the complement.
                    .Moneda = c_Moneda.XXX


                    ' The issuer RFC and company name come from the same settings that later fill
                    ' titrfc and titempresa in the report. The RFC also fills the re field of the
                    ' QR text, so changing a setting changes all of these together.
                    .Emisor = New ComprobanteEmisor() With {
                    .Rfc = ResourceHelper.GetAppSetting("Facturacion.RFC").ToString,
                    .Nombre = ResourceHelper.GetAppSetting("Nyx.Company").ToString,
                    .RegimenFiscal = "601"
                }
                    ' For this RFC the receiver regime is fixed, and the fiscal postal code is
                    ' taken from the issuing address instead of the customer's.
                    If comprobantesDAT.RFC = "XAXX010101000" Then
                        .Receptor = New ComprobanteReceptor() With {
                    .Rfc = comprobantesDAT.RFC,
                    .Nombre = comprobantesDAT.RazonSocial,
                    .UsoCFDI = c_UsoCFDI.CP01,
                    .RegimenFiscalReceptor = "616",
                    .DomicilioFiscalReceptor = comprobantesDAT.FacturacionDir.CodigoPostal
                }
                    Else
                        ' PadLeft restores leading zeros lost when the postal code is stored as a
                        ' number, so 6700 becomes "06700".
                        .Receptor = New ComprobanteReceptor() With {
                    .Rfc = comprobantesDAT.RFC,
                    .Nombre = comprobantesDAT.RazonSocial,
                    .UsoCFDI = c_UsoCFDI.CP01,
                    .RegimenFiscalReceptor = comprobantesDAT.Regimenfiscal,
                    .DomicilioFiscalReceptor = comprobantesDAT.Direccion.CodigoPostal.ToString().PadLeft(5, "0"c)
                }
                    End If
                    ' A type P receipt carries zero SubTotal and Total and a single concept with
                    ' zero amounts. The money goes in the Pagos complement.
                    .TipoDeComprobante = c_TipoDeComprobante.P

                    ' ReDim with an upper bound of 0 makes a one-element array, and cont never
                    ' leaves 0. Exactly one concept is therefore written, which is the shape the
                    ' report table below expects.
                    Dim cont As Integer
                    ReDim comprobante.Conceptos(0)
                    cont = 0


                    ' descs is never changed after this, so the Descuento formatted from it is
                    ' always zero.
                    Dim descs As Decimal = 0.0

                    ' The concept uses fixed catalogue values and zero amounts. The report later
                    ' reads these same attributes back from the saved XML to fill its single
                    ' detail row.
                    comprobante.Conceptos(cont) = New ComprobanteConcepto
                    comprobante.Conceptos(cont).Cantidad = CDec("1")
                    comprobante.Conceptos(cont).ClaveProdServ = "84111506"
                    comprobante.Conceptos(cont).Descripcion = "Pago"
                    comprobante.Conceptos(cont).ClaveUnidad = "ACT"

                    ' With DescuentoSpecified False the serializer omits the concept's Descuento
                    ' attribute. When the report reads that attribute back, it therefore finds
                    ' nothing there.
                    comprobante.Conceptos(cont).DescuentoSpecified = False
                    comprobante.Conceptos(cont).ValorUnitario = "0"
                    comprobante.Conceptos(cont).Importe = "0"
                    ' The concept is marked Item01, while the related document in the complement
                    ' is marked ObjetoImpDR Item02. The tax detail lives only in the complement.
                    comprobante.Conceptos(cont).ObjetoImp = c_ObjetoImp.Item01


                    ' FormatCurrency rounds to two decimals and returns text, which Visual Basic
                    ' converts back on assignment. With descs at zero the result is zero.
                    .Descuento = FormatCurrency(descs, 2, TriState.True, TriState.True, TriState.UseDefault)
                    .DescuentoSpecified = False

                    ' These are written as literal zeros rather than computed, as the payment
                    ' receipt requires.
                    .SubTotal = "0"
                    .Total = "0"
                    ' The substitution relation is added only when the replaced receipt has a
                    ' non-empty UUID.
                    If Not comprobantesDAT.Sustituye Is Nothing Then
                        ' In Visual Basic, string comparison treats Nothing as an empty string. A
                        ' Sustituye whose Timbre.UUID is Nothing is therefore skipped just like
                        ' one with an empty UUID, and no CfdiRelacionados element is written.
                        If comprobantesDAT.Sustituye.Timbre.UUID <> "" Then
                            ReDim .CfdiRelacionados(0)
                            .CfdiRelacionados(0) = New ComprobanteCfdiRelacionados
                            ' Only one relation block with one UUID is ever written. The report
                            ' later prints this relation with a fixed substitution label.
                            .CfdiRelacionados(0).TipoRelacion = c_TipoRelacion.Item04
                            'Insertar el folio fiscal(uuid) de la factura origen (Cancelada)
                            ReDim .CfdiRelacionados(0).CfdiRelacionado(0)
                            .CfdiRelacionados(0).CfdiRelacionado(0) = New ComprobanteCfdiRelacionadosCfdiRelacionado
                            .CfdiRelacionados(0).CfdiRelacionado(0).UUID = comprobantesDAT.Sustituye.Timbre.UUID
                        End If

                    End If
                End With


                ' Pagos is built as a separate object rather than as a typed member of
                ' Comprobante. It is serialized on its own, and its root element is then inserted
                ' into Complemento as raw XML.
                Dim pagosdatos As New Pagos
                ' Version 2.0 matches the Pagos20 schema named in the schemaLocation attribute
                ' added after signing.
                pagosdatos.Version = "2.0"
                ReDim pagosdatos.Pago(0)
                pagosdatos.Pago(0) = New PagosPago

                Dim idcomprobante As UInteger = comprobantesDAT.Id
                ' Every lookup in this method takes the first payment whose IdComprobante equals
                ' this receipt's Id. Such a payment must exist, and any other matches are ignored.
                Dim fechapago As Date = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).FechaPago

                ' Split converts the date to text in the current culture and keeps the part before
                ' the first space. This drops the time of day before the text is converted back to
                ' a Date.
                Dim spl As String() = Split(fechapago)
                Dim fechapago1 As String = spl(0).ToString
                ' Parsing the current-culture text back gives the same calendar day at midnight.
                ' For example, a payment made at 14:30 yields a FechaPago whose time part is
                ' 00:00:00.
                pagosdatos.Pago(0).FechaPago = CType(fechapago1, Date)
                ' The numeric values of FormaPagoEnum must line up with the c_FormaPagop members.
                pagosdatos.Pago(0).FormaDePagoP = CType(comprobantesDAT.FormaPagoEnum, c_FormaPagop)
                ' The payment currency is fixed to MXN. TipoCambioP is 1, MonedaDR is MXN and
                ' EquivalenciaDR is 1 further down, so no conversion is ever applied.
                pagosdatos.Pago(0).MonedaP = c_MonedaP.MXN
                ' This Importe is the gross amount paid, VAT included. The same value is reused
                ' for ImpPagado, ImpSaldoInsoluto, MontoTotalPagos and the VAT split below.
                pagosdatos.Pago(0).Monto = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Importe
                ' For methods 9 and 19 the bank account details come from Cheque, so Cheque must
                ' be populated for those payments. NumOperacion takes the payment Id.
                If comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).IdMetodoPago = 9 Or comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).IdMetodoPago = 19 Then
                    pagosdatos.Pago(0).NumOperacion = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Id
                    ' For a method 9 or 19 payment whose Cheque is Nothing, this dereference
                    ' throws, and the Catch writes the message to the .bit file.
                    pagosdatos.Pago(0).RfcEmisorCtaOrd = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Cheque.RFCOrigen
                    pagosdatos.Pago(0).CtaOrdenante = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Cheque.Cuenta
                    pagosdatos.Pago(0).RfcEmisorCtaBen = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Cheque.RFCDestino
                    pagosdatos.Pago(0).CtaBeneficiario = comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Cheque.CuentaDestino
                End If

                ' Setting TipoCambioPSpecified True makes the serializer emit TipoCambioP even
                ' though it is 1.
                pagosdatos.Pago(0).TipoCambioPSpecified = True
                pagosdatos.Pago(0).TipoCambioP = CDec("1")

                ' One DoctoRelacionado is written, tied to the first entry of
                ' comprobantesDAT.Relacionado. A payment that covers several invoices would still
                ' be reported against that one document only.
                ReDim pagosdatos.Pago(0).DoctoRelacionado(0)
                pagosdatos.Pago(0).DoctoRelacionado(0) = New PagosPagoDoctoRelacionado
                ' Only the first related document is used. It must already be stamped, because its
                ' UUID becomes IdDocumento, and its Importe is taken as the original total.
                pagosdatos.Pago(0).DoctoRelacionado(0).IdDocumento = comprobantesDAT.Relacionado(0).Timbre.UUID
                pagosdatos.Pago(0).DoctoRelacionado(0).Serie = comprobantesDAT.Relacionado(0).Serie
                pagosdatos.Pago(0).DoctoRelacionado(0).Folio = comprobantesDAT.Relacionado(0).Folio
                pagosdatos.Pago(0).DoctoRelacionado(0).MonedaDR = c_Moneda.MXN

                Dim importebase As Decimal = 0.0
                Dim impuesto As Decimal = 0.0
                ' saldoant is declared Object. The subtraction that produces ImpSaldoInsoluto is
                ' therefore resolved at run time on the boxed Decimal.
                Dim saldoant As Object
                Dim impmensualidades As Decimal = 0
                ' numpagos becomes NumParcialidad, and numgrupopag is printed as piemensualidad
                ' for ultracredito sales. Both are filled by the loops that follow.
                Dim numpagos As Integer = 0
                Dim numgrupopag As Integer = 0
                If comprobantesDAT.EsUltracredito = True Then

                    ' Payments are scanned in Id order, and the scan stops at the first payment
                    ' belonging to this receipt. Only earlier payments of types 3, 4 and 7 count,
                    ' and later payments never do. numgrupopag counts type 7 payments, including
                    ' the current one.
                    Dim lista As List(Of Nyx.Entities.Pago) = comprobantesDAT.Pagos.OrderBy(Function(o) o.Id).ToList
                    ' Example: payments with Ids 10 (CREDITO, another receipt), 11 (ANTICIPO,
                    ' another receipt) and 12 (CREDITO, this receipt). The loop adds the Importe
                    ' of 10 and 11, exits at 12, and leaves numpagos at 3 and numgrupopag at 2.
                    For Each lst As Nyx.Entities.Pago In lista
                        If lst.IdComprobante = idcomprobante Then
                            numpagos += 1
                            If lst.Tipo = TipoPago.CREDITO Then
                                numgrupopag += 1
                            End If
                            ' Exit For stops the scan at this receipt's own payment. Without it,
                            ' payments with higher Ids would be added to the earlier balance and
                            ' would raise the instalment number.
                            Exit For
                        ElseIf lst.Tipo = TipoPago.ANTICIPO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        ElseIf lst.Tipo = TipoPago.DOTPROPIO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        ElseIf lst.Tipo = TipoPago.CREDITO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                            numgrupopag += 1
                        End If
                    Next
                Else
                    ' Outside the ultracredito case, payments of types 1 and 2 also count as
                    ' earlier instalments. Any other type is left out of both the sum and the
                    ' count.
                    Dim lista As List(Of Nyx.Entities.Pago) = comprobantesDAT.Pagos.OrderBy(Function(o) o.Id).ToList
                    ' If this receipt's payment has the lowest Id, the loop exits on the first
                    ' item. numpagos is then 1 and impmensualidades is 0, so ImpSaldoAnt equals
                    ' the full related total.
                    For Each lst As Nyx.Entities.Pago In lista
                        If lst.IdComprobante = idcomprobante Then
                            numpagos += 1
                            Exit For
                        ElseIf lst.Tipo = TipoPago.ANTICIPO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        ElseIf lst.Tipo = TipoPago.DOTPROPIO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        ElseIf lst.Tipo = TipoPago.CREDITO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        ElseIf lst.Tipo = TipoPago.TRANSFERENCIA Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        ElseIf lst.Tipo = TipoPago.EFECTIVO Then
                            impmensualidades += lst.Importe
                            numpagos += 1
                        End If
                    Next
                End If
                ' The previous balance is the related invoice total minus the counted earlier
                ' payments. For example, a 12000.00 invoice with two earlier payments of 1000.00
                ' gives ImpSaldoAnt 10000.00.
                saldoant = comprobantesDAT.Relacionado(0).Importe - impmensualidades
                ' ImpSaldoAnt gets the difference without explicit rounding. ImpPagado and
                ' ImpSaldoInsoluto, by contrast, pass through FormatCurrency's two-decimal
                ' rounding.
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpSaldoAnt = saldoant
                ' ImpPagado is this payment's full gross amount. For a single payment it equals
                ' Monto and MontoTotalPagos.
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpPagado = FormatCurrency(comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Importe, 2, TriState.True, TriState.True, TriState.UseDefault)

                ' The remaining balance is the previous balance minus this payment. In the example
                ' above, 10000.00 - 1000.00 gives 9000.00.
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpSaldoInsoluto = FormatCurrency(saldoant - comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Importe, 2, TriState.True, TriState.True, TriState.UseDefault)

                ' The instalment number is the earlier payments counted plus this one, so the
                ' example above yields 3.
                pagosdatos.Pago(0).DoctoRelacionado(0).NumParcialidad = numpagos.ToString
                ' Item02 on the related document is what makes the ImpuestosDR block below part of
                ' the document.
                pagosdatos.Pago(0).DoctoRelacionado(0).ObjetoImpDR = c_ObjetoImpp.Item02

                pagosdatos.Pago(0).DoctoRelacionado(0).EquivalenciaDRSpecified = True
                ' An equivalence of 1 matches MonedaDR and MonedaP both being MXN.
                pagosdatos.Pago(0).DoctoRelacionado(0).EquivalenciaDR = CDec(1.000000)

                ' ImpuestosDR holds exactly one transfer line. Its base and amount are computed
                ' from the payment, not copied from the related invoice.
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR = New PagosPagoDoctoRelacionadoImpuestosDR
                ReDim pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0)
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0) = New PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR
                Dim importedoct As Decimal
                Dim importedoct1 As Double
                ' Math.Round on a Decimal rounds half to even by default, so 0.125 becomes 0.12.
                ' importedoct is then divided to get the VAT base.
                importedoct = Math.Round(comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Importe, 2)

                ' The payment includes VAT, so the base is extracted by dividing by 1 + rate.
                ' PorcentajeImpuesto must therefore be a fraction, such as 0.16, not 16. For
                ' example, 1160.00 / 1.16 gives 1000.00.
                importebase = FormatCurrency(importedoct / (1 + comprobantesDAT.PorcentajeImpuesto), 2, TriState.True, TriState.True, TriState.UseDefault)
                ' The same rounded base is used for BaseDR, BaseP and TotalTrasladosBaseIVA16, so
                ' the three always match.
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).BaseDR = importebase
                ' Both factors are rounded to two decimals before multiplying, so the rate must
                ' have no more than two significant decimals to stay exact. Example: base 1000.00
                ' times 0.16 gives ImporteDR 160.00.
                importedoct1 = Math.Round(CDbl(FormatCurrency(importebase, 2, TriState.True, TriState.True, TriState.UseDefault)) * CDbl(FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 2, TriState.True, TriState.True, TriState.UseDefault)), 2)
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).ImporteDRSpecified = True
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).ImporteDR = importedoct1
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).ImpuestoDR = c_Impuestop.Item002

                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).TasaOCuotaDRSpecified = True
                ' Six decimals are kept for the rate, so 0.16 is written as 0.160000.
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).TasaOCuotaDR = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)
                pagosdatos.Pago(0).DoctoRelacionado(0).ImpuestosDR.TrasladosDR(0).TipoFactorDR = c_TipoFactorp.Tasa

                ' ImpuestosP repeats the document-level tax at payment level. With one payment and
                ' one document, its base and amount equal the DR values.
                pagosdatos.Pago(0).ImpuestosP = New PagosPagoImpuestosP
                ' impuesto is computed in Decimal from the already rounded base. Example: 1000.00
                ' times 0.16 gives 160.00, which is written to ImporteP and
                ' TotalTrasladosImpuestoIVA16.
                impuesto = FormatCurrency(importebase * comprobantesDAT.PorcentajeImpuesto, 2, TriState.True, TriState.True, TriState.UseDefault)
                ReDim pagosdatos.Pago(0).ImpuestosP.TrasladosP(0)
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0) = New PagosPagoImpuestosPTrasladoP
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).BaseP = importebase
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).ImportePSpecified = True
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).ImporteP = impuesto
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaPSpecified = True
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaP = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).TipoFactorP = c_TipoFactorp.Tasa
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).ImpuestoP = c_Impuestop.Item002
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaP = FormatCurrency(comprobantesDAT.PorcentajeImpuesto, 6, TriState.True, TriState.True, TriState.UseDefault)
                pagosdatos.Pago(0).ImpuestosP.TrasladosP(0).TipoFactorP = c_TipoFactorp.Tasa

                ' These totals fields are specific to the 16% VAT rate, so they are only
                ' consistent when PorcentajeImpuesto is 0.16.
                pagosdatos.Totales = New PagosTotales
                pagosdatos.Totales.TotalTrasladosBaseIVA16Specified = True
                ' For a 1160.00 payment at 0.16, the totals become base 1000.00 and tax 160.00,
                ' while MontoTotalPagos is 1160.00.
                pagosdatos.Totales.TotalTrasladosBaseIVA16 = importebase
                pagosdatos.Totales.TotalTrasladosImpuestoIVA16Specified = True
                pagosdatos.Totales.TotalTrasladosImpuestoIVA16 = impuesto
                ' Only one payment is reported, so the total of payments equals this payment's
                ' amount.
                pagosdatos.Totales.MontoTotalPagos = FormatCurrency(comprobantesDAT.Pagos.Where(Function(o) o.IdComprobante = idcomprobante)(0).Importe, 2, TriState.True, TriState.True, TriState.UseDefault)

                ' BITPath serves as both the draft folder and the error-log folder. A preview
                ' therefore leaves its XML next to any .bit files.
                Dim fileRepository As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' Files are named cfdi + RFC + Serie + Folio, so producing the same folio again
                ' overwrites the earlier files.
                Dim xmlcfd As String = Path.Combine(fileRepository, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                ' This first write holds comprobante without Complemento, Certificado or Sello.
                CreaXMLFP(comprobante, xmlcfd, True)

                ' xmlpagos names the same file as xmlcfd. The Pagos document therefore replaces
                ' the draft on disk until comprobante is written again below.
                Dim xmlpagos As String = Path.Combine(fileRepository, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                CreaXMLpagos(pagosdatos, xmlpagos, True)
                Dim xmlcfd1 As New XmlDocument()
                xmlcfd1.Load(xmlcfd)
                ' xmlcfd2 holds the serialized Pagos document. Its DocumentElement is what
                ' ImportNode copies into the comprobante's Complemento.
                Dim xmlcfd2 As New XmlDocument()
                xmlcfd2.Load(xmlpagos)

                ' The Pagos element is imported as a detached XmlElement and carried through the
                ' Any array, so it is serialized inside cfdi:Complemento with its own namespace.
                ' Later readers expect it to be the first child of the Complemento.
                comprobante.Complemento = New ComprobanteComplemento() With {
                .Any = {TryCast(xmlcfd2.ImportNode(xmlcfd2.DocumentElement, True), XmlElement)}
                }

                ' The rewrite now contains the Pagos complement, still without certificate data or
                ' seal.
                CreaXMLFP(comprobante, xmlcfd, True)

                Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
                Dim Rutacertificado As String = ResourceHelper.GetAppSetting("APL.CertFile").ToString
                ' The certificate file is read as raw bytes. GetRawCertData then gives its encoded
                ' form, which is stored in base64 as Certificado.
                Dim rawCert() As Byte = ReadFile(Rutacertificado)

                certificado = New X509Certificate2(rawCert)
                Dim cert64 As Object = Convert.ToBase64String(certificado.GetRawCertData)
                comprobante.Certificado = cert64
                Dim num_certificado As String = ResourceHelper.GetAppSetting("APL.CertNumber").ToString
                ' NoCertificado comes from a setting rather than from the loaded certificate.
                ' APL.CertNumber and APL.CertFile have to be changed together when the certificate
                ' is replaced.
                comprobante.NoCertificado = num_certificado
                Dim xml As String = Path.Combine(fileRepository, "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")

                ' This write is the one the original chain is computed from, so it must come after
                ' Certificado and NoCertificado are set and before Sello.
                CreaXMLFP(comprobante, xml, True)
                ' The XSLT setting is passed with the XML path to GetCadenaOriginal. The resulting
                ' text is both signed and printed in the PDF as piecadenaorigina.
                Dim xsl As String = ResourceHelper.GetAppSetting("APL.XSLTFile").ToString
                ' The original chain is built from the file just written, so Certificado and
                ' NoCertificado must already be set. Any change to comprobante after this point,
                ' other than Sello, invalidates the seal.
                Dim cadena_original As String = GetCadenaOriginal(xml, xsl)

                Dim file_pfx As String = ResourceHelper.GetAppSetting("APL.PFXFile").ToString
                ' The PFX password is read from settings in plain form and used only to open the
                ' key file.
                Dim password As String = ResourceHelper.GetAppSetting("APL.PFXPassword").ToString

                Dim certificate1 As New System.Security.Cryptography.X509Certificates.X509Certificate2(file_pfx, password, (X509KeyStorageFlags.Exportable))
                ' ExportParameters(True) only works because the PFX was opened with
                ' X509KeyStorageFlags.Exportable. Copying the key into a fresh provider lets
                ' SignData use SHA256 even when the provider loaded from the PFX does not offer
                ' it.
                Dim rsa2 As System.Security.Cryptography.RSACryptoServiceProvider = DirectCast(certificate1.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)
                Dim rsa1 As New System.Security.Cryptography.RSACryptoServiceProvider
                rsa1.ImportParameters(rsa2.ExportParameters(True))
                ' The chain is encoded as UTF-8 before signing, so the bytes signed match the text
                ' exactly. RSACryptoServiceProvider.SignData produces a PKCS#1 v1.5 signature over
                ' the SHA-256 hash.
                Dim firmaDelCFDI As Byte() = rsa1.SignData(System.Text.Encoding.UTF8.GetBytes(cadena_original), "SHA256")


                ' Sello holds the base64 text of the signature bytes.
                Dim SelloDigital As String = Convert.ToBase64String(firmaDelCFDI)

                ' The seal is written only after the chain has been computed, and the file is then
                ' rewritten with it.
                comprobante.Sello = SelloDigital
                CreaXMLFP(comprobante, xml, True)


                Dim doc As New XmlDocument()
                ' The sealed file is reloaded as a generic XmlDocument, because the typed
                ' serializer does not add the schemaLocation attribute.
                doc.Load(xml)
                ' The schemaLocation attribute is added after signing. It is not among the values
                ' the original chain is built from, so adding it leaves the seal valid.
                Dim schemaLocation_Att As XmlAttribute = doc.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
                schemaLocation_Att.Value = "http://www.sat.gob.mx/cfd/4 http://www.sat.gob.mx/sitio_internet/cfd/4/cfdv40.xsd http://www.sat.gob.mx/Pagos20 http://www.sat.gob.mx/sitio_internet/cfd/Pagos/Pagos20.xsd   "
                doc.DocumentElement.SetAttributeNode(schemaLocation_Att)
                ' The saved file and the in-memory doc now agree. doc.InnerXml is what gets sent
                ' for stamping.
                doc.Save(xml)


                ' This setting is passed as the first argument of timbrar along with the signed
                ' XML text.
                Dim usuario_facturalobueno As String = ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString
                ' The generated service client is created with its default constructor, which
                ' takes its endpoint from the application's configuration.
                Dim ServicioFacturar As New ServicioTimbradoWSPortTypeClient
                Dim RespuestaFacturar As New RespuestaTimbrado
                ' XMLPath receives only stamped documents. Previews never write there.
                Dim arc_xml As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString

                ' With Vemitir False nothing is sent for stamping. The signed, unstamped file in
                ' BITPath is used for the preview and for the PDF.
                If Vemitir Then
                    ' doc.InnerXml is sent, not the file on disk, though both hold the same
                    ' content after the Save above.
                    RespuestaFacturar = ServicioFacturar.timbrar(usuario_facturalobueno, doc.InnerXml)

                    ' An empty data field means the service did not stamp the document. Its
                    ' message is written to the .bit file and raised as an exception.
                    If RespuestaFacturar.data.Length = 0 Then
                        Dim fileRepositorybit As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                        ' BITPath is joined by plain concatenation here, so the setting must end
                        ' with a directory separator. The same applies to XMLPath, RPTPath, QRPath
                        ' and PDFPath below.
                        Dim destinationArchivoLog1 As New StreamWriter(fileRepositorybit + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, System.Text.Encoding.UTF8)
                        destinationArchivoLog1.Write(RespuestaFacturar.message)
                        destinationArchivoLog1.Write("Error")
                        destinationArchivoLog1.Close()
                        ' This Throw is caught by the method's own Catch. That Catch reopens the
                        ' same .bit file without append and writes only the message, so the file
                        ' ends up holding the message alone.
                        Throw New Exception(RespuestaFacturar.message)
                    End If
                End If
                Dim Sproce As New ServiceReference1.SfacturacionClient
                ' This call runs in both modes. It supplies the subreport rows and the header
                ' parameters for the sale's credit statement.
                Dim _respuesta As ServiceReference1.Generaciondemodelosxsaldoenrecibo = Sproce.generaciondemodelosxsaldoenrecibo("", "", comprobantesDAT.IdVenta)
                If Vemitir Then
                    Dim xmlArch1 As XmlDocument = New XmlDocument()
                    ' data holds the stamped CFDI as an XML string. It is saved under XMLPath with
                    ' the same file name as the draft.
                    xmlArch1.LoadXml(RespuestaFacturar.data)
                    ' The stamped file replaces any earlier file of the same name under XMLPath.
                    xmlArch1.Save(arc_xml & "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")

                    Dim xmlArch As XmlDocument = New XmlDocument()
                    xmlArch.Load(arc_xml & "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Else

                    Dim xmlArch As XmlDocument = New XmlDocument()
                    xmlArch.Load(fileRepository + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                End If

                ' The saved XML is read back in three ways: typed as Comprobante, typed as Pagos
                ' from Complemento.Any(0), and as an XmlDocument for attribute lookups.
                Dim ser3 As New XmlSerializer(GetType(Comprobante))
                Dim pago001 As Pagos
                If Vemitir Then


                    ' The file is read back into typed objects so the PDF shows the values from
                    ' the certified document. Complemento.Any(0) must be the Pagos element.
                    Dim fs As FileStream = New FileStream(arc_xml & "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml", FileMode.Open)
                    Dim obj3 As Comprobante = CType(ser3.Deserialize(fs), Comprobante)
                    fs.Close()
                    ' OuterXml of the first Any element is re-encoded as UTF-8 and deserialized on
                    ' its own as Pagos. This works only while Pagos is the first complement child,
                    ' ahead of the timbre.
                    Dim complementoPagos001 As Byte() = System.Text.Encoding.UTF8.GetBytes(obj3.Complemento.Any(0).OuterXml)
                    Dim ms1 As MemoryStream = New MemoryStream(complementoPagos001)
                    Dim serializer As New XmlSerializer(GetType(Pagos))
                    ' pago001 supplies NumParcialidad, the balances, the payment taxes and the
                    ' IVA16 totals to the report. Those values come from the stamped file, not
                    ' from pagosdatos.
                    pago001 = CType(serializer.Deserialize(ms1), Pagos)

                Else


                    ' In preview mode the same read-back is done on the signed but unstamped draft
                    ' in BITPath.
                    Dim fs As FileStream = New FileStream(fileRepository + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml", FileMode.Open)
                    Dim obj3 As Comprobante = CType(ser3.Deserialize(fs), Comprobante)
                    fs.Close()
                    Dim complementoPagos001 As Byte() = System.Text.Encoding.UTF8.GetBytes(obj3.Complemento.Any(0).OuterXml)

                    Dim ms1 As MemoryStream = New MemoryStream(complementoPagos001)

                    Dim serializer As New XmlSerializer(GetType(Pagos))
                    pago001 = CType(serializer.Deserialize(ms1), Pagos)

                End If
                ' xmlDoc is loaded from the same file as the typed read-back above, stamped or
                ' draft according to Vemitir.
                Dim xmlDoc As New XmlDocument
                If Vemitir Then
                    xmlDoc.Load(arc_xml & "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                Else


                    xmlDoc.Load(fileRepository + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".xml")
                End If
                Dim xmlnode As XmlNodeList

                ' GetElementsByTagName matches the qualified name, so these lookups depend on the
                ' "cfdi" prefix in the saved XML. When several elements match, the last one read
                ' wins.
                xmlnode = xmlDoc.GetElementsByTagName("cfdi:Comprobante")
                ' These locals start as empty strings. Any of them whose element is not found
                ' reaches the report as an empty value.
                Dim tipocomprobante As Object = ""
                Dim serielocal As Object = ""
                Dim folioloc As Object = ""
                Dim fechaloc As Object = ""
                Dim selloloc As Object = ""
                Dim certloc As Object = ""
                Dim subtotloc As Object = ""
                Dim totloc As Object = ""
                Dim moneloc As Object = ""
                Dim condpagloc As Object = ""
                Dim formapagoloc As Object = ""
                Dim metodopagoloc As Object = ""
                Dim usocfdiloc As Object = ""
                Dim codigopostal_locexp As Object = ""
                Dim descuentoloc As Object = ""
                ' There is one cfdi:Comprobante element, so the loop runs once, and each field is
                ' read straight from the root attributes.
                If xmlnode.Count > 0 Then
                    Dim result As XmlElement = Nothing

                    For Each result In xmlnode
                        tipocomprobante = VarXml(result, "TipoDeComprobante")
                        serielocal = VarXml(result, "Serie")
                        folioloc = VarXml(result, "Folio")
                        fechaloc = VarXml(result, "Fecha")
                        selloloc = VarXml(result, "Sello")
                        certloc = VarXml(result, "NoCertificado")
                        subtotloc = VarXml(result, "SubTotal")
                        descuentoloc = VarXml(result, "Descuento")
                        totloc = VarXml(result, "Total")
                        moneloc = VarXml(result, "Moneda")
                        condpagloc = VarXml(result, "condicionesDePago")
                        formapagoloc = VarXml(result, "FormaPago")
                        metodopagoloc = VarXml(result, "MetodoPago")
                        usocfdiloc = VarXml(result, "UsoCFDI")
                        codigopostal_locexp = VarXml(result, "LugarExpedicion")
                    Next
                End If

                Dim xmlnodeemisor As XmlNodeList
                ' The issuer values read here come from the saved XML, although the report's
                ' header takes the issuer name and RFC from settings instead.
                xmlnodeemisor = xmlDoc.GetElementsByTagName("cfdi:Emisor")
                Dim rfcemisorloc As Object = ""
                Dim nombreemisor As Object = ""
                Dim regimenfiscalemisor As String = ""
                If xmlnodeemisor.Count > 0 Then
                    Dim result As XmlElement = Nothing

                    For Each result In xmlnodeemisor
                        rfcemisorloc = VarXml(result, "Rfc")
                        nombreemisor = VarXml(result, "Nombre")
                        regimenfiscalemisor = VarXml(result, "RegimenFiscal")
                    Next
                End If



                Dim xmlnodereceptor As XmlNodeList
                Dim rfcreceptorloc As Object = ""
                Dim nombrereceptor As Object = ""

                ' UsoCFDI is an attribute of Receptor in this document, so this read replaces
                ' whatever was taken from the Comprobante element.
                xmlnodereceptor = xmlDoc.GetElementsByTagName("cfdi:Receptor")
                If xmlnodereceptor.Count > 0 Then
                    Dim result As XmlElement = Nothing

                    For Each result In xmlnodereceptor
                        rfcreceptorloc = VarXml(result, "Rfc")
                        nombrereceptor = VarXml(result, "Nombre")

                        usocfdiloc = VarXml(result, "UsoCFDI")
                    Next
                End If

                Dim ivaloc As Object = ""
                Dim xmlnodeimpuestos As XmlNodeList
                xmlnodeimpuestos = xmlDoc.GetElementsByTagName("cfdi:Impuestos")
                If xmlnodeimpuestos.Count > 0 Then
                    Dim result1 As XmlElement = Nothing
                    ' This block only reads a second cfdi:Impuestos element. The comprobante built
                    ' above sets no Impuestos, so normally the count is zero and ivaloc stays
                    ' empty.
                    For Each result1 In xmlnodeimpuestos.Item(1).ChildNodes(0)
                        ivaloc = VarXml(result1, "Importe")
                    Next
                End If
                Dim uuidloc As Object = ""
                Dim ncertsatloc As Object = ""
                Dim fechatiloc As Object = ""
                Dim selsatloc As Object = ""
                Dim selloemisorloc As Object = ""
                Dim xmlnodecomplemento As XmlNodeList


                Dim fechapagoloc As String = ""
                Dim montopagoloc As String = ""
                Dim tipocambiolocp As String = ""
                Dim monedaploc As String = ""
                Dim formapagoplocp As String = ""
                Dim formapagoloc1 As String = ""
                Dim numoperacionplocp As String = ""
                Dim rfcemisorctaordloc As String = ""
                Dim ctabenefplocp As String = ""
                Dim rfcemisorctaordloc1 As String = ""
                Dim ctaordenanteploc As String = ""
                Dim tipdpagoloc As String = ""
                Dim certpagoploc As String = ""
                Dim cadpagoploc As String = ""
                Dim sellopagoloc As String = ""

                Dim iddocumentloc As String = ""
                Dim serieloc1 As String = ""
                Dim folioloc1 As String = ""
                Dim tipocambiolocpd As String = ""
                Dim fmetodopagoloc As String = ""
                Dim numparcialidadloc As String = ""
                Dim imppagadoanteriorloc As String = ""
                Dim importepagadoloc As String = ""
                Dim impsaldoinsolutoloc As String = ""
                Dim monedadrloc As String = ""

                ' xmlnodecomplemento is later reused for the Conceptos lookup, so its value here
                ' matters only until that reassignment.
                xmlnodecomplemento = xmlDoc.GetElementsByTagName("cfdi:Complemento")

                If xmlnodecomplemento.Count > 0 Then
                    Dim result As XmlElement = Nothing
                    ' In the stamped file the first Complemento holds the Pagos element and the
                    ' TimbreFiscalDigital. Without stamping, the timbre is absent and its fields
                    ' stay empty. The documents are loaded without PreserveWhitespace, so every
                    ' child here is an element, as the XmlElement loop variables require.
                    For Each result In xmlnodecomplemento.Item(0)
                        ' Like with a pattern that has no wildcards compares the whole name.
                        ' LocalName ignores the tfd prefix, so only the timbre element matches.
                        If result.LocalName Like "TimbreFiscalDigital" Then
                            uuidloc = VarXml(result, "UUID")
                            fechatiloc = VarXml(result, "FechaTimbrado")
                            ncertsatloc = VarXml(result, "NoCertificadoSAT")
                            selloemisorloc = VarXml(result, "SelloCFD")
                            selsatloc = VarXml(result, "SelloSAT")
                        End If
                    Next
                    Dim result1 As XmlElement = Nothing
                    ' ChildNodes(0) of the first Complemento is the Pagos element. Among its
                    ' children only Pago passes the name test, so Totales is skipped.
                    For Each result1 In xmlnodecomplemento.Item(0).ChildNodes(0)
                        If result1.LocalName Like "Pago" Then
                            fechapagoloc = VarXml(result1, "FechaPago")
                            montopagoloc = VarXml(result1, "Monto")
                            ' The exchange rate is printed as a fixed 1.00 rather than read from
                            ' TipoCambioP, which this method always sets to 1.
                            tipocambiolocp = "1.00"
                            monedaploc = VarXml(result1, "MonedaP")
                            formapagoplocp = VarXml(result1, "FormaDePagoP")
                            ' The printed payment-form name comes from comprobantesDAT.FormaPago,
                            ' not from the XML. The code printed beside it comes from
                            ' FormaDePagoP.
                            formapagoloc1 = comprobantesDAT.FormaPago
                            numoperacionplocp = VarXml(result1, "NumOperacion")
                            rfcemisorctaordloc = VarXml(result1, "RfcEmisorCtaOrd")
                            ctabenefplocp = VarXml(result1, "CtaBeneficiario")
                            rfcemisorctaordloc1 = VarXml(result1, "RfcEmisorCtaBen")
                            ctaordenanteploc = VarXml(result1, "CtaOrdenante")
                            tipdpagoloc = VarXml(result1, "TipoCadPago")
                            certpagoploc = VarXml(result1, "CertPago")
                            cadpagoploc = VarXml(result1, "CadPago")
                            sellopagoloc = VarXml(result1, "SelloPago ")
                        End If
                    Next

                    Dim result2 As XmlElement = Nothing
                    ' This reaches DoctoRelacionado through the second child of Pagos. That relies
                    ' on Totales coming first and Pago second, which is the order the Pagos 2.0
                    ' schema requires.
                    For Each result2 In xmlnodecomplemento.Item(0).ChildNodes(0).ChildNodes(1)
                        If result2.LocalName Like "DoctoRelacionado" Then
                            iddocumentloc = VarXml(result2, "IdDocumento")
                            serieloc1 = VarXml(result2, "Serie")
                            folioloc1 = VarXml(result2, "Folio")
                            tipocambiolocpd = VarXml(result2, "1.00")
                            fmetodopagoloc = VarXml(result2, "MetodoDePagoDR")
                            numparcialidadloc = VarXml(result2, "NumParcialidad")
                            imppagadoanteriorloc = VarXml(result2, "ImpSaldoAnt")
                            importepagadoloc = VarXml(result2, "ImpPagado")
                            impsaldoinsolutoloc = VarXml(result2, "ImpSaldoInsoluto")
                            monedadrloc = VarXml(result2, "MonedaDR")
                        End If
                    Next
                End If
                Dim xmlnodecfdirelacionados As XmlNodeList
                Dim TipoRelacion As Object = ""
                Dim relacionadoUUID As Object = ""

                ' This element exists only when Sustituye had a non-empty UUID. The report
                ' parameters below are set whenever Sustituye is not Nothing.
                xmlnodecfdirelacionados = xmlDoc.GetElementsByTagName("cfdi:CfdiRelacionados")

                If xmlnodecfdirelacionados.Count > 0 Then
                    Dim result As XmlElement = Nothing
                    For Each result In xmlnodecfdirelacionados
                        TipoRelacion = VarXml(result, "TipoRelacion")
                        For Each reslt3 In xmlnodecfdirelacionados.Item(0)
                            If reslt3.LocalName Like "CfdiRelacionado" Then
                                relacionadoUUID = VarXml(reslt3, "UUID")
                            End If
                        Next

                    Next
                End If
                Dim prodservloc As String = ""
                Dim cantidadloc As String = ""
                Dim claveunidadloc As String = ""
                Dim descripcionloc As String = ""
                Dim valorunitarioloc As String = ""
                Dim importeloc As String = ""
                Dim descuentoplocc As String = ""

                ' Rows.Add maps values by position. The fourteen columns here must stay in the
                ' same order as the fourteen values passed when the concept row is added.
                Dim dt As New DataTable
                dt.Columns.Add("ClaveProdser", System.Type.GetType("System.String"))
                dt.Columns.Add("cantidad", System.Type.GetType("System.String"))
                dt.Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))
                dt.Columns.Add("Descripcion", System.Type.GetType("System.String"))
                dt.Columns.Add("ValorUnitario", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("Importe", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("Base", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("Impuesto", System.Type.GetType("System.String"))
                dt.Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                dt.Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("iImporte", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("ImportecDesc", System.Type.GetType("System.Decimal"))
                dt.Columns.Add("porDes", System.Type.GetType("System.Decimal"))


                ' Only the first Conceptos element's children are read, and the last concept read
                ' fills the single row.
                xmlnodecomplemento = xmlDoc.GetElementsByTagName("cfdi:Conceptos")
                If xmlnodecomplemento.Count > 0 Then
                    Dim result1 As XmlElement = Nothing
                    For Each result1 In xmlnodecomplemento
                        ' The local name of cfdi:Conceptos is always Conceptos, so this test
                        ' passes for every element the lookup returns.
                        If result1.LocalName Like "Conceptos" Then

                            For Each result In xmlnodecomplemento.Item(0)
                                prodservloc = VarXml(result, "ClaveProdServ")
                                cantidadloc = VarXml(result, "Cantidad")
                                claveunidadloc = VarXml(result, "ClaveUnidad")
                                descripcionloc = VarXml(result, "Descripcion")
                                valorunitarioloc = VarXml(result, "ValorUnitario")
                                importeloc = VarXml(result, "Importe")
                                descuentoplocc = VarXml(result, "Descuento")
                            Next

                            ' One row is added per Conceptos element, holding the last concept
                            ' read. Amounts are zero, matching the zero-value concept of a payment
                            ' receipt.
                            dt.Rows.Add(prodservloc, cantidadloc, claveunidadloc, descripcionloc, 0, 0, 0, 0, 0, "", 0, 0, 0, 0)
                        End If
                    Next
                End If

                Dim oReportDocument As ReportDocument = New ReportDocument
                Dim Pathrpt As String = ResourceHelper.GetAppSetting("APL.RPTPath").ToString

                If Vemitir Then
                    ' The stamped layout is loaded when Vemitir is True. Previews use the layout
                    ' without the timbre section, whose fields would be empty anyway.
                    oReportDocument.Load(Pathrpt + "pagosedocuentacfdi40.rpt")
                Else
                    oReportDocument.Load(Pathrpt + "pagosedocuentacfdi40stimbre.rpt")
                End If

                Dim ds As New DataSet
                Dim dtdetallesped As New DataTable
                ' A copy is added because a DataTable can belong to only one DataSet, and the copy
                ' is renamed to suit the report.
                dtdetallesped = dt.Copy
                ' The table name must match the one the report was designed against, or the report
                ' finds no rows.
                dtdetallesped.TableName = "DataTable1"
                ds.Tables.Add(dtdetallesped)

                oReportDocument.SetDataSource(ds)
                ' The first subreport is bound to the statement detail rows returned by the
                ' service.
                oReportDocument.Subreports(0).SetDataSource(_respuesta.detallek__BackingField)
                ' The same Solicitud value fills both Solicitud and Ssolicitud.
                oReportDocument.SetParameterValue("Solicitud", _respuesta.Cabecerok__BackingField.Solicitud)
                oReportDocument.SetParameterValue("Ssolicitud", _respuesta.Cabecerok__BackingField.Solicitud)
                oReportDocument.SetParameterValue("Ptotalcredito", _respuesta.Cabecerok__BackingField.Totalcredito)
                oReportDocument.SetParameterValue("palcorriente", _respuesta.Cabecerok__BackingField.Alcorriente)
                oReportDocument.SetParameterValue("pcredito", _respuesta.Cabecerok__BackingField.Vencidocredito)
                oReportDocument.SetParameterValue("pgastoscobranza", _respuesta.Cabecerok__BackingField.Vencidocargos)
                oReportDocument.SetParameterValue("pporvencer", _respuesta.Cabecerok__BackingField.Porvencer)
                oReportDocument.SetParameterValue("pimporterequerido", _respuesta.Cabecerok__BackingField.Importerequerido)
                oReportDocument.SetParameterValue("pfechavencimiento", _respuesta.Cabecerok__BackingField.Fechavencimiento)
                oReportDocument.SetParameterValue("Psaldototal", _respuesta.Cabecerok__BackingField.Saldototal)
                oReportDocument.SetParameterValue("Ptotalpagado", _respuesta.Cabecerok__BackingField.Totalpagado)
                oReportDocument.SetParameterValue("Pletraspagadas", _respuesta.Cabecerok__BackingField.Letraspagadas)
                oReportDocument.SetParameterValue("titempresa", ResourceHelper.GetAppSetting("Nyx.Company").ToString)
                oReportDocument.SetParameterValue("titrfc", ResourceHelper.GetAppSetting("Facturacion.RFC").ToString)
                oReportDocument.SetParameterValue("titdireccion", ResourceHelper.GetAppSetting("Nyx.Address").ToString)
                oReportDocument.SetParameterValue("titciudad", ResourceHelper.GetAppSetting("Nyx.City").ToString)
                oReportDocument.SetParameterValue("titestado", ResourceHelper.GetAppSetting("Nyx.State").ToString)
                oReportDocument.SetParameterValue("titcp", ResourceHelper.GetAppSetting("Nyx.PostalCode").ToString)
                ' If Sustituye is set but its UUID was empty, no CfdiRelacionados element was
                ' written. titcodrelacion and tituuid then print empty while the label and the
                ' related invoice still print.
                If Not comprobantesDAT.Sustituye Is Nothing Then

                    oReportDocument.SetParameterValue("titcodrelacion", TipoRelacion)
                    oReportDocument.SetParameterValue("titnamerelacion", "Sustitucion de Cfdi previos")
                    oReportDocument.SetParameterValue("tituuid", relacionadoUUID)
                    ' Str puts a leading space before a non-negative number, so Serie A with Folio
                    ' 15 prints as A 15.
                    oReportDocument.SetParameterValue("titfacturarelacionada", comprobantesDAT.Sustituye.Serie + Str(comprobantesDAT.Sustituye.Folio))

                Else
                    oReportDocument.SetParameterValue("titcodrelacion", "")
                    oReportDocument.SetParameterValue("titnamerelacion", "")
                    oReportDocument.SetParameterValue("tituuid", "")
                    oReportDocument.SetParameterValue("titfacturarelacionada", "")
                End If

                oReportDocument.SetParameterValue("titnombreexpide", comprobantesDAT.FacturacionDir.Descripcion)
                oReportDocument.SetParameterValue("titdireccionexpide", comprobantesDAT.FacturacionDir.Descripcion)
                oReportDocument.SetParameterValue("titciudadexpide", comprobantesDAT.FacturacionDir.Ciudad.Nombre)
                oReportDocument.SetParameterValue("titestadoexpide", comprobantesDAT.FacturacionDir.Estado.Nombre)
                oReportDocument.SetParameterValue("titcpexpide", comprobantesDAT.FacturacionDir.CodigoPostal)

                ' The issuing postal code is read back from LugarExpedicion in the XML, while
                ' titcpexpide above takes it directly from FacturacionDir.
                oReportDocument.SetParameterValue("titcodigoexpedicion", codigopostal_locexp)
                oReportDocument.SetParameterValue("tittipodocumento", "Pago")
                oReportDocument.SetParameterValue("titnumfacturaserie", serielocal)
                oReportDocument.SetParameterValue("titversion", ResourceHelper.GetAppSetting("Facturacion.VersionCFD").ToString)
                oReportDocument.SetParameterValue("titfecha", fechaloc)
                oReportDocument.SetParameterValue("titcodcomprobante", tipocomprobante)

                oReportDocument.SetParameterValue("secnombrecliente", nombrereceptor)
                oReportDocument.SetParameterValue("secrfc", rfcreceptorloc)
                oReportDocument.SetParameterValue("secdireccion", comprobantesDAT.Direccion.Descripcion)
                oReportDocument.SetParameterValue("secciudad", comprobantesDAT.Direccion.Ciudad.Nombre)
                oReportDocument.SetParameterValue("secestado", comprobantesDAT.Direccion.Estado.Nombre)
                oReportDocument.SetParameterValue("seccp", comprobantesDAT.Direccion.CodigoPostal)
                ' This is the UsoCFDI value read from Receptor, since that read came after the
                ' Comprobante read.
                oReportDocument.SetParameterValue("seccodusocfdi", usocfdiloc)
                oReportDocument.SetParameterValue("secnombreusocfdi", "Pagos")
                oReportDocument.SetParameterValue("seccodformapago", formapagoloc)
                oReportDocument.SetParameterValue("secmoneda", moneloc)
                oReportDocument.SetParameterValue("Titregimencliente", comprobantesDAT.Nombreregimen)

                oReportDocument.SetParameterValue("SecRfcemisor", rfcemisorctaordloc)
                oReportDocument.SetParameterValue("SecCuentaBeneficiaria", ctabenefplocp)
                oReportDocument.SetParameterValue("SecEmisorCuentaBeneficiario", rfcemisorctaordloc1)
                oReportDocument.SetParameterValue("seccuentaordenante", ctaordenanteploc)
                oReportDocument.SetParameterValue("secfechapago", fechapagoloc)
                ' Val always reads a dot as the decimal separator, which matches the amounts in
                ' the XML regardless of culture.
                oReportDocument.SetParameterValue("secmonto", Val(montopagoloc))
                oReportDocument.SetParameterValue("sectipocambio", tipocambiolocp)
                oReportDocument.SetParameterValue("secmonedadep", monedaploc)
                oReportDocument.SetParameterValue("seccodformapagodep", formapagoplocp)
                oReportDocument.SetParameterValue("secnomformapagodep", formapagoloc1)
                oReportDocument.SetParameterValue("secnumoperacion", numoperacionplocp)

                oReportDocument.SetParameterValue("reliddocumento", iddocumentloc)
                oReportDocument.SetParameterValue("relserie", serieloc1)
                oReportDocument.SetParameterValue("relfolio", folioloc1)
                oReportDocument.SetParameterValue("relmoneda", monedadrloc)
                oReportDocument.SetParameterValue("reltipodecambio", "1")
                oReportDocument.SetParameterValue("relmetododepago", 0)
                ' The instalment and balance fields come from the deserialized Pagos, so they
                ' print exactly as stamped.
                oReportDocument.SetParameterValue("relparcialidad", pago001.Pago(0).DoctoRelacionado(0).NumParcialidad)
                oReportDocument.SetParameterValue("relimpsaldant", pago001.Pago(0).DoctoRelacionado(0).ImpSaldoAnt)
                oReportDocument.SetParameterValue("relimpsaldpagado", pago001.Pago(0).DoctoRelacionado(0).ImpPagado)
                oReportDocument.SetParameterValue("relimpsaldinsoluto", pago001.Pago(0).DoctoRelacionado(0).ImpSaldoInsoluto)

                oReportDocument.SetParameterValue("cformapago", "")

                oReportDocument.SetParameterValue("pieletras", Numalet.ToCardinal(montopagoloc))
                oReportDocument.SetParameterValue("piefechaemision", fechaloc)
                oReportDocument.SetParameterValue("pienocertificado", certloc)

                ' In preview mode the timbre is absent, so the folio fiscal, the certification
                ' date and the SAT certificate number print empty.
                oReportDocument.SetParameterValue("piefoliofiscal", uuidloc)
                oReportDocument.SetParameterValue("piefechadecertificado", fechatiloc)
                oReportDocument.SetParameterValue("pienocertificadosat", ncertsatloc)

                oReportDocument.SetParameterValue("piecodmetododepago", formapagoloc)
                oReportDocument.SetParameterValue("pienombremetodo", comprobantesDAT.MetodoPagoNombre)
                oReportDocument.SetParameterValue("pienumcuenta", comprobantesDAT.CuentaPago)
                oReportDocument.SetParameterValue("pieregimen", "General Ley de Personas Morales")
                ' The chain printed is the one computed and signed in this call, not one rebuilt
                ' from the stamped XML.
                oReportDocument.SetParameterValue("piecadenaorigina", cadena_original)
                oReportDocument.SetParameterValue("pieselloemisor", selloemisorloc)
                oReportDocument.SetParameterValue("piesellosat", selsatloc)
                oReportDocument.SetParameterValue("pieSubtotal", subtotloc)
                oReportDocument.SetParameterValue("Piedescuento", descuentoloc)
                oReportDocument.SetParameterValue("pieiva", ivaloc)
                ' pietotal prints the payment amount, while pieSubtotal prints the comprobante's
                ' SubTotal of zero.
                oReportDocument.SetParameterValue("pietotal", montopagoloc)
                oReportDocument.SetParameterValue("foliofac", folioloc)

                oReportDocument.SetParameterValue("speitipopago", tipdpagoloc)
                oReportDocument.SetParameterValue("speicertificado", certpagoploc)
                oReportDocument.SetParameterValue("speicadena", cadpagoploc)
                oReportDocument.SetParameterValue("speisello", sellopagoloc)

                oReportDocument.SetParameterValue("LBasep", pago001.Pago(0).ImpuestosP.TrasladosP(0).BaseP)
                oReportDocument.SetParameterValue("Limportep", pago001.Pago(0).ImpuestosP.TrasladosP(0).ImporteP)
                oReportDocument.SetParameterValue("Ltasaocuotap", pago001.Pago(0).ImpuestosP.TrasladosP(0).TasaOCuotaP)

                Dim timpuesto As String
                ' The rate label is printed as 16 whatever PorcentajeImpuesto holds.
                timpuesto = "16"
                oReportDocument.SetParameterValue("Timpuestop", timpuesto)
                oReportDocument.SetParameterValue("Ltipofactorp", pago001.Pago(0).ImpuestosP.TrasladosP(0).TipoFactorP)
                oReportDocument.SetParameterValue("Totalbase16", pago001.Totales.TotalTrasladosBaseIVA16)
                oReportDocument.SetParameterValue("Totalimpuestos16", pago001.Totales.TotalTrasladosImpuestoIVA16)


                If comprobantesDAT.EsUltracredito = True Then
                    ' Only ultracredito sales print a count of type 7 payments; the others print
                    ' 0.
                    oReportDocument.SetParameterValue("piemensualidad", numgrupopag)
                Else
                    ' For non-ultracredito sales numgrupopag is never incremented, and the
                    ' parameter is set to a literal 0.
                    oReportDocument.SetParameterValue("piemensualidad", 0)
                End If

                ' Error correction level H, 5-pixel modules and a two-module quiet zone set the QR
                ' image size and how much damage it can survive.
                Dim qrEncoder1 As New QrEncoder(ErrorCorrectionLevel.H)
                ' The QR text carries the UUID, issuer RFC, receiver RFC, the total and the last
                ' eight characters of Sello. totloc is 0, so Val gives 0, Str gives " 0", and Trim
                ' leaves "0". In preview the UUID part is empty.
                Dim qrCode1 As QrCode = qrEncoder1.Encode("https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id=" + uuidloc + "&re=" + ResourceHelper.GetAppSetting("Facturacion.RFC").ToString + "&rr=" + rfcreceptorloc + "&tt=" + Trim(Str(Val(totloc))) + "&fe=" + Right(selloloc, 8))

                Dim QRpath As String = ResourceHelper.GetAppSetting("APL.QRPath").ToString
                ' FileMode.Create below overwrites any earlier PNG for the same RFC, Serie and
                ' Folio.
                Dim imagens As String = QRpath & "cfdi" & comprobantesDAT.RFC & comprobantesDAT.Serie & comprobantesDAT.Folio.ToString + ".png"
                Dim rendererSmall As GraphicsRenderer = New GraphicsRenderer(New FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), Brushes.Black, Brushes.White)
                Using stream As FileStream = New FileStream(imagens, FileMode.Create)
                    rendererSmall.WriteToStream(qrCode1.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
                End Using

                ' The report receives the PNG's path, not the image, so the file must still exist
                ' when ExportToDisk runs.
                oReportDocument.SetParameterValue("picturepath", imagens)
                Dim Pathfl As Object = ResourceHelper.GetAppSetting("APL.PDFPath").ToString

                ' rutapdf is the full path used for the export, while archivo_local is the bare
                ' name returned to the caller.
                Dim rutapdf As String = Pathfl & "cfdi" & comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString & ".pdf"
                Dim archivo_local As String = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".pdf"

                ' ExportToDisk renders every parameter set above. Any parameter the report defines
                ' but this method leaves unset would make the export fail and go to the Catch.
                oReportDocument.ExportToDisk(ExportFormatType.PortableDocFormat, rutapdf)
                oReportDocument.Close()
                ' Closing and disposing the report releases its loaded file. This runs only on
                ' success, since an exception jumps straight to the Catch.
                oReportDocument.Dispose()

                Dim dtcfd As New DataTable
                dtcfd.Columns.Add("folio", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("serie", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("folioserie", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("fechafactura", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("uuidd", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("subtotal", System.Type.GetType("System.Decimal"))
                dtcfd.Columns.Add("Descuento", System.Type.GetType("System.Decimal"))
                dtcfd.Columns.Add("iva", System.Type.GetType("System.Decimal"))
                dtcfd.Columns.Add("total", System.Type.GetType("System.Decimal"))
                dtcfd.Columns.Add("filexml", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("filepdf", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("MONEDA", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("TIPODECAMBIO", System.Type.GetType("System.String"))
                dtcfd.Columns.Add("METODODEPAGO", System.Type.GetType("System.String"))
                Dim xmlfile As String
                ' The bare XML name is the same whether the file lives in XMLPath after stamping
                ' or in BITPath after a preview. Callers must know the mode to find it.
                xmlfile = "cfdi" + comprobantesDAT.RFC + comprobantesDAT.Serie + comprobantesDAT.Folio.ToString + ".xml"

                dtcfd.Rows.Add(folioloc, serielocal, serielocal + folioloc.ToString, fechatiloc, uuidloc, 0, 0, 0, 0, xmlfile, archivo_local, moneloc, "1.0", metodopagoloc)
                If Vemitir Then
                    ' The stamp data is stored only when the receipt was actually certified. A
                    ' preview returns file names but no Timbre.
                    comprobantesDAT.Timbre =
                    New Nyx.Entities.Timbre With {
                        .UUID = uuidloc,
                        .Fecha = fechatiloc,
                        .IdComprobante = comprobantesDAT.Id
                    }
                End If
                ' The file names are set in both modes, so a preview also returns NombrePDF and
                ' NombreXML.
                comprobantesDAT.NombrePDF = archivo_local

                comprobantesDAT.NombreXML = xmlfile
                ' The Function declares no return type, so callers receive Object. The object
                ' returned is the same instance that was passed in, now updated with file names
                ' and, when stamped, a Timbre.
                Return comprobantesDAT
            Catch ex As Exception
                Dim fileRepositoryerr As String = ResourceHelper.GetAppSetting("APL.BITPath").ToString
                ' If RFC, Serie or Folio is Nothing, building this path throws inside the Catch,
                ' and that exception propagates in place of the original.
                Dim destinationArchivoLog As New StreamWriter(fileRepositoryerr + "cfdi" + comprobantesDAT.RFC.ToString() + comprobantesDAT.Serie.ToString + comprobantesDAT.Folio.ToString + ".bit", False, System.Text.Encoding.UTF8)
                destinationArchivoLog.Write(ex.Message)
                destinationArchivoLog.Close()
                ' Only the message survives. Callers see a plain Exception without the original
                ' type, stack trace or inner exception.
                Throw New Exception(ex.Message)
            End Try
        End Function

    End Class

End Class
