' Declares the client-side WCF contract for a SOAP service in the urn:WashOut namespace, through
' which a ServiceModel proxy or channel factory turns each method call into a request message and
' the reply into a result object. Every operation takes a username and password first, then its
' own inputs: mostly strings such as an XML document, an RFC or base64 zip text, or a parameter
' object. Each of the thirteen operations appears twice, as a blocking form and a Task-returning
' Async form, and both forms share one Action, so either produces the same request. The interface
' keeps no state, and its operations have no required call order.
Namespace PruebasTimbox
    
    ''' <summary>
    ''' The client endpoint in configuration is matched by the ConfigurationName string, not by the
    ''' interface name, so that string and the config entry must change together. The urn:WashOut
    ''' namespace qualifies the message elements, and the service's own contract is bound to it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute([Namespace]:="urn:WashOut", ConfigurationName:="PruebasTimbox.timbrado_cfdi40_port")>  _
    Public Interface timbrado_cfdi40_port
        
        ''' <summary>
        ''' Action timbrar_cfdi is sent as the request's SOAP action, and ReplyAction * accepts a
        ''' reply with any action. The XmlSerializer format with Rpc style and Encoded use wraps the
        ''' arguments in an element named for the operation, with one child per parameter named
        ''' after it, so renaming username, password or sxml changes the message. MessageParameter
        ''' names the returned part timbrar_cfdi_result, and SupportFaults lets SOAP faults reach
        ''' the caller as fault exceptions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_cfdi(ByVal username As String, ByVal password As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_result")> timbrar_cfdi_result
        
        ''' <summary>
        ''' Task form of timbrar_cfdi; because it shares the Action timbrar_cfdi, WCF treats the
        ''' pair as one operation, sends the same request, and completes the Task with the parsed
        ''' result or faults it on error.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi", ReplyAction:="*")>  _
        Function timbrar_cfdiAsync(ByVal username As String, ByVal password As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_result")> System.Threading.Tasks.Task(Of timbrar_cfdi_result)
        
        ''' <summary>
        ''' Same three string inputs as timbrar_cfdi, but sent under Action timbrar_cfdi_qr and read
        ''' back as a timbrar_cfdi_qr_result part, so the two differ only in operation and result
        ''' type.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi_qr", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_cfdi_qr(ByVal username As String, ByVal password As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_qr_result")> timbrar_cfdi_qr_result
        
        ''' <summary>
        ''' Task form of timbrar_cfdi_qr, paired with it through the shared Action.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi_qr", ReplyAction:="*")>  _
        Function timbrar_cfdi_qrAsync(ByVal username As String, ByVal password As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_qr_result")> System.Threading.Tasks.Task(Of timbrar_cfdi_qr_result)
        
        ''' <summary>
        ''' Here rfc sits between password and sxml; in Rpc style the parts follow parameter order,
        ''' so the order of these four strings must match what the service expects.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_multirfc", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_multirfc(ByVal username As String, ByVal password As String, ByVal rfc As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_multirfc_result")> timbrar_multirfc_result
        
        ''' <summary>
        ''' Task form of timbrar_multirfc with the same four strings in the same order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_multirfc", ReplyAction:="*")>  _
        Function timbrar_multirfcAsync(ByVal username As String, ByVal password As String, ByVal rfc As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_multirfc_result")> System.Threading.Tasks.Task(Of timbrar_multirfc_result)
        
        ''' <summary>
        ''' external_id comes after sxml, the reverse of timbrar_multirfc where the extra string
        ''' comes before it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi_referencia", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_cfdi_referencia(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_referencia_result")> timbrar_cfdi_referencia_result
        
        ''' <summary>
        ''' Task form of timbrar_cfdi_referencia; argument order and part names match the blocking
        ''' form.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi_referencia", ReplyAction:="*")>  _
        Function timbrar_cfdi_referenciaAsync(ByVal username As String, ByVal password As String, ByVal sxml As String, ByVal external_id As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_referencia_result")> System.Threading.Tasks.Task(Of timbrar_cfdi_referencia_result)
        
        ''' <summary>
        ''' zipbase64 is a plain string, so the caller must base64-encode the zip bytes before
        ''' calling; the contract does no encoding itself.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_zip", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_zip(ByVal username As String, ByVal password As String, ByVal zipbase64 As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_zip_result")> timbrar_zip_result
        
        ''' <summary>
        ''' Task form of timbrar_zip, taking the same already encoded string.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_zip", ReplyAction:="*")>  _
        Function timbrar_zipAsync(ByVal username As String, ByVal password As String, ByVal zipbase64 As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_zip_result")> System.Threading.Tasks.Task(Of timbrar_zip_result)
        
        ''' <summary>
        ''' Unlike the string operations, the third argument is an object, which the XmlSerializer
        ''' writes as the parametros_cfdis part using that type's serialization rules.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="buscar_cfdis", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function buscar_cfdis(ByVal username As String, ByVal password As String, ByVal parametros_cfdis As parametros_cfdis) As <System.ServiceModel.MessageParameterAttribute(Name:="buscar_cfdis_result")> buscar_cfdis_result
        
        ''' <summary>
        ''' Task form of buscar_cfdis, serializing the same parametros_cfdis object.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="buscar_cfdis", ReplyAction:="*")>  _
        Function buscar_cfdisAsync(ByVal username As String, ByVal password As String, ByVal parametros_cfdis As parametros_cfdis) As <System.ServiceModel.MessageParameterAttribute(Name:="buscar_cfdis_result")> System.Threading.Tasks.Task(Of buscar_cfdis_result)
        
        ''' <summary>
        ''' The parametros_acuse object is serialized as a part of that name, in the same way as
        ''' parametros_cfdis in buscar_cfdis.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="buscar_acuse_recepcion", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function buscar_acuse_recepcion(ByVal username As String, ByVal password As String, ByVal parametros_acuse As parametros_acuse) As <System.ServiceModel.MessageParameterAttribute(Name:="buscar_acuse_recepcion_result")> buscar_acuse_recepcion_result
        
        ''' <summary>
        ''' Task form of buscar_acuse_recepcion.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="buscar_acuse_recepcion", ReplyAction:="*")>  _
        Function buscar_acuse_recepcionAsync(ByVal username As String, ByVal password As String, ByVal parametros_acuse As parametros_acuse) As <System.ServiceModel.MessageParameterAttribute(Name:="buscar_acuse_recepcion_result")> System.Threading.Tasks.Task(Of buscar_acuse_recepcion_result)
        
        ''' <summary>
        ''' The part is named uuid after the parameter, although its type is recuperar; renaming the
        ''' parameter would rename the part the service reads.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="recuperar_comprobante", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function recuperar_comprobante(ByVal username As String, ByVal password As String, ByVal uuid As recuperar) As <System.ServiceModel.MessageParameterAttribute(Name:="recuperar_comprobante_result")> recuperar_comprobante_result
        
        ''' <summary>
        ''' Task form of recuperar_comprobante, sending the recuperar object under the same uuid
        ''' part.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="recuperar_comprobante", ReplyAction:="*")>  _
        Function recuperar_comprobanteAsync(ByVal username As String, ByVal password As String, ByVal uuid As recuperar) As <System.ServiceModel.MessageParameterAttribute(Name:="recuperar_comprobante_result")> System.Threading.Tasks.Task(Of recuperar_comprobante_result)
        
        ''' <summary>
        ''' The returned part is named recuperar_comprobante_referencia with no _result suffix,
        ''' unlike every other operation here, so the reply must carry an element of exactly that
        ''' name or the result is not read. The argument travels as the external_ids part.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="recuperar_comprobante_referencia", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function recuperar_comprobante_referencia(ByVal username As String, ByVal password As String, ByVal external_ids As external_id) As <System.ServiceModel.MessageParameterAttribute(Name:="recuperar_comprobante_referencia")> recuperar_comprobante_referencia
        
        ''' <summary>
        ''' Task form of recuperar_comprobante_referencia, expecting the same unsuffixed result
        ''' part.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="recuperar_comprobante_referencia", ReplyAction:="*")>  _
        Function recuperar_comprobante_referenciaAsync(ByVal username As String, ByVal password As String, ByVal external_ids As external_id) As <System.ServiceModel.MessageParameterAttribute(Name:="recuperar_comprobante_referencia")> System.Threading.Tasks.Task(Of recuperar_comprobante_referencia)
        
        ''' <summary>
        ''' Only the two credentials are sent, so the request body holds just the username and
        ''' password parts inside obtener_consumo.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="obtener_consumo", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function obtener_consumo(ByVal username As String, ByVal password As String) As <System.ServiceModel.MessageParameterAttribute(Name:="obtener_consumo_result")> obtener_consumo_result
        
        ''' <summary>
        ''' Task form of obtener_consumo.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="obtener_consumo", ReplyAction:="*")>  _
        Function obtener_consumoAsync(ByVal username As String, ByVal password As String) As <System.ServiceModel.MessageParameterAttribute(Name:="obtener_consumo_result")> System.Threading.Tasks.Task(Of obtener_consumo_result)
        
        ''' <summary>
        ''' consulta_rfc and consulta_lco take identical arguments and differ only in Action and
        ''' result type, so a call made through the wrong method still serializes cleanly but
        ''' reaches the other operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="consulta_rfc", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consulta_rfc(ByVal username As String, ByVal password As String, ByVal rfc As String) As <System.ServiceModel.MessageParameterAttribute(Name:="consulta_rfc_result")> consulta_rfc_result
        
        ''' <summary>
        ''' Task form of consulta_rfc.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="consulta_rfc", ReplyAction:="*")>  _
        Function consulta_rfcAsync(ByVal username As String, ByVal password As String, ByVal rfc As String) As <System.ServiceModel.MessageParameterAttribute(Name:="consulta_rfc_result")> System.Threading.Tasks.Task(Of consulta_rfc_result)
        
        ''' <summary>
        ''' Same three strings as consulta_rfc, sent under Action consulta_lco and read back as
        ''' consulta_lco_result.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="consulta_lco", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function consulta_lco(ByVal username As String, ByVal password As String, ByVal rfc As String) As <System.ServiceModel.MessageParameterAttribute(Name:="consulta_lco_result")> consulta_lco_result
        
        ''' <summary>
        ''' Task form of consulta_lco.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="consulta_lco", ReplyAction:="*")>  _
        Function consulta_lcoAsync(ByVal username As String, ByVal password As String, ByVal rfc As String) As <System.ServiceModel.MessageParameterAttribute(Name:="consulta_lco_result")> System.Threading.Tasks.Task(Of consulta_lco_result)
        
        ''' <summary>
        ''' Seven string parts follow each other in this fixed order, from rfc_emisor to sxml; since
        ''' all are strings, swapping two arguments such as serie and folio still serializes without
        ''' error.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi_roma", ReplyAction:="*"),  _
         System.ServiceModel.XmlSerializerFormatAttribute(Style:=System.ServiceModel.OperationFormatStyle.Rpc, SupportFaults:=true, Use:=System.ServiceModel.OperationFormatUse.Encoded)>  _
        Function timbrar_cfdi_roma(ByVal username As String, ByVal password As String, ByVal rfc_emisor As String, ByVal tipo_comprobante As String, ByVal serie As String, ByVal folio As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_roma_result")> timbrar_cfdi_roma_result
        
        ''' <summary>
        ''' Task form of timbrar_cfdi_roma, taking the same seven strings in the same order.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="timbrar_cfdi_roma", ReplyAction:="*")>  _
        Function timbrar_cfdi_romaAsync(ByVal username As String, ByVal password As String, ByVal rfc_emisor As String, ByVal tipo_comprobante As String, ByVal serie As String, ByVal folio As String, ByVal sxml As String) As <System.ServiceModel.MessageParameterAttribute(Name:="timbrar_cfdi_roma_result")> System.Threading.Tasks.Task(Of timbrar_cfdi_roma_result)
    End Interface
    
End Namespace
