' Declares the WCF client contract for a CFDI service under the urn:ws_api namespace. It covers
' stamping from XML, base64 JSON or base64 text, cancellation with separate key and certificate or
' with a PFX, retention documents, status and credit queries, pending-cancellation authorization
' and validation. Every operation takes apikey as its first part, uses Rpc style with Encoded use
' and names its result part return, so each response is read into the method's declared return
' type. Each operation has a blocking method and a Task-returning twin that WCF merges through the
' shared Action and the Async suffix. No state lives here, so calls can be made in any order.
Namespace facturaloplus
    
    ''' <summary>
    ''' The urn:ws_api namespace qualifies every Rpc wrapper element. Each Action is the
    ''' urn:ServicioTimbradoWS# prefix followed by the operation name, so changing either side stops
    ''' the service from matching the call. ConfigurationName is the key that the endpoint's
    ''' contract attribute in configuration must match.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(Namespace:="urn:ws_api", ConfigurationName:="facturaloplus.ServicioTimbradoWSPortType")>  _
    Public Interface ServicioTimbradoWSPortType
        
        ''' <summary>
        ''' Looks up a document by uuid alone, passed as a plain string, and is the only operation
        ''' returning RespuestaConsultarCFDI. Under Rpc style the arguments become child elements
        ''' named apikey and uuid, so renaming a parameter changes the message the service receives.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCFDI", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarCFDI(ByVal apikey As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaConsultarCFDI
        
        ''' <summary>
        ''' Task twin of consultarCFDI; its parameters must stay identical to the blocking method's
        ''' for WCF to merge the pair.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCFDI", ReplyAction:="*")>  _
        Function consultarCFDIAsync(ByVal apikey As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaConsultarCFDI)
        
        ''' <summary>
        ''' Sends the CFDI as an XML string in xmlCFDI. With Encoded use, that XML travels as an
        ''' escaped text value inside the element, not as embedded markup. RespuestaTimbrado is
        ''' shared by timbrar, timbrar3, timbrarTFD, timbrarConSello, every JSON and TXT variant and
        ''' the three retention stamping methods.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Awaiting this yields the same RespuestaTimbrado, read from the part named return, as the
        ''' blocking timbrar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar", ReplyAction:="*")>  _
        Function timbrarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Has the same two parts and result type as timbrar. Only the timbrar3 Action and wrapper
        ''' name differ, so the service tells the two apart by operation name, not by payload shape.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar3", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar3(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrar3, merged with it through the timbrar3 Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrar3", ReplyAction:="*")>  _
        Function timbrar3Async(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' timbrarTFD sends the SOAPAction urn:ServicioTimbradoWS#timbrarTFD, its own, as timbrar3
        ''' and timbrarConSello do; the Rpc wrapper element carries the operation name as well. An
        ''' edit to one of these Actions changes what the service receives for that method only.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTFD", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTFD(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' This pairs with timbrarTFD through the same timbrarTFD Action and the name without Async.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTFD", ReplyAction:="*")>  _
        Function timbrarTFDAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' keyPEM is a third part on top of timbrar3's two, under its own timbrarConSello Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarConSello", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarConSello(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarConSello, with keyPEM third as in the blocking form.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarConSello", ReplyAction:="*")>  _
        Function timbrarConSelloAsync(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Takes the document as base64 JSON in jsonB64 rather than as XML, plus the key and
        ''' certificate as PEM text. Parts are written in parameter order, so keyPEM precedes cerPEM
        ''' in the wrapper.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarJSON; its four parameters must match the blocking method's in name
        ''' and order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON", ReplyAction:="*")>  _
        Function timbrarJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Adds a fifth part, plantilla, after the same four parts as timbrarJSON. Moving a call
        ''' from timbrarJSON to this operation therefore needs one more argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarJSON2(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Awaiting this yields RespuestaTimbrado through the timbrarJSON2 Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON2", ReplyAction:="*")>  _
        Function timbrarJSON2Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Has the same parameters and result as timbrarJSON; only the timbrarJSON3 Action and
        ''' wrapper name differ.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON3", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarJSON3(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarJSON3.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarJSON3", ReplyAction:="*")>  _
        Function timbrarJSON3Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Text counterpart of timbrarJSON: the document arrives base64 in txtB64, with the same
        ''' PEM key and certificate parts in the same four-part layout.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTXT(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarTXT, merged with it through the timbrarTXT Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT", ReplyAction:="*")>  _
        Function timbrarTXTAsync(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' With six parts it is the largest stamping call: the four of timbrarTXT plus plantilla
        ''' and a base64 logo in logoB64, in that order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTXT2(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String, ByVal logoB64 As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarTXT2; all six parameters must match the blocking form.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT2", ReplyAction:="*")>  _
        Function timbrarTXT2Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String, ByVal logoB64 As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Has the same shape as timbrarTXT and is told apart only by the timbrarTXT3 Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT3", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarTXT3(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarTXT3.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarTXT3", ReplyAction:="*")>  _
        Function timbrarTXT3Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Cancels one uuid using the CSD key, certificate and key password, followed by uuid,
        ''' rfcEmisor, rfcReceptor, total, motivo and folioSustitucion in that order. total is a
        ''' Double, so the serializer formats it as xsd:double: 1160.5 goes out as 1160.5 and 1160.0
        ''' as 1160.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelar(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCancelar
        
        ''' <summary>
        ''' Task twin of cancelar; awaiting it yields RespuestaCancelar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar", ReplyAction:="*")>  _
        Function cancelarAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCancelar)
        
        ''' <summary>
        ''' Has the same ten parts and result as cancelar; only the cancelar2 Action and wrapper
        ''' name differ.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelar2(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCancelar
        
        ''' <summary>
        ''' Task twin of cancelar2, merged through the cancelar2 Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelar2", ReplyAction:="*")>  _
        Function cancelar2Async(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCancelar)
        
        ''' <summary>
        ''' Replaces keyCSD, cerCSD and passCSD with a single PFX in filePFX and its password in
        ''' passPFX. The remaining parts of cancelar keep their order, giving nine parts instead of
        ''' ten.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarPFX(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCancelar
        
        ''' <summary>
        ''' Task twin of cancelarPFX; its nine parameters must match the blocking form.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX", ReplyAction:="*")>  _
        Function cancelarPFXAsync(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCancelar)
        
        ''' <summary>
        ''' Has the same nine parts and result as cancelarPFX, under the cancelarPFX2 Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX2", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarPFX2(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCancelar
        
        ''' <summary>
        ''' Task twin of cancelarPFX2.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarPFX2", ReplyAction:="*")>  _
        Function cancelarPFX2Async(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCancelar)
        
        ''' <summary>
        ''' Queries status by uuid, both RFCs and total, and returns RespuestaEstatusSAT. Here total
        ''' is a String, so the text the caller builds, decimals included, is sent unchanged, unlike
        ''' the Double total of the cancel methods.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarEstadoSAT", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarEstadoSAT(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaEstatusSAT
        
        ''' <summary>
        ''' Task twin of consultarEstadoSAT; total stays a String in this form too.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarEstadoSAT", ReplyAction:="*")>  _
        Function consultarEstadoSATAsync(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaEstatusSAT)
        
        ''' <summary>
        ''' The only operation with a single part, apikey; it returns RespuestaCreditos.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCreditosDisponibles", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarCreditosDisponibles(ByVal apikey As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCreditos
        
        ''' <summary>
        ''' Task twin of consultarCreditosDisponibles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCreditosDisponibles", ReplyAction:="*")>  _
        Function consultarCreditosDisponiblesAsync(ByVal apikey As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCreditos)
        
        ''' <summary>
        ''' Takes the key and certificate as PEM, then uuid and rfcEmisor, and returns
        ''' RespuestaRelacionados. Unlike the cancel methods, it sends no key password.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCfdisRelacionados", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarCfdisRelacionados(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaRelacionados
        
        ''' <summary>
        ''' Task twin of consultarCfdisRelacionados, merged through its Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarCfdisRelacionados", ReplyAction:="*")>  _
        Function consultarCfdisRelacionadosAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaRelacionados)
        
        ''' <summary>
        ''' Needs only apikey and the PEM key and certificate, with no uuid, and returns
        ''' RespuestaPendientes. These three parts are also the first three of autorizarCancelacion.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarAutorizacionesPendientes", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consultarAutorizacionesPendientes(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaPendientes
        
        ''' <summary>
        ''' Task twin of consultarAutorizacionesPendientes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#consultarAutorizacionesPendientes", ReplyAction:="*")>  _
        Function consultarAutorizacionesPendientesAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaPendientes)
        
        ''' <summary>
        ''' Sends respuesta as a free string after the uuid and returns RespuestaAutorizar. Nothing
        ''' on this side restricts its value, so the service decides which values it accepts.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#autorizarCancelacion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function autorizarCancelacion(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaAutorizar
        
        ''' <summary>
        ''' Task twin of autorizarCancelacion; its five parameters must match the blocking method's.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#autorizarCancelacion", ReplyAction:="*")>  _
        Function autorizarCancelacionAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaAutorizar)
        
        ''' <summary>
        ''' Stamps a retention document sent in a part named xml rather than xmlCFDI. Its wrapper
        ''' child therefore differs from timbrar's, even though both take two strings and return
        ''' RespuestaTimbrado.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarRetencion(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarRetencion.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencion", ReplyAction:="*")>  _
        Function timbrarRetencionAsync(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Has the same parts as timbrarRetencion, under the timbrarRetencionTFD Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionTFD", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarRetencionTFD(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarRetencionTFD.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionTFD", ReplyAction:="*")>  _
        Function timbrarRetencionTFDAsync(ByVal apikey As String, ByVal xml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Retention counterpart of timbrarJSON2, with the same five parts in the same order and
        ''' the same result type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionJSON", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarRetencionJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbrado
        
        ''' <summary>
        ''' Task twin of timbrarRetencionJSON.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarRetencionJSON", ReplyAction:="*")>  _
        Function timbrarRetencionJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbrado)
        
        ''' <summary>
        ''' Puts rfcEmisor before uuid, the reverse of cancelar, and has no rfcReceptor or total.
        ''' Both are strings, so copying cancelar's argument order compiles but swaps the emitter
        ''' RFC and the uuid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarRetencionCSD", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarRetencionCSD(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCancelar
        
        ''' <summary>
        ''' Task twin of cancelarRetencionCSD, with rfcEmisor again ahead of uuid.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarRetencionCSD", ReplyAction:="*")>  _
        Function cancelarRetencionCSDAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCancelar)
        
        ''' <summary>
        ''' Takes the same two parts as timbrar but is the only operation returning
        ''' RespuestaTimbradoSP.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarSP", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrarSP(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaTimbradoSP
        
        ''' <summary>
        ''' Task twin of timbrarSP; awaiting it yields RespuestaTimbradoSP.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#timbrarSP", ReplyAction:="*")>  _
        Function timbrarSPAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaTimbradoSP)
        
        ''' <summary>
        ''' Cancels with only apikey, rfcEmisor and uuid, sending no key or certificate, and returns
        ''' the shared RespuestaCancelar.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarSP", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function cancelarSP(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaCancelar
        
        ''' <summary>
        ''' Task twin of cancelarSP.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#cancelarSP", ReplyAction:="*")>  _
        Function cancelarSPAsync(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaCancelar)
        
        ''' <summary>
        ''' Sends an XML CFDI in xmlCFDI as timbrar does, but returns RespuestaValidacion rather
        ''' than RespuestaTimbrado.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#validar", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function validar(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> RespuestaValidacion
        
        ''' <summary>
        ''' Task twin of validar, the last operation; like every other pair in this contract, it
        ''' shares its Action with the blocking method.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="urn:ServicioTimbradoWS#validar", ReplyAction:="*")>  _
        Function validarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As <System.ServiceModel.MessageParameterAttribute(Name:="return")> System.Threading.Tasks.Task(Of RespuestaValidacion)
    End Interface
    
End Namespace
