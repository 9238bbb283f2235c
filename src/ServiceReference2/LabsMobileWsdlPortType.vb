Option Strict On
Option Explicit On


Namespace ServiceReference2
    
    ''' <summary>
    ''' Contract for the SMS gateway. Every Action is the contract namespace plus "#" plus the
    ''' operation name, so changing the namespace means changing all Actions to match.
    ''' ConfigurationName must match the endpoint contract in configuration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="http://api.labsmobile.com/ws/services", ConfigurationName:="ServiceReference2.LabsMobileWsdlPortType")>  _
    Public Interface LabsMobileWsdlPortType
        
        ''' <summary>
        ''' Every reply is one String part named "return". The contract does not describe its
        ''' content, so callers must parse it themselves. RPC style with SOAP encoding makes
        ''' parameter names the element names in the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#SendSMS", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function SendSMS(ByVal client As String, ByVal username As String, ByVal password As String, ByVal xmldata As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> String
        
        ''' <summary>
        ''' Task-based form of SendSMS, matched to it by the shared Action. ReplyAction "*" here, as
        ''' in every operation of this contract, accepts a reply with any Action, so the client does
        ''' not check which operation the reply claims to answer.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#SendSMS", ReplyAction:="*")>  _
        Function SendSMSAsync(ByVal client As String, ByVal username As String, ByVal password As String, ByVal xmldata As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' Takes the same username, password and xmldata as SendSMS, but no client parameter. The
        ''' two differ on the wire only by Action and that one element. xmldata goes out as a single
        ''' string that the client does not validate.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#Send", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function Send(ByVal username As String, ByVal password As String, ByVal xmldata As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> String
        
        ''' <summary>
        ''' Async form of Send. It returns the same raw "return" string once the Task completes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#Send", ReplyAction:="*")>  _
        Function SendAsync(ByVal username As String, ByVal password As String, ByVal xmldata As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The only operation that takes nothing but the credentials. Like the rest, it gives back
        ''' the raw "return" String for the caller to interpret.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#GetCredit", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function GetCredit(ByVal username As String, ByVal password As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> String
        
        ''' <summary>
        ''' Task-based form of GetCredit under the same Action and the catch-all ReplyAction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#GetCredit", ReplyAction:="*")>  _
        Function GetCreditAsync(ByVal username As String, ByVal password As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' countries and format are free-form Strings. The contract does not restrict their values,
        ''' so invalid input is caught only by the server.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#GetPrices", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function GetPrices(ByVal username As String, ByVal password As String, ByVal countries As String, ByVal format As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> String
        
        ''' <summary>
        ''' Async form of GetPrices. countries and format become element names of the RPC request,
        ''' just as in the synchronous method, so both methods must keep those parameter names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#GetPrices", ReplyAction:="*")>  _
        Function GetPricesAsync(ByVal username As String, ByVal password As String, ByVal countries As String, ByVal format As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' The same subid is passed to GetAck and ModScheduled. GetAck also takes msisdn, as a
        ''' String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#GetAck", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function GetAck(ByVal username As String, ByVal password As String, ByVal subid As String, ByVal msisdn As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> String
        
        ''' <summary>
        ''' Async form of GetAck. subid and msisdn are both sent as strings, so a phone number with
        ''' a leading plus sign or leading zeros passes through exactly as written.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#GetAck", ReplyAction:="*")>  _
        Function GetAckAsync(ByVal username As String, ByVal password As String, ByVal subid As String, ByVal msisdn As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of String)
        
        ''' <summary>
        ''' ModScheduled takes cmd before subid, so subid is fourth here but third in GetAck. Both
        ''' are Strings, so swapped arguments compile without complaint. The contract does not list
        ''' which cmd values are accepted.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#ModScheduled", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function ModScheduled(ByVal username As String, ByVal password As String, ByVal cmd As String, ByVal subid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> String
        
        ''' <summary>
        ''' Async form of ModScheduled, sharing its Action and ReplyAction "*" and returning the
        ''' same unparsed "return" string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://api.labsmobile.com/ws/services#ModScheduled", ReplyAction:="*")>  _
        Function ModScheduledAsync(ByVal username As String, ByVal password As String, ByVal cmd As String, ByVal subid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of String)
    End Interface
    
End Namespace
