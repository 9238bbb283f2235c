''' <summary>
''' Cancellation and SAT status (CANCELARTIMBRE, CANCELARTIMBRENuevo, CONSULTATIMBRESAT,
''' CANCELARTIMBREconsulta) on UUIDs the stamping stand-in gave to invoices FACTURAdatos stamped.
''' </summary>
<Collection("Servicios")>
Public Class CancelacionPruebas
    Private Const Rfc As String = "CAN800101AA1"
    Private Const Desconocido As String = "00000000-0000-0000-0000-0000000000AA"

    ''' <summary>Stamps the two-concept invoice of FacturasPruebas through FACTURAdatos; gives its UUID and its Total.</summary>
    Private Shared Function Timbrar(folio As Integer) As (UUID As String, Total As Decimal)
        Dim factura = FacturasPruebas.Factura("CAN", Rfc)
        factura.Folio = folio
        Dim r = generacionfactura.clscfd.FACTURAdatos(factura)
        Dim xml As New XmlDocument()
        xml.Load("xml/" & r.NombreXML)
        Return (r.Timbre.UUID, Decimal.Parse(xml.DocumentElement.GetAttribute("Total"), Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' CANCELARTIMBRE with its fixed certificate in place: GetDirectoryRoot gives "/" under Mono, so
    ''' the code reads a file named "\cfdidimmsa\opensl\welronor.pfx" at the filesystem root.
    ''' </summary>
    Private Shared Function CancelarTimbox(uuid As String) As Boolean
        Const Pfx As String = "/\cfdidimmsa\opensl\welronor.pfx"
        File.Copy("certs/csd.pfx", Pfx, True)
        Try
            Return generacionfactura.clscfd.CANCELARTIMBRE(uuid)
        Finally
            File.Delete(Pfx)
        End Try
    End Function

    ''' <summary>The saved acknowledgement's EstatusUUID (last child of its Folios).</summary>
    Private Shared Function Estatus(archivo As String) As String
        Dim acuse As New XmlDocument()
        acuse.Load(archivo)
        Return acuse.SelectSingleNode("/Acuse/Folios/EstatusUUID").InnerText
    End Function

    <Fact>
    Public Sub CancelartimbreCancelaEnTimboxGuardaElAcuseYAceptaElEstatus202()
        Dim t = Timbrar(1)
        Assert.True(CancelarTimbox(t.UUID))
        Assert.Equal("201", Estatus("c:\facturascanceladas\" & t.UUID & ".xml"))
        ' Cancelling again gives 202 (already cancelled), which also counts as cancelled.
        Assert.True(CancelarTimbox(t.UUID))
        Assert.Equal("202", Estatus("c:\facturascanceladas\" & t.UUID & ".xml"))
        Assert.False(File.Exists("c:\facturascanceladas\" & t.UUID & "202.xml"))
    End Sub

    <Fact>
    Public Sub CancelartimbrenuevoCancelaEnFacturaloplusYDaElEstadoSatLaFechaDelAcuseYElLog()
        Dim t = Timbrar(2)
        Dim r = generacionfactura.clscfd.CANCELARTIMBRENuevo(t.UUID, Rfc, t.Total, "02", "")
        Assert.Equal(t.UUID, r.uuid)
        Assert.Equal("Comprobante cancelado", r.mensaje)
        Assert.Equal("Cancelado", r.codigo)
        Assert.Equal("Comprobante canceladoresultador del envio 201 success", r.LogSat)
        Dim archivo = "c:\Historialacusescancelacion\" & t.UUID & ".xml"
        Assert.Equal("201", Estatus(archivo))
        Dim acuse As New XmlDocument()
        acuse.Load(archivo)
        Assert.Equal(Date.Parse(acuse.DocumentElement.GetAttribute("Fecha"), Globalization.CultureInfo.InvariantCulture), r.FechacancelacionSat)
    End Sub

    <Fact>
    Public Sub CancelacionRechazadaParaUnUuidQueElPacNoTimbro()
        For Each viejo In Directory.GetFiles(".", "c:\facturascanceladas\" & Desconocido & "*")
            File.Delete(viejo)
        Next
        ' Timbox answers 205: False, and the acknowledgement is saved twice, the second time with the status.
        Assert.False(CancelarTimbox(Desconocido))
        Assert.Equal("205", Estatus("c:\facturascanceladas\" & Desconocido & ".xml"))
        Assert.Equal("205", Estatus("c:\facturascanceladas\" & Desconocido & "205.xml"))
        ' facturaloplus refuses with no data: no acknowledgement, no date, the SAT state of the query.
        Dim r = generacionfactura.clscfd.CANCELARTIMBRENuevo(Desconocido, Rfc, 100D, "02", "")
        Assert.Equal("UUID no encontrado o sus datos no corresponden", r.mensaje)
        Assert.Equal("No Encontrado", r.codigo)
        Assert.Equal(Date.MinValue, r.FechacancelacionSat)
        Assert.Equal("UUID no encontrado o sus datos no correspondenresultador del envio 205 error", r.LogSat)
        Assert.False(File.Exists("c:\Historialacusescancelacion\" & Desconocido & ".xml"))
    End Sub

    <Fact>
    Public Sub ConsultatimbresatDaSoloElEstadoSat()
        Dim t = Timbrar(3)
        Dim r = generacionfactura.clscfd.CONSULTATIMBRESAT(t.UUID, Rfc, t.Total)
        Assert.Equal("Vigente", r.codigo)
        Assert.Null(r.uuid)
        Assert.Equal("No Encontrado", generacionfactura.clscfd.CONSULTATIMBRESAT(Desconocido, Rfc, t.Total).codigo)
    End Sub

    <Fact>
    Public Sub CancelartimbreconsultaDaElEstadoSatConChequeoAutomatico()
        Dim t = Timbrar(4)
        Dim r = generacionfactura.clscfd.CANCELARTIMBREconsulta(t.UUID, Rfc, t.Total)
        Assert.Equal({t.UUID, "Cheq autoVigente", "Vigente"}, {r.uuid, r.mensaje, r.codigo})
        r = generacionfactura.clscfd.CANCELARTIMBREconsulta(Desconocido, Rfc, t.Total)
        Assert.Equal({Desconocido, "Cheq autoNo Encontrado", "No Encontrado"}, {r.uuid, r.mensaje, r.codigo})
    End Sub
End Class
