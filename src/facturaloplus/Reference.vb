' Holds a client for a remote SOAP service together with the reply classes its operations return.
' ServicioTimbradoWSPortTypeClient inherits WCF's ClientBase and passes each call, with its
' arguments in the same order, through MyBase.Channel to the service contract, then returns the
' reply object built from the response. The reply classes are plain holders in the urn:ws_api SOAP
' type namespace: the serializer fills them through their property setters, and each setter raises
' PropertyChanged. The classes share no state. A client only needs to be constructed with an
' endpoint before its first call, and every operation takes an apikey as its first argument.
Namespace facturaloplus
    
    ''' <summary>
    ''' Reply holding code, message and data, all as strings, so any structure inside data is left
    ''' for the caller to parse. The SoapType namespace is what the SOAP-encoded serializer writes
    ''' and expects for this type, so it has to stay equal to the one the service uses or replies
    ''' will not map onto this class. The Serializable attribute also lets instances go through
    ''' runtime serialization.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute(Namespace:="urn:ws_api")>  _
    Public Class RespuestaRelacionados
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' The backing fields are Nothing until the serializer or a caller assigns the matching
        ''' property, so a reply that omits an element leaves its field Nothing rather than an empty
        ''' string.
        ''' </summary>
        Private codeField As String
        
        Private messageField As String
        
        Private dataField As String
        
        ''' <summary>
        ''' The setter stores the value first and only then raises PropertyChanged with the literal
        ''' name "code". If the property is renamed, this literal has to be renamed with it, or
        ''' listeners that filter on the name will miss the change.
        ''' </summary>
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                ' No equality check guards this event, so it fires on every assignment, even when
                ' the new value equals the old one. Filling a reply therefore raises one event for
                ' each property the serializer sets.
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        Public Property data() As String
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
                Me.RaisePropertyChanged("data")
            End Set
        End Property
        
        ''' <summary>
        ''' This is the only event the class exposes. Handlers attached before deserialization see
        ''' each field arrive in turn.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The method is Protected, so only this class or a subclass can fire the event. In Visual
        ''' Basic, RaiseEvent does nothing when no handler is attached, so no null check is needed
        ''' here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Me is the sender and a new PropertyChangedEventArgs is built on each call. A handler
            ' gets only the property name and must read the current value back from the sender.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply for the client's consultarCreditosDisponibles. It has the same code and message pair
    ''' as the other replies, but its data is typed as an Integer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute(Namespace:="urn:ws_api")>  _
    Public Class RespuestaCreditos
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private codeField As String
        
        Private messageField As String
        
        ''' <summary>
        ''' Because data is an Integer, a reply that omits it leaves the default 0, which cannot be
        ''' told apart from a real zero. Callers that need to tell the two apart must rely on code
        ''' or message.
        ''' </summary>
        Private dataField As Integer
        
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        ''' <summary>
        ''' The setter raises "data" just as the string version does. Only the stored type differs
        ''' from RespuestaRelacionados.
        ''' </summary>
        Public Property data() As Integer
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
                ' The event fires even when the value is 0, so a listener cannot use the event
                ' itself to tell whether the serializer saw the element.
                Me.RaisePropertyChanged("data")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply for consultarEstadoSAT. It carries four string fields with PascalCase names, unlike
    ''' the lowercase code, message and data of the other replies. The serializer matches members by
    ''' name, so this casing must keep matching the elements the service returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute(Namespace:="urn:ws_api")>  _
    Public Class RespuestaEstatusSAT
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' None of these fields is parsed here; each holds whatever text the service sent, or
        ''' Nothing when an element is absent.
        ''' </summary>
        Private codigoEstatusField As String
        
        ''' <summary>
        ''' EsCancelable is a String and not a Boolean, so callers have to compare its text
        ''' themselves. A direct Boolean conversion throws on any value that is not a recognised
        ''' Boolean string.
        ''' </summary>
        Private esCancelableField As String
        
        Private estadoField As String
        
        Private estatusCancelacionField As String
        
        ''' <summary>
        ''' The event name "CodigoEstatus" matches the PascalCase property name, not the lowercase
        ''' field name, and listeners depend on that.
        ''' </summary>
        Public Property CodigoEstatus() As String
            Get
                Return Me.codigoEstatusField
            End Get
            Set
                Me.codigoEstatusField = value
                Me.RaisePropertyChanged("CodigoEstatus")
            End Set
        End Property
        
        Public Property EsCancelable() As String
            Get
                Return Me.esCancelableField
            End Get
            Set
                Me.esCancelableField = value
                ' The event is raised after the field is stored, so a handler reading EsCancelable
                ' from the sender already sees the new text.
                Me.RaisePropertyChanged("EsCancelable")
            End Set
        End Property
        
        Public Property Estado() As String
            Get
                Return Me.estadoField
            End Get
            Set
                Me.estadoField = value
                Me.RaisePropertyChanged("Estado")
            End Set
        End Property
        
        ''' <summary>
        ''' EstatusCancelacion is the last field set in declaration order. It is independent of
        ''' Estado, and nothing here keeps the two consistent.
        ''' </summary>
        Public Property EstatusCancelacion() As String
            Get
                Return Me.estatusCancelacionField
            End Get
            Set
                Me.estatusCancelacionField = value
                Me.RaisePropertyChanged("EstatusCancelacion")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply shared by all six cancellation operations of the client: cancelar, cancelar2,
    ''' cancelarPFX, cancelarPFX2, cancelarRetencionCSD and cancelarSP. It extends the code, message
    ''' and data trio with a fourth string, status.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute(Namespace:="urn:ws_api")>  _
    Public Class RespuestaCancelar
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private codeField As String
        
        Private messageField As String
        
        Private dataField As String
        
        ''' <summary>
        ''' The status field is kept separate from code, and no rule here ties the two together.
        ''' Each reflects only what the service sent.
        ''' </summary>
        Private statusField As String
        
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        Public Property data() As String
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
                Me.RaisePropertyChanged("data")
            End Set
        End Property
        
        ''' <summary>
        ''' The setter for status behaves like the other three: store the value, then raise the
        ''' event with the literal name "status".
        ''' </summary>
        Public Property status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("status")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Reply type for thirteen of the client's synchronous operations: timbrar, timbrar3,
    ''' timbrarTFD, timbrarConSello, the three timbrarJSON variants, the three timbrarTXT variants,
    ''' and the three timbrarRetencion variants. Their asynchronous pairs return it as well. Any
    ''' change to its members affects all of them at once.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute(Namespace:="urn:ws_api")>  _
    Public Class RespuestaTimbrado
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private codeField As String
        
        Private messageField As String
        
        ''' <summary>
        ''' The data field is a plain String whatever the operation, so the caller must know which
        ''' operation produced it before interpreting the content.
        ''' </summary>
        Private dataField As String
        
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        ''' <summary>
        ''' Reading data performs no decoding or trimming, so the caller gets back exactly the
        ''' string the serializer assigned.
        ''' </summary>
        Public Property data() As String
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
                Me.RaisePropertyChanged("data")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' WCF client proxy. ClientBase owns the channel and its lifetime, so callers should Close the
    ''' client when done, or Abort it after a fault. Once a call faults the channel, any further
    ''' call on the same instance throws, and a new instance has to be created.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class ServicioTimbradoWSPortTypeClient
        Inherits System.ServiceModel.ClientBase(Of LanleVio.facturaloplus.ServicioTimbradoWSPortType)
        Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType
        
        ''' <summary>
        ''' Uses the client endpoint in the application configuration for this contract. WCF throws
        ''' InvalidOperationException when there is no such endpoint or more than one.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Selects the endpoint element with this name from configuration, which is needed when
        ''' several endpoints for this contract exist.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviour from the named configuration element but replaces its
        ''' address. The string is parsed as a URI, so a malformed value fails here instead of at
        ''' the first call.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but the caller supplies a ready EndpointAddress, which can
        ''' also carry an identity or headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration file at all. The binding and address given here fully define the
        ''' endpoint, so the caller must pick a binding that suits the service.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Every operation below forwards its arguments in order to MyBase.Channel. ClientBase
        ''' creates and opens the channel on first access, so the first call also pays for
        ''' connection setup. Nothing is validated or changed on this side, and a Nothing argument
        ''' is passed on to the serializer as is.
        ''' </summary>
        Public Function consultarCFDI(ByVal apikey As String, ByVal uuid As String) As LanleVio.facturaloplus.RespuestaConsultarCFDI Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarCFDI
            Return MyBase.Channel.consultarCFDI(apikey, uuid)
        End Function
        
        ''' <summary>
        ''' The channel's Task is returned directly without awaiting it, so completion, results and
        ''' faults are handled wherever the caller awaits it. Each Async method below follows this
        ''' same pattern.
        ''' </summary>
        Public Function consultarCFDIAsync(ByVal apikey As String, ByVal uuid As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaConsultarCFDI) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarCFDIAsync
            Return MyBase.Channel.consultarCFDIAsync(apikey, uuid)
        End Function
        
        ''' <summary>
        ''' xmlCFDI is sent as a plain string. Any well-formedness or signature checking happens
        ''' only on the service side.
        ''' </summary>
        Public Function timbrar(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrar
            Return MyBase.Channel.timbrar(apikey, xmlCFDI)
        End Function
        
        Public Function timbrarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarAsync
            Return MyBase.Channel.timbrarAsync(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' timbrar, timbrar3 and timbrarTFD have identical signatures and return types, and only
        ''' the operation name differs. Calling the wrong one still compiles, so the choice must be
        ''' checked against what the service expects.
        ''' </summary>
        Public Function timbrar3(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrar3
            Return MyBase.Channel.timbrar3(apikey, xmlCFDI)
        End Function
        
        Public Function timbrar3Async(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrar3Async
            Return MyBase.Channel.timbrar3Async(apikey, xmlCFDI)
        End Function
        
        Public Function timbrarTFD(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTFD
            Return MyBase.Channel.timbrarTFD(apikey, xmlCFDI)
        End Function
        
        Public Function timbrarTFDAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTFDAsync
            Return MyBase.Channel.timbrarTFDAsync(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' This operation adds keyPEM as a third string after the XML. Since all three parameters
        ''' are strings, swapping them compiles without error and only fails at the service.
        ''' </summary>
        Public Function timbrarConSello(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarConSello
            Return MyBase.Channel.timbrarConSello(apikey, xmlCFDI, keyPEM)
        End Function
        
        Public Function timbrarConSelloAsync(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarConSelloAsync
            Return MyBase.Channel.timbrarConSelloAsync(apikey, xmlCFDI, keyPEM)
        End Function
        
        ''' <summary>
        ''' jsonB64, keyPEM and cerPEM are positional strings, with the key before the certificate.
        ''' The same order holds for every JSON and TXT operation, so passing the certificate first
        ''' goes unnoticed by the compiler.
        ''' </summary>
        Public Function timbrarJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarJSON
            Return MyBase.Channel.timbrarJSON(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarJSONAsync
            Return MyBase.Channel.timbrarJSONAsync(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' This variant adds plantilla as a fifth string after cerPEM. timbrarRetencionJSON takes
        ''' its arguments in the same order.
        ''' </summary>
        Public Function timbrarJSON2(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarJSON2
            Return MyBase.Channel.timbrarJSON2(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        Public Function timbrarJSON2Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarJSON2Async
            Return MyBase.Channel.timbrarJSON2Async(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        ''' <summary>
        ''' timbrarJSON3 has exactly the signature of timbrarJSON, so only the operation name tells
        ''' the two apart.
        ''' </summary>
        Public Function timbrarJSON3(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarJSON3
            Return MyBase.Channel.timbrarJSON3(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarJSON3Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarJSON3Async
            Return MyBase.Channel.timbrarJSON3Async(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' The TXT operations mirror the JSON ones argument for argument, with txtB64 in the place
        ''' of jsonB64.
        ''' </summary>
        Public Function timbrarTXT(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTXT
            Return MyBase.Channel.timbrarTXT(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarTXTAsync(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTXTAsync
            Return MyBase.Channel.timbrarTXTAsync(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' Six positional strings are passed here, with plantilla fifth and logoB64 sixth. Unlike
        ''' timbrarJSON2, this is the only generation operation that takes a logo.
        ''' </summary>
        Public Function timbrarTXT2(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String, ByVal logoB64 As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTXT2
            Return MyBase.Channel.timbrarTXT2(apikey, txtB64, keyPEM, cerPEM, plantilla, logoB64)
        End Function
        
        Public Function timbrarTXT2Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String, ByVal logoB64 As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTXT2Async
            Return MyBase.Channel.timbrarTXT2Async(apikey, txtB64, keyPEM, cerPEM, plantilla, logoB64)
        End Function
        
        ''' <summary>
        ''' timbrarTXT3 has the same signature as timbrarTXT and differs only in the operation name.
        ''' </summary>
        Public Function timbrarTXT3(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTXT3
            Return MyBase.Channel.timbrarTXT3(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarTXT3Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarTXT3Async
            Return MyBase.Channel.timbrarTXT3Async(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' Ten arguments are passed in order: credentials as keyCSD, cerCSD and passCSD, then uuid,
        ''' rfcEmisor, rfcReceptor, total, motivo and folioSustitucion. The value total is a Double
        ''' here, so the serializer formats it, while consultarEstadoSAT takes the same figure as a
        ''' String that the caller formats.
        ''' </summary>
        Public Function cancelar(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelar
            Return MyBase.Channel.cancelar(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' passCSD travels as an ordinary message parameter, just like the other strings, so
        ''' whatever protection it gets comes from the binding chosen at construction.
        ''' </summary>
        Public Function cancelarAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarAsync
            Return MyBase.Channel.cancelarAsync(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' cancelar2 has the same ten-argument signature as cancelar and returns the same
        ''' RespuestaCancelar. Only the operation name differs.
        ''' </summary>
        Public Function cancelar2(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelar2
            Return MyBase.Channel.cancelar2(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelar2Async(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelar2Async
            Return MyBase.Channel.cancelar2Async(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' filePFX and passPFX take the place of the keyCSD, cerCSD and passCSD trio, leaving nine
        ''' arguments. From uuid onwards, the order is the same as in cancelar.
        ''' </summary>
        Public Function cancelarPFX(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarPFX
            Return MyBase.Channel.cancelarPFX(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelarPFXAsync(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarPFXAsync
            Return MyBase.Channel.cancelarPFXAsync(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' cancelarPFX2 matches cancelarPFX exactly. As with cancelar2, choosing between them is a
        ''' matter of the operation name only.
        ''' </summary>
        Public Function cancelarPFX2(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarPFX2
            Return MyBase.Channel.cancelarPFX2(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelarPFX2Async(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarPFX2Async
            Return MyBase.Channel.cancelarPFX2Async(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' Here total is a String, so the caller chooses its text. With a culture that uses a comma
        ''' as the decimal separator, (1234.5).ToString() yields "1234,5", so invariant formatting
        ''' keeps the value the same as the Double that cancelar sends.
        ''' </summary>
        Public Function consultarEstadoSAT(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As LanleVio.facturaloplus.RespuestaEstatusSAT Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarEstadoSAT
            Return MyBase.Channel.consultarEstadoSAT(apikey, uuid, rfcEmisor, rfcReceptor, total)
        End Function
        
        Public Function consultarEstadoSATAsync(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaEstatusSAT) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarEstadoSATAsync
            Return MyBase.Channel.consultarEstadoSATAsync(apikey, uuid, rfcEmisor, rfcReceptor, total)
        End Function
        
        ''' <summary>
        ''' Only the apikey is needed here. The reply's data is an Integer, so a missing value reads
        ''' as 0.
        ''' </summary>
        Public Function consultarCreditosDisponibles(ByVal apikey As String) As LanleVio.facturaloplus.RespuestaCreditos Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarCreditosDisponibles
            Return MyBase.Channel.consultarCreditosDisponibles(apikey)
        End Function
        
        Public Function consultarCreditosDisponiblesAsync(ByVal apikey As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCreditos) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarCreditosDisponiblesAsync
            Return MyBase.Channel.consultarCreditosDisponiblesAsync(apikey)
        End Function
        
        ''' <summary>
        ''' keyPEM and cerPEM come before uuid and rfcEmisor. This order differs from the
        ''' cancellation calls, where the uuid follows the credentials but the receptor data also
        ''' follows.
        ''' </summary>
        Public Function consultarCfdisRelacionados(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As LanleVio.facturaloplus.RespuestaRelacionados Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarCfdisRelacionados
            Return MyBase.Channel.consultarCfdisRelacionados(apikey, keyPEM, cerPEM, uuid, rfcEmisor)
        End Function
        
        Public Function consultarCfdisRelacionadosAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaRelacionados) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarCfdisRelacionadosAsync
            Return MyBase.Channel.consultarCfdisRelacionadosAsync(apikey, keyPEM, cerPEM, uuid, rfcEmisor)
        End Function
        
        ''' <summary>
        ''' Takes only the apikey and the PEM pair, and returns a RespuestaPendientes.
        ''' </summary>
        Public Function consultarAutorizacionesPendientes(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaPendientes Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarAutorizacionesPendientes
            Return MyBase.Channel.consultarAutorizacionesPendientes(apikey, keyPEM, cerPEM)
        End Function
        
        Public Function consultarAutorizacionesPendientesAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaPendientes) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.consultarAutorizacionesPendientesAsync
            Return MyBase.Channel.consultarAutorizacionesPendientesAsync(apikey, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' respuesta is passed through as a free string. No check of allowed values is done here,
        ''' so an unexpected value is only rejected, if at all, by the service.
        ''' </summary>
        Public Function autorizarCancelacion(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As LanleVio.facturaloplus.RespuestaAutorizar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.autorizarCancelacion
            Return MyBase.Channel.autorizarCancelacion(apikey, keyPEM, cerPEM, uuid, respuesta)
        End Function
        
        Public Function autorizarCancelacionAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaAutorizar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.autorizarCancelacionAsync
            Return MyBase.Channel.autorizarCancelacionAsync(apikey, keyPEM, cerPEM, uuid, respuesta)
        End Function
        
        ''' <summary>
        ''' This parameter is named xml rather than xmlCFDI, but it is forwarded in the same way, as
        ''' an unchecked string in second position.
        ''' </summary>
        Public Function timbrarRetencion(ByVal apikey As String, ByVal xml As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarRetencion
            Return MyBase.Channel.timbrarRetencion(apikey, xml)
        End Function
        
        Public Function timbrarRetencionAsync(ByVal apikey As String, ByVal xml As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarRetencionAsync
            Return MyBase.Channel.timbrarRetencionAsync(apikey, xml)
        End Function
        
        ''' <summary>
        ''' timbrarRetencionTFD has the same signature as timbrarRetencion and differs only in the
        ''' operation name.
        ''' </summary>
        Public Function timbrarRetencionTFD(ByVal apikey As String, ByVal xml As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarRetencionTFD
            Return MyBase.Channel.timbrarRetencionTFD(apikey, xml)
        End Function
        
        Public Function timbrarRetencionTFDAsync(ByVal apikey As String, ByVal xml As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarRetencionTFDAsync
            Return MyBase.Channel.timbrarRetencionTFDAsync(apikey, xml)
        End Function
        
        ''' <summary>
        ''' The argument order, jsonB64, keyPEM, cerPEM, plantilla, matches timbrarJSON2. This
        ''' operation returns the same RespuestaTimbrado.
        ''' </summary>
        Public Function timbrarRetencionJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarRetencionJSON
            Return MyBase.Channel.timbrarRetencionJSON(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        Public Function timbrarRetencionJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarRetencionJSONAsync
            Return MyBase.Channel.timbrarRetencionJSONAsync(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        ''' <summary>
        ''' Here rfcEmisor comes before uuid, which is the reverse of cancelar, and there is no
        ''' rfcReceptor or total. Since both values are strings, copying an argument list from
        ''' cancelar compiles but sends them swapped.
        ''' </summary>
        Public Function cancelarRetencionCSD(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarRetencionCSD
            Return MyBase.Channel.cancelarRetencionCSD(apikey, keyCSD, cerCSD, passCSD, rfcEmisor, uuid, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' The same eight-argument order applies to the asynchronous form, with rfcEmisor fifth and
        ''' uuid sixth.
        ''' </summary>
        Public Function cancelarRetencionCSDAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarRetencionCSDAsync
            Return MyBase.Channel.cancelarRetencionCSDAsync(apikey, keyCSD, cerCSD, passCSD, rfcEmisor, uuid, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' This is the only generation operation that returns RespuestaTimbradoSP instead of
        ''' RespuestaTimbrado, so its result cannot be handled by code written for the other timbrar
        ''' replies.
        ''' </summary>
        Public Function timbrarSP(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbradoSP Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarSP
            Return MyBase.Channel.timbrarSP(apikey, xmlCFDI)
        End Function
        
        Public Function timbrarSPAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbradoSP) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.timbrarSPAsync
            Return MyBase.Channel.timbrarSPAsync(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Only three strings are passed, with rfcEmisor before uuid, as in cancelarRetencionCSD.
        ''' No certificate, password or total is sent.
        ''' </summary>
        Public Function cancelarSP(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarSP
            Return MyBase.Channel.cancelarSP(apikey, rfcEmisor, uuid)
        End Function
        
        ''' <summary>
        ''' The asynchronous cancelarSP returns the shared RespuestaCancelar, so its status and code
        ''' are read exactly as for the other cancellations.
        ''' </summary>
        Public Function cancelarSPAsync(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.cancelarSPAsync
            Return MyBase.Channel.cancelarSPAsync(apikey, rfcEmisor, uuid)
        End Function
        
        ''' <summary>
        ''' The XML is forwarded unchanged, and the verdict comes back as a RespuestaValidacion. No
        ''' reply type here carries the result of this operation.
        ''' </summary>
        Public Function validar(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaValidacion Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.validar
            Return MyBase.Channel.validar(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' This last operation follows the same pattern as the others: the channel's Task is
        ''' returned without awaiting it, and the client adds no retry or timeout beyond what the
        ''' binding sets.
        ''' </summary>
        Public Function validarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaValidacion) Implements LanleVio.facturaloplus.ServicioTimbradoWSPortType.validarAsync
            Return MyBase.Channel.validarAsync(apikey, xmlCFDI)
        End Function
    End Class
End Namespace
