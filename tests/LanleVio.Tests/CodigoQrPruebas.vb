<Collection("Servicios")>
Public Class CodigoQrPruebas
    <Fact>
    Public Sub CrearcodigoqrEscribeElPngDeCincoPixelesPorModuloConDosDeMargen()
        Dim ruta As String = generacionfactura.clscfd.crearcodigoqr("hello")
        Assert.Equal("hello", Entorno.TextoQr(ruta))
        Using imagen = Drawing.Image.FromFile(ruta)
            Assert.Equal(Drawing.Imaging.ImageFormat.Png.Guid, imagen.RawFormat.Guid)
            ' "hello" at level H is a version 1 code: 21 modules, plus 2 on each side, 5 px each.
            Assert.Equal(125, imagen.Width)
            Assert.Equal(125, imagen.Height)
        End Using
    End Sub
End Class
