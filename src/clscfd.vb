' Renders Crystal Reports templates to PDF files, calls CFDI stamping web services to cancel
' electronic invoices or query their status, and sends invoice data to the XML builder that fits
' its kind. Each report method loads a .rpt file from the configured report folder, binds a data
' set or parameters, exports to the configured PDF folder and returns just the file name, so
' callers must join it to that same folder to open it. The cancel and query methods read key and
' certificate files named in app settings and Base64-encode them. They then call the service and
' copy the reply into a timbrecancelado. FACTURAdatos chooses a builder method from the voucher
' type, series, discounts and flags, and returns whatever that builder produces.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Xml
Imports Nyx.Entities
Imports System.Data.SqlClient
Imports Zeion.Dal
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render
Imports Zeion.Helpers
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Partial Public Class generacionfactura
    ''' <summary>
    ''' Instance fields of the outer class. The Shared methods of the nested clscfd can only reach
    ''' them through an instance of generacionfactura.
    ''' </summary>
    Public ds As New DataSet
    Public dt As New DataTable
    Public col As DataColumn
    Partial Public Class clscfd
        ''' <summary>
        ''' Renders polizaProv.rpt from the caller's data set. cuenta does double duty: it fills the
        ''' varnamesucursal parameter and keys the file name. For cuenta "110" the file is
        ''' "poliza110" plus the yyyy-MM-dd date plus ".pdf". A second export for the same account
        ''' and day replaces the earlier file.
        ''' </summary>
        Public Shared Function ImprimePolizaprov(polizadata As DataSet, fecha As Date, cuenta As String, referencia As String) As String
            Dim crdoperacion As New CrystalDecisions.CrystalReports.Engine.ReportDocument

            ' The setting is joined straight to the file name, so it must end with a path
            ' separator or the template path will be wrong.
            Dim varrutareportes As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
            crdoperacion.Load(varrutareportes & "polizaProv.rpt")
            crdoperacion.SetDataSource(polizadata)

            crdoperacion.SetParameterValue("varempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString())
            crdoperacion.SetParameterValue("varfecha", fecha)
            crdoperacion.SetParameterValue("varnamesucursal", cuenta)
            ' strPath is typed Object, but the & operator turns it into a string, so vara ends up
            ' as a full path.
            Dim strPath As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            Dim vara As String = strPath & "poliza" & cuenta & fecha.ToString("yyyy-MM-dd") & ".pdf"
            Dim varnomfiles As String = "poliza" & cuenta & fecha.ToString("yyyy-MM-dd") & ".pdf"
            ' The export must finish before Close and Dispose run, because those release the
            ' loaded template.
            crdoperacion.ExportToDisk(ExportFormatType.PortableDocFormat, vara)
            crdoperacion.Close()
            crdoperacion.Dispose()

            Return varnomfiles

        End Function
        ''' <summary>
        ''' Works like ImprimePolizaprov but uses poliza.rpt. The file is keyed by the numeric
        ''' idsucursal, while the readable nombre goes only to the varnamesucursal parameter. For
        ''' idsucursal 3 the file is "poliza3" plus the yyyy-MM-dd date plus ".pdf".
        ''' </summary>
        Public Shared Function ImprimePoliza(polizadata As DataSet, idsucursal As Integer, fecha As Date, nombre As String) As String
            Dim crdoperacion As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim varrutareportes As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
            crdoperacion.Load(varrutareportes & "poliza.rpt")
            crdoperacion.SetDataSource(polizadata)

            crdoperacion.SetParameterValue("varempresa", Zeion.Helpers.ResourceHelper.GetAppSetting("Nyx.Company").ToString())
            crdoperacion.SetParameterValue("varfecha", fecha)
            crdoperacion.SetParameterValue("varnamesucursal", nombre)
            Dim strPath As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            Dim vara As String = strPath & "poliza" & Convert.ToString(idsucursal) & fecha.ToString("yyyy-MM-dd") & ".pdf"
            Dim varnomfiles As String = "poliza" & Convert.ToString(idsucursal) & fecha.ToString("yyyy-MM-dd") & ".pdf"
            crdoperacion.ExportToDisk(ExportFormatType.PortableDocFormat, vara)
            crdoperacion.Close()
            crdoperacion.Dispose()

            Return varnomfiles

        End Function

        ''' <summary>
        ''' Exports contrato.rpt without binding a data source or setting parameters, so the PDF
        ''' shows only what the template itself supplies.
        ''' </summary>
        Public Shared Function Imprimecontratocredito2() As String
            Dim crdoperacion As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim varrutareportes As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
            crdoperacion.Load(varrutareportes & "contrato.rpt")


            Dim strPath As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            ' A new GUID per call gives each export its own file name, so repeated calls never
            ' replace one another's PDFs.
            Dim c As Guid = Guid.NewGuid()
            Dim vara As String = strPath & "contratocredito2" & c.ToString & ".pdf"
            Dim varnomfiles As String = "contratocredito2" & c.ToString & ".pdf"
            crdoperacion.ExportToDisk(ExportFormatType.PortableDocFormat, vara)
            crdoperacion.Close()
            crdoperacion.Dispose()

            Return varnomfiles

        End Function
        ''' <summary>
        ''' Passes ten values straight into report parameters of pagare.rpt. They are typed Object,
        ''' so the report's parameter types decide which values are accepted. The file name uses a
        ''' fresh GUID.
        ''' </summary>
        Public Shared Function Imprimepagare(xnombrecliente As Object, ximporteenletras As Object, xnumpagares As Object, xmilesletras As Object, xnumdia As Object, nombremes As Object, xano As Object, xnumdiahoy As Object, nombremeshoy As Object, xanohoy As Object) As String
            Dim crdoperacion As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim varrutareportes As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
            crdoperacion.Load(varrutareportes & "pagare.rpt")


            crdoperacion.SetParameterValue("Nombre", xnombrecliente)
            crdoperacion.SetParameterValue("miles", ximporteenletras)
            crdoperacion.SetParameterValue("numpagares", xnumpagares)
            crdoperacion.SetParameterValue("milesletra", xmilesletras)
            crdoperacion.SetParameterValue("diaspagare", xnumdia)
            crdoperacion.SetParameterValue("mespagare", nombremes)
            crdoperacion.SetParameterValue("anopagare", xano)
            ' The parameters uno, dos and tres always get the fixed text "x", whatever the caller
            ' passes.
            crdoperacion.SetParameterValue("uno", "x")
            crdoperacion.SetParameterValue("dos", "x")
            crdoperacion.SetParameterValue("tres", "x")
            crdoperacion.SetParameterValue("diapie", xnumdiahoy)
            crdoperacion.SetParameterValue("mespie", nombremeshoy)
            crdoperacion.SetParameterValue("anopie", xanohoy)
            Dim strPath As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            Dim c As Guid = Guid.NewGuid()
            Dim vara As String = strPath & "pagare" & c.ToString & ".pdf"
            Dim varnomfiles As String = "pagare" & c.ToString & ".pdf"
            crdoperacion.ExportToDisk(ExportFormatType.PortableDocFormat, vara)
            crdoperacion.Close()
            crdoperacion.Dispose()
            Return varnomfiles

        End Function
        ''' <summary>
        ''' Fills seven parameters of pladepagos.rpt from the arguments and exports the PDF under a
        ''' GUID-based name that starts with "plan".
        ''' </summary>
        Public Shared Function Imprimeplan(xnombrecliente As Object, xnumdia As Object, xnumpagares As Object, xfecha As Object, xreferencia As Object, ximportepago As Object, ximportepagointeres As Object) As String
            Dim crdoperacion As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim varrutareportes As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.RPTPath").ToString()
            crdoperacion.Load(varrutareportes & "pladepagos.rpt")
            crdoperacion.SetParameterValue("numpagos", xnumpagares)
            crdoperacion.SetParameterValue("Fecha", xfecha)
            crdoperacion.SetParameterValue("Nombre", xnombrecliente)
            crdoperacion.SetParameterValue("diadepago", xnumdia)
            crdoperacion.SetParameterValue("referencia", xreferencia)
            crdoperacion.SetParameterValue("monto", ximportepago)
            crdoperacion.SetParameterValue("montointeres", ximportepagointeres)
            Dim strPath As Object = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            Dim c As Guid = Guid.NewGuid()
            Dim vara As String = strPath & "plan" & c.ToString & ".pdf"
            Dim varnomfiles As String = "plan" & c.ToString & ".pdf"
            crdoperacion.ExportToDisk(ExportFormatType.PortableDocFormat, vara)
            crdoperacion.Close()
            crdoperacion.Dispose()
            Return varnomfiles

        End Function
        ''' <summary>
        ''' Cancels the single invoice whose UUID is C, using the older stamping client. It returns
        ''' True only when the acknowledgement's status is 201 or 202.
        ''' </summary>
        Public Shared Function CANCELARTIMBRE(C) As Boolean
            Dim bcancelado As Boolean = False
            ' GetDirectoryRoot returns just the drive root, here "C:\". Joining it to a path that
            ' begins with a backslash gives a doubled separator, which Windows path handling
            ' collapses.
            Dim varruta As String = IO.Directory.GetDirectoryRoot("C:\cfdidimmsa\opensl\")
            '***********pfx a base 64
            Dim bytes2 As Byte() = File.ReadAllBytes(varruta & "\cfdidimmsa\opensl\welronor.pfx")
            Dim base64 As String = Convert.ToBase64String(bytes2)
            ' The service's uuid type takes an array, so the one UUID is wrapped in a one-element
            ' list.
            Dim listar As String() = {C}
            Dim nuevo As New LanleVio.ServiceTimbox.uuid
            nuevo.uuid1 = listar
            Dim cliente As New LanleVio.ServiceTimbox.timbrado_cfdi33_portClient()
            Dim req As New LanleVio.ServiceTimbox.cancelar_cfdi_result
            Dim PACpass = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXPassword").ToString()
            ' Sends the PFX as Base64 together with the UUID list. The reply's acuse_cancelacion
            ' field carries the acknowledgement as XML text.
            req = cliente.cancelar_cfdi("XYZ010101AB1", "YOUR_PAC_PASSWORD", "XYZ010101AB1", nuevo, base64, "YOUR_PFX_PASSWORD")
            ' An empty or missing acknowledgement cancels nothing.
            If req.acuse_cancelacion = Nothing Then Return False
            Dim doc As New XmlDocument()
            doc.LoadXml(req.acuse_cancelacion)
            ' Only the first Folios element is read. The loop visits its children in order and
            ' keeps the inner text of the last one. If that last child is a status of "201",
            ' varstatus becomes "201".
            Dim nodosfolios As XmlNodeList = doc.GetElementsByTagName("Folios")
            Dim elmento As XmlElement
            Dim varstatus = ""
            If nodosfolios.Count > 0 Then
                For Each elmento In nodosfolios(0)
                    varstatus = elmento.InnerText
                Next
            End If
            ' The acknowledgement is written on every call that gets one, before the status is judged, and
            ' XmlDocument.Save overwrites any earlier file for the same UUID. A rejected one
            ' is also saved with the status appended, so UUID "A1" with status "205" also
            ' gives "A1205.xml".
            doc.Save("c:\facturascanceladas\" + C + ".xml")
            If req.acuse_cancelacion = Nothing Then
                bcancelado = False
            Else
                ' Only 201 and 202 count as cancelled. Any other value, including the empty string
                ' left when no Folios element exists, returns False.
                If varstatus = "201" Or varstatus = "202" Then
                    bcancelado = True
                Else
                    doc.Save("c:\facturascanceladas\" + C + varstatus + ".xml")
                    bcancelado = False
                End If
            End If

            Return bcancelado
        End Function

        ''' <summary>
        ''' Sends a cancellation through the newer stamping client and then always queries the
        ''' invoice's status, whatever the cancellation returned. Both outcomes go into a
        ''' timbrecancelado together with the acknowledgement date.
        ''' </summary>
        Public Shared Function CANCELARTIMBRENuevo(C, xrfc, xtotal, xmotivo, xuuidsustituido) As timbrecancelado
            Dim varruta As String = IO.Directory.GetDirectoryRoot(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.DIRLLAVES").ToString())
            '***********pfx a base 64
            Dim bytes2 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString())
            Dim base64PFX As String = Convert.ToBase64String(bytes2)

            'llave publica
            Dim varrutallavepublica2 As String = IO.Directory.GetDirectoryRoot(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.DIRLLAVES").ToString())
            ' Only the PEM certificate and the KEY file, both Base64-encoded, are sent with the
            ' cancellation. The PFX bytes are read but not passed to the call.
            Dim bytes3 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertPEM").ToString())
            Dim base64PEM As String = Convert.ToBase64String(bytes3)
            Dim bytes4 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertKEY").ToString())
            Dim base64KEY As String = Convert.ToBase64String(bytes4)

            Dim varentero As String
            Dim varp As Integer
            Dim varenteros As String

            ' Takes the decimal part as text. For a total of 150.99, ToString gives "150.99",
            ' InStr finds the dot at position 4, and Mid returns ".99", which Val reads as 0.99.
            ' Under a culture that uses a comma as the decimal mark, no dot is found and
            ' varenteros stays empty.
            If xtotal > 0 Then
                varentero = xtotal.ToString
                varp = 0
                varenteros = ""
                varp = InStr(varentero, ".", vbBinaryCompare)
                If varp > 0 Then
                    varenteros = Mid(varentero, varp, 3)
                End If
                If Val(varenteros) = 0.99 Then
                    'compasarlos pesos
                End If
            End If

            Dim numeroEmpresa As String = "YOUR_CSD_PASSWORD"
            Dim Cliente As New facturaloplus.ServicioTimbradoWSPortTypeClient
            Dim request As New facturaloplus.RespuestaCancelar
            Dim verificarstatus As New facturaloplus.RespuestaEstatusSAT
            Dim varApifacturalo As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
            ' Argument order: API key from settings, KEY and PEM as Base64, a fourth value, the
            ' UUID, the issuer RFC, the receiver RFC, the total as text, the reason, and the UUID
            ' of the replacing invoice.
            request = Cliente.cancelar2(varApifacturalo, base64KEY, base64PEM, numeroEmpresa, C.ToString(), "XYZ010101AB1", xrfc, xtotal.ToString(), xmotivo, xuuidsustituido)
            ' The status query runs after the cancel request, so the Estado it returns reflects
            ' the state after that request.
            verificarstatus = Cliente.consultarEstadoSAT(varApifacturalo, C.ToString(), "XYZ010101AB1", xrfc, xtotal)
            Dim xdata As New JObject()
            Dim fechacancelacionsat As String = ""
            ' request.data is JSON text. When it is present, it is deserialized into WSresultado3,
            ' whose acuse field holds the acknowledgement XML.
            If request.data.Length > 0 Then
                xdata = JObject.Parse(request.data)
                Dim wsresultado3 As New WSresultado3
                Dim valores As JsonSerializer = New JsonSerializer
                ' Aquí indicamos que vamos a deserializar el objeto en el que vienen los datos
                wsresultado3 = valores.Deserialize(Of WSresultado3)(New JTokenReader(xdata))
                Dim varxmlacuse As String = wsresultado3.acuse
                fechacancelacionsat = ""
                If varxmlacuse.Length > 0 Then
                    Dim doc2 As XmlDocument = New XmlDocument
                    doc2.LoadXml(varxmlacuse)
                    Dim objNodes As XmlNodeList = doc2.GetElementsByTagName("Acuse")
                    ' If the acknowledgement holds more than one Acuse element, the Fecha of the
                    ' last one wins.
                    For Each objElement In objNodes
                        fechacancelacionsat = VarXml(objElement, "Fecha")
                    Next
                    ' The acknowledgement is saved under the UUID, so a later cancellation of the
                    ' same UUID replaces the earlier file.
                    doc2.Save("c:\Historialacusescancelacion\" + C + ".xml")
                End If
            End If

            Dim resultadocancelado As New Nyx.Entities.timbrecancelado
            resultadocancelado.uuid = C.ToString()
            resultadocancelado.mensaje = request.message
            ' An empty Estado is replaced with the text "No se Puede comprobar", so codigo is
            ' never empty here.
            If verificarstatus.Estado <> "" Then
                resultadocancelado.codigo = verificarstatus.Estado
            Else
                resultadocancelado.codigo = "No se Puede comprobar"
            End If
            ' FechacancelacionSat is set only when a Fecha was found. Convert.ToDateTime parses
            ' with the current culture and throws if the text cannot be read as a date.
            If fechacancelacionsat <> "" Then
                resultadocancelado.FechacancelacionSat = Convert.ToDateTime(fechacancelacionsat)
            End If
            ' The pieces are joined with no space after the message. For message "ok", code "200"
            ' and status "success", the result is "okresultador del envio 200 success".
            resultadocancelado.LogSat = request.message + "resultador del envio " + request.code + " " + request.status

            Return resultadocancelado
        End Function

        ''' <summary>
        ''' Queries status only, with no cancel request. The result carries just codigo; uuid and
        ''' mensaje keep their default values.
        ''' </summary>
        Public Shared Function CONSULTATIMBRESAT(C, xrfc, xtotal) As timbrecancelado

            Dim varruta As String = IO.Directory.GetDirectoryRoot(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.DIRLLAVES").ToString())
            '***********pfx a base 64
            Dim bytes2 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString())
            Dim base64PFX As String = Convert.ToBase64String(bytes2)

            'llave publica
            Dim varrutallavepublica2 As String = IO.Directory.GetDirectoryRoot(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.DIRLLAVES").ToString())
            Dim bytes3 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertPEM").ToString())
            Dim base64PEM As String = Convert.ToBase64String(bytes3)
            Dim bytes4 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertKEY").ToString())
            Dim base64KEY As String = Convert.ToBase64String(bytes4)

            ' Runs the same decimal-part trace as in CANCELARTIMBRENuevo. Only the local variables
            ' change.
            If xtotal > 0 Then
                Dim varentero As String = xtotal.ToString
                Dim varp As Integer = 0
                Dim varenteros As String = ""
                varp = InStr(varentero, ".", vbBinaryCompare)
                If varp > 0 Then
                    varenteros = Mid(varentero, varp, 3)
                End If
                If Val(varenteros) = 0.99 Then
                    'compasarlos pesos
                End If
            End If

            Dim Cliente As New facturaloplus.ServicioTimbradoWSPortTypeClient
            Dim verificarstatus As New facturaloplus.RespuestaEstatusSAT
            Dim varApifacturalo As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
            ' The total goes to the query as given, not as text, just as in CANCELARTIMBRENuevo.
            verificarstatus = Cliente.consultarEstadoSAT(varApifacturalo, C.ToString(), "XYZ010101AB1", xrfc, xtotal)
            Dim resultadocancelado As New Nyx.Entities.timbrecancelado

            If verificarstatus.Estado <> "" Then
                resultadocancelado.codigo = verificarstatus.Estado
            Else
                resultadocancelado.codigo = "No se Puede comprobar"
            End If

            Return resultadocancelado
        End Function


        ''' <summary>
        ''' Runs the same status query as CONSULTATIMBRESAT but fills uuid and mensaje too. An empty
        ''' Estado is kept as it is in codigo rather than being replaced.
        ''' </summary>
        Public Shared Function CANCELARTIMBREconsulta(C, xrfc, xtotal) As timbrecancelado

            Dim varruta As String = IO.Directory.GetDirectoryRoot(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.DIRLLAVES").ToString())
            '***********pfx a base 64
            Dim bytes2 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.PFXFile").ToString())
            Dim base64PFX As String = Convert.ToBase64String(bytes2)
            'llave publica
            Dim varrutallavepublica2 As String = IO.Directory.GetDirectoryRoot(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.DIRLLAVES").ToString())
            Dim bytes3 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertPEM").ToString())
            Dim base64PEM As String = Convert.ToBase64String(bytes3)
            Dim bytes4 As Byte() = File.ReadAllBytes(Zeion.Helpers.ResourceHelper.GetAppSetting("APL.CertKEY").ToString())
            Dim base64KEY As String = Convert.ToBase64String(bytes4)
            If xtotal > 0 Then
                Dim varentero As String = xtotal.ToString
                Dim varp As Integer = 0
                Dim varenteros As String = ""
                varp = InStr(varentero, ".", vbBinaryCompare)
                If varp > 0 Then
                    varenteros = Mid(varentero, varp, 3)
                End If
                If Val(varenteros) = 0.99 Then
                    'compasarlos pesos
                End If
            End If

            Dim Cliente As New facturaloplus.ServicioTimbradoWSPortTypeClient
            Dim verificarstatus As New facturaloplus.RespuestaEstatusSAT
            Dim varApifacturalo As String = Zeion.Helpers.ResourceHelper.GetAppSetting("APL.Apifacturalo").ToString()
            verificarstatus = Cliente.consultarEstadoSAT(varApifacturalo, C.ToString(), "XYZ010101AB1", xrfc, xtotal)
            ' The prefix has no separator after it, so an Estado of "Cancelado" gives the mensaje
            ' "Cheq autoCancelado".
            Dim varstatus As String = "Cheq auto" + verificarstatus.Estado
            Dim status As String = verificarstatus.Estado
            Dim resultadocancelado As New Nyx.Entities.timbrecancelado
            resultadocancelado.uuid = C.ToString()
            resultadocancelado.mensaje = varstatus
            resultadocancelado.codigo = status
            Return resultadocancelado

        End Function

        ''' <summary>
        ''' Chooses the XML builder from Tipo and, within each type, from discounts, origin, ticket,
        ''' idtipo, related documents or series. If no branch assigns result, the caller gets the
        ''' fresh EmisionComprobante created at the start.
        ''' </summary>
        Public Shared Function FACTURAdatos(comprobantesDAT As EmisionComprobante, Optional Vemitir As Boolean = True, Optional ticket As Boolean = False, Optional Forden As OrdenTransporte = Nothing, Optional idtipo As String = "0") As EmisionComprobante

            'el vemitir false es porque se esta usando en contra a parte de los complmentos de pago
            Dim result As New EmisionComprobante
            Select Case comprobantesDAT.Tipo
                Case TipoComprobante.Factura
                    ' Without discounts, imported COI vouchers use the payment-style builder with
                    ' ticket forced to False. All others use CrearXmlFACTURA with the caller's
                    ' flags.
                    If comprobantesDAT.Descuentos Is Nothing OrElse comprobantesDAT.Descuentos.Count = 0 Then
                        Dim varccalcflpagos = From x In comprobantesDAT.Pagos Where x.Status = StatusPago.Liberado
                        If (comprobantesDAT.Origen = OrigenComprobante.ImportadoCOI) Then
                            result = CrearXmlFACTURAPAGOCFDI(comprobantesDAT, Vemitir, False)
                        Else
                            result = CrearXmlFACTURA(comprobantesDAT, Vemitir, ticket)
                        End If
                    Else
                        ' With discounts, the builder runs only when Vemitir is True. When Vemitir
                        ' is False, the empty result is returned.
                        If Vemitir = True Then
                            result = CrearXmlFACTURAoriginalmenosanticipos(comprobantesDAT, Vemitir)
                        End If


                    End If

                    'factura, notas de venta
                Case TipoComprobante.FacturaTraslado
                    ' When ticket is True, idtipo is ignored. Otherwise only "1", "2" or "3" pick
                    ' a builder, so the default "0" returns the empty result. Choice "2" always
                    ' passes True for emitting and "3" always passes False, whatever Vemitir
                    ' holds.
                    If ticket = True Then
                        result = CrearXmlFACTURATRASLADO2(comprobantesDAT, Vemitir, False, Forden)
                    Else
                        If idtipo = "1" Then
                            result = CrearXmlFACTURATRASLADO(comprobantesDAT, Vemitir, False, Forden)
                        ElseIf idtipo = "2" Then
                            result = CrearXmlFACTURATRASLADOconcomplemento(comprobantesDAT, True, False, Forden)
                        ElseIf idtipo = "3" Then
                            result = CrearXmlFACTURATRASLADOconcomplementoindividual(comprobantesDAT, False, False, Forden)
                        End If
                    End If
                Case TipoComprobante.Anticipo
                    result = CrearXmlFACTURAANTICIPO(comprobantesDAT, Vemitir, False)
                Case TipoComprobante.Pago 'Aplicar pagos
                    ' Or evaluates both sides, so Relacionado is always read. The single-payment
                    ' builder runs only when there is at most one related document and
                    ' EsUltracredito is True. Every other case uses CrearXmlpagosvarios with
                    ' emitting forced to True.
                    If (comprobantesDAT.Relacionado.Count > 1 Or comprobantesDAT.EsUltracredito = False) Then
                        result = CrearXmlpagosvarios(comprobantesDAT, True, False)

                    Else
                        result = CrearXmlpagos(comprobantesDAT, Vemitir, ticket)
                    End If
                Case TipoComprobante.NotaCredito 'notas de credito
                    ' The series picks the credit-note builder. "NQ" and "NT" have their own
                    ' builders, and every other series uses the general one.
                    If (comprobantesDAT.Serie = "NQ") Then
                        result = CrearXmlnotacreditoWelronorNCQUEBRANTO(comprobantesDAT)
                    ElseIf (comprobantesDAT.Serie = "NT") Then
                        result = CrearXmlnotacreditoWelronorNCANTICIPO(comprobantesDAT)
                    Else
                        result = CrearXmlnotacreditoWelronor(comprobantesDAT)
                    End If

                Case Else
                    ' The inner exception is caught and thrown again as a new Exception with the
                    ' same message. Callers see only that text, and the original stack trace is
                    ' lost.
                    Try
                        Throw New Exception("El tipo de comprobante especificado es inválido.")
                    Catch ex As Exception
                        Throw New Exception(ex.Message)
                    End Try

            End Select

            Return result


        End Function

    End Class
End Class
