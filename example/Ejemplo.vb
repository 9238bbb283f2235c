''' <summary>
''' Fills one invoice with two concepts, has FACTURAdatos build, seal, stamp and print it, and
''' prints the files it wrote and the UUID. Run it with example/run.sh, which starts the stamping
''' stand-in first.
''' </summary>
Module Ejemplo
    Sub Main()
        ' Later culture-sensitive formatting and parsing on this thread, such as Decimal and date
        ' text, follow es-MX conventions.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-MX")
        ' CreateDirectory does nothing when the folder already exists, so the example can be run
        ' again in the same working directory.
        For Each carpeta In {"bit", "xml", "pdf", "qr"}
            IO.Directory.CreateDirectory(carpeta)
        Next
        Dim expide As New Direccion With {.Descripcion = "AV. JUAREZ 100", .CodigoPostal = "44100",
            .Ciudad = New Ciudad With {.Nombre = "GUADALAJARA"}, .Estado = New Estado With {.Nombre = "JALISCO"}}
        ' MetodoPago "0" is PUE by the order its property documents, and PorcentajeImpuesto is a
        ' fraction; expide goes to FacturacionDir as the issuing address, while Direccion holds
        ' the customer's.
        Dim factura As New EmisionComprobante With {
            .Id = 1, .Tipo = TipoComprobante.Factura, .Serie = "A", .Folio = 1001, .Fecha = Now,
            .RFC = "COSC8001137NA", .RazonSocial = "Carlos Cortes Soto", .Regimenfiscal = "612",
            .UsoCFDI = UsoCFDI.G03, .FormaPagoEnum = FormaPago.Efectivo, .MetodoPago = "0",
            .PorcentajeImpuesto = 0.16D, .FacturacionDir = expide,
            .Direccion = New Direccion With {.Indicaciones = "CALLE 5 NUM 20", .CodigoPostal = "6700",
                .Ciudad = New Ciudad With {.Nombre = "ZAPOPAN"}, .Estado = New Estado With {.Nombre = "JALISCO"}},
            .FormaCredito = New FormaCredito With {.Nombre = "Contado"}}
        ' ImporteTotal includes tax: at 0.16, 2320 is 2000 before tax plus 320 of tax, and the
        ' next line's 580 is 500 plus 80.
        factura.Conceptos.Add(New Concepto With {.Cantidad = 2, .ImporteTotal = 2320D, .CveProdServ = "52141501", .CveUnidad = "H87", .DescripcionCorta = "Refrigerador"})
        factura.Conceptos.Add(New Concepto With {.Cantidad = 1, .ImporteTotal = 580D, .CveProdServ = "52141502", .CveUnidad = "H87", .DescripcionCorta = "Horno de microondas"})

        Dim resultado = LanleVio.generacionfactura.clscfd.FACTURAdatos(factura)
        Console.WriteLine("XML:  " & resultado.NombreXML)
        Console.WriteLine("PDF:  " & resultado.NombrePDF)
        ' Timbre is dereferenced here, so a result without a stamp throws a NullReferenceException
        ' at this line.
        Console.WriteLine("UUID: " & resultado.Timbre.UUID)
    End Sub
End Module
