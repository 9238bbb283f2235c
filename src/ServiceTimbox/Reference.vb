' Defines SOAP-encoded result and argument types for an XML-serialized port, and a client that
' forwards calls to it. timbrar_cfdi sends an XML string with an external id and returns a
' timbrar_cfdi_result holding an xml string. The two cancel operations take a uuid wrapper around
' a string array, plus either PFX content with its password or PEM certificate, key and key
' password. Both return acuse_cancelacion and comprobantes_cancelados strings. Each data class
' implements INotifyPropertyChanged itself, and its setters raise PropertyChanged on every
' assignment, even when the value is unchanged.
Namespace ServiceTimbox
    
    ''' <summary>
    ''' SoapType places this type in an encoded-SOAP namespace for XmlSerializer. That namespace
    ''' must match the service description, or incoming elements are not read into the type.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")> _
    Public Class timbrar_cfdi_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Holds the returned xml text, or Nothing when the element arrives as nil.
        ''' </summary>
        Private xmlField As String

        '''<summary>
        '''Obtiene o establece el valor xml
        '''</summary>
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)> _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                ' There is no equality check here, so assigning the same string raises
                ' PropertyChanged again, unlike the setters in ServiceReference1.
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so the setters work without
        ''' subscribers.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The property name is passed through unchecked, so it must be kept in step with any
        ''' property rename.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Has the same shape as cancelar_cfdi_result but is a distinct type, returned by
    ''' cancelar_cfdi_certs. One cannot be assigned to the other without copying the two strings.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")> _
    Public Class cancelar_cfdi_certs_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private acuse_cancelacionField As String

        Private comprobantes_canceladosField As String

        ''' <summary>
        ''' IsNullable:=true makes a Nothing value serialize as an explicit nil element instead of
        ''' being left out.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)> _
        Public Property acuse_cancelacion() As String
            Get
                Return Me.acuse_cancelacionField
            End Get
            Set
                Me.acuse_cancelacionField = value
                Me.RaisePropertyChanged("acuse_cancelacion")
            End Set
        End Property

        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)> _
        Public Property comprobantes_cancelados() As String
            Get
                Return Me.comprobantes_canceladosField
            End Get
            Set
                Me.comprobantes_canceladosField = value
                Me.RaisePropertyChanged("comprobantes_cancelados")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Result type of cancelar_cfdi, kept separate from the certificate-based result even though
    ''' the members match.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")> _
    Public Class cancelar_cfdi_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private acuse_cancelacionField As String

        Private comprobantes_canceladosField As String

        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)> _
        Public Property acuse_cancelacion() As String
            Get
                Return Me.acuse_cancelacionField
            End Get
            Set
                Me.acuse_cancelacionField = value
                Me.RaisePropertyChanged("acuse_cancelacion")
            End Set
        End Property

        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)> _
        Public Property comprobantes_cancelados() As String
            Get
                Return Me.comprobantes_canceladosField
            End Get
            Set
                Me.comprobantes_canceladosField = value
                Me.RaisePropertyChanged("comprobantes_cancelados")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Wraps the string array passed as the uuids argument of both cancel operations.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")> _
    Public Class uuid
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' The setter stores the caller's array itself, so editing that array after assignment also
        ''' changes what is sent.
        ''' </summary>
        Private uuid1Field() As String

        ''' <summary>
        ''' The element name is fixed to uuid here, so the property name uuid1 can change without
        ''' touching the wire format, but this string cannot.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute("uuid", IsNullable:=true)> _
        Public Property uuid1() As String()
            Get
                Return Me.uuid1Field
            End Get
            Set
                Me.uuid1Field = value
                Me.RaisePropertyChanged("uuid1")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Each method passes its arguments to Channel unchanged and returns the deserialized result
    ''' type defined above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"), _
     System.Diagnostics.DebuggerStepThroughAttribute()> _
    Public Class timbrado_cfdi33_portClient
        Inherits System.ServiceModel.ClientBase(Of LanleVio.ServiceTimbox.timbrado_cfdi33_port)
        Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        ''' <summary>
        ''' sxml is sent exactly as given, with external_id as a separate string beside it.
        ''' </summary>
        Public Function timbrar_cfdi(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As LanleVio.ServiceTimbox.timbrar_cfdi_result Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port.timbrar_cfdi
            Return MyBase.Channel.timbrar_cfdi(username, password, sxml, external_id)
        End Function

        Public Function timbrar_cfdiAsync(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As System.Threading.Tasks.Task(Of LanleVio.ServiceTimbox.timbrar_cfdi_result) Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port.timbrar_cfdiAsync
            Return MyBase.Channel.timbrar_cfdiAsync(username, password, sxml, external_id)
        End Function

        ''' <summary>
        ''' The certificate material is the pfxbase64 string with its pfxpassword, both sent as
        ''' plain string parameters on each call.
        ''' </summary>
        Public Function cancelar_cfdi(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As LanleVio.ServiceTimbox.uuid, ByVal pfxbase64 As String, ByVal pfxpassword As String) As LanleVio.ServiceTimbox.cancelar_cfdi_result Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port.cancelar_cfdi
            Return MyBase.Channel.cancelar_cfdi(username, password, rfcemisor, uuids, pfxbase64, pfxpassword)
        End Function

        Public Function cancelar_cfdiAsync(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As LanleVio.ServiceTimbox.uuid, ByVal pfxbase64 As String, ByVal pfxpassword As String) As System.Threading.Tasks.Task(Of LanleVio.ServiceTimbox.cancelar_cfdi_result) Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port.cancelar_cfdiAsync
            Return MyBase.Channel.cancelar_cfdiAsync(username, password, rfcemisor, uuids, pfxbase64, pfxpassword)
        End Function

        ''' <summary>
        ''' This variant sends certificate, key and key password as three separate strings instead
        ''' of a single PFX string.
        ''' </summary>
        Public Function cancelar_cfdi_certs(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As LanleVio.ServiceTimbox.uuid, ByVal cert_pem As String, ByVal llave_pem As String, ByVal llave_password As String) As LanleVio.ServiceTimbox.cancelar_cfdi_certs_result Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port.cancelar_cfdi_certs
            Return MyBase.Channel.cancelar_cfdi_certs(username, password, rfcemisor, uuids, cert_pem, llave_pem, llave_password)
        End Function

        Public Function cancelar_cfdi_certsAsync(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As LanleVio.ServiceTimbox.uuid, ByVal cert_pem As String, ByVal llave_pem As String, ByVal llave_password As String) As System.Threading.Tasks.Task(Of LanleVio.ServiceTimbox.cancelar_cfdi_certs_result) Implements LanleVio.ServiceTimbox.timbrado_cfdi33_port.cancelar_cfdi_certsAsync
            Return MyBase.Channel.cancelar_cfdi_certsAsync(username, password, rfcemisor, uuids, cert_pem, llave_pem, llave_password)
        End Function
    End Class

End Namespace
