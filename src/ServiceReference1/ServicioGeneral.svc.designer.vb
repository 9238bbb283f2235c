Namespace ServiceReference1
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Descripcionporarticuloweb")>  _
    Partial Public Class Descripcionporarticuloweb
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        '''<summary>
        '''Comentarios sobre el resumen de Descripcion.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Descripcion() As String
            Get
                Return Me.DescripcionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DescripcionField, value) <> true) Then
                    Me.DescripcionField = value
                    Me.RaisePropertyChanged("Descripcion")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Generaciondesaldoimpreso")>  _
    Partial Public Class Generaciondesaldoimpreso
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ArchivopdfField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private archivobyteField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private archivostringbase64Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private rutacompletapdfField As String
        
        '''<summary>
        '''Comentarios sobre el resumen de Archivopdf.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Archivopdf() As String
            Get
                Return Me.ArchivopdfField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ArchivopdfField, value) <> true) Then
                    Me.ArchivopdfField = value
                    Me.RaisePropertyChanged("Archivopdf")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de archivobyte.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property archivobyte() As Byte()
            Get
                Return Me.archivobyteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.archivobyteField, value) <> true) Then
                    Me.archivobyteField = value
                    Me.RaisePropertyChanged("archivobyte")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de archivostringbase64.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property archivostringbase64() As String
            Get
                Return Me.archivostringbase64Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.archivostringbase64Field, value) <> true) Then
                    Me.archivostringbase64Field = value
                    Me.RaisePropertyChanged("archivostringbase64")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de rutacompletapdf.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property rutacompletapdf() As String
            Get
                Return Me.rutacompletapdfField
            End Get
            Set
                If (Object.ReferenceEquals(Me.rutacompletapdfField, value) <> true) Then
                    Me.rutacompletapdfField = value
                    Me.RaisePropertyChanged("rutacompletapdf")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Generaciondesaldoporcomprobante")>  _
    Partial Public Class Generaciondesaldoporcomprobante
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RespuestaField As Cabedocuenta
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Respuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Respuesta() As Cabedocuenta
            Get
                Return Me.RespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RespuestaField, value) <> true) Then
                    Me.RespuestaField = value
                    Me.RaisePropertyChanged("Respuesta")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Generaciondesaldoporsolicitud")>  _
    Partial Public Class Generaciondesaldoporsolicitud
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RespuestaField As Cabedocuenta
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Respuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Respuesta() As Cabedocuenta
            Get
                Return Me.RespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RespuestaField, value) <> true) Then
                    Me.RespuestaField = value
                    Me.RaisePropertyChanged("Respuesta")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Solicitudesxcliente")>  _
    Partial Public Class Solicitudesxcliente
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RespuestaField() As Solicitud
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Respuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Respuesta() As Solicitud()
            Get
                Return Me.RespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.RespuestaField, value) <> true) Then
                    Me.RespuestaField = value
                    Me.RaisePropertyChanged("Respuesta")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Generaciondesaldoimpresoopcion2")>  _
    Partial Public Class Generaciondesaldoimpresoopcion2
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ArchivopdfField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private archivobyteField() As Byte
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private archivostringbase64Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private rutacompletapdfField As String
        
        '''<summary>
        '''Comentarios sobre el resumen de Archivopdf.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Archivopdf() As String
            Get
                Return Me.ArchivopdfField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ArchivopdfField, value) <> true) Then
                    Me.ArchivopdfField = value
                    Me.RaisePropertyChanged("Archivopdf")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de archivobyte.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property archivobyte() As Byte()
            Get
                Return Me.archivobyteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.archivobyteField, value) <> true) Then
                    Me.archivobyteField = value
                    Me.RaisePropertyChanged("archivobyte")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de archivostringbase64.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property archivostringbase64() As String
            Get
                Return Me.archivostringbase64Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.archivostringbase64Field, value) <> true) Then
                    Me.archivostringbase64Field = value
                    Me.RaisePropertyChanged("archivostringbase64")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de rutacompletapdf.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property rutacompletapdf() As String
            Get
                Return Me.rutacompletapdfField
            End Get
            Set
                If (Object.ReferenceEquals(Me.rutacompletapdfField, value) <> true) Then
                    Me.rutacompletapdfField = value
                    Me.RaisePropertyChanged("rutacompletapdf")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Generaciondemodelosxsaldoenrecibo")>  _
    Partial Public Class Generaciondemodelosxsaldoenrecibo
        Inherits baserespuesta
        
        Private Cabecerok__BackingFieldField As Cabedocuenta
        
        Private ErrorRespuestak__BackingFieldField As String
        
        Private Estadok__BackingFieldField As Boolean
        
        Private detallek__BackingFieldField() As Pagoedocuentaopcion2
        
        '''<summary>
        '''Comentarios sobre el resumen de Cabecerok__BackingField.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="<Cabecero>k__BackingField", IsRequired:=true)>  _
        Public Property Cabecerok__BackingField() As Cabedocuenta
            Get
                Return Me.Cabecerok__BackingFieldField
            End Get
            Set
                If (Object.ReferenceEquals(Me.Cabecerok__BackingFieldField, value) <> true) Then
                    Me.Cabecerok__BackingFieldField = value
                    Me.RaisePropertyChanged("Cabecerok__BackingField")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuestak__BackingField.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="<ErrorRespuesta>k__BackingField", IsRequired:=true)>  _
        Public Property ErrorRespuestak__BackingField() As String
            Get
                Return Me.ErrorRespuestak__BackingFieldField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestak__BackingFieldField, value) <> true) Then
                    Me.ErrorRespuestak__BackingFieldField = value
                    Me.RaisePropertyChanged("ErrorRespuestak__BackingField")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estadok__BackingField.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="<Estado>k__BackingField", IsRequired:=true)>  _
        Public Property Estadok__BackingField() As Boolean
            Get
                Return Me.Estadok__BackingFieldField
            End Get
            Set
                If (Me.Estadok__BackingFieldField.Equals(value) <> true) Then
                    Me.Estadok__BackingFieldField = value
                    Me.RaisePropertyChanged("Estadok__BackingField")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de detallek__BackingField.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="<detalle>k__BackingField", IsRequired:=true)>  _
        Public Property detallek__BackingField() As Pagoedocuentaopcion2()
            Get
                Return Me.detallek__BackingFieldField
            End Get
            Set
                If (Object.ReferenceEquals(Me.detallek__BackingFieldField, value) <> true) Then
                    Me.detallek__BackingFieldField = value
                    Me.RaisePropertyChanged("detallek__BackingField")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/", Name:="Existenciaporzona")>  _
    Partial Public Class Existenciaporzona
        Inherits baserespuesta
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ErrorRespuestaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private QuantityField As Integer
        
        '''<summary>
        '''Comentarios sobre el resumen de ErrorRespuesta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ErrorRespuesta() As String
            Get
                Return Me.ErrorRespuestaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ErrorRespuestaField, value) <> true) Then
                    Me.ErrorRespuestaField = value
                    Me.RaisePropertyChanged("ErrorRespuesta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Boolean
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Quantity.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Quantity() As Integer
            Get
                Return Me.QuantityField
            End Get
            Set
                If (Me.QuantityField.Equals(value) <> true) Then
                    Me.QuantityField = value
                    Me.RaisePropertyChanged("Quantity")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/DrarotiaModelosWs", Name:="Cabedocuenta")>  _
    Partial Public Class Cabedocuenta
        Inherits Auditoria
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AlcorrienteField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CiudadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DireccionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechavencimientoField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdVentaField As UInteger
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdclienteField As UInteger
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImporterequeridoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LetraspagadasField As UInteger
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreclienteField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PorvencerField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SaldototalField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SolicitudField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TelefonosField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalcreditoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TotalpagadoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VencidocargosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VencidocreditoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private coloniaField As String
        
        '''<summary>
        '''Comentarios sobre el resumen de Alcorriente.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Alcorriente() As Decimal
            Get
                Return Me.AlcorrienteField
            End Get
            Set
                If (Me.AlcorrienteField.Equals(value) <> true) Then
                    Me.AlcorrienteField = value
                    Me.RaisePropertyChanged("Alcorriente")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Ciudad.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ciudad() As String
            Get
                Return Me.CiudadField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CiudadField, value) <> true) Then
                    Me.CiudadField = value
                    Me.RaisePropertyChanged("Ciudad")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Direccion.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Direccion() As String
            Get
                Return Me.DireccionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DireccionField, value) <> true) Then
                    Me.DireccionField = value
                    Me.RaisePropertyChanged("Direccion")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Estado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EstadoField, value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Fechavencimiento.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fechavencimiento() As Date
            Get
                Return Me.FechavencimientoField
            End Get
            Set
                If (Me.FechavencimientoField.Equals(value) <> true) Then
                    Me.FechavencimientoField = value
                    Me.RaisePropertyChanged("Fechavencimiento")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de IdVenta.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdVenta() As UInteger
            Get
                Return Me.IdVentaField
            End Get
            Set
                If (Me.IdVentaField.Equals(value) <> true) Then
                    Me.IdVentaField = value
                    Me.RaisePropertyChanged("IdVenta")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Idcliente.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Idcliente() As UInteger
            Get
                Return Me.IdclienteField
            End Get
            Set
                If (Me.IdclienteField.Equals(value) <> true) Then
                    Me.IdclienteField = value
                    Me.RaisePropertyChanged("Idcliente")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Importerequerido.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Importerequerido() As Decimal
            Get
                Return Me.ImporterequeridoField
            End Get
            Set
                If (Me.ImporterequeridoField.Equals(value) <> true) Then
                    Me.ImporterequeridoField = value
                    Me.RaisePropertyChanged("Importerequerido")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Letraspagadas.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Letraspagadas() As UInteger
            Get
                Return Me.LetraspagadasField
            End Get
            Set
                If (Me.LetraspagadasField.Equals(value) <> true) Then
                    Me.LetraspagadasField = value
                    Me.RaisePropertyChanged("Letraspagadas")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Nombrecliente.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Nombrecliente() As String
            Get
                Return Me.NombreclienteField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreclienteField, value) <> true) Then
                    Me.NombreclienteField = value
                    Me.RaisePropertyChanged("Nombrecliente")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Porvencer.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Porvencer() As Decimal
            Get
                Return Me.PorvencerField
            End Get
            Set
                If (Me.PorvencerField.Equals(value) <> true) Then
                    Me.PorvencerField = value
                    Me.RaisePropertyChanged("Porvencer")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Saldototal.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Saldototal() As Decimal
            Get
                Return Me.SaldototalField
            End Get
            Set
                If (Me.SaldototalField.Equals(value) <> true) Then
                    Me.SaldototalField = value
                    Me.RaisePropertyChanged("Saldototal")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Solicitud.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Solicitud() As String
            Get
                Return Me.SolicitudField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SolicitudField, value) <> true) Then
                    Me.SolicitudField = value
                    Me.RaisePropertyChanged("Solicitud")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Telefonos.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Telefonos() As String
            Get
                Return Me.TelefonosField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TelefonosField, value) <> true) Then
                    Me.TelefonosField = value
                    Me.RaisePropertyChanged("Telefonos")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Totalcredito.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Totalcredito() As Decimal
            Get
                Return Me.TotalcreditoField
            End Get
            Set
                If (Me.TotalcreditoField.Equals(value) <> true) Then
                    Me.TotalcreditoField = value
                    Me.RaisePropertyChanged("Totalcredito")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Totalpagado.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Totalpagado() As Decimal
            Get
                Return Me.TotalpagadoField
            End Get
            Set
                If (Me.TotalpagadoField.Equals(value) <> true) Then
                    Me.TotalpagadoField = value
                    Me.RaisePropertyChanged("Totalpagado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Vencidocargos.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Vencidocargos() As Decimal
            Get
                Return Me.VencidocargosField
            End Get
            Set
                If (Me.VencidocargosField.Equals(value) <> true) Then
                    Me.VencidocargosField = value
                    Me.RaisePropertyChanged("Vencidocargos")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de Vencidocredito.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Vencidocredito() As Decimal
            Get
                Return Me.VencidocreditoField
            End Get
            Set
                If (Me.VencidocreditoField.Equals(value) <> true) Then
                    Me.VencidocreditoField = value
                    Me.RaisePropertyChanged("Vencidocredito")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Comentarios sobre el resumen de colonia.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property colonia() As String
            Get
                Return Me.coloniaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.coloniaField, value) <> true) Then
                    Me.coloniaField = value
                    Me.RaisePropertyChanged("colonia")
                End If
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/Zeion.Entities", Name:="Entity"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Entidad)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Basico)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Auditoria)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Solicitud)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Pagoedocuentaopcion2)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Cabedocuenta))>  _
    Partial Public Class Entity
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/Nyx.Entities", Name:="Entidad"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Basico)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Auditoria)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Solicitud)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Pagoedocuentaopcion2)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Cabedocuenta))>  _
    Partial Public Class Entidad
        Inherits Entity
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/Nyx.Entities", Name:="Basico"),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Auditoria)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Solicitud)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Pagoedocuentaopcion2)),  _
     System.Runtime.Serialization.KnownTypeAttribute(GetType(Cabedocuenta))>  _
    Partial Public Class Basico
        Inherits Entidad
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As UInteger
        
        '''<summary>
        '''Comentarios sobre el resumen de Id.
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As UInteger
            Get
                Return Me.IdField
            End Get
            Set
                If (Me.IdField.Equals(value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
    End Class
End Namespace
