Public Class Arranque
    <Fact>
    Public Sub LaBibliotecaCarga()
        Assert.Equal("LanleVio", GetType(LanleVio.facturaloplus.RespuestaTimbrado).Assembly.GetName().Name)
    End Sub
End Class
