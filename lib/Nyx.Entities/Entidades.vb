Public Class Basico
    Public Property Id As UInteger
End Class

''' <summary>
''' A tax document to issue (invoice, transfer, advance, payment receipt or credit note) and,
''' once issued, its stamp and file names.
''' </summary>
Public Class EmisionComprobante
    Inherits Basico

    Public Property Tipo As TipoComprobante
    Public Property Origen As OrigenComprobante
    Public Property Serie As String
    Public Property Folio As Integer
    Public Property Fecha As DateTime
    Public Property RFC As String
    Public Property RazonSocial As String
    ''' <summary>Receiver's tax regime code, e.g. "601".</summary>
    Public Property Regimenfiscal As String
    Public Property Nombreregimen As String
    Public Property UsoCFDI As UsoCFDI
    Public Property NombreUsoCFDI As String
    ''' <summary>Payment form as shown to the reader.</summary>
    Public Property FormaPago As String
    Public Property FormaPagoEnum As FormaPago
    ''' <summary>Payment method as a number in the order of c_MetodoPago: "0" PUE, "1" PPD.</summary>
    Public Property MetodoPago As String
    Public Property MetodoPagoNombre As String
    Public Property CuentaPago As String
    Public Property FormaCredito As FormaCredito
    ''' <summary>Customer's address.</summary>
    Public Property Direccion As Direccion
    ''' <summary>Issuing address.</summary>
    Public Property FacturacionDir As Direccion
    Public Property Conceptos As New List(Of Concepto)
    Public Property Pagos As New List(Of Pago)
    ''' <summary>Advances applied to an invoice; Nothing or empty when there are none.</summary>
    Public Property Descuentos As List(Of Pago)
    Public Property Relacionado As New List(Of EmisionComprobante)
    ''' <summary>The document this one replaces, if any.</summary>
    Public Property Sustituye As EmisionComprobante
    Public Property Timbre As Timbre
    Public Property Importe As Decimal
    ''' <summary>Tax rate as a fraction, e.g. 0.16.</summary>
    Public Property PorcentajeImpuesto As Decimal
    Public Property Intereses As Decimal
    Public Property EsUltracredito As Boolean
    ''' <summary>Relation type as a number in the order of c_TipoRelacion (0 is "01").</summary>
    Public Property TipoRelacion As Integer
    Public Property IdVenta As UInteger
    Public Property NombrePDF As String
    Public Property NombreXML As String
    Public Property Observaciones As String
End Class

Public Class FormaCredito
    Public Property Nombre As String
End Class

Public Class Concepto
    Public Property Cantidad As Decimal
    ''' <summary>Amount including tax.</summary>
    Public Property ImporteTotal As Decimal
    Public Property CveProdServ As String
    Public Property CveUnidad As String
    Public Property DescripcionCorta As String
    Public Property Descripcion As String
End Class

Public Class Pago
    Inherits Basico

    Public Property IdComprobante As UInteger
    Public Property Importe As Decimal
    Public Property Tipo As TipoPago
    Public Property Status As StatusPago
    Public Property FechaPago As DateTime
    Public Property IdMetodoPago As Integer
    Public Property Cheque As Cheque
    ''' <summary>The document an advance was invoiced with, if any.</summary>
    Public Property Comprobante As EmisionComprobante
End Class

Public Class Cheque
    Public Property RFCOrigen As String
    Public Property Cuenta As String
    Public Property RFCDestino As String
    Public Property CuentaDestino As String
    Public Property Fecha As DateTime
End Class

Public Class Timbre
    Public Property UUID As String
    Public Property Fecha As DateTime
    Public Property IdComprobante As UInteger
End Class

Public Class Direccion
    Inherits Basico

    Public Property Descripcion As String
    Public Property Indicaciones As String
    Public Property CodigoPostal As String
    Public Property Ciudad As Ciudad
    Public Property Estado As Estado
    Public Property UbicacionSat As String
    Public Property EstadoSat As String
    Public Property LocalidadSat As String
    Public Property Municipiosat As String
End Class

Public Class Ciudad
    Public Property Nombre As String
End Class

Public Class Estado
    Public Property Nombre As String
End Class

''' <summary>
''' A transport order: the deliveries it carries, the driver, the vehicle and the insurance.
''' </summary>
Public Class OrdenTransporte
    Public Property Entregas As New List(Of EntregaOrigen)
    Public Property FechaSalida As DateTime
    Public Property AseguraCarga As String
    Public Property PolizaCarga As String
    Public Property PrimaSeguro As Decimal
    Public Property Chofer As Chofer
    Public Property Vehiculo As Vehiculo
End Class

Public Class Chofer
    Public Property Rfc As String
    Public Property Numlicencia As String
    Public Property Nombre As String
End Class

Public Class Vehiculo
    ''' <summary>Model year.</summary>
    Public Property Modelo As Integer
    ''' <summary>Licence plate.</summary>
    Public Property Cveidvehicular As String
    Public Property AseguraRespCivil As String
    Public Property PolizaRespCivil As String
End Class

''' <summary>
''' One delivery of a transport order: goods from a branch to another branch or to a customer.
''' </summary>
Public Class EntregaOrigen
    Public Property Tipo As TipoEntrega
    Public Property Cantidad As Decimal
    Public Property costo As Decimal
    Public Property CveProdServ As String
    Public Property Descripcion As String
    Public Property Dimensiones As String
    Public Property Pesoenkg As Decimal
    Public Property KmCalculado As Decimal
    ''' <summary>Customer's delivery address.</summary>
    Public Property Direccion As Direccion
    Public Property SucursalOrigen As SucursalEntrega
    Public Property SucursalDestino As SucursalEntrega
    Public Property Cliente As Cliente
End Class

Public Class SucursalEntrega
    Inherits Basico

    Public Property Nombre As String
    ''' <summary>Street address as one line.</summary>
    Public Property Domicilio As String
    Public Property Direccion As Direccion
End Class

Public Class Cliente
    Public Property RazonSocial As String
End Class

''' <summary>
''' The outcome of a cancellation request.
''' </summary>
Public Class timbrecancelado
    Public Property uuid As String
    Public Property mensaje As String
    Public Property codigo As String
    Public Property FechacancelacionSat As DateTime
    Public Property LogSat As String
End Class
