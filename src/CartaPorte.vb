Imports System.Xml.Serialization
Imports System.ComponentModel

' xsd-style classes of the Carta Porte 3.1 complement (http://www.sat.gob.mx/CartaPorte31) that
' CartaPorteMercancias.vb does not hold, only the members the transfer builders use, in CartaPorte31.xsd order.

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
<XmlRoot([Namespace]:="http://www.sat.gob.mx/CartaPorte31", IsNullable:=False)>
Public Class CartaPorte

    ''' <summary>The first child: the readers take Ubicaciones by position.</summary>
    <XmlArrayItem("Ubicacion", IsNullable:=False)>
    Public Property Ubicaciones() As CartaPorteUbicacion()

    ''' <summary>
    ''' XmlSerializer writes child elements in declaration order, so moving this property changes
    ''' where Mercancias lands between Ubicaciones and FiguraTransporte.
    ''' </summary>
    Public Property Mercancias() As CartaPorteMercancias

    ''' <summary>
    ''' Serialized as one FiguraTransporte wrapper holding one TiposFigura element per array entry.
    ''' </summary>
    <XmlArrayItem("TiposFigura", IsNullable:=False)>
    Public Property FiguraTransporte() As CartaPorteTiposFigura()

    ''' <summary>
    ''' The initializer sets the version on each new instance, so callers need not assign it.
    ''' </summary>
    <XmlAttribute()>
    Public Property Version() As String = "3.1"

    <XmlAttribute()>
    Public Property IdCCP() As String

    ''' <summary>
    ''' This attribute has no Specified flag, so it is always written; left unset it holds 0, the
    ''' first member, and goes out as "Sí".
    ''' </summary>
    <XmlAttribute()>
    Public Property TranspInternac() As CartaPorteTranspInternac

    <XmlAttribute()>
    Public Property TotalDistRec() As Decimal

    ''' <summary>
    ''' XmlSerializer writes TotalDistRec only when this flag is True; setting the distance alone
    ''' leaves the attribute out.
    ''' </summary>
    <XmlIgnore()>
    Public Property TotalDistRecSpecified() As Boolean
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteUbicacion

    Public Property Domicilio() As CartaPorteUbicacionDomicilio

    ''' <summary>
    ''' Always written; left unset it is Origen, the member with value 0.
    ''' </summary>
    <XmlAttribute()>
    Public Property TipoUbicacion() As CartaPorteUbicacionTipoUbicacion

    <XmlAttribute()>
    Public Property IDUbicacion() As String

    <XmlAttribute()>
    Public Property RFCRemitenteDestinatario() As String

    <XmlAttribute()>
    Public Property NombreRemitenteDestinatario() As String

    ''' <summary>
    ''' Written in xs:dateTime form; the DateTime Kind decides the suffix: an offset for Local, Z
    ''' for Utc, none for Unspecified.
    ''' </summary>
    <XmlAttribute()>
    Public Property FechaHoraSalidaLlegada() As Date

    <XmlAttribute()>
    Public Property DistanciaRecorrida() As Decimal

    ''' <summary>
    ''' Same rule as TotalDistRecSpecified: DistanciaRecorrida is written only while this flag is
    ''' True.
    ''' </summary>
    <XmlIgnore()>
    Public Property DistanciaRecorridaSpecified() As Boolean
End Class

''' <summary>All String: Pais gets "MEX" and the codes are written as given.</summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteUbicacionDomicilio

    ''' <summary>
    ''' Each String attribute of this class is omitted while Nothing and otherwise written exactly
    ''' as given, with no length or catalog check here.
    ''' </summary>
    <XmlAttribute()>
    Public Property Calle() As String

    <XmlAttribute()>
    Public Property NumeroExterior() As String

    <XmlAttribute()>
    Public Property Colonia() As String

    <XmlAttribute()>
    Public Property Localidad() As String

    <XmlAttribute()>
    Public Property Municipio() As String

    <XmlAttribute()>
    Public Property Estado() As String

    <XmlAttribute()>
    Public Property Pais() As String

    <XmlAttribute()>
    Public Property CodigoPostal() As String
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercancias

    ''' <summary>Unwrapped; Nothing slots left at the end of the array are not written.</summary>
    <XmlElement("Mercancia")>
    Public Property Mercancia() As CartaPorteMercanciasMercancia()

    ''' <summary>
    ''' Declared after Mercancia, so Autotransporte is written after all the Mercancia elements.
    ''' </summary>
    Public Property Autotransporte() As CartaPorteMercanciasAutotransporte

    ''' <summary>
    ''' PesoBrutoTotal and NumTotalMercancias have no Specified flag and are always written, as 0
    ''' when unset.
    ''' </summary>
    <XmlAttribute()>
    Public Property PesoBrutoTotal() As Decimal

    ''' <summary>
    ''' A String, so UnidadPeso is left out while Nothing.
    ''' </summary>
    <XmlAttribute()>
    Public Property UnidadPeso() As String

    <XmlAttribute()>
    Public Property NumTotalMercancias() As Integer
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteTiposFigura

    ''' <summary>
    ''' Item01 is the only member, so an unset TipoFigura (0) and an assigned one both write "01".
    ''' </summary>
    <XmlAttribute()>
    Public Property TipoFigura() As c_FiguraTransporte

    <XmlAttribute()>
    Public Property RFCFigura() As String

    <XmlAttribute()>
    Public Property NumLicencia() As String

    ''' <summary>
    ''' NombreFigura, like RFCFigura and NumLicencia, is omitted while Nothing.
    ''' </summary>
    <XmlAttribute()>
    Public Property NombreFigura() As String
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Enum CartaPorteTranspInternac
    ''' <summary>
    ''' Without XmlEnum, members are written by name, so this one goes out as "Sí" with its accent.
    ''' </summary>
    Sí
    No
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Enum CartaPorteUbicacionTipoUbicacion
    Origen
    Destino
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Enum CartaPorteMercanciasMercanciaMaterialPeligroso
    Sí
    No
End Enum

' Catalog enums (catCartaPorte). The last four are only declared by CartaPorteMercancias.vb members that stay
' unwritten (their Specified flags are never set).

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/CartaPorte")>
Public Enum c_FiguraTransporte
    ''' <summary>
    ''' XmlEnum maps the member to the catalog text "01" instead of its name.
    ''' </summary>
    <XmlEnum("01")> Item01
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/CartaPorte")>
Public Enum c_ConfigAutotransporte
    ''' <summary>
    ''' There is no XmlEnum here, so the name C2 itself is written.
    ''' </summary>
    C2
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/CartaPorte")>
Public Enum c_SectorCOFEPRIS
    <XmlEnum("01")> Item01
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/CartaPorte")>
Public Enum c_CondicionesEspeciales
    <XmlEnum("01")> Item01
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/CartaPorte")>
Public Enum c_TipoMateria
    <XmlEnum("01")> Item01
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/CartaPorte")>
Public Enum c_CveTransporte
    ''' <summary>
    ''' As with the other single-member catalog enums here, the default 0 is Item01, so the value
    ''' serializes as "01" even when never assigned.
    ''' </summary>
    <XmlEnum("01")> Item01
End Enum
