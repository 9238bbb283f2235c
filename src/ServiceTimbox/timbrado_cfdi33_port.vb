' Declares the WCF client contract for a remote CFDI service under the urn:WashOut namespace. One
' operation stamps an XML document, and two cancel by uuid: one with a base64 PFX, the other with
' a PEM certificate and key. Each operation appears twice, as a blocking method and a
' Task-returning one. WCF merges each pair into a single operation because the two share an Action
' and differ only by the Async suffix. No state is held here, so calls have no required order;
' callers get an implementation from a ChannelFactory or ClientBase proxy bound to the endpoint
' named by ConfigurationName.
Namespace ServiceTimbox
    
    ''' <summary>
    ''' ConfigurationName is the key that an endpoint's contract attribute in the app configuration
    ''' must match, so changing this string breaks that binding. The urn:WashOut namespace qualifies
    ''' the Rpc wrapper elements of every operation below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="urn:WashOut", ConfigurationName:="ServiceTimbox.timbrado_cfdi33_port")>  _
    Public Interface timbrado_cfdi33_port
        
        ''' <summary>
        ''' Rpc style with Encoded use sends the four arguments as children of a timbrar_cfdi
        ''' wrapper, named after the parameters and carrying SOAP-encoding type info, so renaming or
        ''' reordering a parameter changes the message. ReplyAction * accepts any reply action, and
        ''' the result is read from the part named timbrar_cfdi_result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_cfdi(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_result")> timbrar_cfdi_result
        
        ''' <summary>
        ''' Task form of timbrar_cfdi: its parameters must stay identical to the blocking method's
        ''' for WCF to merge the two into one operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi", ReplyAction:="*")>  _
        Function timbrar_cfdiAsync(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_result")> System.Threading.Tasks.Task(Of timbrar_cfdi_result)
        
        ''' <summary>
        ''' Cancels using a PFX sent as base64 text plus its password. uuids is one value of the
        ''' uuid type, not an array, and the result part is named cancelar_cfdi_result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="cancelar_cfdi", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelar_cfdi(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As uuid, ByVal pfxbase64 As String, ByVal pfxpassword As String) As <System.ServiceModel.MessageParameterAttribute(Name:="cancelar_cfdi_result")> cancelar_cfdi_result
        
        ''' <summary>
        ''' Awaiting this yields the same cancelar_cfdi_result as the blocking form, through the
        ''' shared cancelar_cfdi Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="cancelar_cfdi", ReplyAction:="*")>  _
        Function cancelar_cfdiAsync(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As uuid, ByVal pfxbase64 As String, ByVal pfxpassword As String) As <System.ServiceModel.MessageParameterAttribute(Name:="cancelar_cfdi_result")> System.Threading.Tasks.Task(Of cancelar_cfdi_result)
        
        ''' <summary>
        ''' Same cancellation, but the certificate and private key go as separate PEM strings plus
        ''' the key password, under an Action and wrapper name of its own.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="cancelar_cfdi_certs", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelar_cfdi_certs(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As uuid, ByVal cert_pem As String, ByVal llave_pem As String, ByVal llave_password As String) As <System.ServiceModel.MessageParameterAttribute(Name:="cancelar_cfdi_certs_result")> cancelar_cfdi_certs_result
        
        ''' <summary>
        ''' Task twin of cancelar_cfdi_certs; its seven parameters must match the blocking method's
        ''' in name and order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="cancelar_cfdi_certs", ReplyAction:="*")>  _
        Function cancelar_cfdi_certsAsync(ByVal username As String, ByVal password As String, ByVal rfcemisor As String, ByVal uuids As uuid, ByVal cert_pem As String, ByVal llave_pem As String, ByVal llave_password As String) As <System.ServiceModel.MessageParameterAttribute(Name:="cancelar_cfdi_certs_result")> System.Threading.Tasks.Task(Of cancelar_cfdi_certs_result)
    End Interface
    
End Namespace
