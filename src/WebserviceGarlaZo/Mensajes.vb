Namespace WebserviceGarlaZo

    ''' <summary>
    ''' Wrapped message types of WSNyxGarlaZoSoap. Nothing
    ''' calls this service, so they carry no body members.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="wsInformacionOriginacion", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class wsInformacionOriginacionRequest
    End Class

    ''' <summary>
    ''' IsWrapped puts the body inside one element named by WrapperName in the given
    ''' WrapperNamespace; each request uses the bare operation name, and each response adds
    ''' Response.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="wsInformacionOriginacionResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class wsInformacionOriginacionResponse
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="wsInformacionFacturacion", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class wsInformacionFacturacionRequest
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="wsInformacionFacturacionResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class wsInformacionFacturacionResponse
    End Class

    ''' <summary>
    ''' WSAddPago and WSReversoPago follow the same request and response naming as the two
    ''' information operations above.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="WSAddPago", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class WSAddPagoRequest
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="WSAddPagoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class WSAddPagoResponse
    End Class

    <System.ServiceModel.MessageContractAttribute(WrapperName:="WSReversoPago", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class WSReversoPagoRequest
    End Class

    ''' <summary>
    ''' With no body members, every wrapper here is sent and read as an empty element.
    ''' </summary>
    <System.ServiceModel.MessageContractAttribute(WrapperName:="WSReversoPagoResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class WSReversoPagoResponse
    End Class

End Namespace
