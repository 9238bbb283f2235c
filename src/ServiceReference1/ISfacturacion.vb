Option Strict On
Option Explicit On


Namespace ServiceReference1
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="ServiceReference1.ISfacturacion")>  _
    Public Interface ISfacturacion
        
        ''' <summary>
        ''' There is no XmlSerializerFormat here, so the default DataContractSerializer applies,
        ''' with document/literal wrapped messages. Parameter names become element names inside the
        ''' request wrapper, so renaming Vmodelo or idzona breaks the call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/Existenciaenlinea", ReplyAction:="http://tempuri.org/ISfacturacion/ExistenciaenlineaResponse")>  _
        Function Existenciaenlinea(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As Existenciaporzona
        
        ''' <summary>
        ''' Task-based twin of Existenciaenlinea. It carries the same Action and ReplyAction, so WCF
        ''' maps both methods to one operation and one message exchange. The Async suffix never
        ''' reaches the wire, and the awaited result is the same Existenciaporzona.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/Existenciaenlinea", ReplyAction:="http://tempuri.org/ISfacturacion/ExistenciaenlineaResponse")>  _
        Function ExistenciaenlineaAsync(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As System.Threading.Tasks.Task(Of Existenciaporzona)
        
        ''' <summary>
        ''' Takes exactly the parameters of Existenciaenlinea, Vmodelo and idzona, yet it is a
        ''' separate operation. Only the stockenlinea Action and the stockporzona reply type set it
        ''' apart, so a call made to the wrong one of the two still compiles.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/stockenlinea", ReplyAction:="http://tempuri.org/ISfacturacion/stockenlineaResponse")>  _
        Function stockenlinea(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As stockporzona
        
        ''' <summary>
        ''' Pairs with stockenlinea through the shared Action and ReplyAction, which must stay
        ''' identical to those of the synchronous method.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/stockenlinea", ReplyAction:="http://tempuri.org/ISfacturacion/stockenlineaResponse")>  _
        Function stockenlineaAsync(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idzona As Integer) As System.Threading.Tasks.Task(Of stockporzona)
        
        ''' <summary>
        ''' idprecio is an Integer like idzona. Both select a server-side entry and are not checked
        ''' on the client.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/preciopormodelo", ReplyAction:="http://tempuri.org/ISfacturacion/preciopormodeloResponse")>  _
        Function preciopormodelo(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idprecio As Integer) As Preciopormodelo
        
        ''' <summary>
        ''' Asynchronous form of preciopormodelo with the same idprecio argument. The Task completes
        ''' with the Preciopormodelo reply, or faults with the exception the synchronous call would
        ''' have thrown.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/preciopormodelo", ReplyAction:="http://tempuri.org/ISfacturacion/preciopormodeloResponse")>  _
        Function preciopormodeloAsync(ByVal username As String, ByVal userpassword As String, ByVal Vmodelo As String, ByVal idprecio As Integer) As System.Threading.Tasks.Task(Of Preciopormodelo)
        
        ''' <summary>
        ''' idarticulo and numero are both Integer. Swapping them at a call site still compiles, so
        ''' match the arguments by name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/descripcionporarticuloweb", ReplyAction:="http://tempuri.org/ISfacturacion/descripcionporarticulowebResponse")>  _
        Function descripcionporarticuloweb(ByVal username As String, ByVal userpassword As String, ByVal idarticulo As Integer, ByVal numero As Integer) As Descripcionporarticuloweb
        
        ''' <summary>
        ''' Same argument order as descripcionporarticuloweb: idarticulo first, numero second. Each
        ''' value is written into the request under its own parameter name, so both methods must
        ''' keep those names.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/descripcionporarticuloweb", ReplyAction:="http://tempuri.org/ISfacturacion/descripcionporarticulowebResponse")>  _
        Function descripcionporarticulowebAsync(ByVal username As String, ByVal userpassword As String, ByVal idarticulo As Integer, ByVal numero As Integer) As System.Threading.Tasks.Task(Of Descripcionporarticuloweb)
        
        ''' <summary>
        ''' generaciondesaldoimpreso, generaciondesaldoporsolicitud and
        ''' generaciondesaldoimpresoopcion2 share one signature. Only the Action tells the server
        ''' which one runs, so each Action must stay with its method.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoimpreso", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoimpresoResponse")>  _
        Function generaciondesaldoimpreso(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As Generaciondesaldoimpreso
        
        ''' <summary>
        ''' Async twin of generaciondesaldoimpreso. Solicitud is a String, so any text, including an
        ''' empty string, reaches the server without a client-side check.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoimpreso", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoimpresoResponse")>  _
        Function generaciondesaldoimpresoAsync(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As System.Threading.Tasks.Task(Of Generaciondesaldoimpreso)
        
        ''' <summary>
        ''' Folio is an Integer here, so a folio with non-digit characters cannot be passed. Serie
        ''' stays a String.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoporcomprobante", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoporcomprobanteResponse")>  _
        Function generaciondesaldoporcomprobante(ByVal username As String, ByVal userpassword As String, ByVal Serie As String, ByVal Folio As Integer) As Generaciondesaldoporcomprobante
        
        ''' <summary>
        ''' Task-based form of generaciondesaldoporcomprobante. Serie and Folio are also request
        ''' element names here, so if either is renamed, both methods must change together.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoporcomprobante", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoporcomprobanteResponse")>  _
        Function generaciondesaldoporcomprobanteAsync(ByVal username As String, ByVal userpassword As String, ByVal Serie As String, ByVal Folio As Integer) As System.Threading.Tasks.Task(Of Generaciondesaldoporcomprobante)
        
        ''' <summary>
        ''' Second of the three Solicitud-keyed operations. Its reply type,
        ''' Generaciondesaldoporsolicitud, differs from that of generaciondesaldoimpreso, so the
        ''' compiler keeps a result of one from being used as the other.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoporsolicitud", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoporsolicitudResponse")>  _
        Function generaciondesaldoporsolicitud(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As Generaciondesaldoporsolicitud
        
        ''' <summary>
        ''' Async twin of generaciondesaldoporsolicitud, bound to it by the identical Action and
        ''' ReplyAction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoporsolicitud", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoporsolicitudResponse")>  _
        Function generaciondesaldoporsolicitudAsync(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As System.Threading.Tasks.Task(Of Generaciondesaldoporsolicitud)
        
        ''' <summary>
        ''' Keyed by idcliente, an Integer and therefore a value type. An unset value is sent as 0,
        ''' never left out of the request.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/solicitudesxcliente", ReplyAction:="http://tempuri.org/ISfacturacion/solicitudesxclienteResponse")>  _
        Function solicitudesxcliente(ByVal username As String, ByVal userpassword As String, ByVal idcliente As Integer) As Solicitudesxcliente
        
        ''' <summary>
        ''' Task-based form of solicitudesxcliente. The awaited Solicitudesxcliente is the same
        ''' reply the blocking call returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/solicitudesxcliente", ReplyAction:="http://tempuri.org/ISfacturacion/solicitudesxclienteResponse")>  _
        Function solicitudesxclienteAsync(ByVal username As String, ByVal userpassword As String, ByVal idcliente As Integer) As System.Threading.Tasks.Task(Of Solicitudesxcliente)
        
        ''' <summary>
        ''' Its Action ends in opcion2, and its ReplyAction adds Response after that. The reply is
        ''' read into Generaciondesaldoimpresoopcion2, not Generaciondesaldoimpreso, even though the
        ''' request carries the same three values.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoimpresoopcion2", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoimpresoopcion2Response")>  _
        Function generaciondesaldoimpresoopcion2(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As Generaciondesaldoimpresoopcion2
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondesaldoimpresoopcion2", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondesaldoimpresoopcion2Response")>  _
        Function generaciondesaldoimpresoopcion2Async(ByVal username As String, ByVal userpassword As String, ByVal Solicitud As String) As System.Threading.Tasks.Task(Of Generaciondesaldoimpresoopcion2)
        
        ''' <summary>
        ''' Keyed by idventa alone, an Integer that is always sent.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondemodelosxsaldoenrecibo", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondemodelosxsaldoenreciboResponse")>  _
        Function generaciondemodelosxsaldoenrecibo(ByVal username As String, ByVal userpassword As String, ByVal idventa As Integer) As Generaciondemodelosxsaldoenrecibo
        
        ''' <summary>
        ''' Async form of generaciondemodelosxsaldoenrecibo, sharing its Action, ReplyAction and
        ''' idventa argument.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISfacturacion/generaciondemodelosxsaldoenrecibo", ReplyAction:="http://tempuri.org/ISfacturacion/generaciondemodelosxsaldoenreciboResponse")>  _
        Function generaciondemodelosxsaldoenreciboAsync(ByVal username As String, ByVal userpassword As String, ByVal idventa As Integer) As System.Threading.Tasks.Task(Of Generaciondemodelosxsaldoenrecibo)
    End Interface
    
End Namespace
