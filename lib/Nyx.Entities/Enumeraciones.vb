' Where two names stand for the same thing (each used by one of two parallel builders), both
' names carry the same value.

Public Enum TipoComprobante
    Factura = 1
    FacturaTraslado = 2
    Traslado = FacturaTraslado
    Anticipo = 3
    factureAnticipo = Anticipo
    Pago = 4
    RecepcionPagos = Pago
    NotaCredito = 5
    NotaDeCredito = NotaCredito
End Enum

Public Enum StatusPago
    Liberado = 1
    Aplicado = Liberado
    Vencido = 2
    Enrolamiento = Vencido
End Enum

Public Enum OrigenComprobante
    ImportadoCOI = 1
    Ultracredito = ImportadoCOI
    Cobranza = 2
    ReciboElectrónico = Cobranza
    NotaCreditoRE = 3
    Orden = 4
    VentaLista = Orden
End Enum

''' <summary>
''' Domicilio (DISPONIBLE) is a delivery to the customer's address; any other value is a
''' delivery between branches.
''' </summary>
Public Enum TipoEntrega
    Domicilio = 1
    DISPONIBLE = Domicilio
End Enum

''' <summary>
''' The numbers are the ones the payment receipt builder compares Pago.Tipo with.
''' </summary>
Public Enum TipoPago
    TRANSFERENCIA = 1
    PagoAnticipo = TRANSFERENCIA
    EFECTIVO = 2
    PagoAnticipoProveedor = EFECTIVO
    ANTICIPO = 3
    PagoEfectivoMostrador = ANTICIPO
    DOTPROPIO = 4
    PagoChequeMostrador = DOTPROPIO
    CREDITO = 7
    PagoFacturaProveedor = CREDITO
End Enum

''' <summary>
''' SAT catalog c_FormaPago, in catalog order (01 to 99), so a conversion by number gives the
''' catalog code.
''' </summary>
Public Enum FormaPago
    Efectivo
    ChequeNominativo
    TransferenciaElectronica
    TarjetaCredito
    MonederoElectronico
    DineroElectronico
    ValesDespensa
    DacionEnPago
    PagoPorSubrogacion
    PagoPorConsignacion
    Condonacion
    Compensacion
    Novacion
    Confusion
    RemisionDeDeuda
    PrescripcionOCaducidad
    SatisfaccionDelAcreedor
    TarjetaDebito
    TarjetaServicios
    AplicacionDeAnticipos
    IntermediarioPagos
    PorDefinir
End Enum

''' <summary>
''' SAT catalog c_UsoCFDI, in catalog order, so a conversion by number gives the same code.
''' </summary>
Public Enum UsoCFDI
    G01
    G02
    G03
    I01
    I02
    I03
    I04
    I05
    I06
    I07
    I08
    D01
    D02
    D03
    D04
    D05
    D06
    D07
    D08
    D09
    D10
    P01
    S01
    CP01
    CN01
End Enum
