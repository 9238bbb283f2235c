' Stands in for the company's statement service (Sfacturacion generaciondemodelosxsaldoenrecibo,
' DataContract document/literal): the statement of a sale read from estadosdecuenta.xml beside the
' program, with the header totals summed from its rows.
Imports System.IO

Module Estadodecuenta
    Private ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Private ReadOnly A As XNamespace = "http://schemas.datacontract.org/2004/07/"
    Private ReadOnly B As XNamespace = "http://schemas.datacontract.org/2004/07/DrarotiaModelosWs"
    Private ReadOnly I As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"

    ' DataContract members go out in ordinal order of their names; Nothing values are left out.
    Private Function Miembros(ns As XNamespace, valores As Dictionary(Of String, Object)) As IEnumerable(Of XElement)
        Return valores.Where(Function(v) v.Value IsNot Nothing).OrderBy(Function(v) v.Key, StringComparer.Ordinal).Select(Function(v) New XElement(ns + v.Key, v.Value))
    End Function

    Private Function Campo(nombre As String, valor As Object) As XElement
        Return New XElement(A + ("_x003C_" & nombre & "_x003E_k__BackingField"), valor)
    End Function

    Function Generar(idventa As String) As XElement
        Dim datos = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "estadosdecuenta.xml"))
        Dim venta = datos.Root.Elements("venta").FirstOrDefault(Function(v) v.@IdVenta = idventa)
        Dim resultado As New XElement(Tempuri + "generaciondemodelosxsaldoenreciboResult",
            New XAttribute(XNamespace.Xmlns + "a", A.NamespaceName), New XAttribute(XNamespace.Xmlns + "b", B.NamespaceName),
            New XAttribute(XNamespace.Xmlns + "i", I.NamespaceName))
        If venta Is Nothing Then
            resultado.Add(Campo("Cabecero", New XAttribute(I + "nil", True)), Campo("ErrorRespuesta", "La venta " & idventa & " no existe"),
                          Campo("Estado", False), Campo("detalle", New XAttribute(I + "nil", True)))
        Else
            Dim corte = CDate(venta.@FechaCorte)
            Dim pagos = (From p In venta.Elements("pago")
                         Let pagado = p.@Fechapago IsNot Nothing
                         Select p, pagado, programada = CDate(p.@fechaprogramada), importe = CDec(Val(p.@importe)),
                                estado = If(pagado, "Pagado", If(CDate(p.@fechaprogramada) < corte, "Vencido", "Por vencer"))).ToList()
            Dim suma = Function(tipo As String, estado As String) pagos.Where(Function(x) (tipo Is Nothing OrElse x.p.@Tipo = tipo) AndAlso (estado Is Nothing OrElse x.estado = estado)).Sum(Function(x) x.importe)
            Dim pendientes = pagos.Where(Function(x) x.estado = "Por vencer").ToList()
            Dim proxima = If(pendientes.Count > 0, pendientes.Min(Function(x) x.programada), corte)
            Dim vencido = suma(Nothing, "Vencido")
            Dim cabecero = Miembros(B, New Dictionary(Of String, Object) From {
                {"Alcorriente", vencido}, {"Ciudad", venta.@Ciudad}, {"Direccion", venta.@Direccion}, {"Estado", venta.@Estado},
                {"Fechavencimiento", proxima}, {"IdVenta", CUInt(idventa)}, {"Idcliente", CUInt(venta.@Idcliente)},
                {"Importerequerido", vencido + pendientes.Where(Function(x) x.programada = proxima).Sum(Function(x) x.importe)},
                {"Letraspagadas", pagos.Where(Function(x) x.pagado AndAlso x.p.@Tipo = "Letra").Count()}, {"Nombrecliente", venta.@Nombrecliente},
                {"Porvencer", suma(Nothing, "Por vencer")}, {"Saldototal", vencido + suma(Nothing, "Por vencer")}, {"Solicitud", venta.@Solicitud},
                {"Telefonos", venta.@Telefonos}, {"Totalcredito", suma("Letra", Nothing)}, {"Totalpagado", suma(Nothing, "Pagado")},
                {"Vencidocargos", suma("Cargo", "Vencido")}, {"Vencidocredito", suma("Letra", "Vencido")}, {"colonia", venta.@colonia}})
            Dim detalle = From x In pagos Select New XElement(B + "Pagoedocuentaopcion2", Miembros(B, New Dictionary(Of String, Object) From {
                {"Estado", x.estado}, {"Fechapago", If(x.pagado, CType(CDate(x.p.@Fechapago), Object), Nothing)}, {"IdVenta", CUInt(idventa)},
                {"Tipo", x.p.@Tipo}, {"fechaprogramada", x.programada}, {"importe", x.importe}}))
            resultado.Add(Campo("Cabecero", cabecero), Campo("ErrorRespuesta", ""), Campo("Estado", True), Campo("detalle", detalle))
        End If
        Return New XElement(Tempuri + "generaciondemodelosxsaldoenreciboResponse", resultado)
    End Function
End Module
