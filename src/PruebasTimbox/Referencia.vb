' Defines the client side of a SOAP service: request and result classes encoded under one SOAP
' type namespace, plus a client class that passes each operation's arguments straight to a channel
' typed by the port interface and returns what that channel returns. A caller builds a request
' object such as parametros_cfdis, fills its string properties, passes it with username and
' password to a client method, and reads the returned result object. Every data class in this
' namespace raises PropertyChanged on each assignment, so bound views refresh even when the same
' value is written again. A second namespace holds data-contract response types whose base class
' lists the derived types the serializer may meet, and whose setters raise the change event only
' when the value actually differs.
Namespace PruebasTimbox
    
    ''' <summary>
    ''' Search filter handed to buscar_cfdis. The SOAP type attribute puts the encoded type in the
    ''' given urn namespace under the class name, so renaming the class or changing that namespace
    ''' changes what goes on the wire. DebuggerStepThrough makes the debugger step over these
    ''' accessors.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class parametros_cfdis
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Every backing field in this class is a String and stays Nothing until its property is
        ''' assigned.
        ''' </summary>
        Private rfc_emisorField As String
        
        Private rfc_receptorField As String
        
        ''' <summary>
        ''' Emission and stamping bounds are kept as plain strings, so their format is whatever the
        ''' caller writes; nothing in this class parses or checks them.
        ''' </summary>
        Private fecha_emision_inicioField As String
        
        Private fecha_emision_finField As String
        
        Private fecha_timbrado_inicioField As String
        
        Private fecha_timbrado_finField As String
        
        ''' <summary>
        ''' cancelado is a string rather than a Boolean, so the text the caller chooses is what gets
        ''' sent.
        ''' </summary>
        Private canceladoField As String
        
        Private external_idField As String
        
        Private uuidField As String
        
        Private folioField As String
        
        Private serieField As String
        
        ''' <summary>
        ''' limit and offset are strings as well: a value such as "10" is sent as text, and nothing
        ''' here rejects a non-numeric or negative value.
        ''' </summary>
        Private limitField As String
        
        Private offsetField As String
        
        ''' <summary>
        ''' IsNullable true makes the XmlSerializer write a property left as Nothing as an element
        ''' flagged nil instead of dropping it, so each unset filter still appears in the encoded
        ''' request.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property rfc_emisor() As String
            Get
                Return Me.rfc_emisorField
            End Get
            Set
                ' The field is stored before the event is raised, so a handler that reads the
                ' property sees the new value; there is no equality check, so assigning the
                ' current value raises the event again.
                Me.rfc_emisorField = value
                Me.RaisePropertyChanged("rfc_emisor")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property rfc_receptor() As String
            Get
                Return Me.rfc_receptorField
            End Get
            Set
                Me.rfc_receptorField = value
                Me.RaisePropertyChanged("rfc_receptor")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property fecha_emision_inicio() As String
            Get
                Return Me.fecha_emision_inicioField
            End Get
            Set
                Me.fecha_emision_inicioField = value
                Me.RaisePropertyChanged("fecha_emision_inicio")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property fecha_emision_fin() As String
            Get
                Return Me.fecha_emision_finField
            End Get
            Set
                Me.fecha_emision_finField = value
                Me.RaisePropertyChanged("fecha_emision_fin")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property fecha_timbrado_inicio() As String
            Get
                Return Me.fecha_timbrado_inicioField
            End Get
            Set
                Me.fecha_timbrado_inicioField = value
                Me.RaisePropertyChanged("fecha_timbrado_inicio")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property fecha_timbrado_fin() As String
            Get
                Return Me.fecha_timbrado_finField
            End Get
            Set
                Me.fecha_timbrado_finField = value
                Me.RaisePropertyChanged("fecha_timbrado_fin")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property cancelado() As String
            Get
                Return Me.canceladoField
            End Get
            Set
                Me.canceladoField = value
                Me.RaisePropertyChanged("cancelado")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property external_id() As String
            Get
                Return Me.external_idField
            End Get
            Set
                Me.external_idField = value
                Me.RaisePropertyChanged("external_id")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set
                Me.uuidField = value
                Me.RaisePropertyChanged("uuid")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property folio() As String
            Get
                Return Me.folioField
            End Get
            Set
                Me.folioField = value
                Me.RaisePropertyChanged("folio")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property serie() As String
            Get
                Return Me.serieField
            End Get
            Set
                Me.serieField = value
                Me.RaisePropertyChanged("serie")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property limit() As String
            Get
                Return Me.limitField
            End Get
            Set
                Me.limitField = value
                Me.RaisePropertyChanged("limit")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property offset() As String
            Get
                Return Me.offsetField
            End Get
            Set
                Me.offsetField = value
                Me.RaisePropertyChanged("offset")
            End Set
        End Property
        
        ''' <summary>
        ''' Implements INotifyPropertyChanged so a binding UI can watch the filter while the user
        ''' edits it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so a freshly created object can be
        ''' filled with no listener at all. The name passed must match the property name exactly for
        ''' bindings to react.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Result of timbrar_zip. Its single xml string is stored exactly as the response delivered it;
    ''' nothing here parses it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class timbrar_zip_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private xmlField As String
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                ' As in the request class, any assignment, including one that repeats the current
                ' value, raises the event.
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Result of timbrar_cfdi_referencia, with the same one-string shape and unconditional change
    ''' notification as the zip result.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class timbrar_cfdi_referencia_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private xmlField As String
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Result of timbrar_multirfc, shaped like the other single-xml results, so code reading one of
    ''' them reads the others the same way.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class timbrar_multirfc_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private xmlField As String
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Result of timbrar_cfdi_qr, carrying five strings back; none of them is parsed or decoded in
    ''' this class.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class timbrar_cfdi_qr_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private xmlField As String
        
        ''' <summary>
        ''' qr64 is held as an opaque string; any conversion of it is left to the caller.
        ''' </summary>
        Private qr64Field As String
        
        Private uuidField As String
        
        Private rfc_emisorField As String
        
        ''' <summary>
        ''' nota is returned alongside the xml; when the response omits it, it stays Nothing.
        ''' </summary>
        Private notaField As String
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property qr64() As String
            Get
                Return Me.qr64Field
            End Get
            Set
                Me.qr64Field = value
                Me.RaisePropertyChanged("qr64")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set
                Me.uuidField = value
                Me.RaisePropertyChanged("uuid")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property rfc_emisor() As String
            Get
                Return Me.rfc_emisorField
            End Get
            Set
                Me.rfc_emisorField = value
                Me.RaisePropertyChanged("rfc_emisor")
            End Set
        End Property
        
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property nota() As String
            Get
                Return Me.notaField
            End Get
            Set
                Me.notaField = value
                Me.RaisePropertyChanged("nota")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Typed proxy: ClientBase builds the channel to the port contract, and each method below
    ''' forwards its arguments unchanged and in the same order to that channel. Binding, address and
    ''' behaviours come from the constructor used. A channel that has faulted cannot be reused, so
    ''' after a communication failure callers create a new client rather than retrying on this one.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class timbrado_cfdi40_portClient
        Inherits System.ServiceModel.ClientBase(Of Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port)
        Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port
        
        ''' <summary>
        ''' Uses the one endpoint configured for this contract in the application configuration;
        ''' construction fails when no such endpoint exists or when several match.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks a named endpoint from configuration, which is how to choose when more than one
        ''' endpoint serves this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Takes binding and behaviours from the named endpoint but replaces its address with the
        ''' given string, for example to point the same settings at a different host.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string form, with the address already built as an EndpointAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration section: the caller supplies binding and address directly in
        ''' code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' username and password travel as ordinary operation arguments in the message body, not as
        ''' transport credentials, so their protection rests on the binding in use. sxml carries the
        ''' whole document as one string.
        ''' </summary>
        Public Function timbrar_cfdi(ByVal username As String, ByVal password As String, ByVal sxml As String) As Global.LanleVio.PruebasTimbox.timbrar_cfdi_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi
            Return MyBase.Channel.timbrar_cfdi(username, password, sxml)
        End Function
        
        ''' <summary>
        ''' Returns the channel's task without awaiting it, so awaiting it and handling its faults
        ''' are left to the caller.
        ''' </summary>
        Public Function timbrar_cfdiAsync(ByVal username As String, ByVal password As String, ByVal sxml As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.timbrar_cfdi_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdiAsync
            Return MyBase.Channel.timbrar_cfdiAsync(username, password, sxml)
        End Function
        
        Public Function timbrar_cfdi_qr(ByVal username As String, ByVal password As String, ByVal sxml As String) As Global.LanleVio.PruebasTimbox.timbrar_cfdi_qr_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi_qr
            Return MyBase.Channel.timbrar_cfdi_qr(username, password, sxml)
        End Function
        
        Public Function timbrar_cfdi_qrAsync(ByVal username As String, ByVal password As String, ByVal sxml As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.timbrar_cfdi_qr_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi_qrAsync
            Return MyBase.Channel.timbrar_cfdi_qrAsync(username, password, sxml)
        End Function
        
        ''' <summary>
        ''' Adds an rfc string between the credentials and sxml; the arguments are positional
        ''' strings, so swapping rfc and sxml still compiles and sends the wrong values.
        ''' </summary>
        Public Function timbrar_multirfc(ByVal username As String, ByVal password As String, ByVal rfc As String, ByVal sxml As String) As Global.LanleVio.PruebasTimbox.timbrar_multirfc_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_multirfc
            Return MyBase.Channel.timbrar_multirfc(username, password, rfc, sxml)
        End Function
        
        Public Function timbrar_multirfcAsync(ByVal username As String, ByVal password As String, ByVal rfc As String, ByVal sxml As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.timbrar_multirfc_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_multirfcAsync
            Return MyBase.Channel.timbrar_multirfcAsync(username, password, rfc, sxml)
        End Function
        
        ''' <summary>
        ''' external_id comes after sxml here, unlike rfc in timbrar_multirfc, which comes before
        ''' it.
        ''' </summary>
        Public Function timbrar_cfdi_referencia(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As Global.LanleVio.PruebasTimbox.timbrar_cfdi_referencia_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi_referencia
            Return MyBase.Channel.timbrar_cfdi_referencia(username, password, sxml, external_id)
        End Function
        
        Public Function timbrar_cfdi_referenciaAsync(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.timbrar_cfdi_referencia_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi_referenciaAsync
            Return MyBase.Channel.timbrar_cfdi_referenciaAsync(username, password, sxml, external_id)
        End Function
        
        ''' <summary>
        ''' The archive travels as a single string in zipbase64; this method does not encode it, so
        ''' the caller supplies it already in the form the service takes.
        ''' </summary>
        Public Function timbrar_zip(ByVal username As String, ByVal password As String, ByVal zipbase64 As String) As Global.LanleVio.PruebasTimbox.timbrar_zip_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_zip
            Return MyBase.Channel.timbrar_zip(username, password, zipbase64)
        End Function
        
        Public Function timbrar_zipAsync(ByVal username As String, ByVal password As String, ByVal zipbase64 As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.timbrar_zip_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_zipAsync
            Return MyBase.Channel.timbrar_zipAsync(username, password, zipbase64)
        End Function
        
        ''' <summary>
        ''' The parametros_cfdis object is serialized from its property values when the call runs,
        ''' so changes made to it after a synchronous call returns do not affect the request already
        ''' sent.
        ''' </summary>
        Public Function buscar_cfdis(ByVal username As String, ByVal password As String, ByVal parametros_cfdis As Global.LanleVio.PruebasTimbox.parametros_cfdis) As Global.LanleVio.PruebasTimbox.buscar_cfdis_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.buscar_cfdis
            Return MyBase.Channel.buscar_cfdis(username, password, parametros_cfdis)
        End Function
        
        ''' <summary>
        ''' When using the async form, leave the parametros_cfdis object unchanged until the task
        ''' completes, since it is the same instance handed to the channel.
        ''' </summary>
        Public Function buscar_cfdisAsync(ByVal username As String, ByVal password As String, ByVal parametros_cfdis As Global.LanleVio.PruebasTimbox.parametros_cfdis) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.buscar_cfdis_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.buscar_cfdisAsync
            Return MyBase.Channel.buscar_cfdisAsync(username, password, parametros_cfdis)
        End Function
        
        ''' <summary>
        ''' Uses a parametros_acuse object in the role that parametros_cfdis plays for buscar_cfdis.
        ''' </summary>
        Public Function buscar_acuse_recepcion(ByVal username As String, ByVal password As String, ByVal parametros_acuse As Global.LanleVio.PruebasTimbox.parametros_acuse) As Global.LanleVio.PruebasTimbox.buscar_acuse_recepcion_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.buscar_acuse_recepcion
            Return MyBase.Channel.buscar_acuse_recepcion(username, password, parametros_acuse)
        End Function
        
        Public Function buscar_acuse_recepcionAsync(ByVal username As String, ByVal password As String, ByVal parametros_acuse As Global.LanleVio.PruebasTimbox.parametros_acuse) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.buscar_acuse_recepcion_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.buscar_acuse_recepcionAsync
            Return MyBase.Channel.buscar_acuse_recepcionAsync(username, password, parametros_acuse)
        End Function
        
        ''' <summary>
        ''' The argument named uuid is a recuperar object, not a string, so the caller builds that
        ''' object before calling.
        ''' </summary>
        Public Function recuperar_comprobante(ByVal username As String, ByVal password As String, ByVal uuid As Global.LanleVio.PruebasTimbox.recuperar) As Global.LanleVio.PruebasTimbox.recuperar_comprobante_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.recuperar_comprobante
            Return MyBase.Channel.recuperar_comprobante(username, password, uuid)
        End Function
        
        Public Function recuperar_comprobanteAsync(ByVal username As String, ByVal password As String, ByVal uuid As Global.LanleVio.PruebasTimbox.recuperar) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.recuperar_comprobante_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.recuperar_comprobanteAsync
            Return MyBase.Channel.recuperar_comprobanteAsync(username, password, uuid)
        End Function
        
        ''' <summary>
        ''' Returns a type named recuperar_comprobante_referencia, the same as the operation, rather
        ''' than a _result type; external_ids is a single external_id object despite its plural
        ''' name.
        ''' </summary>
        Public Function recuperar_comprobante_referencia(ByVal username As String, ByVal password As String, ByVal external_ids As Global.LanleVio.PruebasTimbox.external_id) As Global.LanleVio.PruebasTimbox.recuperar_comprobante_referencia Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.recuperar_comprobante_referencia
            Return MyBase.Channel.recuperar_comprobante_referencia(username, password, external_ids)
        End Function
        
        Public Function recuperar_comprobante_referenciaAsync(ByVal username As String, ByVal password As String, ByVal external_ids As Global.LanleVio.PruebasTimbox.external_id) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.recuperar_comprobante_referencia) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.recuperar_comprobante_referenciaAsync
            Return MyBase.Channel.recuperar_comprobante_referenciaAsync(username, password, external_ids)
        End Function
        
        ''' <summary>
        ''' The only operation here that takes nothing beyond the credentials.
        ''' </summary>
        Public Function obtener_consumo(ByVal username As String, ByVal password As String) As Global.LanleVio.PruebasTimbox.obtener_consumo_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.obtener_consumo
            Return MyBase.Channel.obtener_consumo(username, password)
        End Function
        
        Public Function obtener_consumoAsync(ByVal username As String, ByVal password As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.obtener_consumo_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.obtener_consumoAsync
            Return MyBase.Channel.obtener_consumoAsync(username, password)
        End Function
        
        ''' <summary>
        ''' consulta_rfc and consulta_lco below share the same three-string signature, so a caller
        ''' can switch between them by name alone.
        ''' </summary>
        Public Function consulta_rfc(ByVal username As String, ByVal password As String, ByVal rfc As String) As Global.LanleVio.PruebasTimbox.consulta_rfc_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.consulta_rfc
            Return MyBase.Channel.consulta_rfc(username, password, rfc)
        End Function
        
        Public Function consulta_rfcAsync(ByVal username As String, ByVal password As String, ByVal rfc As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.consulta_rfc_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.consulta_rfcAsync
            Return MyBase.Channel.consulta_rfcAsync(username, password, rfc)
        End Function
        
        Public Function consulta_lco(ByVal username As String, ByVal password As String, ByVal rfc As String) As Global.LanleVio.PruebasTimbox.consulta_lco_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.consulta_lco
            Return MyBase.Channel.consulta_lco(username, password, rfc)
        End Function
        
        Public Function consulta_lcoAsync(ByVal username As String, ByVal password As String, ByVal rfc As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.consulta_lco_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.consulta_lcoAsync
            Return MyBase.Channel.consulta_lcoAsync(username, password, rfc)
        End Function
        
        ''' <summary>
        ''' Seven positional strings in the order username, password, rfc_emisor, tipo_comprobante,
        ''' serie, folio, sxml; because all are strings, a swapped pair compiles and is sent as
        ''' written.
        ''' </summary>
        Public Function timbrar_cfdi_roma(ByVal username As String, ByVal password As String, ByVal rfc_emisor As String, ByVal tipo_comprobante As String, ByVal serie As String, ByVal folio As String, ByVal sxml As String) As Global.LanleVio.PruebasTimbox.timbrar_cfdi_roma_result Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi_roma
            Return MyBase.Channel.timbrar_cfdi_roma(username, password, rfc_emisor, tipo_comprobante, serie, folio, sxml)
        End Function
        
        Public Function timbrar_cfdi_romaAsync(ByVal username As String, ByVal password As String, ByVal rfc_emisor As String, ByVal tipo_comprobante As String, ByVal serie As String, ByVal folio As String, ByVal sxml As String) As System.Threading.Tasks.Task(Of Global.LanleVio.PruebasTimbox.timbrar_cfdi_roma_result) Implements Global.LanleVio.PruebasTimbox.timbrado_cfdi40_port.timbrar_cfdi_romaAsync
            Return MyBase.Channel.timbrar_cfdi_romaAsync(username, password, rfc_emisor, tipo_comprobante, serie, folio, sxml)
        End Function
    End Class
End Namespace

Namespace ServiceReference1
    
    ''' <summary>
    ''' Base data contract. The KnownType list lets the DataContractSerializer accept any listed
    ''' derived type where a baserespuesta is declared; a response carrying a derived type that is
    ''' not listed fails to deserialize, so a new derived contract is added here as well.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="baserespuesta", [Namespace]:="http://schemas.datacontract.org/2004/07/"),  _
     System.SerializableAttribute(),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.stockporzona)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Preciopormodelo)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Descripcionporarticuloweb)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Generaciondesaldoimpreso)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Generaciondesaldoporcomprobante)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Generaciondesaldoporsolicitud)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Solicitudesxcliente)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Generaciondesaldoimpresoopcion2)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Generaciondemodelosxsaldoenrecibo)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(LanleVio.ServiceReference1.Existenciaporzona))>  _
    Public Class baserespuesta
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the extension data out of the formatter serialization that the
        ''' Serializable attribute allows; only the data-contract serializer uses it.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Holds incoming elements that match no data member, so they are written back out if the
        ''' object is serialized again. The setter raises no change event because this is serializer
        ''' bookkeeping rather than a bound value.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Declared once here; derived contracts report their own properties through this same
        ''' event.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so that derived contracts such as stockporzona can raise the shared event with
        ''' their own property names.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Declares its own ErrorRespuesta and Estado rather than inheriting them, so code holding only
    ''' a baserespuesta must cast to this type to read them.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="stockporzona", [Namespace]:="http://schemas.datacontract.org/2004/07/"),  _
     System.SerializableAttribute()>  _
    Public Class stockporzona
        Inherits LanleVio.ServiceReference1.baserespuesta
        
        ''' <summary>
        ''' OptionalField lets formatter deserialization accept older data that lacks this field,
        ''' which then keeps its default value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private stockQuantityField As Integer
        
        ''' <summary>
        ''' DataMember on the property makes the serializer read and write through the accessors, so
        ''' deserialization runs this setter.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                ' The comparison is by reference: assigning a different string instance with the
                ' same text, such as one built at runtime, still raises the event, while assigning
                ' the same instance, or Nothing over Nothing, does nothing.
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                ' Boolean Equals compares values, so writing True over True leaves the field alone
                ' and raises no event.
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property stockQuantity() As Integer
            Get
                Return Me.stockQuantityField
            End Get
            Set
                ' Setting 5 when the field already holds 5 raises nothing; only a different number
                ' updates the field and notifies.
                If (Me.stockQuantityField.Equals(value) <> true) Then
                    Me.stockQuantityField = value
                    Me.RaisePropertyChanged("stockQuantity")
                End If
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as stockporzona, with a Decimal price in place of the stock count and its own
    ''' copies of ErrorRespuesta and Estado.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Preciopormodelo", [Namespace]:="http://schemas.datacontract.org/2004/07/"),  _
     System.SerializableAttribute()>  _
    Public Class Preciopormodelo
        Inherits LanleVio.ServiceReference1.baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PriceField As Decimal
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                ' Same reference test as in stockporzona: equal text in a different string
                ' instance counts as a change.
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Price() As Decimal
            Get
                Return Me.PriceField
            End Get
            Set
                ' Decimal Equals compares numeric value, so 1.0 and 1.00 count as equal; assigning
                ' one over the other keeps the stored scale and raises no event.
                If (Me.PriceField.Equals(value) <> true) Then
                    Me.PriceField = value
                    Me.RaisePropertyChanged("Price")
                End If
            End Set
        End Property
    End Class
End Namespace
