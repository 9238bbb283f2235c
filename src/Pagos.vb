Imports System.Xml.Serialization
Imports System.ComponentModel

' xsd-style classes of the Pagos 2.0 complement (http://www.sat.gob.mx/Pagos20), only the members
' the payment builders use, in the order of Pagos20.xsd.

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
<XmlRoot([Namespace]:="http://www.sat.gob.mx/Pagos20", IsNullable:=False)>
Public Class Pagos

    ''' <summary>Declared before Pago: the readers take the second child as the Pago.</summary>
    Public Property Totales() As PagosTotales

    ''' <summary>
    ''' Putting XmlElement on the array writes each item as its own Pago element straight under
    ''' Pagos, with no wrapper element, and reading gathers every Pago back into the array; a
    ''' Nothing array writes no Pago at all.
    ''' </summary>
    <XmlElement("Pago")>
    Public Property Pago() As PagosPago()

    ''' <summary>
    ''' The initializer gives every new Pagos the value 2.0, and with no DefaultValue attribute the
    ''' serializer writes it each time; only setting it to Nothing drops the attribute.
    ''' </summary>
    <XmlAttribute()>
    Public Property Version() As String = "2.0"
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosTotales

    <XmlAttribute()>
    Public Property TotalTrasladosBaseIVA16() As Decimal

    ''' <summary>
    ''' The serializer writes TotalTrasladosBaseIVA16 only while this flag is True, and sets it to
    ''' True when reading finds the attribute, so a base assigned without raising the flag is left
    ''' out.
    ''' </summary>
    <XmlIgnore()>
    Public Property TotalTrasladosBaseIVA16Specified() As Boolean

    <XmlAttribute()>
    Public Property TotalTrasladosImpuestoIVA16() As Decimal

    <XmlIgnore()>
    Public Property TotalTrasladosImpuestoIVA16Specified() As Boolean

    ''' <summary>
    ''' With no Specified companion, MontoTotalPagos is always written, even while it is still 0.
    ''' </summary>
    <XmlAttribute()>
    Public Property MontoTotalPagos() As Decimal
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosPago

    ''' <summary>
    ''' Same unwrapped pattern as Pago: each related document becomes a DoctoRelacionado element
    ''' directly inside this Pago.
    ''' </summary>
    <XmlElement("DoctoRelacionado")>
    Public Property DoctoRelacionado() As PagosPagoDoctoRelacionado()

    ''' <summary>
    ''' Untagged, so it becomes a child element named ImpuestosP, and a Nothing value leaves it out.
    ''' </summary>
    Public Property ImpuestosP() As PagosPagoImpuestosP

    ''' <summary>
    ''' Without a DataType the Date goes out as xs:dateTime in round-trip form, so the text follows
    ''' its Kind: Unspecified adds no offset, Local adds the machine's offset and Utc adds Z.
    ''' </summary>
    <XmlAttribute()>
    Public Property FechaPago() As Date

    ''' <summary>
    ''' The XmlEnum code goes into the attribute, not the member name; for example, Item03 is
    ''' written as 03.
    ''' </summary>
    <XmlAttribute()>
    Public Property FormaDePagoP() As c_FormaPagop

    ''' <summary>
    ''' MXN is the only member and also the enum's zero value, so an unset MonedaP is still written
    ''' as MXN.
    ''' </summary>
    <XmlAttribute()>
    Public Property MonedaP() As c_MonedaP

    <XmlAttribute()>
    Public Property TipoCambioP() As Decimal

    <XmlIgnore()>
    Public Property TipoCambioPSpecified() As Boolean

    <XmlAttribute()>
    Public Property Monto() As Decimal

    ''' <summary>
    ''' A string attribute left as Nothing is omitted, while an empty string still writes the
    ''' attribute with no value; the same holds for the four account attributes below.
    ''' </summary>
    <XmlAttribute()>
    Public Property NumOperacion() As String

    <XmlAttribute()>
    Public Property RfcEmisorCtaOrd() As String

    <XmlAttribute()>
    Public Property CtaOrdenante() As String

    <XmlAttribute()>
    Public Property RfcEmisorCtaBen() As String

    <XmlAttribute()>
    Public Property CtaBeneficiario() As String
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosPagoDoctoRelacionado

    Public Property ImpuestosDR() As PagosPagoDoctoRelacionadoImpuestosDR

    <XmlAttribute()>
    Public Property IdDocumento() As String

    <XmlAttribute()>
    Public Property Serie() As String

    <XmlAttribute()>
    Public Property Folio() As String

    ''' <summary>
    ''' Typed with c_Moneda rather than c_MonedaP, so this currency and the payment's MonedaP take
    ''' their values from separate enums.
    ''' </summary>
    <XmlAttribute()>
    Public Property MonedaDR() As c_Moneda

    <XmlAttribute()>
    Public Property EquivalenciaDR() As Decimal

    <XmlIgnore()>
    Public Property EquivalenciaDRSpecified() As Boolean

    ''' <summary>
    ''' Mapped to xs:integer but held as a String, so the text goes out as held and must already be
    ''' an integer literal such as 1.
    ''' </summary>
    <XmlAttribute(DataType:="integer")>
    Public Property NumParcialidad() As String

    ''' <summary>
    ''' A Decimal is written with the scale it carries, so 1500.50D goes out as 1500.50 and 1500.5D
    ''' as 1500.5; this amount and the next two have no Specified flag and are always written.
    ''' </summary>
    <XmlAttribute()>
    Public Property ImpSaldoAnt() As Decimal

    <XmlAttribute()>
    Public Property ImpPagado() As Decimal

    <XmlAttribute()>
    Public Property ImpSaldoInsoluto() As Decimal

    ''' <summary>
    ''' Item01 is the zero value, so an unset ObjetoImpDR is written as 01.
    ''' </summary>
    <XmlAttribute()>
    Public Property ObjetoImpDR() As c_ObjetoImpp
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosPagoDoctoRelacionadoImpuestosDR

    ''' <summary>
    ''' XmlArrayItem produces a TrasladosDR wrapper with one TrasladoDR per item; a Nothing array
    ''' omits the wrapper, and an empty one writes it with no children.
    ''' </summary>
    <XmlArrayItem("TrasladoDR", IsNullable:=False)>
    Public Property TrasladosDR() As PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR()
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosPagoDoctoRelacionadoImpuestosDRTrasladoDR

    <XmlAttribute()>
    Public Property BaseDR() As Decimal

    <XmlAttribute()>
    Public Property ImpuestoDR() As c_Impuestop

    ''' <summary>
    ''' Tasa is the only member, so TipoFactorDR is always written as Tasa.
    ''' </summary>
    <XmlAttribute()>
    Public Property TipoFactorDR() As c_TipoFactorp

    ''' <summary>
    ''' Written only while TasaOCuotaDRSpecified is True, and with its scale kept: 0.160000D gives
    ''' 0.160000, but 0.16D gives 0.16.
    ''' </summary>
    <XmlAttribute()>
    Public Property TasaOCuotaDR() As Decimal

    <XmlIgnore()>
    Public Property TasaOCuotaDRSpecified() As Boolean

    <XmlAttribute()>
    Public Property ImporteDR() As Decimal

    <XmlIgnore()>
    Public Property ImporteDRSpecified() As Boolean
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosPagoImpuestosP

    ''' <summary>
    ''' Same wrapper rule as TrasladosDR: one TrasladosP element holding a TrasladoP for each item.
    ''' </summary>
    <XmlArrayItem("TrasladoP", IsNullable:=False)>
    Public Property TrasladosP() As PagosPagoImpuestosPTrasladoP()
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/Pagos20")>
Public Class PagosPagoImpuestosPTrasladoP

    <XmlAttribute()>
    Public Property BaseP() As Decimal

    <XmlAttribute()>
    Public Property ImpuestoP() As c_Impuestop

    <XmlAttribute()>
    Public Property TipoFactorP() As c_TipoFactorp

    <XmlAttribute()>
    Public Property TasaOCuotaP() As Decimal

    <XmlIgnore()>
    Public Property TasaOCuotaPSpecified() As Boolean

    <XmlAttribute()>
    Public Property ImporteP() As Decimal

    <XmlIgnore()>
    Public Property ImportePSpecified() As Boolean
End Class

' Catalog enums of the Pagos complement (catPagos). c_FormaPagop keeps the order of c_FormaPago,
' since both are converted from the same number.

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Pagos")>
Public Enum c_FormaPagop
    ''' <summary>
    ''' Each member is written as its XmlEnum code, but its number is its position, so Item08 is 6,
    ''' not 8, and CType(6, c_FormaPagop) gives Item08; inserting a member renumbers every later
    ''' one.
    ''' </summary>
    <XmlEnum("01")> Item01
    <XmlEnum("02")> Item02
    <XmlEnum("03")> Item03
    <XmlEnum("04")> Item04
    <XmlEnum("05")> Item05
    <XmlEnum("06")> Item06
    <XmlEnum("08")> Item08
    <XmlEnum("12")> Item12
    <XmlEnum("13")> Item13
    <XmlEnum("14")> Item14
    <XmlEnum("15")> Item15
    <XmlEnum("17")> Item17
    <XmlEnum("23")> Item23
    <XmlEnum("24")> Item24
    <XmlEnum("25")> Item25
    <XmlEnum("26")> Item26
    <XmlEnum("27")> Item27
    <XmlEnum("28")> Item28
    <XmlEnum("29")> Item29
    <XmlEnum("30")> Item30
    <XmlEnum("31")> Item31
    <XmlEnum("99")> Item99
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Pagos")>
Public Enum c_MonedaP
    ''' <summary>
    ''' With no XmlEnum, the member name MXN itself is the written value.
    ''' </summary>
    MXN
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Pagos")>
Public Enum c_ObjetoImpp
    <XmlEnum("01")> Item01
    <XmlEnum("02")> Item02
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Pagos")>
Public Enum c_Impuestop
    ''' <summary>
    ''' Written as 001 and 002, and Item001, as the zero value, is what an unset tax attribute
    ''' holds.
    ''' </summary>
    <XmlEnum("001")> Item001
    <XmlEnum("002")> Item002
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Pagos")>
Public Enum c_TipoFactorp
    Tasa
End Enum
