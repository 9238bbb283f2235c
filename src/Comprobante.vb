Imports System.Xml.Serialization
Imports System.ComponentModel

' xsd-style classes of CFDI 4.0 (http://www.sat.gob.mx/cfd/4), only the members the builders use.
' Attributes and child elements are declared in the order of cfdv40.xsd, which is the order the
' serializer writes them and the order the cadena original takes them.

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
<XmlRoot([Namespace]:="http://www.sat.gob.mx/cfd/4", IsNullable:=False)>
Public Class Comprobante

    ''' <summary>
    ''' XmlElement on an array writes one CfdiRelacionados element per entry with no wrapper;
    ''' Nothing or an empty array writes none.
    ''' </summary>
    <XmlElement("CfdiRelacionados")>
    Public Property CfdiRelacionados() As ComprobanteCfdiRelacionados()

    Public Property Emisor() As ComprobanteEmisor

    Public Property Receptor() As ComprobanteReceptor

    ''' <summary>
    ''' Wrapped: one Conceptos element holding one Concepto per entry.
    ''' </summary>
    <XmlArrayItem("Concepto", IsNullable:=False)>
    Public Property Conceptos() As ComprobanteConcepto()

    Public Property Impuestos() As ComprobanteImpuestos

    ''' <summary>
    ''' This is the last child, so complements placed in Any are written after Impuestos.
    ''' </summary>
    Public Property Complemento() As ComprobanteComplemento

    ''' <summary>
    ''' Set by the initializer on each new instance.
    ''' </summary>
    <XmlAttribute()>
    Public Property Version() As String = "4.0"

    <XmlAttribute()>
    Public Property Serie() As String

    ''' <summary>
    ''' Folio is text here while the entity's Folio is an Integer, so a copied folio such as 1001 is
    ''' written as "1001".
    ''' </summary>
    <XmlAttribute()>
    Public Property Folio() As String

    ''' <summary>
    ''' Written in xs:dateTime form; for a Local value such as Now the serializer appends the UTC
    ''' offset, and for Unspecified it appends none.
    ''' </summary>
    <XmlAttribute()>
    Public Property Fecha() As Date

    ''' <summary>
    ''' Sello, NoCertificado and Certificado are Strings and are left out while Nothing, so a
    ''' Comprobante serialized before sealing carries none of them.
    ''' </summary>
    <XmlAttribute()>
    Public Property Sello() As String

    <XmlAttribute()>
    Public Property FormaPago() As c_FormaPago

    ''' <summary>
    ''' FormaPago is written only while this flag is True; otherwise the attribute is absent
    ''' whatever FormaPago holds.
    ''' </summary>
    <XmlIgnore()>
    Public Property FormaPagoSpecified() As Boolean

    <XmlAttribute()>
    Public Property NoCertificado() As String

    <XmlAttribute()>
    Public Property Certificado() As String

    ''' <summary>
    ''' SubTotal and Total have no Specified flag and are always written, as 0 when unset.
    ''' </summary>
    <XmlAttribute()>
    Public Property SubTotal() As Decimal

    <XmlAttribute()>
    Public Property Descuento() As Decimal

    ''' <summary>
    ''' Descuento appears only while this flag is True, so a zero discount is still written if the
    ''' flag is set.
    ''' </summary>
    <XmlIgnore()>
    Public Property DescuentoSpecified() As Boolean

    ''' <summary>
    ''' Required, so always written. XXX carries the catalog number 173 because two builders assign
    ''' CInt("173").
    ''' </summary>
    <XmlAttribute()>
    Public Property Moneda() As c_Moneda

    ''' <summary>
    ''' Written only when TipoCambioSpecified is True, which no builder sets: the SAT forbids it with
    ''' Moneda XXX.
    ''' </summary>
    <XmlAttribute()>
    Public Property TipoCambio() As Decimal

    <XmlIgnore()>
    Public Property TipoCambioSpecified() As Boolean

    <XmlAttribute()>
    Public Property Total() As Decimal

    ''' <summary>Required; the ingreso builders leave it unset, so the default is I.</summary>
    <XmlAttribute()>
    Public Property TipoDeComprobante() As c_TipoDeComprobante

    ''' <summary>Required and set by no builder: goes out as "01" (no export).</summary>
    <XmlAttribute()>
    Public Property Exportacion() As c_Exportacion

    ''' <summary>
    ''' Written by name, PUE or PPD, and only while MetodoPagoSpecified is True; converting the
    ''' entity's MetodoPago by number gives the member, so "0" is PUE and "1" is PPD.
    ''' </summary>
    <XmlAttribute()>
    Public Property MetodoPago() As c_MetodoPago

    <XmlIgnore()>
    Public Property MetodoPagoSpecified() As Boolean

    ''' <summary>
    ''' Left out while Nothing; Strings here have no Specified flag.
    ''' </summary>
    <XmlAttribute()>
    Public Property LugarExpedicion() As String
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteCfdiRelacionados

    <XmlElement("CfdiRelacionado")>
    Public Property CfdiRelacionado() As ComprobanteCfdiRelacionadosCfdiRelacionado()

    ''' <summary>
    ''' Always written; the entity's TipoRelacion is a position in this enum, so 0 converts to
    ''' Item01 ("01") and 3 to Item04 ("04").
    ''' </summary>
    <XmlAttribute()>
    Public Property TipoRelacion() As c_TipoRelacion
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteCfdiRelacionadosCfdiRelacionado

    ''' <summary>
    ''' Left out while Nothing, like every String attribute in these classes.
    ''' </summary>
    <XmlAttribute()>
    Public Property UUID() As String
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteEmisor

    <XmlAttribute()>
    Public Property Rfc() As String

    <XmlAttribute()>
    Public Property Nombre() As String

    ''' <summary>A String: the builders assign "601", "0" and 0.</summary>
    <XmlAttribute()>
    Public Property RegimenFiscal() As String
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteReceptor

    <XmlAttribute()>
    Public Property Rfc() As String

    <XmlAttribute()>
    Public Property Nombre() As String

    <XmlAttribute()>
    Public Property DomicilioFiscalReceptor() As String

    <XmlAttribute()>
    Public Property RegimenFiscalReceptor() As String

    ''' <summary>
    ''' Written by member name. The entity UsoCFDI has the same members in the same order, so a
    ''' numeric conversion keeps the code: G03 is 2 in both and serializes as "G03".
    ''' </summary>
    <XmlAttribute()>
    Public Property UsoCFDI() As c_UsoCFDI
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteConcepto

    ''' <summary>
    ''' A child element; Nothing leaves the concept without an Impuestos element.
    ''' </summary>
    Public Property Impuestos() As ComprobanteConceptoImpuestos

    <XmlAttribute()>
    Public Property ClaveProdServ() As String

    <XmlAttribute()>
    Public Property Cantidad() As Decimal

    <XmlAttribute()>
    Public Property ClaveUnidad() As String

    <XmlAttribute()>
    Public Property Descripcion() As String

    ''' <summary>
    ''' ValorUnitario and Importe have no Specified flag and are always written, as 0 when unset.
    ''' </summary>
    <XmlAttribute()>
    Public Property ValorUnitario() As Decimal

    <XmlAttribute()>
    Public Property Importe() As Decimal

    <XmlAttribute()>
    Public Property Descuento() As Decimal

    ''' <summary>
    ''' The concept's Descuento is written only while this flag is True.
    ''' </summary>
    <XmlIgnore()>
    Public Property DescuentoSpecified() As Boolean

    ''' <summary>Required; left unset by several builders, so the default is "01".</summary>
    <XmlAttribute()>
    Public Property ObjetoImp() As c_ObjetoImp
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteConceptoImpuestos

    ''' <summary>
    ''' Wrapped: one Traslados element holding one Traslado per entry.
    ''' </summary>
    <XmlArrayItem("Traslado", IsNullable:=False)>
    Public Property Traslados() As ComprobanteConceptoImpuestosTraslado()
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteConceptoImpuestosTraslado

    <XmlAttribute()>
    Public Property Base() As Decimal

    ''' <summary>
    ''' Always written; left unset it is Item001 and serializes as "001".
    ''' </summary>
    <XmlAttribute()>
    Public Property Impuesto() As c_Impuesto

    ''' <summary>Required; no builder sets it at concept level, so the default is Tasa.</summary>
    <XmlAttribute()>
    Public Property TipoFactor() As c_TipoFactor

    <XmlAttribute()>
    Public Property TasaOCuota() As Decimal

    ''' <summary>
    ''' TasaOCuota and Importe each need their own flag set to appear; with both flags False, only
    ''' Base, Impuesto and TipoFactor are written.
    ''' </summary>
    <XmlIgnore()>
    Public Property TasaOCuotaSpecified() As Boolean

    <XmlAttribute()>
    Public Property Importe() As Decimal

    <XmlIgnore()>
    Public Property ImporteSpecified() As Boolean
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteImpuestos

    <XmlArrayItem("Traslado", IsNullable:=False)>
    Public Property Traslados() As ComprobanteImpuestosTraslado()

    <XmlAttribute()>
    Public Property TotalImpuestosTrasladados() As Decimal

    ''' <summary>
    ''' TotalImpuestosTrasladados is written only while this flag is True.
    ''' </summary>
    <XmlIgnore()>
    Public Property TotalImpuestosTrasladadosSpecified() As Boolean
End Class

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteImpuestosTraslado

    <XmlAttribute()>
    Public Property Base() As Decimal

    <XmlAttribute()>
    Public Property Impuesto() As c_Impuesto

    ''' <summary>
    ''' Always written; Tasa is both the only member and the default.
    ''' </summary>
    <XmlAttribute()>
    Public Property TipoFactor() As c_TipoFactor

    <XmlAttribute()>
    Public Property TasaOCuota() As Decimal

    <XmlIgnore()>
    Public Property TasaOCuotaSpecified() As Boolean

    <XmlAttribute()>
    Public Property Importe() As Decimal

    ''' <summary>
    ''' Same rule as at concept level: Importe and TasaOCuota are written only while their flags are
    ''' set.
    ''' </summary>
    <XmlIgnore()>
    Public Property ImporteSpecified() As Boolean
End Class

''' <summary>
''' Holds complement elements (Pagos, CartaPorte) as raw XML; each keeps its own namespace.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/cfd/4")>
Public Class ComprobanteComplemento

    ''' <summary>
    ''' XmlAnyElement writes each XmlElement of the array as is, with its own name and namespace,
    ''' and on reading collects any child element not mapped elsewhere.
    ''' </summary>
    <XmlAnyElement()>
    Public Property Any() As System.Xml.XmlElement()
End Class

' Catalog enums (catCFDI). Members keep catalog order where the code converts numbers into them.

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_FormaPago
    ''' <summary>
    ''' Member values are positions 0 to 21, not codes, and the codes skip numbers, so converting 6
    ''' gives Item08 ("08") and 8 gives Item13. The entity FormaPago follows the same order, so
    ''' TarjetaDebito (17) becomes Item28.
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

''' <summary>Values are the catalog positions (MXN 99, XXX 173), so CInt("173") gives XXX.</summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_Moneda
    ''' <summary>
    ''' Only these two numbers have members; any other, including the unset default 0, has no name,
    ''' and XmlSerializer throws when writing an undefined enum value.
    ''' </summary>
    MXN = 99
    XXX = 173
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_TipoDeComprobante
    ''' <summary>
    ''' Written as the single letter; the unset default is I (0). The entity TipoComprobante starts
    ''' at 1, so its numbers do not line up with these.
    ''' </summary>
    I
    E
    T
    P
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_Exportacion
    <XmlEnum("01")> Item01
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_MetodoPago
    PUE
    PPD
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_TipoRelacion
    ''' <summary>
    ''' Positions 0 to 8 map to the codes "01" to "09", one above the position.
    ''' </summary>
    <XmlEnum("01")> Item01
    <XmlEnum("02")> Item02
    <XmlEnum("03")> Item03
    <XmlEnum("04")> Item04
    <XmlEnum("05")> Item05
    <XmlEnum("06")> Item06
    <XmlEnum("07")> Item07
    <XmlEnum("08")> Item08
    <XmlEnum("09")> Item09
End Enum

''' <summary>Catalog order, with P01 (used by the 3.3 builders) after D10.</summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_UsoCFDI
    ''' <summary>
    ''' P01 sits at position 21, between D10 and S01; removing or moving it would shift S01, CP01
    ''' and CN01 and change every numeric conversion from the entity enum.
    ''' </summary>
    G01
    G02
    G03
    I01
    I02
    I03
    I04
    I05
    I06
    I07
    I08
    D01
    D02
    D03
    D04
    D05
    D06
    D07
    D08
    D09
    D10
    P01
    S01
    CP01
    CN01
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_ObjetoImp
    ''' <summary>
    ''' Item01 is 0, so an unassigned ObjetoImp writes "01"; "02" needs an explicit Item02.
    ''' </summary>
    <XmlEnum("01")> Item01
    <XmlEnum("02")> Item02
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_Impuesto
    ''' <summary>
    ''' Item001 is the default 0; XmlEnum keeps the three-digit codes.
    ''' </summary>
    <XmlEnum("001")> Item001
    <XmlEnum("002")> Item002
End Enum

<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0")>
<XmlType([Namespace]:="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")>
Public Enum c_TipoFactor
    ''' <summary>
    ''' This is the only member, so every TipoFactor written is Tasa.
    ''' </summary>
    Tasa
End Enum
