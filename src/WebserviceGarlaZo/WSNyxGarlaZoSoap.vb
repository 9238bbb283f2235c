' Declares the WCF client contract of a SOAP service with four operations, each taking one request
' object and returning one response object. Unlike the Rpc contracts, it uses the default document
' style, so each message's shape comes from the request and response types rather than from a
' parameter list. Each operation again has a blocking and a Task-returning form that WCF merges
' through the shared Action. No state lives here, so calls have no required order.
Namespace WebserviceGarlaZo
    
    ''' <summary>
    ''' No Namespace is set, so the contract uses the WCF default namespace, which the Action
    ''' strings below also use. ConfigurationName must match the endpoint's contract attribute in
    ''' configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="WebserviceGarlaZo.WSNyxGarlaZoSoap")>  _
    Public Interface WSNyxGarlaZoSoap
        
        ''' <summary>
        ''' SupportFaults lets the XmlSerializer read SOAP fault details for this operation. The
        ''' members of the request and response types define the wire format, so editing them
        ''' changes what is sent and read.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/wsInformacionOriginacion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function wsInformacionOriginacion(ByVal request As wsInformacionOriginacionRequest) As wsInformacionOriginacionResponse
        
        ''' <summary>
        ''' Task form of wsInformacionOriginacion; it must keep the same request and response types
        ''' for WCF to pair the two.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/wsInformacionOriginacion", ReplyAction:="*")>  _
        Function wsInformacionOriginacionAsync(ByVal request As wsInformacionOriginacionRequest) As System.Threading.Tasks.Task(Of wsInformacionOriginacionResponse)
        
        ''' <summary>
        ''' Follows the same pattern as wsInformacionOriginacion with its own request and response
        ''' types; the service routes it by its Action alone.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/wsInformacionFacturacion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function wsInformacionFacturacion(ByVal request As wsInformacionFacturacionRequest) As wsInformacionFacturacionResponse
        
        ''' <summary>
        ''' Awaiting this yields wsInformacionFacturacionResponse through the same Action as the
        ''' blocking call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/wsInformacionFacturacion", ReplyAction:="*")>  _
        Function wsInformacionFacturacionAsync(ByVal request As wsInformacionFacturacionRequest) As System.Threading.Tasks.Task(Of wsInformacionFacturacionResponse)
        
        ''' <summary>
        ''' Adding a payment and reversing one are separate operations with distinct Actions and
        ''' request types; nothing in this contract ties a reversal to an earlier call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/WSAddPago", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function WSAddPago(ByVal request As WSAddPagoRequest) As WSAddPagoResponse
        
        ''' <summary>
        ''' Task twin of WSAddPago, merged with it through the shared Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/WSAddPago", ReplyAction:="*")>  _
        Function WSAddPagoAsync(ByVal request As WSAddPagoRequest) As System.Threading.Tasks.Task(Of WSAddPagoResponse)
        
        ''' <summary>
        ''' Sends a WSReversoPagoRequest and reads a WSReversoPagoResponse, with faults readable
        ''' through SupportFaults as in the other operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/WSReversoPago", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults:=true)>  _
        Function WSReversoPago(ByVal request As WSReversoPagoRequest) As WSReversoPagoResponse
        
        ''' <summary>
        ''' Task twin of WSReversoPago and the last member; each of the four operations has exactly
        ''' one such pair.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/WSReversoPago", ReplyAction:="*")>  _
        Function WSReversoPagoAsync(ByVal request As WSReversoPagoRequest) As System.Threading.Tasks.Task(Of WSReversoPagoResponse)
    End Interface
    
End Namespace
