' Declares the WCF service contract a client uses to call a SOAP service in the urn:ws_api
' namespace. Every operation appears twice: a blocking method and a Task-returning Async method
' with the same Action, so both send the same request and differ only in how the caller waits. The
' blocking methods use the XmlSerializer with RPC style and SOAP-encoded use. Parameter names,
' their order and their types therefore define the request body, and each result is read from a
' reply part named "return". Every operation takes apikey first and returns one of the
' facturaloplus response types. The interface holds no state; a channel or ClientBase built on it
' supplies the transport, and endpoint configuration is matched through ConfigurationName.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace facturalopluspruebas
    
    ''' <summary>
    ''' urn:ws_api becomes the XML namespace of every operation element sent through this contract.
    ''' ConfigurationName is the text that an endpoint's contract setting in configuration has to
    ''' match. Renaming the interface or its namespace leaves configuration working, but editing
    ''' this string does not.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="urn:ws_api", ConfigurationName:="facturalopluspruebas.ServicioTimbradoWSPortType")>  _
    Public Interface ServicioTimbradoWSPortType
        
        ''' <summary>
        ''' The Action value is sent as the SOAP action, and the service dispatches on it.
        ''' ReplyAction "*" ties no fixed action to the reply. Under Rpc/Encoded the request is one
        ''' consultarCFDI element holding apikey and then uuid, so renaming or reordering these
        ''' parameters changes the message. SupportFaults makes SOAP faults be read with the
        ''' XmlSerializer. The result is read from the part named "return" into
        ''' RespuestaConsultarCFDI.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCFDI", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarCFDI(ByVal apikey As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaConsultarCFDI
        
        ''' <summary>
        ''' Awaiting the Task yields the same RespuestaConsultarCFDI as the blocking call. Because
        ''' the two methods share one Action string, the service receives the same request from
        ''' either, and any edit to one Action has to be made to its partner as well.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCFDI", ReplyAction:="*")>  _
        Function consultarCFDIAsync(ByVal apikey As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaConsultarCFDI)
        
        ''' <summary>
        ''' Sends apikey and xmlCFDI as two string parts. The document travels as text, so the
        ''' caller must have it serialised before the call; the XmlSerializer only escapes it as
        ''' string content.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Task form of timbrar: same two parts, same action, and it completes with
        ''' RespuestaTimbrado.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar", ReplyAction:="*")>  _
        Function timbrarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Matches timbrar and timbrarTFD in parameters and result type; only the Action string
        ''' differs. All three compile with the same arguments and return RespuestaTimbrado, so the
        ''' compiler does not catch a swap between them, yet a swap changes which service operation
        ''' runs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar3", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar3(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Shares the timbrar3 Action, and the two are linked only by that text, so keep both
        ''' strings equal.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar3", ReplyAction:="*")>  _
        Function timbrar3Async(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Same two-string request as timbrar, dispatched under its own action. The reply is still
        ''' read as RespuestaTimbrado, so the result type does not show which variant produced it;
        ''' only the method called does.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTFD", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTFD(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Task form of timbrarTFD with identical request and response types.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTFD", ReplyAction:="*")>  _
        Function timbrarTFDAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Extends the timbrar request with a third part, keyPEM, after xmlCFDI. Because part names
        ''' and order follow this parameter list, inserting a new parameter in the middle would
        ''' shift the wire layout.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarConSello", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarConSello(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Async partner carrying the same three string parts under the same action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarConSello", ReplyAction:="*")>  _
        Function timbrarConSelloAsync(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Takes its content as jsonB64 instead of an XML string, followed by keyPEM and cerPEM.
        ''' All four are plain strings, and the contract performs no check on their contents.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Task form of timbrarJSON with the same four parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON", ReplyAction:="*")>  _
        Function timbrarJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' The same four parts as timbrarJSON plus a fifth, plantilla, appended last. The interface
        ''' declares no optional parameters, so switching a caller from timbrarJSON means supplying
        ''' plantilla.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarJSON2(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, _
                    ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Async partner of timbrarJSON2 with the same five parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON2", ReplyAction:="*")>  _
        Function timbrarJSON2Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, _
                    ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Signature matches timbrarJSON exactly (apikey, jsonB64, keyPEM, cerPEM, returning
        ''' RespuestaTimbrado). Only the Action separates the two, so the same caution about silent
        ''' swaps applies as with timbrar and timbrar3.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON3", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarJSON3(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Task form of timbrarJSON3.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON3", ReplyAction:="*")>  _
        Function timbrarJSON3Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Same shape as timbrarJSON, but the content part is named txtB64. Under Rpc style that
        ''' name travels in the message, so it has to stay as written for the service to find the
        ''' argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTXT(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Async partner of timbrarTXT with the same four parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT", ReplyAction:="*")>  _
        Function timbrarTXTAsync(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' The largest timbrado request, with six string parts: plantilla and logoB64 follow
        ''' cerPEM. On the wire the order is apikey, txtB64, keyPEM, cerPEM, plantilla, logoB64,
        ''' exactly as the parameters are listed here.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTXT2(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, _
                    ByVal plantilla As String, ByVal logoB64 As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Task form of timbrarTXT2 with the same six parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT2", ReplyAction:="*")>  _
        Function timbrarTXT2Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, _
                    ByVal plantilla As String, ByVal logoB64 As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Same four parts as timbrarTXT under its own action; it has none of timbrarTXT2's
        ''' plantilla or logoB64 parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT3", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTXT3(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Async partner of timbrarTXT3.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT3", ReplyAction:="*")>  _
        Function timbrarTXT3Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Ten parts, the most of any operation here. total is a Double, whereas consultarEstadoSAT
        ''' takes total as a String, so the encoded message types the value as a double. A Decimal
        ''' amount widens to Double and may not keep every decimal digit exactly. motivo and
        ''' folioSustitucion are both trailing strings, so passing them in swapped order still
        ''' compiles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelar(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCancelar
        
        ''' <summary>
        ''' Task form of cancelar; it sends the same ten parts and completes with RespuestaCancelar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar", ReplyAction:="*")>  _
        Function cancelarAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCancelar)
        
        ''' <summary>
        ''' Parameter list and result type are identical to cancelar, member for member. Choosing
        ''' between the two is a choice of service operation, not of arguments.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelar2(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCancelar
        
        ''' <summary>
        ''' Async partner of cancelar2.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar2", ReplyAction:="*")>  _
        Function cancelar2Async(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCancelar)
        
        ''' <summary>
        ''' Replaces cancelar's keyCSD, cerCSD and passCSD with filePFX and passPFX, giving nine
        ''' parts. The parts from uuid through folioSustitucion keep the same names, order and types
        ''' as in cancelar, including total as a Double.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarPFX(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCancelar
        
        ''' <summary>
        ''' Task form of cancelarPFX with the same nine parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX", ReplyAction:="*")>  _
        Function cancelarPFXAsync(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCancelar)
        
        ''' <summary>
        ''' Same nine parts as cancelarPFX under its own action, standing to cancelarPFX as
        ''' cancelar2 stands to cancelar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarPFX2(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCancelar
        
        ''' <summary>
        ''' Async partner of cancelarPFX2.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX2", ReplyAction:="*")>  _
        Function cancelarPFX2Async(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, _
                    ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, _
                    ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCancelar)
        
        ''' <summary>
        ''' Takes total as a String, where the cancel operations take a Double. A caller holding a
        ''' Double must format it to text itself, and this contract does no conversion. For example,
        ''' "1160" and "1160.00" are sent exactly as given. uuid, rfcEmisor and rfcReceptor keep
        ''' cancelar's relative order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarEstadoSAT", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarEstadoSAT(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaEstatusSAT
        
        ''' <summary>
        ''' Task form of consultarEstadoSAT, completing with RespuestaEstatusSAT.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarEstadoSAT", ReplyAction:="*")>  _
        Function consultarEstadoSATAsync(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaEstatusSAT)
        
        ''' <summary>
        ''' The only operation whose request holds apikey alone; the reply is read as
        ''' RespuestaCreditos.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCreditosDisponibles", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarCreditosDisponibles(ByVal apikey As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCreditos
        
        ''' <summary>
        ''' Async partner of consultarCreditosDisponibles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCreditosDisponibles", ReplyAction:="*")>  _
        Function consultarCreditosDisponiblesAsync(ByVal apikey As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCreditos)
        
        ''' <summary>
        ''' Uses the keyPEM and cerPEM pair rather than the key, certificate and password trio of
        ''' cancelar, so no password part is sent. uuid and rfcEmisor follow in the same relative
        ''' order as in cancelar. The result is RespuestaRelacionados.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCfdisRelacionados", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarCfdisRelacionados(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaRelacionados
        
        ''' <summary>
        ''' Task form of consultarCfdisRelacionados.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCfdisRelacionados", ReplyAction:="*")>  _
        Function consultarCfdisRelacionadosAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaRelacionados)
        
        ''' <summary>
        ''' Three parts only (apikey, keyPEM and cerPEM), with no uuid part in the request. The
        ''' result is RespuestaPendientes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarAutorizacionesPendientes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarAutorizacionesPendientes(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaPendientes
        
        ''' <summary>
        ''' Async partner of consultarAutorizacionesPendientes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarAutorizacionesPendientes", ReplyAction:="*")>  _
        Function consultarAutorizacionesPendientesAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaPendientes)
        
        ''' <summary>
        ''' Starts with the same apikey, keyPEM, cerPEM and uuid parts as consultarCfdisRelacionados
        ''' but ends with respuesta instead of rfcEmisor. The contract fixes no set of allowed
        ''' values for respuesta, so any text passed is sent unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#autorizarCancelacion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function autorizarCancelacion(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaAutorizar
        
        ''' <summary>
        ''' Task form of autorizarCancelacion, completing with RespuestaAutorizar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#autorizarCancelacion", ReplyAction:="*")>  _
        Function autorizarCancelacionAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaAutorizar)
        
        ''' <summary>
        ''' Two-part request like timbrar, but the second part is named xml, not xmlCFDI. Under Rpc
        ''' style the service receives that name, so the two are not interchangeable on the wire
        ''' even though both return RespuestaTimbrado.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarRetencion(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Async partner of timbrarRetencion.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencion", ReplyAction:="*")>  _
        Function timbrarRetencionAsync(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Same apikey and xml parts and the same result type as timbrarRetencion; only the Action
        ''' differs.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionTFD", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarRetencionTFD(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Task form of timbrarRetencionTFD.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionTFD", ReplyAction:="*")>  _
        Function timbrarRetencionTFDAsync(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Matches timbrarJSON2 in part names, order and count (apikey, jsonB64, keyPEM, cerPEM,
        ''' plantilla) and in result type, so it differs from timbrarJSON2 only by Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionJSON", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarRetencionJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, _
                    ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbrado
        
        ''' <summary>
        ''' Async partner of timbrarRetencionJSON with the same five parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionJSON", ReplyAction:="*")>  _
        Function timbrarRetencionJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, _
                    ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbrado)
        
        ''' <summary>
        ''' Puts rfcEmisor before uuid, the reverse of cancelar, and has no rfcReceptor or total
        ''' part. Both are strings, so arguments copied in cancelar's order still compile but send
        ''' each value under the other's name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarRetencionCSD", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarRetencionCSD(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, _
                    ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCancelar
        
        ''' <summary>
        ''' Task form of cancelarRetencionCSD, completing with RespuestaCancelar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarRetencionCSD", ReplyAction:="*")>  _
        Function cancelarRetencionCSDAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, _
                    ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCancelar)
        
        ''' <summary>
        ''' Takes the same inputs as timbrar but returns facturaloplus.RespuestaTimbradoSP. Code that handles
        ''' facturaloplus.RespuestaTimbrado cannot take this result unchanged.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarSP", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarSP(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaTimbradoSP
        
        ''' <summary>
        ''' Completes with RespuestaTimbradoSP, matching timbrarSP rather than timbrar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarSP", ReplyAction:="*")>  _
        Function timbrarSPAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaTimbradoSP)
        
        ''' <summary>
        ''' The smallest cancel request: apikey, rfcEmisor and uuid, in the same rfcEmisor-then-uuid
        ''' order as cancelarRetencionCSD. It has no key, certificate, password or total parts, yet
        ''' still returns RespuestaCancelar like the other cancel operations.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarSP", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarSP(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaCancelar
        
        ''' <summary>
        ''' Async partner of cancelarSP with the same three parts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarSP", ReplyAction:="*")>  _
        Function cancelarSPAsync(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaCancelar)
        
        ''' <summary>
        ''' Takes the same two strings as timbrar but returns facturaloplus.RespuestaValidacion. A call meant for
        ''' timbrar that lands here compiles only if the result is not used as facturaloplus.RespuestaTimbrado.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#validar", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function validar(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> facturaloplus.RespuestaValidacion
        
        ''' <summary>
        ''' Completes with RespuestaValidacion. Since the argument list matches timbrar's, the
        ''' result type is what separates a validation call from a timbrado call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#validar", ReplyAction:="*")>  _
        Function validarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of facturaloplus.RespuestaValidacion)
        
    End Interface
    
End Namespace
