' Declares the data contracts exchanged with a service and a client class that forwards calls to
' it. Auditoria adds four creation and modification stamps on top of Basico. Solicitud and
' Pagoedocuentaopcion2 extend Auditoria, so an instance of either also carries those stamps. Every
' property setter stores a value only when it differs from the current one, and only then calls
' the inherited RaisePropertyChanged. SfacturacionClient passes its arguments straight through the
' channel of its ClientBase, including the user name and password on every call, and returns
' whatever the service replies.
Namespace ServiceReference1
    
    ''' <summary>
    ''' The KnownType entries let a member typed as Auditoria arrive as Solicitud,
    ''' Pagoedocuentaopcion2 or Cabedocuenta. A further subclass sent through such a member needs
    ''' its own entry here, or deserialization throws. The contract Name and Namespace are what must
    ''' match the service, not the VB class name, so the class can be renamed as long as these
    ''' strings stay.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Auditoria", [Namespace]:="http://schemas.datacontract.org/2004/07/Nyx.Entities"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Solicitud)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Pagoedocuentaopcion2)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Cabedocuenta))>  _
    Public Class Auditoria
        Inherits Basico
        
        ''' <summary>
        ''' OptionalField lets serialized data without this field still load through the
        ''' Serializable path, with the field left at its default, which for a Date is
        ''' Date.MinValue.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreadoField As Date
        
        ''' <summary>
        ''' CreadoPor and ModificadoPor are unsigned, so they range from 0 to 4,294,967,295. A
        ''' missing value reads as 0 and cannot be told apart from an explicit 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CreadoPorField As UInteger
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModificadoField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ModificadoPorField As UInteger
        
        '''<summary>
        '''Gets or sets the Creado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Creado() As Date
            Get
                Return Me.CreadoField
            End Get
            Set
                ' Date.Equals compares ticks only. Assigning the same instant with a different
                ' Kind, Local instead of Utc, counts as no change: the new Kind is not stored and
                ' no notification is raised.
                If (Me.CreadoField.Equals(value) <> true) Then
                    Me.CreadoField = value
                    ' The string is not checked against the property, so renaming the property
                    ' means editing this literal too.
                    Me.RaisePropertyChanged("Creado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the CreadoPor.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CreadoPor() As UInteger
            Get
                Return Me.CreadoPorField
            End Get
            Set
                ' UInteger equality is by value: setting 5 when 5 is already stored skips both the
                ' store and the notification.
                If (Me.CreadoPorField.Equals(value) <> true) Then
                    Me.CreadoPorField = value
                    Me.RaisePropertyChanged("CreadoPor")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Modificado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Modificado() As Date
            Get
                Return Me.ModificadoField
            End Get
            Set
                ' Because DataMember sits on the property, the DataContractSerializer assigns
                ' through this setter while reading a message. Each incoming value that differs
                ' from the field's default therefore also passes the change check and raises a
                ' notification.
                If (Me.ModificadoField.Equals(value) <> true) Then
                    Me.ModificadoField = value
                    Me.RaisePropertyChanged("Modificado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the ModificadoPor.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ModificadoPor() As UInteger
            Get
                Return Me.ModificadoPorField
            End Get
            Set
                If (Me.ModificadoPorField.Equals(value) <> true) Then
                    Me.ModificadoPorField = value
                    Me.RaisePropertyChanged("ModificadoPor")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Solicitud's contract uses a different XML namespace from Auditoria's, so inherited and own
    ''' members are qualified differently on the wire. With no Order on any DataMember, the base
    ''' members are written first and then the type's own members in ordinal order. For this type
    ''' that gives Creado, CreadoPor, Modificado, ModificadoPor, IdVenta, Idcliente, Nombrecliente,
    ''' solicitud.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Solicitud", [Namespace]:="http://schemas.datacontract.org/2004/07/DrarotiaModelosWs")>  _
    Public Class Solicitud
        Inherits Auditoria
        
        ''' <summary>
        ''' This IdVenta belongs to Solicitud alone. Pagoedocuentaopcion2 declares its own, so the
        ''' two are unrelated members of sibling classes.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdVentaField As UInteger
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdclienteField As UInteger
        
        ''' <summary>
        ''' String members read as Nothing when absent from the message, while the numeric ones read
        ''' as 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreclienteField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private solicitudField As String
        
        '''<summary>
        '''Gets or sets the IdVenta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdVenta() As UInteger
            Get
                Return Me.IdVentaField
            End Get
            Set
                If (Me.IdVentaField.Equals(value) <> true) Then
                    Me.IdVentaField = value
                    Me.RaisePropertyChanged("IdVenta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Idcliente.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Idcliente() As UInteger
            Get
                Return Me.IdclienteField
            End Get
            Set
                ' Idcliente is UInteger, but SfacturacionClient.solicitudesxcliente takes
                ' idcliente As Integer. Converting with CInt overflows for values above
                ' 2,147,483,647.
                If (Me.IdclienteField.Equals(value) <> true) Then
                    Me.IdclienteField = value
                    Me.RaisePropertyChanged("Idcliente")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Nombrecliente.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nombrecliente() As String
            Get
                Return Me.NombreclienteField
            End Get
            Set
                ' Strings are compared by reference, not by content. Assigning a new String with
                ' the same text still stores it and raises a notification, while assigning Nothing
                ' over Nothing does neither.
                If (Object.ReferenceEquals(Me.NombreclienteField, value) <> true) Then
                    Me.NombreclienteField = value
                    Me.RaisePropertyChanged("Nombrecliente")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the solicitud.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property solicitud() As String
            Get
                Return Me.solicitudField
            End Get
            Set
                ' DataMember takes its element name from the property, so this lowercase name is
                ' part of the contract. Renaming solicitud changes what the serializer reads and
                ' writes.
                If (Object.ReferenceEquals(Me.solicitudField, value) <> true) Then
                    Me.solicitudField = value
                    Me.RaisePropertyChanged("solicitud")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pagoedocuentaopcion2 shares Solicitud's contract namespace, and it can travel where an
    ''' Auditoria is expected because Auditoria lists it as a known type. After the four Auditoria
    ''' members, its own are written in ordinal order: Estado, Fechapago, IdVenta, Tipo,
    ''' fechaprogramada, importe.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Pagoedocuentaopcion2", [Namespace]:="http://schemas.datacontract.org/2004/07/DrarotiaModelosWs")>  _
    Public Class Pagoedocuentaopcion2
        Inherits Auditoria
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechapagoField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdVentaField As UInteger
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private fechaprogramadaField As Date
        
        ''' <summary>
        ''' Because importe is Decimal, amounts keep their decimal digits exactly instead of going
        ''' through binary floating point.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private importeField As Decimal
        
        '''<summary>
        '''Gets or sets the Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoField, value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Fechapago.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fechapago() As Date
            Get
                Return Me.FechapagoField
            End Get
            Set
                If (Me.FechapagoField.Equals(value) <> true) Then
                    Me.FechapagoField = value
                    Me.RaisePropertyChanged("Fechapago")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the IdVenta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdVenta() As UInteger
            Get
                Return Me.IdVentaField
            End Get
            Set
                If (Me.IdVentaField.Equals(value) <> true) Then
                    Me.IdVentaField = value
                    Me.RaisePropertyChanged("IdVenta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the Tipo.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo() As String
            Get
                Return Me.TipoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoField, value) <> true) Then
                    Me.TipoField = value
                    Me.RaisePropertyChanged("Tipo")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the fechaprogramada.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property fechaprogramada() As Date
            Get
                Return Me.fechaprogramadaField
            End Get
            Set
                If (Me.fechaprogramadaField.Equals(value) <> true) Then
                    Me.fechaprogramadaField = value
                    Me.RaisePropertyChanged("fechaprogramada")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Gets or sets the importe.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property importe() As Decimal
            Get
                Return Me.importeField
            End Get
            Set
                ' Decimal.Equals compares numeric value and ignores scale. Replacing 10.5 with
                ' 10.50 counts as no change, so the stored value keeps the scale of 10.5.
                If (Me.importeField.Equals(value) <> true) Then
                    Me.importeField = value
                    Me.RaisePropertyChanged("importe")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Every operation forwards to ClientBase.Channel, which is created and opened on first use and
    ''' shared by the blocking and Async form of each pair. After a communication fault the channel
    ''' cannot be reused, so the instance must be aborted and replaced. Callers should close it when
    ''' done.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Class SfacturacionClient
        Inherits System.ServiceModel.ClientBase(Of ISfacturacion)
        Implements ISfacturacion

        ''' <summary>
        ''' The parameterless form needs exactly one endpoint for ISfacturacion in configuration.
        ''' With none or several, construction fails.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>
        ''' The address given here replaces the one in the named endpoint, which still supplies the
        ''' binding and behaviors.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Builds the client entirely in code, so no configuration entry is needed.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function Existenciaenlinea(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As Existenciaporzona Implements ISfacturacion.Existenciaenlinea
            ' Blocks until the reply arrives. A SOAP fault or transport error surfaces as an
            ' exception from this call.
            Return MyBase.Channel.Existenciaenlinea(username, userpassword, Vmodelo, idzona)
        End Function

        Public Function ExistenciaenlineaAsync(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As System.Threading.Tasks.Task(Of Existenciaporzona) Implements ISfacturacion.ExistenciaenlineaAsync
            Return MyBase.Channel.ExistenciaenlineaAsync(username, userpassword, Vmodelo, idzona)
        End Function

        ''' <summary>
        ''' Takes the same four arguments as Existenciaenlinea, but it is a separate operation with
        ''' its own return type.
        ''' </summary>
        Public Function stockenlinea(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As stockporzona Implements ISfacturacion.stockenlinea
            Return MyBase.Channel.stockenlinea(username, userpassword, Vmodelo, idzona)
        End Function

        Public Function stockenlineaAsync(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As System.Threading.Tasks.Task(Of stockporzona) Implements ISfacturacion.stockenlineaAsync
            Return MyBase.Channel.stockenlineaAsync(username, userpassword, Vmodelo, idzona)
        End Function

        ''' <summary>
        ''' The fourth argument is idprecio rather than a zone id, so the trailing Integer
        ''' parameters of these calls are not interchangeable.
        ''' </summary>
        Public Function preciopormodelo(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idprecio As Integer) As Preciopormodelo Implements ISfacturacion.preciopormodelo
            Return MyBase.Channel.preciopormodelo(username, userpassword, Vmodelo, idprecio)
        End Function

        Public Function preciopormodeloAsync(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idprecio As Integer) As System.Threading.Tasks.Task(Of Preciopormodelo) Implements ISfacturacion.preciopormodeloAsync
            Return MyBase.Channel.preciopormodeloAsync(username, userpassword, Vmodelo, idprecio)
        End Function

        Public Function descripcionporarticuloweb(ByVal username As String, ByVal userpassword As String, ByVal idarticulo As Integer, ByVal numero As Integer) As Descripcionporarticuloweb Implements ISfacturacion.descripcionporarticuloweb
            Return MyBase.Channel.descripcionporarticuloweb(username, userpassword, idarticulo, numero)
        End Function

        Public Function descripcionporarticulowebAsync(ByVal username As String, ByVal userpassword As String, ByVal idarticulo As Integer, ByVal numero As Integer) As System.Threading.Tasks.Task(Of Descripcionporarticuloweb) Implements ISfacturacion.descripcionporarticulowebAsync
            Return MyBase.Channel.descripcionporarticulowebAsync(username, userpassword, idarticulo, numero)
        End Function

        ''' <summary>
        ''' The request is identified by a String here, like the solicitud member of Solicitud, not
        ''' by a number.
        ''' </summary>
        Public Function generaciondesaldoimpreso(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As Generaciondesaldoimpreso Implements ISfacturacion.generaciondesaldoimpreso
            Return MyBase.Channel.generaciondesaldoimpreso(username, userpassword, Solicitud)
        End Function

        Public Function generaciondesaldoimpresoAsync(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As System.Threading.Tasks.Task(Of Generaciondesaldoimpreso) Implements ISfacturacion.generaciondesaldoimpresoAsync
            Return MyBase.Channel.generaciondesaldoimpresoAsync(username, userpassword, Solicitud)
        End Function

        ''' <summary>
        ''' Identifies the document by a Serie string and a Folio number instead of a request
        ''' string.
        ''' </summary>
        Public Function generaciondesaldoporcomprobante(ByVal username As String, ByVal userpassword As String, ByVal Serie As String, ByVal Folio As Integer) As Generaciondesaldoporcomprobante Implements ISfacturacion.generaciondesaldoporcomprobante
            Return MyBase.Channel.generaciondesaldoporcomprobante(username, userpassword, Serie, Folio)
        End Function

        Public Function generaciondesaldoporcomprobanteAsync(ByVal username As String, ByVal userpassword As String, ByVal Serie As String, ByVal Folio As Integer) As System.Threading.Tasks.Task(Of Generaciondesaldoporcomprobante) Implements ISfacturacion.generaciondesaldoporcomprobanteAsync
            Return MyBase.Channel.generaciondesaldoporcomprobanteAsync(username, userpassword, Serie, Folio)
        End Function

        Public Function generaciondesaldoporsolicitud(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As Generaciondesaldoporsolicitud Implements ISfacturacion.generaciondesaldoporsolicitud
            Return MyBase.Channel.generaciondesaldoporsolicitud(username, userpassword, Solicitud)
        End Function

        Public Function generaciondesaldoporsolicitudAsync(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As System.Threading.Tasks.Task(Of Generaciondesaldoporsolicitud) Implements ISfacturacion.generaciondesaldoporsolicitudAsync
            Return MyBase.Channel.generaciondesaldoporsolicitudAsync(username, userpassword, Solicitud)
        End Function

        Public Function solicitudesxcliente(ByVal username As String, ByVal userpassword As String, ByVal idcliente As Integer) As Solicitudesxcliente Implements ISfacturacion.solicitudesxcliente
            Return MyBase.Channel.solicitudesxcliente(username, userpassword, idcliente)
        End Function

        Public Function solicitudesxclienteAsync(ByVal username As String, ByVal userpassword As String, ByVal idcliente As Integer) As System.Threading.Tasks.Task(Of Solicitudesxcliente) Implements ISfacturacion.solicitudesxclienteAsync
            Return MyBase.Channel.solicitudesxclienteAsync(username, userpassword, idcliente)
        End Function

        ''' <summary>
        ''' Takes the same arguments as generaciondesaldoimpreso but returns a different type.
        ''' </summary>
        Public Function generaciondesaldoimpresoopcion2(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As Generaciondesaldoimpresoopcion2 Implements ISfacturacion.generaciondesaldoimpresoopcion2
            Return MyBase.Channel.generaciondesaldoimpresoopcion2(username, userpassword, Solicitud)
        End Function

        Public Function generaciondesaldoimpresoopcion2Async(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As System.Threading.Tasks.Task(Of Generaciondesaldoimpresoopcion2) Implements ISfacturacion.generaciondesaldoimpresoopcion2Async
            Return MyBase.Channel.generaciondesaldoimpresoopcion2Async(username, userpassword, Solicitud)
        End Function

        ''' <summary>
        ''' idventa is Integer, while both data contracts hold IdVenta as UInteger. A stored value
        ''' above 2,147,483,647 cannot be passed without overflow.
        ''' </summary>
        Public Function generaciondemodelosxsaldoenrecibo(ByVal username As String, ByVal userpassword As String, ByVal idventa As Integer) As Generaciondemodelosxsaldoenrecibo Implements ISfacturacion.generaciondemodelosxsaldoenrecibo
            Return MyBase.Channel.generaciondemodelosxsaldoenrecibo(username, userpassword, idventa)
        End Function

        Public Function generaciondemodelosxsaldoenreciboAsync(ByVal username As String, ByVal userpassword As String, ByVal idventa As Integer) As System.Threading.Tasks.Task(Of Generaciondemodelosxsaldoenrecibo) Implements ISfacturacion.generaciondemodelosxsaldoenreciboAsync
            Return MyBase.Channel.generaciondemodelosxsaldoenreciboAsync(username, userpassword, idventa)
        End Function
    End Class
End Namespace
