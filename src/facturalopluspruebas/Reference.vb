' Gives the program a typed WCF client for a remote service whose operations take an apikey plus
' further strings or a number and return reply objects carrying code, message and data text. Each
' client method hands its arguments unchanged to the channel supplied by ClientBase and returns
' whatever that channel returns, once in a blocking form and once as a Task. The reply classes in
' the second namespace are what those calls hand back, and every property setter on them raises
' PropertyChanged. A caller builds the client from configuration or from an explicit binding and
' address, makes any number of calls over the one channel the client owns, then closes it, or
' aborts it once it has faulted.
Namespace facturalopluspruebas
    
    ''' <summary>
    ''' Step Into in a debugger passes over the members of this class, so stepping from calling code
    ''' does not stop in these one-line forwards. The client keeps the state of a single
    ''' communication object: once that object faults, further calls fail and a new client must be
    ''' built; Close on a faulted client throws, so Abort is the way out in that state.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class ServicioTimbradoWSPortTypeClient
        Inherits System.ServiceModel.ClientBase(Of LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType)
        Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType
        
        ''' <summary>
        ''' Reads the endpoint for this contract from the application configuration. If the
        ''' configuration holds no endpoint for the contract, or more than one, this constructor
        ''' throws InvalidOperationException; use the named-endpoint overload in the second case.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks the configured endpoint whose name attribute equals endpointConfigurationName.
        ''' This is the way to choose between endpoints when the configuration lists several for the
        ''' same contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the binding and behaviors of the named configuration entry but sends to
        ''' remoteAddress instead of the configured address. One configuration entry can thereby be
        ''' pointed at another host chosen at run time.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but an EndpointAddress can also carry an identity and
        ''' address headers along with the URI.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Uses the binding and address exactly as given and reads nothing from configuration. This
        ''' suits code that builds its endpoint at run time or has no configuration file.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Returns a RespuestaConsultarCFDI; consultarCFDI and its Async twin are the only members
        ''' of this client returning that type.
        ''' </summary>
        Public Function consultarCFDI(ByVal apikey As String, ByVal uuid As String) As LanleVio.facturaloplus.RespuestaConsultarCFDI Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarCFDI
            ' The first access to Channel creates and opens the channel from the current Endpoint
            ' and ClientCredentials, so changes to those must come before the first call. No
            ' argument is checked here: Nothing or empty strings go to the service as they are.
            Return MyBase.Channel.consultarCFDI(apikey, uuid)
        End Function
        
        ''' <summary>
        ''' The Task comes straight from the channel and is not awaited in this method, so the
        ''' result arrives only when the caller awaits it. The Async form and the blocking form use
        ''' the same channel of this client.
        ''' </summary>
        Public Function consultarCFDIAsync(ByVal apikey As String, ByVal uuid As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaConsultarCFDI) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarCFDIAsync
            Return MyBase.Channel.consultarCFDIAsync(apikey, uuid)
        End Function
        
        ''' <summary>
        ''' Thirteen blocking methods in this client return RespuestaTimbrado: timbrar, timbrar3,
        ''' timbrarTFD, timbrarConSello, the three JSON forms, the three TXT forms and the three
        ''' Retencion forms that stamp. Code that keeps these replies cannot tell from the type
        ''' which operation produced one.
        ''' </summary>
        Public Function timbrar(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrar
            Return MyBase.Channel.timbrar(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Task-returning form of timbrar, with the same two arguments in the same order.
        ''' </summary>
        Public Function timbrarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarAsync
            Return MyBase.Channel.timbrarAsync(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Has the same signature and reply type as timbrar. Passing the same arguments to either
        ''' method compiles, and the only difference this client makes between them is which channel
        ''' method it calls.
        ''' </summary>
        Public Function timbrar3(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrar3
            Return MyBase.Channel.timbrar3(apikey, xmlCFDI)
        End Function
        
        Public Function timbrar3Async(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrar3Async
            Return MyBase.Channel.timbrar3Async(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Same two-string shape as timbrar. xmlCFDI is sent as given; the client neither parses
        ''' nor checks the XML.
        ''' </summary>
        Public Function timbrarTFD(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTFD
            Return MyBase.Channel.timbrarTFD(apikey, xmlCFDI)
        End Function
        
        Public Function timbrarTFDAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTFDAsync
            Return MyBase.Channel.timbrarTFDAsync(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Adds keyPEM as a third string. The client applies no encoding or checks to it, so
        ''' whatever text the caller passes is what the service receives.
        ''' </summary>
        Public Function timbrarConSello(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarConSello
            Return MyBase.Channel.timbrarConSello(apikey, xmlCFDI, keyPEM)
        End Function
        
        Public Function timbrarConSelloAsync(ByVal apikey As String, ByVal xmlCFDI As String, ByVal keyPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarConSelloAsync
            Return MyBase.Channel.timbrarConSelloAsync(apikey, xmlCFDI, keyPEM)
        End Function
        
        ''' <summary>
        ''' Argument order is apikey, jsonB64, keyPEM, cerPEM. All four are strings, so swapping
        ''' keyPEM and cerPEM still compiles and sends the values in the wrong positions. None of
        ''' the strings is encoded or read by this client.
        ''' </summary>
        Public Function timbrarJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarJSON
            Return MyBase.Channel.timbrarJSON(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarJSONAsync
            Return MyBase.Channel.timbrarJSONAsync(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' Adds plantilla as a fifth string after cerPEM. Apart from that it has the same shape as
        ''' timbrarJSON, so an extra argument is the only thing separating calls to the two.
        ''' </summary>
        Public Function timbrarJSON2(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarJSON2
            Return MyBase.Channel.timbrarJSON2(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        Public Function timbrarJSON2Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarJSON2Async
            Return MyBase.Channel.timbrarJSON2Async(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        ''' <summary>
        ''' Same signature as timbrarJSON, so the two differ only in which channel method is
        ''' invoked.
        ''' </summary>
        Public Function timbrarJSON3(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarJSON3
            Return MyBase.Channel.timbrarJSON3(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarJSON3Async(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarJSON3Async
            Return MyBase.Channel.timbrarJSON3Async(apikey, jsonB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' Takes txtB64 where the JSON forms take jsonB64; the order apikey, text, keyPEM, cerPEM
        ''' is otherwise the same.
        ''' </summary>
        Public Function timbrarTXT(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTXT
            Return MyBase.Channel.timbrarTXT(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarTXTAsync(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTXTAsync
            Return MyBase.Channel.timbrarTXTAsync(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' Six strings in the order apikey, txtB64, keyPEM, cerPEM, plantilla, logoB64. All are
        ''' positional strings, so a caller passing plantilla and logoB64 the wrong way round gets
        ''' no compile error.
        ''' </summary>
        Public Function timbrarTXT2(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String, ByVal logoB64 As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTXT2
            Return MyBase.Channel.timbrarTXT2(apikey, txtB64, keyPEM, cerPEM, plantilla, logoB64)
        End Function
        
        Public Function timbrarTXT2Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String, ByVal logoB64 As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTXT2Async
            Return MyBase.Channel.timbrarTXT2Async(apikey, txtB64, keyPEM, cerPEM, plantilla, logoB64)
        End Function
        
        ''' <summary>
        ''' Same signature as timbrarTXT; only the channel method called differs.
        ''' </summary>
        Public Function timbrarTXT3(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTXT3
            Return MyBase.Channel.timbrarTXT3(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        Public Function timbrarTXT3Async(ByVal apikey As String, ByVal txtB64 As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarTXT3Async
            Return MyBase.Channel.timbrarTXT3Async(apikey, txtB64, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' total is a Double, which the XML serializer writes in invariant form whatever the thread
        ''' culture: 1160.5 goes out as 1160.5, never 1160,5. A Decimal amount must be converted
        ''' first, for example CDbl(1160.50D). The argument order is apikey, keyCSD, cerCSD,
        ''' passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion.
        ''' </summary>
        Public Function cancelar(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelar
            Return MyBase.Channel.cancelar(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelarAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarAsync
            Return MyBase.Channel.cancelarAsync(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' Same ten arguments and reply type as cancelar; only the channel method called differs.
        ''' </summary>
        Public Function cancelar2(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelar2
            Return MyBase.Channel.cancelar2(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelar2Async(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelar2Async
            Return MyBase.Channel.cancelar2Async(apikey, keyCSD, cerCSD, passCSD, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' filePFX is a String, and this client opens no file. Whatever string is passed goes to
        ''' the service unchanged, so the caller must hand over the content in the form the service
        ''' expects. The order after passPFX matches cancelar from uuid onward.
        ''' </summary>
        Public Function cancelarPFX(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarPFX
            Return MyBase.Channel.cancelarPFX(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelarPFXAsync(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarPFXAsync
            Return MyBase.Channel.cancelarPFXAsync(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' Same nine arguments as cancelarPFX; only the channel method called differs.
        ''' </summary>
        Public Function cancelarPFX2(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarPFX2
            Return MyBase.Channel.cancelarPFX2(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        Public Function cancelarPFX2Async(ByVal apikey As String, ByVal filePFX As String, ByVal passPFX As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As Double, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarPFX2Async
            Return MyBase.Channel.cancelarPFX2Async(apikey, filePFX, passPFX, uuid, rfcEmisor, rfcReceptor, total, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' Here total is a String, unlike the Double in the cancel methods, so its text is sent as
        ''' the caller formatted it. Formatting with the current culture could produce 1160,50 where
        ''' the cancel methods would send 1160.5.
        ''' </summary>
        Public Function consultarEstadoSAT(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As LanleVio.facturaloplus.RespuestaEstatusSAT Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarEstadoSAT
            Return MyBase.Channel.consultarEstadoSAT(apikey, uuid, rfcEmisor, rfcReceptor, total)
        End Function
        
        Public Function consultarEstadoSATAsync(ByVal apikey As String, ByVal uuid As String, ByVal rfcEmisor As String, ByVal rfcReceptor As String, ByVal total As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaEstatusSAT) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarEstadoSATAsync
            Return MyBase.Channel.consultarEstadoSATAsync(apikey, uuid, rfcEmisor, rfcReceptor, total)
        End Function
        
        ''' <summary>
        ''' Takes only apikey, which makes it the one call in this client needing no document, key,
        ''' certificate or uuid.
        ''' </summary>
        Public Function consultarCreditosDisponibles(ByVal apikey As String) As LanleVio.facturaloplus.RespuestaCreditos Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarCreditosDisponibles
            Return MyBase.Channel.consultarCreditosDisponibles(apikey)
        End Function
        
        Public Function consultarCreditosDisponiblesAsync(ByVal apikey As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCreditos) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarCreditosDisponiblesAsync
            Return MyBase.Channel.consultarCreditosDisponiblesAsync(apikey)
        End Function
        
        ''' <summary>
        ''' Order is apikey, keyPEM, cerPEM, uuid, rfcEmisor; the key and certificate come before
        ''' the uuid, the reverse of the cancel methods, where credentials lead as well but uuid
        ''' follows passCSD.
        ''' </summary>
        Public Function consultarCfdisRelacionados(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As LanleVio.facturaloplus.RespuestaRelacionados Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarCfdisRelacionados
            Return MyBase.Channel.consultarCfdisRelacionados(apikey, keyPEM, cerPEM, uuid, rfcEmisor)
        End Function
        
        Public Function consultarCfdisRelacionadosAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal rfcEmisor As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaRelacionados) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarCfdisRelacionadosAsync
            Return MyBase.Channel.consultarCfdisRelacionadosAsync(apikey, keyPEM, cerPEM, uuid, rfcEmisor)
        End Function
        
        ''' <summary>
        ''' Needs only the key and certificate strings besides apikey, and returns
        ''' RespuestaPendientes.
        ''' </summary>
        Public Function consultarAutorizacionesPendientes(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As LanleVio.facturaloplus.RespuestaPendientes Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarAutorizacionesPendientes
            Return MyBase.Channel.consultarAutorizacionesPendientes(apikey, keyPEM, cerPEM)
        End Function
        
        Public Function consultarAutorizacionesPendientesAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaPendientes) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.consultarAutorizacionesPendientesAsync
            Return MyBase.Channel.consultarAutorizacionesPendientesAsync(apikey, keyPEM, cerPEM)
        End Function
        
        ''' <summary>
        ''' respuesta is free text as far as this client goes. Which values the service accepts is
        ''' decided remotely, and nothing here checks them.
        ''' </summary>
        Public Function autorizarCancelacion(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As LanleVio.facturaloplus.RespuestaAutorizar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.autorizarCancelacion
            Return MyBase.Channel.autorizarCancelacion(apikey, keyPEM, cerPEM, uuid, respuesta)
        End Function
        
        Public Function autorizarCancelacionAsync(ByVal apikey As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal uuid As String, ByVal respuesta As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaAutorizar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.autorizarCancelacionAsync
            Return MyBase.Channel.autorizarCancelacionAsync(apikey, keyPEM, cerPEM, uuid, respuesta)
        End Function
        
        ''' <summary>
        ''' The document parameter is named xml here, not xmlCFDI, but it is forwarded the same way
        ''' as in timbrar.
        ''' </summary>
        Public Function timbrarRetencion(ByVal apikey As String, ByVal xml As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarRetencion
            Return MyBase.Channel.timbrarRetencion(apikey, xml)
        End Function
        
        Public Function timbrarRetencionAsync(ByVal apikey As String, ByVal xml As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarRetencionAsync
            Return MyBase.Channel.timbrarRetencionAsync(apikey, xml)
        End Function
        
        ''' <summary>
        ''' Same two-string shape as timbrarRetencion; only the channel method called differs.
        ''' </summary>
        Public Function timbrarRetencionTFD(ByVal apikey As String, ByVal xml As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarRetencionTFD
            Return MyBase.Channel.timbrarRetencionTFD(apikey, xml)
        End Function
        
        Public Function timbrarRetencionTFDAsync(ByVal apikey As String, ByVal xml As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarRetencionTFDAsync
            Return MyBase.Channel.timbrarRetencionTFDAsync(apikey, xml)
        End Function
        
        ''' <summary>
        ''' Same five-string order as timbrarJSON2: apikey, jsonB64, keyPEM, cerPEM, plantilla.
        ''' </summary>
        Public Function timbrarRetencionJSON(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As LanleVio.facturaloplus.RespuestaTimbrado Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarRetencionJSON
            Return MyBase.Channel.timbrarRetencionJSON(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        Public Function timbrarRetencionJSONAsync(ByVal apikey As String, ByVal jsonB64 As String, ByVal keyPEM As String, ByVal cerPEM As String, ByVal plantilla As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbrado) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarRetencionJSONAsync
            Return MyBase.Channel.timbrarRetencionJSONAsync(apikey, jsonB64, keyPEM, cerPEM, plantilla)
        End Function
        
        ''' <summary>
        ''' Note that rfcEmisor comes before uuid here, while cancelar takes uuid before rfcEmisor.
        ''' Code adapted from a cancelar call that keeps the old order still compiles but sends the
        ''' two strings swapped. This method has no rfcReceptor or total.
        ''' </summary>
        Public Function cancelarRetencionCSD(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarRetencionCSD
            Return MyBase.Channel.cancelarRetencionCSD(apikey, keyCSD, cerCSD, passCSD, rfcEmisor, uuid, motivo, folioSustitucion)
        End Function
        
        Public Function cancelarRetencionCSDAsync(ByVal apikey As String, ByVal keyCSD As String, ByVal cerCSD As String, ByVal passCSD As String, ByVal rfcEmisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folioSustitucion As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarRetencionCSDAsync
            Return MyBase.Channel.cancelarRetencionCSDAsync(apikey, keyCSD, cerCSD, passCSD, rfcEmisor, uuid, motivo, folioSustitucion)
        End Function
        
        ''' <summary>
        ''' The only operation in this client returning RespuestaTimbradoSP rather than
        ''' RespuestaTimbrado.
        ''' </summary>
        Public Function timbrarSP(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaTimbradoSP Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarSP
            Return MyBase.Channel.timbrarSP(apikey, xmlCFDI)
        End Function
        
        Public Function timbrarSPAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaTimbradoSP) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.timbrarSPAsync
            Return MyBase.Channel.timbrarSPAsync(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Takes no key, certificate or password, only apikey, rfcEmisor and uuid in that order.
        ''' </summary>
        Public Function cancelarSP(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As LanleVio.facturaloplus.RespuestaCancelar Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarSP
            Return MyBase.Channel.cancelarSP(apikey, rfcEmisor, uuid)
        End Function
        
        Public Function cancelarSPAsync(ByVal apikey As String, ByVal rfcEmisor As String, ByVal uuid As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaCancelar) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.cancelarSPAsync
            Return MyBase.Channel.cancelarSPAsync(apikey, rfcEmisor, uuid)
        End Function
        
        ''' <summary>
        ''' Returns RespuestaValidacion; validar and validarAsync are the only members returning it.
        ''' </summary>
        Public Function validar(ByVal apikey As String, ByVal xmlCFDI As String) As LanleVio.facturaloplus.RespuestaValidacion Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.validar
            Return MyBase.Channel.validar(apikey, xmlCFDI)
        End Function
        
        ''' <summary>
        ''' Task-returning form of validar over the same channel.
        ''' </summary>
        Public Function validarAsync(ByVal apikey As String, ByVal xmlCFDI As String) As System.Threading.Tasks.Task(Of LanleVio.facturaloplus.RespuestaValidacion) Implements LanleVio.facturalopluspruebas.ServicioTimbradoWSPortType.validarAsync
            Return MyBase.Channel.validarAsync(apikey, xmlCFDI)
        End Function
    End Class
End Namespace

Namespace facturaloplus
    
    ''' <summary>
    ''' This reply type lives in LanleVio.facturaloplus. The client above returns these same
    ''' types, shared by both endpoints of the service. The SoapType namespace urn:ws_api
    ''' is the type namespace the serializer uses for this class in SOAP-encoded messages.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ws_api")>  _
    Public Class RespuestaConsultarCFDI
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Backing store for code. It stays Nothing when a reply carries no value for it, so
        ''' callers should test for Nothing before comparing. The value is text, so any numeric
        ''' check needs parsing first.
        ''' </summary>
        Private codeField As String
        
        ''' <summary>
        ''' Backing store for message; Nothing until set.
        ''' </summary>
        Private messageField As String
        
        ''' <summary>
        ''' Backing store for data, the third of the three strings the reply holds. Nothing until
        ''' set.
        ''' </summary>
        Private dataField As String
        
        '''<remarks/>
        Public Property code() As String
            Get
                ' The getter returns the field directly, with no defaulting, so a missing value
                ' reads as Nothing.
                Return Me.codeField
            End Get
            Set
                ' The field is stored before the event is raised, so a handler reading code inside
                ' PropertyChanged sees the new value.
                Me.codeField = value
                ' This runs on every assignment, even when the new value equals the old one. The
                ' string must match the property name exactly: renaming the property without
                ' changing it leaves bindings listening for a name that never fires. The
                ' serializer also takes the wire name from the member name, so a rename changes
                ' the mapping as well.
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        '''<remarks/>
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                ' Same ordering as code: the field is stored first, then the event is raised with
                ' the literal name message.
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        '''<remarks/>
        Public Property data() As String
            Get
                Return Me.dataField
            End Get
            Set
                Me.dataField = value
                ' Same as the other setters: raised unconditionally after storing, with the
                ' literal name data.
                Me.RaisePropertyChanged("data")
            End Set
        End Property
        
        ''' <summary>
        ''' Starts with no handlers; the serializer creates instances without attaching any.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so that a derived class can raise the event for properties of its own.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' With no handler attached, RaiseEvent does nothing. Handlers run synchronously on the
            ' thread doing the set, and an exception thrown by a handler propagates out of the
            ' property setter.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ws_api")>  _
    Public Class RespuestaValidacion
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' RespuestaValidacion has the same three strings and event as RespuestaConsultarCFDI but
        ''' no shared base or interface besides INotifyPropertyChanged. Code handling several reply
        ''' kinds therefore needs a branch per type to read code, message or data.
        ''' </summary>
        Private codeField As String
        
        Private messageField As String
        
        Private dataField As String
        
        '''<remarks/>
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                ' Raised after the store on every set, even an unchanged one, just as in the other
                ' reply classes.
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        '''<remarks/>
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        '''<remarks/>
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
            ' No-op without subscribers; otherwise handlers run inline on the setting thread.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ws_api")>  _
    Public Class RespuestaTimbradoSP
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' RespuestaTimbradoSP is returned only by timbrarSP and timbrarSPAsync. It is a distinct
        ''' type from RespuestaTimbrado, so code written for the other stamping replies does not
        ''' accept it.
        ''' </summary>
        Private codeField As String
        
        Private messageField As String
        
        Private dataField As String
        
        '''<remarks/>
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                ' The literal must stay equal to the property name for bindings to react.
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        '''<remarks/>
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        '''<remarks/>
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
            ' Runs handlers synchronously; with none attached it does nothing.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ws_api")>  _
    Public Class RespuestaAutorizar
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' RespuestaAutorizar is returned only by autorizarCancelacion and its Async form. Its
        ''' fields start as Nothing and keep that value for any part the reply leaves out.
        ''' </summary>
        Private codeField As String
        
        Private messageField As String
        
        Private dataField As String
        
        '''<remarks/>
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                ' Raised after storing, whether or not the value changed.
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        '''<remarks/>
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        '''<remarks/>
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
            ' With no handler attached, nothing happens; otherwise the handler runs inline on the
            ' setter's thread.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ws_api")>  _
    Public Class RespuestaPendientes
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' RespuestaPendientes is returned only by consultarAutorizacionesPendientes and its Async
        ''' form. Like the other replies, its result arrives as plain text in data, and this class
        ''' does no parsing of it.
        ''' </summary>
        Private codeField As String
        
        Private messageField As String
        
        Private dataField As String
        
        '''<remarks/>
        Public Property code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
                ' Raised after storing, whether or not the value changed; the literal must match
                ' the property name.
                Me.RaisePropertyChanged("code")
            End Set
        End Property
        
        '''<remarks/>
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
                Me.RaisePropertyChanged("message")
            End Set
        End Property
        
        '''<remarks/>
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
            ' No-op without subscribers; an exception from a handler escapes through the setter
            ' that triggered it.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
