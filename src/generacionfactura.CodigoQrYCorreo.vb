Imports Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports System.Drawing
Imports System.Net
Imports System.Net.Mail
Imports Zeion.Helpers

Partial Public Class generacionfactura

    Partial Public Class clscfd

        ''' <summary>
        ''' Writes the QR image for the given text to the configured QR folder and returns the full
        ''' path of the new file as a String.
        ''' </summary>
        Public Shared Function crearcodigoqr(ByVal cadena) As Object

            ' Level H error correction lets the code still scan with roughly 30% of its codewords
            ' damaged, at the cost of a denser matrix.
            Dim qrEncoder As New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
            Dim qrCode As Gma.QrCodeNet.Encoding.QrCode
            ' A fresh GUID goes into every file name, so simultaneous requests never write to the
            ' same image file.
            Dim guidarchivo As System.Guid = Guid.NewGuid()
            Dim varcodigo As String
            varcodigo = cadena

            qrCode = qrEncoder.Encode(varcodigo)

            Dim varfilename As String
            ' The setting is joined to the file name with no separator added, so it must end with
            ' a path separator.
            Dim varrutaarchivos As String = ResourceHelper.GetAppSetting("APL.QRPath").ToString()
            varfilename = varrutaarchivos + "cfdiimg.png" + guidarchivo.ToString()

            ' Each module is drawn 5 pixels wide with a two-module white border on every side. For
            ' example, a 21x21 matrix gives (21 + 2 + 2) * 5 = 125 pixels per side.
            Dim myRenderer As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), Brushes.Black, Brushes.White)
            ' FileMode.Create would overwrite an existing file, but the GUID in the name keeps
            ' every path new.
            Using stream As New IO.FileStream(varfilename, IO.FileMode.Create)
                myRenderer.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Png, stream)
            End Using

            Return varfilename
        End Function

        ''' <summary>
        ''' Sends the invoice XML and PDF to one recipient. The file names are relative to the
        ''' APL.XMLPath and APL.PDFPath folders. Returns True when the server accepts the message
        ''' and False when sending fails.
        ''' </summary>
        Public Shared Function mandarcorreo(ByVal xfrom As String, ByVal xpara As String, ByVal xhost As String, ByVal xusuario As String, ByVal xcontrase As String, _
                                   ByVal varpdffile As String, ByVal varxmlfile As String, ByVal varrazon As String, _
                                   ByVal varnumfactura As String, ByVal varfechafactura As String, _
                                   ByVal varimporte As Decimal) As Boolean

            'variables que conrresponden a cada uno de los parámetros
            Dim xmensaje As String
            ' Str writes the amount with a period as the decimal separator whatever the server
            ' culture is, and adds a leading space for values that are not negative. For example,
            ' 1234.5 becomes " 1234.5".
            xmensaje = "   <style type='text/css'> " & _
                        "body {   color : BLACK;  " & _
                                "font-Style : normal ;  } </style>  " & _
                                "  <!DOCTYPE html><html xmlns='http://www.w3.org/1999/xhtml'><head>    " & _
                                "<title>CORREO TorrevelWeb CFDI</title> " & _
                                "</head>  " & _
                                "<body><SPAN STYLE='color:black; font-style:italic'>" & _
                                "Estimado Cliente</span>, <br/><br/> Cfdi  <SPAN STYLE='color:black; " & _
                                "font-style:italic'> Factura Electronica </span>Se ha generado un comprobante en el sitio, dando la " & _
                                "instruccion de enviarte la informacion por correo Electrónico , los datos son los siguientes <span " & _
                                "style='color:black; font-weight:bold'></span>.<br/><br/><br/> " & _
                                "<span style='color:black;font-weight:bold'>Razon Social .- </span>" & varrazon & "<br/> " & _
                                "<span style='color:black;font-weight:bold'>Factura.- </span>" & varnumfactura & "<br/> " & _
                                "<span style='color:black;font-weight:bold'>fecha.- </span>" & varfechafactura & "<br/> " & _
                                "<span style='color:black;font-weight:bold'>Importe.- </span>" & Str(varimporte) & "<br/>"
            'asignamos una dirección de acceso al archivo a transmitir
            'añadimos el archivo al correo
            Dim varrutaarchivos As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
            ' Both folder settings are joined directly to the file names below, so each must end
            ' with a path separator.
            Dim varrutaarchivospdf As String = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            'creamos una instancia de la clase MailMessage
            Dim correo As New MailMessage()

            'la dirección de origen
            correo.From = New MailAddress(xfrom)
            'la dirección de destino
            correo.To.Add(xpara)
            'el asunto del correo
            correo.Subject = "Nyx Taltavel | Cfdi"
            'el mensaje
            correo.Body = xmensaje

            'y el formato del correo es en Html
            correo.IsBodyHtml = True
            'válido el correo como normal
            correo.Priority = MailPriority.Normal
            ' A missing file or a bad address makes the constructors above the Try throw. The
            ' exception then reaches the caller instead of producing False.
            correo.Attachments.Add(New Attachment(varrutaarchivos + varxmlfile))
            correo.Attachments.Add(New Attachment(varrutaarchivospdf + varpdffile))

            ''ahora creamos una instancia de la clase SmptClient  
            ''que sera la que permita enviar el correo  
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ' The TLS 1.2 setting just above is process-wide. It applies to every outgoing
            ' connection the application makes, not only to this message.
            Dim smtp As New SmtpClient()

            ''le decimos cual es el servidor a través del cual  
            ''se mandaran los email  
            smtp.Host = xhost
            ' With EnableSsl on port 587, SmtpClient upgrades the plain connection with STARTTLS.
            ' It does not support implicit TLS, such as on port 465.
            smtp.EnableSsl = True
            ''establecemos cual es el puerto utilizado por  
            ''el servidor de correos  
            smtp.Port = 587
            smtp.EnableSsl = True

            ' The server must accept this user and password for authenticated submission, or Send
            ' fails.
            smtp.Credentials = New NetworkCredential(xusuario, xcontrase)
            ''enviamos el email utilizando el objeto Mail ya  
            ''configurado  

            Try
                smtp.Send(correo)
                'eliminamos el objeto correo
                correo.Dispose()
                Return True

            Catch ex As Exception
                ' Only send errors land here. The exception is discarded, so the caller learns
                ' only that the message was not sent. The message is disposed to release its files.
                correo.Dispose()
                Return False
            End Try

        End Function
        ''' <summary>
        ''' Sends a transport order's XML and PDF from the same configured folders as mandarcorreo.
        ''' It uses the same True and False result for send success and send failure.
        ''' </summary>
        Public Shared Function mandarcorreooRDENT(ByVal xfrom As String, ByVal xpara As String, ByVal xhost As String, ByVal xusuario As String, ByVal xcontrase As String, _
                                   ByVal varpdffile As String, ByVal varxmlfile As String, ByVal varnumorden As String, _
                                   ByVal varserie As String, ByVal varfecha As String, _
                                   ByVal varchofer As String, _
                                   ByVal varvehiculo As String) As Boolean

            'variables que conrresponden a cada uno de los parámetros
            Dim xmensaje As String
            ' The body lists, in order, the order number, series, date, driver and vehicle. The
            ' values go into the HTML exactly as they are passed in.
            xmensaje = "   <style type='text/css'> " & _
                        "body {   color : BLACK;  " & _
                                "font-Style : normal ;  } </style>  " & _
                                "  <!DOCTYPE html><html xmlns='http://www.w3.org/1999/xhtml'><head>    " & _
                                "<title>CORREO TorrevelWeb CFDI</title> </head>  " & _
                                "<body><SPAN STYLE='color:black; font-style:italic'>" & _
                                "ORDEN DE TRANSPORTE</span>, <br/><br/> Cfdi  <SPAN STYLE='color:black; font-style:italic'> Factura Electronica </span>Se ha generado un comprobante en el sitio, dando la instruccion de enviarte la informacion por correo Electrónico , los datos son los siguientes <span style='color:black; font-weight:bold'></span>.<br/><br/><br/> <span style='color:black;font-weight:bold'>Orden de Transporte .- </span>" & varnumorden & "<br/> <span style='color:black;font-weight:bold'>Serie.- </span>" & varserie & "<br/> <span style='color:black;font-weight:bold'>Fecha.- </span>" & _
                                 varfecha & "<br/> <span style='color:black;font-weight:bold'>Chofer.- </span>" & _
                                  varchofer & "<br/> <span style='color:black;font-weight:bold'>Vehiculo.- </span>" & varvehiculo & "<br/>"
            'asignamos una dirección de acceso al archivo a transmitir
            'añadimos el archivo al correo
            Dim varrutaarchivos As String = ResourceHelper.GetAppSetting("APL.XMLPath").ToString()
            Dim varrutaarchivospdf As String = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            'creamos una instancia de la clase MailMessage
            Dim correo As New MailMessage()

            'la dirección de origen
            correo.From = New MailAddress(xfrom)
            'la dirección de destino
            correo.To.Add(xpara)
            'el asunto del correo
            correo.Subject = "Nyx Distribucion | Cfdi"
            'el mensaje
            correo.Body = xmensaje

            'y el formato del correo es en Html
            correo.IsBodyHtml = True
            'válido el correo como normal
            correo.Priority = MailPriority.Normal
            ' Files are resolved from APL.XMLPath and APL.PDFPath, so both settings must end with
            ' a path separator.
            correo.Attachments.Add(New Attachment(varrutaarchivos + varxmlfile))
            correo.Attachments.Add(New Attachment(varrutaarchivospdf + varpdffile))

            ''ahora creamos una instancia de la clase SmptClient  
            ''que sera la que permita enviar el correo  
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim smtp As New SmtpClient()

            ''le decimos cual es el servidor a través del cual  
            ''se mandaran los email  
            smtp.Host = xhost
            smtp.EnableSsl = True
            ''establecemos cual es el puerto utilizado por  
            ''el servidor de correos  
            smtp.Port = 587
            smtp.EnableSsl = True

            smtp.Credentials = New NetworkCredential(xusuario, xcontrase)
            ''enviamos el email utilizando el objeto Mail ya  
            ''configurado  

            Try
                smtp.Send(correo)
                'eliminamos el objeto correo
                correo.Dispose()
                Return True

            Catch ex As Exception
                ' Any send error is reduced to False, and its details are not kept.
                correo.Dispose()
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Sends one credit-note request PDF from APL.PDFPath. Unlike the invoice and
        ''' transport-order senders, a send error is thrown to the caller rather than returned as
        ''' False.
        ''' </summary>
        Public Shared Function mandarcorreoSolicitud(ByVal xfrom As String, ByVal xpara As String, ByVal xhost As String, ByVal xusuario As String, ByVal xcontrase As String, _
                                                    ByVal varpdffile As String) As Boolean

            'variables que conrresponden a cada uno de los parámetros
            Dim xmensaje As String
            xmensaje = "   <style type='text/css'> " & _
                        "body {   color : BLACK;  " & _
                                "font-Style : normal ;  } </style>  " & _
                                "  <!DOCTYPE html><html xmlns='http://www.w3.org/1999/xhtml'><head>    " & _
                                "<title>DRATELIX</title> </head>  " & _
                                "<body><SPAN STYLE='color:black; font-style:italic'>" & _
                                "Estimado Proveedor</span>, <br/><br/>" & _
                                "<body><SPAN STYLE='color:black; font-style:italic'>" & _
                                "Presente.</span> <br/><br/><br/>" & _
                                "<SPAN STYLE='color:black; font-style:italic'> Envío de Pdf de la " & _
                                "Solicitud Nota de Credito </span><br/>" & _
                                "De la manera mas atenta se le informa que se ha generado una solicitud de nota de credito en DRATELIX, dando la instruccion " & _
                                "de enviarle la informacion por correo Electrónico , los datos se en cuentran en el siguiente archivo adjunto. " & _
                                "<span style='color:black; font-weight:bold'></span><br/><br/>" & _
                                "Sin más por el momento le deseamos un excelente dia y quedamos a la espera de su pronta respuesta. <span style='color:black; font-weight:bold'></span>." & _
                                "<br/><br/><br/>"
            'asignamos una dirección de acceso al archivo a transmitir
            'añadimos el archivo al correo

            Dim varrutaarchivospdf As String = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            'creamos una instancia de la clase MailMessage
            Dim correo As New MailMessage()

            'la dirección de origen
            correo.From = New MailAddress(xfrom)
            'la dirección de destino
            correo.To.Add(xpara)
            'el asunto del correo
            correo.Subject = "Nyx Taltavel"
            'el mensaje
            correo.Body = xmensaje

            'y el formato del correo es en Html
            correo.IsBodyHtml = True
            'válido el correo como normal
            correo.Priority = MailPriority.Normal
            ' The PDF name is joined directly to APL.PDFPath, so it must include the extension.
            correo.Attachments.Add(New Attachment(varrutaarchivospdf + varpdffile))

            ''ahora creamos una instancia de la clase SmptClient  
            ''que sera la que permita enviar el correo  
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim smtp As New SmtpClient()

            ''le decimos cual es el servidor a través del cual  
            ''se mandaran los email  
            smtp.Host = xhost
            smtp.EnableSsl = True
            ''establecemos cual es el puerto utilizado por  
            ''el servidor de correos  
            smtp.Port = 587

            smtp.Credentials = New NetworkCredential(xusuario, xcontrase)
            ''enviamos el email utilizando el objeto Mail ya  
            ''configurado  

            Try
                smtp.Send(correo)
                'eliminamos el objeto correo
                correo.Dispose()
                Return True

            Catch ex As Exception
                ' The rethrown exception keeps only the message. The original exception type,
                ' inner exception and stack trace do not reach the caller.
                correo.Dispose()
                Throw New Exception(ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Sends one purchase-order PDF. It reads from a fixed folder instead of APL.PDFPath and
        ''' throws when sending fails.
        ''' </summary>
        Public Shared Function MandarCorreoOrdenCompra(ByVal xfrom As String, ByVal xpara As String, ByVal xhost As String, ByVal xusuario As String, ByVal xcontrase As String, _
                                                    ByVal varpdffile As String) As Boolean

            'variables que conrresponden a cada uno de los parámetros
            Dim xmensaje As String
            xmensaje = "   <style type='text/css'> " & _
                        "body {   color : BLACK;  " & _
                                "font-Style : normal ;  } </style>  " & _
                                "  <!DOCTYPE html><html xmlns='http://www.w3.org/1999/xhtml'><head>    " & _
                                "<title>DRATELIX - DEPARTAMENTO DE COMPRAS</title> </head>  " & _
                                "<body><SPAN STYLE='color:black; font-style:italic'>" & _
                                "Estimado Proveedor</span>, <br/><br/>" & _
                                "<body><SPAN STYLE='color:black; font-style:italic'>" & _
                                "Presente.</span> <br/><br/><br/>" & _
                                "<SPAN STYLE='color:black; font-style:italic'> Envío de Pdf de la " & _
                                "Compra realizada. </span><br/>" & _
                                "De la manera mas atenta se le informa que se ha generado un PDF de compra en DRATELIX - Departamento de Compras, dando la instruccion " & _
                                "de enviarle la informacion por correo Electrónico , los datos se en cuentran en el siguiente archivo adjunto. " & _
                                "<span style='color:black; font-weight:bold'></span><br/><br/>" & _
                                "Sin más por el momento le deseamos un excelente dia y quedamos a la espera de su pronta respuesta. <span style='color:black; font-weight:bold'></span>." & _
                                "<br/><br/><br/>"
            'asignamos una dirección de acceso al archivo a transmitir
            'añadimos el archivo al correo

            Dim varrutaarchivospdf As String = ResourceHelper.GetAppSetting("APL.PDFPath").ToString()
            'creamos una instancia de la clase MailMessage
            Dim correo As New MailMessage()

            'la dirección de origen
            correo.From = New MailAddress(xfrom)
            'la dirección de destino
            correo.To.Add(xpara)
            'el asunto del correo
            correo.Subject = "Departamento de Compras"
            'el mensaje
            correo.Body = xmensaje

            'y el formato del correo es en Html
            correo.IsBodyHtml = True
            'válido el correo como normal
            correo.Priority = MailPriority.Normal
            ' The caller passes the name without an extension, because ".pdf" is added here. For
            ' example, "OC1001" is read as c:\Logs\Nyx\OC1001.pdf.
            correo.Attachments.Add(New Attachment("c:\Logs\Nyx\" + varpdffile + ".pdf"))

            ''ahora creamos una instancia de la clase SmptClient  
            ''que sera la que permita enviar el correo  
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim smtp As New SmtpClient()

            ''le decimos cual es el servidor a través del cual  
            ''se mandaran los email  
            smtp.Host = xhost
            smtp.EnableSsl = True
            ''establecemos cual es el puerto utilizado por  
            ''el servidor de correos  
            smtp.Port = 587

            smtp.Credentials = New NetworkCredential(xusuario, xcontrase)
            ''enviamos el email utilizando el objeto Mail ya  
            ''configurado  

            Try
                smtp.Send(correo)
                'eliminamos el objeto correo
                correo.Dispose()
                Return True

            Catch ex As Exception
                ' As in mandarcorreoSolicitud, only the message survives the rethrow.
                correo.Dispose()
                Throw New Exception(ex.Message)
            End Try

        End Function
    End Class
End Class
