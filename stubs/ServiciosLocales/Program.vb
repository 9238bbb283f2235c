' Stands in for the stamping services (FacturaloPlus timbrar, cancelar2, consultarEstadoSAT; Timbox
' cancelar_cfdi) and the company's statement service (Sfacturacion generaciondemodelosxsaldoenrecibo).
' Answers SOAP 1.1 on http://127.0.0.1:<port>/ (any path) in the form Mono's WCF client sends and reads:
' the Rpc operations go out and come back literal, namespace-qualified.
' Usage: mono ServiciosLocales.exe <port> <apikey> <cadenaoriginal.xslt> <pac.pfx> [pfx password]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Module Program
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly WsApi As XNamespace = "urn:ws_api"
    Private ReadOnly WashOut As XNamespace = "urn:WashOut"

    Sub Main(args As String())
        If args.Length < 4 Then
            Console.Error.WriteLine("uso: mono ServiciosLocales.exe <puerto> <apikey> <xslt> <pac.pfx> [password]")
            Environment.Exit(2)
        End If
        Timbrado.Iniciar(args(1), args(2), args(3), If(args.Length > 4, args(4), "12345678a"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("ServiciosLocales escuchando en http://127.0.0.1:" & args(0) & "/")
        Do
            ' Requests are answered one at a time on this thread, so a slow reply holds up the
            ' next one, unlike the real services, which serve their clients concurrently.
            Responder(listener.GetContext())
        Loop
    End Sub

    Private Sub Responder(ctx As HttpListenerContext)
        Dim cuerpo As XElement
        Dim status As Integer = 200
        Try
            Dim doc As New XmlDocument()
            doc.Load(ctx.Request.InputStream)
            Dim op = CType(doc.GetElementsByTagName("Body", Soap.NamespaceName)(0).SelectSingleNode("*"), XmlElement)
            Dim p As New Dictionary(Of String, XmlElement)
            For Each e In op.ChildNodes.OfType(Of XmlElement)()
                p(e.LocalName) = e
            Next
            Dim t = Function(nombre As String) If(p.ContainsKey(nombre), p(nombre).InnerText, "")
            Console.WriteLine(op.LocalName)
            Select Case op.LocalName
                Case "timbrar"
                    cuerpo = Respuesta(WsApi + "timbrarResponse", "return", Timbrado.Timbrar(t("apikey"), t("xmlCFDI")))
                Case "consultarEstadoSAT"
                    cuerpo = Respuesta(WsApi + "consultarEstadoSATResponse", "return", Timbrado.Estado(t("uuid"), t("rfcEmisor"), t("rfcReceptor"), t("total")))
                Case "cancelar2"
                    cuerpo = Respuesta(WsApi + "cancelar2Response", "return", Timbrado.Cancelar2(t("apikey"), t("uuid"), t("rfcEmisor"), t("rfcReceptor"), t("total")))
                Case "cancelar_cfdi"
                    Dim uuids = p("uuids").SelectNodes(".//*[not(*)]").Cast(Of XmlNode)().Select(Function(n) n.InnerText)
                    cuerpo = Respuesta(WashOut + "cancelar_cfdiResponse", "cancelar_cfdi_result", Timbrado.CancelarTimbox(t("rfcemisor"), uuids))
                Case "generaciondemodelosxsaldoenrecibo"
                    cuerpo = Estadodecuenta.Generar(t("idventa"))
                Case Else
                    Throw New NotSupportedException("Operación no atendida: " & op.LocalName)
            End Select
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            status = 500
            cuerpo = New XElement(Soap + "Fault", New XElement("faultcode", "s:Server"), New XElement("faultstring", ex.Message))
        End Try
        Dim envelope As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", Soap.NamespaceName), New XElement(Soap + "Body", cuerpo))
        Dim bytes = New UTF8Encoding(False).GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ''' <summary>
    ''' An Rpc reply: &lt;nombre&gt;&lt;parte&gt; with one child per (name, value) pair, all in the
    ''' operation's namespace. A Nothing value leaves its element out.
    ''' </summary>
    Private Function Respuesta(nombre As XName, parte As String, campos As IEnumerable(Of KeyValuePair(Of String, String))) As XElement
        Dim ns = nombre.Namespace
        Return New XElement(nombre, New XElement(ns + parte,
            From c In campos Where c.Value IsNot Nothing Select New XElement(ns + c.Key, c.Value)))
    End Function
End Module
