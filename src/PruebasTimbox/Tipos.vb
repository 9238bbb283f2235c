Namespace PruebasTimbox

    ''' <summary>
    ''' Reply and argument types of the test stamping endpoint. The two
    ''' timbrar results carry the xml string of their neighbours; nothing calls the other
    ''' operations, so their types hold only what the compiler needs.
    ''' </summary>

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class timbrar_cfdi_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Backing store for xml; within this class, only the property below reads or writes it.
        ''' </summary>
        Private xmlField As String

        ''' <summary>
        ''' SoapElementAttribute takes effect only when the type is mapped for SOAP encoding, and
        ''' there IsNullable True sends a Nothing xml as an element marked nil instead of dropping
        ''' it.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                ' The field is stored before the event is raised, so handlers that read xml see
                ' the new text; the event fires on every set, even when the value is unchanged.
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected, so a derived class can raise the event for its own properties; RaiseEvent
        ''' does nothing when no handler is attached.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class timbrar_cfdi_roma_result
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Repeats timbrar_cfdi_result member for member, so a change made to one type does not
        ''' carry over to the other.
        ''' </summary>
        Private xmlField As String

        <System.Xml.Serialization.SoapElementAttribute(IsNullable:=true)>  _
        Public Property xml() As String
            Get
                Return Me.xmlField
            End Get
            Set
                Me.xmlField = value
                Me.RaisePropertyChanged("xml")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' This type and all those below declare no members, so each instance has no content and
    ''' carries only its urn:WashOut SOAP type namespace.
    ''' </summary>
    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class recuperar
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class external_id
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class parametros_acuse
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class buscar_cfdis_result
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class buscar_acuse_recepcion_result
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class recuperar_comprobante_result
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class recuperar_comprobante_referencia
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class obtener_consumo_result
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class consulta_rfc_result
    End Class

    <System.Serializable(),  _
     Global.System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:WashOut")>  _
    Public Class consulta_lco_result
    End Class

End Namespace
