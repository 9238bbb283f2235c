' Sends a comprobante emission request to the XML-building function that matches its type, and
' returns that builder's result. The first entry point chooses among more builders, using the
' discounts, the origin, the ticket flag, the number of related documents and the series. The
' second covers fewer types, always passes emission as True and ticket as False, and lets credit
' notes ignore the series. Both entry points throw for any type they do not list.
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft

Partial Public Class generacionfactura

    Partial Public Class clscfd
        ''' <summary>
        ''' Vemitir goes to every builder except the credit-note ones. Ticket also picks the
        ''' traslado builder, and Forden reaches only the traslado builders.
        ''' </summary>
        Public Shared Function FACTURAdatosnotimbrados(comprobantesDAT As Nyx.Entities.EmisionComprobante, Optional Vemitir As Boolean = True, Optional ticket As Boolean = False, Optional Forden As Nyx.Entities.OrdenTransporte = Nothing) As Nyx.Entities.EmisionComprobante

            ' Every Case branch either overwrites this instance or throws, so this empty object is
            ' never returned.
            Dim comprobante As Nyx.Entities.EmisionComprobante = New Nyx.Entities.EmisionComprobante
            Select Case comprobantesDAT.Tipo
                Case Nyx.Entities.TipoComprobante.Factura
                    ' A Descuentos that is Nothing or empty both mean "no discounts". OrElse keeps
                    ' Count from being read on Nothing.
                    If comprobantesDAT.Descuentos Is Nothing OrElse comprobantesDAT.Descuentos.Count = 0 Then
                        Dim Anticipos = From x In comprobantesDAT.Pagos Where x.Status = Nyx.Entities.StatusPago.Aplicado
                        ' Ultracredito invoices use the payment-style builder, and ticket is
                        ' always False here.
                        If comprobantesDAT.Origen = Nyx.Entities.OrigenComprobante.Ultracredito Then
                            comprobante = CrearXmlFACTURAPAGOCFDI(comprobantesDAT, Vemitir, False)
                        Else
                            comprobante = CrearXmlFACTURA(comprobantesDAT, Vemitir, ticket)
                        End If
                    Else
                        comprobante = CrearXmlFACTURAoriginalmenosanticipos(comprobantesDAT, Vemitir)
                    End If
                Case Nyx.Entities.TipoComprobante.Traslado
                    ' The ticket flag decides which of the two traslado builders runs.
                    If ticket = True Then
                        comprobante = CrearXmlFACTURATRASLADO2(comprobantesDAT, Vemitir, False, Forden)
                    Else
                        comprobante = CrearXmlFACTURATRASLADO(comprobantesDAT, Vemitir, False, Forden)
                    End If
                Case Nyx.Entities.TipoComprobante.factureAnticipo
                    comprobante = CrearXmlFACTURAANTICIPO(comprobantesDAT, Vemitir, False)
                Case Nyx.Entities.TipoComprobante.RecepcionPagos
                    ' Or evaluates both sides, so Relacionado must not be Nothing even when
                    ' EsUltracredito is False. For example, 1 related with Ultracredito goes to
                    ' CrearXmlpagos. 2 related, or 1 without Ultracredito, goes to
                    ' CrearXmlpagosvarios.
                    If comprobantesDAT.Relacionado.Count > 1 Or comprobantesDAT.EsUltracredito = False Then
                        comprobante = CrearXmlpagosvarios(comprobantesDAT, Vemitir, ticket)
                    Else
                        comprobante = CrearXmlpagos(comprobantesDAT, Vemitir, ticket)
                    End If
                Case Nyx.Entities.TipoComprobante.NotaDeCredito
                    ' The series must match exactly. "NQ" and "NT" have their own builders, and
                    ' any other series uses the default credit-note builder.
                    If comprobantesDAT.Serie = "NQ" Then
                        comprobante = CrearXmlnotacreditoWelronorNCQUEBRANTO(comprobantesDAT)
                    ElseIf comprobantesDAT.Serie = "NT" Then
                        comprobante = CrearXmlnotacreditoWelronorNCANTICIPO(comprobantesDAT)
                    Else
                        comprobante = CrearXmlnotacreditoWelronor(comprobantesDAT)
                    End If
                Case Else
                    ' The catch rethrows a new plain Exception with the same message.
                    Try
                        Throw New Exception("El tipo de comprobante especificado es inválido.")
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

            End Select

            Return comprobante

        End Function
        ''' <summary>
        ''' Traslado is not listed here, so it falls into Case Else and throws. Payment receipts
        ''' always use the multi-payment builder, whatever Relacionado contains.
        ''' </summary>
        Public Shared Function FACTURAdatosHERRAMIENTAS(comprobantesDAT As Nyx.Entities.EmisionComprobante) As Nyx.Entities.EmisionComprobante
            Dim comprob As Nyx.Entities.EmisionComprobante = New Nyx.Entities.EmisionComprobante
            Select Case comprobantesDAT.Tipo
                Case Nyx.Entities.TipoComprobante.Factura
                    If comprobantesDAT.Descuentos Is Nothing OrElse comprobantesDAT.Descuentos.Count = 0 Then
                        comprob = CrearXmlFACTURA(comprobantesDAT, True, False)
                    Else

                        comprob = CrearXmlFACTURAoriginalmenosanticipos(comprobantesDAT, True)
                    End If
                Case Nyx.Entities.TipoComprobante.factureAnticipo
                    comprob = CrearXmlFACTURAANTICIPO(comprobantesDAT, True, False)
                Case Nyx.Entities.TipoComprobante.RecepcionPagos
                    comprob = CrearXmlpagosvarios(comprobantesDAT, True, False)
                Case Nyx.Entities.TipoComprobante.NotaDeCredito
                    comprob = CrearXmlnotacreditoWelronor(comprobantesDAT)
                Case Else
                    Try
                        Throw New Exception("El tipo de comprobante especificado es inválido.")
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

            End Select

            Return comprob
        End Function
    End Class

End Class
