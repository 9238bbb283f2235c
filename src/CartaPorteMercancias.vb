' Maps the goods section of a transport-document XML onto plain .NET objects that XmlSerializer
' reads and writes. CartaPorteMercanciasMercancia is one goods line. Its scalar data travels as
' XML attributes, while customs documents, identification guides, transported quantities and a
' weight detail hang off it as child elements of the classes that follow it.
' CartaPorteMercanciasAutotransporte groups a road vehicle, its insurance and its trailers in the
' same way. No class holds logic, since every property only stores and returns its backing field.
' All behaviour therefore comes from the serializer attributes, which decide what becomes an
' attribute or an element, and from the XxxSpecified flags, which decide whether an optional value
' is written at all.
Imports System.Xml.Serialization
Imports System.ComponentModel

''' <summary>
''' Serializable lets field-based formatters copy the backing fields, DebuggerStepThrough makes the
''' debugger step over these accessors, and DesignerCategory("code") opens the file in the code
''' editor. AnonymousType:=True gives the class no XML type name of its own, so its element name
''' comes from the parent property that holds it, and its child elements take the declared
''' namespace.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasMercancia

    ''' <summary>
    ''' Repeated children are kept in plain arrays. A Nothing array writes no elements at all. The
    ''' getter hands back the stored array itself, so changing an item obtained through it changes
    ''' this object.
    ''' </summary>
    Private documentacionAduaneraField() As CartaPorteMercanciasMercanciaDocumentacionAduanera

    Private guiasIdentificacionField() As CartaPorteMercanciasMercanciaGuiasIdentificacion

    Private cantidadTransportaField() As CartaPorteMercanciasMercanciaCantidadTransporta

    ''' <summary>
    ''' A single nested object. While it is Nothing, XmlSerializer writes no DetalleMercancia
    ''' element.
    ''' </summary>
    Private detalleMercanciaField As CartaPorteMercanciasMercanciaDetalleMercancia

    ''' <summary>
    ''' Strings with no Specified partner are written whenever they are not Nothing and omitted when
    ''' they are Nothing. An empty string still produces the attribute, with an empty value.
    ''' </summary>
    Private bienesTranspField As String

    Private claveSTCCField As String

    Private descripcionField As String

    ''' <summary>
    ''' Decimal cannot be Nothing and has no Specified flag here, so Cantidad is always written. A
    ''' goods line whose quantity was never assigned serializes as Cantidad="0".
    ''' </summary>
    Private cantidadField As Decimal

    Private claveUnidadField As String

    Private unidadField As String

    Private dimensionesField As String

    Private materialPeligrosoField As CartaPorteMercanciasMercanciaMaterialPeligroso

    ''' <summary>
    ''' Each ...FieldSpecified flag pairs with the field just above it. XmlSerializer writes the
    ''' attribute only while the flag is True, and sets the flag to True when it reads the
    ''' attribute. Assigning MaterialPeligroso alone therefore leaves it out of the XML.
    ''' </summary>
    Private materialPeligrosoFieldSpecified As Boolean

    Private cveMaterialPeligrosoField As String

    ''' <summary>
    ''' This flag gates a String rather than a value type. Even a non-empty CveMaterialPeligroso is
    ''' dropped on write while CveMaterialPeligrosoSpecified is False, so callers must set both.
    ''' </summary>
    Private cveMaterialPeligrosoFieldSpecified As Boolean

    Private embalajeField As String

    ''' <summary>
    ''' Same string gate as CveMaterialPeligroso: Embalaje is written only while EmbalajeSpecified
    ''' is True. DescripEmbalaje below has no flag and follows the plain string rule.
    ''' </summary>
    Private embalajeFieldSpecified As Boolean

    Private descripEmbalajeField As String

    ''' <summary>
    ''' The field starts at the default value of c_SectorCOFEPRIS. The paired flag keeps that
    ''' default out of the output until a caller sets the flag.
    ''' </summary>
    Private sectorCOFEPRISField As c_SectorCOFEPRIS

    Private sectorCOFEPRISFieldSpecified As Boolean

    Private nombreIngredienteActivoField As String

    Private nomQuimicoField As String

    Private denominacionGenericaProdField As String

    Private denominacionDistintivaProdField As String

    Private fabricanteField As String

    ''' <summary>
    ''' A Date field starts at Date.MinValue. Without the flag, that placeholder would be written as
    ''' a real expiry date.
    ''' </summary>
    Private fechaCaducidadField As Date

    Private fechaCaducidadFieldSpecified As Boolean

    Private loteMedicamentoField As String

    Private formaFarmaceuticaField As String

    ''' <summary>
    ''' Another string gated by its flag. FormaFarmaceutica is written only when
    ''' FormaFarmaceuticaSpecified is True, regardless of its content.
    ''' </summary>
    Private formaFarmaceuticaFieldSpecified As Boolean

    Private condicionesEspTranspField As c_CondicionesEspeciales

    Private condicionesEspTranspFieldSpecified As Boolean

    Private registroSanitarioFolioAutorizacionField As String

    Private permisoImportacionField As String

    Private folioImpoVUCEMField As String

    Private numCASField As String

    Private razonSocialEmpImpField As String

    Private numRegSanPlagCOFEPRISField As String

    Private datosFabricanteField As String

    Private datosFormuladorField As String

    Private datosMaquiladorField As String

    Private usoAutorizadoField As String

    ''' <summary>
    ''' Like Cantidad, PesoEnKg has no flag. It is always written, as "0" when never set.
    ''' </summary>
    Private pesoEnKgField As Decimal

    Private valorMercanciaField As Decimal

    ''' <summary>
    ''' The flag lets a caller send an explicit ValorMercancia of 0 by setting it to True. An unset
    ''' value stays absent, so zero and missing remain distinguishable after a round trip.
    ''' </summary>
    Private valorMercanciaFieldSpecified As Boolean

    Private monedaField As String

    ''' <summary>
    ''' Moneda and FraccionArancelaria below are strings gated by flags. Setting the text without
    ''' the matching Specified flag produces no attribute.
    ''' </summary>
    Private monedaFieldSpecified As Boolean

    Private fraccionArancelariaField As String

    Private fraccionArancelariaFieldSpecified As Boolean

    ''' <summary>
    ''' Plain string with no flag: written only when not Nothing.
    ''' </summary>
    Private uUIDComercioExtField As String

    Private tipoMateriaField As c_TipoMateria

    Private tipoMateriaFieldSpecified As Boolean

    Private descripcionMateriaField As String

    ''' <summary>
    ''' The explicit element name on an array property writes each item as its own
    ''' DocumentacionAduanera element directly inside the goods element, with no wrapper. Three
    ''' items give three sibling elements. XmlSerializer emits child elements in member order, so
    ''' moving these element properties reorders the output.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("DocumentacionAduanera")>
    Public Property DocumentacionAduanera() As CartaPorteMercanciasMercanciaDocumentacionAduanera()
        Get
            Return Me.documentacionAduaneraField
        End Get
        Set(value As CartaPorteMercanciasMercanciaDocumentacionAduanera())
            Me.documentacionAduaneraField = value
        End Set
    End Property

    ''' <summary>
    ''' Same unwrapped repetition as DocumentacionAduanera. Each GuiasIdentificacion item becomes
    ''' one sibling element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("GuiasIdentificacion")>
    Public Property GuiasIdentificacion() As CartaPorteMercanciasMercanciaGuiasIdentificacion()
        Get
            Return Me.guiasIdentificacionField
        End Get
        Set(value As CartaPorteMercanciasMercanciaGuiasIdentificacion())
            Me.guiasIdentificacionField = value
        End Set
    End Property

    ''' <summary>
    ''' Each CantidadTransporta item becomes one sibling element. Nothing here checks its quantities
    ''' against this line's Cantidad.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("CantidadTransporta")>
    Public Property CantidadTransporta() As CartaPorteMercanciasMercanciaCantidadTransporta()
        Get
            Return Me.cantidadTransportaField
        End Get
        Set(value As CartaPorteMercanciasMercanciaCantidadTransporta())
            Me.cantidadTransportaField = value
        End Set
    End Property

    ''' <summary>
    ''' With no serializer attribute, the property becomes a child element named after itself and is
    ''' written after the three repeated groups above.
    ''' </summary>
    Public Property DetalleMercancia() As CartaPorteMercanciasMercanciaDetalleMercancia
        Get
            Return Me.detalleMercanciaField
        End Get
        Set(value As CartaPorteMercanciasMercanciaDetalleMercancia)
            Me.detalleMercanciaField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlAttribute without a name uses the property name as the attribute name. The attribute
    ''' carries no namespace prefix because attributes are unqualified by default.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property BienesTransp() As String
        Get
            Return Me.bienesTranspField
        End Get
        Set(value As String)
            Me.bienesTranspField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ClaveSTCC() As String
        Get
            Return Me.claveSTCCField
        End Get
        Set(value As String)
            Me.claveSTCCField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Descripcion() As String
        Get
            Return Me.descripcionField
        End Get
        Set(value As String)
            Me.descripcionField = value
        End Set
    End Property

    ''' <summary>
    ''' Decimals are written and read with invariant formatting: 1234.5D becomes Cantidad="1234.5"
    ''' in every culture. On reading, "1234,5" fails instead of being taken as a decimal comma.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Cantidad() As Decimal
        Get
            Return Me.cantidadField
        End Get
        Set(value As Decimal)
            Me.cantidadField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ClaveUnidad() As String
        Get
            Return Me.claveUnidadField
        End Get
        Set(value As String)
            Me.claveUnidadField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Unidad() As String
        Get
            Return Me.unidadField
        End Get
        Set(value As String)
            Me.unidadField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Dimensiones() As String
        Get
            Return Me.dimensionesField
        End Get
        Set(value As String)
            Me.dimensionesField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as an attribute only while MaterialPeligrosoSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property MaterialPeligroso() As CartaPorteMercanciasMercanciaMaterialPeligroso
        Get
            Return Me.materialPeligrosoField
        End Get
        Set(value As CartaPorteMercanciasMercanciaMaterialPeligroso)
            Me.materialPeligrosoField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML. The serializer finds it purely by its name,
    ''' so renaming MaterialPeligroso or MaterialPeligrosoSpecified alone breaks the pairing.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property MaterialPeligrosoSpecified() As Boolean
        Get
            Return Me.materialPeligrosoFieldSpecified
        End Get
        Set(value As Boolean)
            Me.materialPeligrosoFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CveMaterialPeligroso() As String
        Get
            Return Me.cveMaterialPeligrosoField
        End Get
        Set(value As String)
            Me.cveMaterialPeligrosoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CveMaterialPeligrosoSpecified() As Boolean
        Get
            Return Me.cveMaterialPeligrosoFieldSpecified
        End Get
        Set(value As Boolean)
            Me.cveMaterialPeligrosoFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Embalaje() As String
        Get
            Return Me.embalajeField
        End Get
        Set(value As String)
            Me.embalajeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property EmbalajeSpecified() As Boolean
        Get
            Return Me.embalajeFieldSpecified
        End Get
        Set(value As Boolean)
            Me.embalajeFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DescripEmbalaje() As String
        Get
            Return Me.descripEmbalajeField
        End Get
        Set(value As String)
            Me.descripEmbalajeField = value
        End Set
    End Property

    ''' <summary>
    ''' Written only while SectorCOFEPRISSpecified is True. Reading the attribute sets that flag
    ''' back to True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property SectorCOFEPRIS() As c_SectorCOFEPRIS
        Get
            Return Me.sectorCOFEPRISField
        End Get
        Set(value As c_SectorCOFEPRIS)
            Me.sectorCOFEPRISField = value
        End Set
    End Property

    ''' <summary>
    ''' If this flag is left False after assigning SectorCOFEPRIS, the value is held in memory but
    ''' never reaches the XML.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property SectorCOFEPRISSpecified() As Boolean
        Get
            Return Me.sectorCOFEPRISFieldSpecified
        End Get
        Set(value As Boolean)
            Me.sectorCOFEPRISFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NombreIngredienteActivo() As String
        Get
            Return Me.nombreIngredienteActivoField
        End Get
        Set(value As String)
            Me.nombreIngredienteActivoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NomQuimico() As String
        Get
            Return Me.nomQuimicoField
        End Get
        Set(value As String)
            Me.nomQuimicoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DenominacionGenericaProd() As String
        Get
            Return Me.denominacionGenericaProdField
        End Get
        Set(value As String)
            Me.denominacionGenericaProdField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DenominacionDistintivaProd() As String
        Get
            Return Me.denominacionDistintivaProdField
        End Get
        Set(value As String)
            Me.denominacionDistintivaProdField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Fabricante() As String
        Get
            Return Me.fabricanteField
        End Get
        Set(value As String)
            Me.fabricanteField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType "date" writes only the calendar day in yyyy-MM-dd form and drops the time part, so
    ''' a value with a time of day reads back at midnight.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="date")>
    Public Property FechaCaducidad() As Date
        Get
            Return Me.fechaCaducidadField
        End Get
        Set(value As Date)
            Me.fechaCaducidadField = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set to True for FechaCaducidad to be written at all.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property FechaCaducidadSpecified() As Boolean
        Get
            Return Me.fechaCaducidadFieldSpecified
        End Get
        Set(value As Boolean)
            Me.fechaCaducidadFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoteMedicamento() As String
        Get
            Return Me.loteMedicamentoField
        End Get
        Set(value As String)
            Me.loteMedicamentoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property FormaFarmaceutica() As String
        Get
            Return Me.formaFarmaceuticaField
        End Get
        Set(value As String)
            Me.formaFarmaceuticaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property FormaFarmaceuticaSpecified() As Boolean
        Get
            Return Me.formaFarmaceuticaFieldSpecified
        End Get
        Set(value As Boolean)
            Me.formaFarmaceuticaFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Written only while CondicionesEspTranspSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CondicionesEspTransp() As c_CondicionesEspeciales
        Get
            Return Me.condicionesEspTranspField
        End Get
        Set(value As c_CondicionesEspeciales)
            Me.condicionesEspTranspField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CondicionesEspTranspSpecified() As Boolean
        Get
            Return Me.condicionesEspTranspFieldSpecified
        End Get
        Set(value As Boolean)
            Me.condicionesEspTranspFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RegistroSanitarioFolioAutorizacion() As String
        Get
            Return Me.registroSanitarioFolioAutorizacionField
        End Get
        Set(value As String)
            Me.registroSanitarioFolioAutorizacionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PermisoImportacion() As String
        Get
            Return Me.permisoImportacionField
        End Get
        Set(value As String)
            Me.permisoImportacionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property FolioImpoVUCEM() As String
        Get
            Return Me.folioImpoVUCEMField
        End Get
        Set(value As String)
            Me.folioImpoVUCEMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NumCAS() As String
        Get
            Return Me.numCASField
        End Get
        Set(value As String)
            Me.numCASField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RazonSocialEmpImp() As String
        Get
            Return Me.razonSocialEmpImpField
        End Get
        Set(value As String)
            Me.razonSocialEmpImpField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NumRegSanPlagCOFEPRIS() As String
        Get
            Return Me.numRegSanPlagCOFEPRISField
        End Get
        Set(value As String)
            Me.numRegSanPlagCOFEPRISField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DatosFabricante() As String
        Get
            Return Me.datosFabricanteField
        End Get
        Set(value As String)
            Me.datosFabricanteField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DatosFormulador() As String
        Get
            Return Me.datosFormuladorField
        End Get
        Set(value As String)
            Me.datosFormuladorField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DatosMaquilador() As String
        Get
            Return Me.datosMaquiladorField
        End Get
        Set(value As String)
            Me.datosMaquiladorField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property UsoAutorizado() As String
        Get
            Return Me.usoAutorizadoField
        End Get
        Set(value As String)
            Me.usoAutorizadoField = value
        End Set
    End Property

    ''' <summary>
    ''' Always written as an attribute, even when zero, because it has no Specified partner.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PesoEnKg() As Decimal
        Get
            Return Me.pesoEnKgField
        End Get
        Set(value As Decimal)
            Me.pesoEnKgField = value
        End Set
    End Property

    ''' <summary>
    ''' Paired with ValorMercanciaSpecified. The value is written only when that flag is True,
    ''' including when the value is zero.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ValorMercancia() As Decimal
        Get
            Return Me.valorMercanciaField
        End Get
        Set(value As Decimal)
            Me.valorMercanciaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property ValorMercanciaSpecified() As Boolean
        Get
            Return Me.valorMercanciaFieldSpecified
        End Get
        Set(value As Boolean)
            Me.valorMercanciaFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Paired with MonedaSpecified. Both must be set for the attribute to appear.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Moneda() As String
        Get
            Return Me.monedaField
        End Get
        Set(value As String)
            Me.monedaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property MonedaSpecified() As Boolean
        Get
            Return Me.monedaFieldSpecified
        End Get
        Set(value As Boolean)
            Me.monedaFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Paired with FraccionArancelariaSpecified, which gates this string in the same way as Moneda.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property FraccionArancelaria() As String
        Get
            Return Me.fraccionArancelariaField
        End Get
        Set(value As String)
            Me.fraccionArancelariaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property FraccionArancelariaSpecified() As Boolean
        Get
            Return Me.fraccionArancelariaFieldSpecified
        End Get
        Set(value As Boolean)
            Me.fraccionArancelariaFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property UUIDComercioExt() As String
        Get
            Return Me.uUIDComercioExtField
        End Get
        Set(value As String)
            Me.uUIDComercioExtField = value
        End Set
    End Property

    ''' <summary>
    ''' Written only while TipoMateriaSpecified is True. DescripcionMateria below is an ungated
    ''' string.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TipoMateria() As c_TipoMateria
        Get
            Return Me.tipoMateriaField
        End Get
        Set(value As c_TipoMateria)
            Me.tipoMateriaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property TipoMateriaSpecified() As Boolean
        Get
            Return Me.tipoMateriaFieldSpecified
        End Get
        Set(value As Boolean)
            Me.tipoMateriaFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DescripcionMateria() As String
        Get
            Return Me.descripcionMateriaField
        End Get
        Set(value As String)
            Me.descripcionMateriaField = value
        End Set
    End Property
End Class

''' <summary>
''' One customs document attached to a goods line. Its four string attributes have no flags, so each
''' is written exactly when it is not Nothing, and the setters store whatever they are given without
''' checks.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasMercanciaDocumentacionAduanera

    Private tipoDocumentoField As String

    Private numPedimentoField As String

    Private identDocAduaneroField As String

    Private rFCImpoField As String

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TipoDocumento() As String
        Get
            Return Me.tipoDocumentoField
        End Get
        Set(value As String)
            Me.tipoDocumentoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NumPedimento() As String
        Get
            Return Me.numPedimentoField
        End Get
        Set(value As String)
            Me.numPedimentoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property IdentDocAduanero() As String
        Get
            Return Me.identDocAduaneroField
        End Get
        Set(value As String)
            Me.identDocAduaneroField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RFCImpo() As String
        Get
            Return Me.rFCImpoField
        End Get
        Set(value As String)
            Me.rFCImpoField = value
        End Set
    End Property
End Class

''' <summary>
''' One identification guide of a goods line. PesoGuiaIdentificacion is a Decimal with no flag, so
''' it is always written, as "0" when unset.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasMercanciaGuiasIdentificacion

    Private numeroGuiaIdentificacionField As String

    Private descripGuiaIdentificacionField As String

    Private pesoGuiaIdentificacionField As Decimal

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NumeroGuiaIdentificacion() As String
        Get
            Return Me.numeroGuiaIdentificacionField
        End Get
        Set(value As String)
            Me.numeroGuiaIdentificacionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DescripGuiaIdentificacion() As String
        Get
            Return Me.descripGuiaIdentificacionField
        End Get
        Set(value As String)
            Me.descripGuiaIdentificacionField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PesoGuiaIdentificacion() As Decimal
        Get
            Return Me.pesoGuiaIdentificacionField
        End Get
        Set(value As Decimal)
            Me.pesoGuiaIdentificacionField = value
        End Set
    End Property
End Class

''' <summary>
''' One quantity entry of a goods line, tying an amount to an origin and a destination identifier.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasMercanciaCantidadTransporta

    Private cantidadField As Decimal

    ''' <summary>
    ''' IDOrigen and IDDestino are plain strings. The object keeps no reference to any other object,
    ''' so matching these identifiers to anything else is left to the code that reads them.
    ''' </summary>
    Private iDOrigenField As String

    Private iDDestinoField As String

    ''' <summary>
    ''' CvesTransporte is optional and is written only while CvesTransporteSpecified is True.
    ''' </summary>
    Private cvesTransporteField As c_CveTransporte

    Private cvesTransporteFieldSpecified As Boolean

    ''' <summary>
    ''' This Cantidad belongs to one CantidadTransporta entry and is separate from the goods line's
    ''' own Cantidad. Nothing in these classes sums them or compares them.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Cantidad() As Decimal
        Get
            Return Me.cantidadField
        End Get
        Set(value As Decimal)
            Me.cantidadField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property IDOrigen() As String
        Get
            Return Me.iDOrigenField
        End Get
        Set(value As String)
            Me.iDOrigenField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property IDDestino() As String
        Get
            Return Me.iDDestinoField
        End Get
        Set(value As String)
            Me.iDDestinoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CvesTransporte() As c_CveTransporte
        Get
            Return Me.cvesTransporteField
        End Get
        Set(value As c_CveTransporte)
            Me.cvesTransporteField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CvesTransporteSpecified() As Boolean
        Get
            Return Me.cvesTransporteFieldSpecified
        End Get
        Set(value As Boolean)
            Me.cvesTransporteFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Weight detail of a goods line. It has three always-written Decimal weights, a unit string, and
''' an optional piece count.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasMercanciaDetalleMercancia

    Private unidadPesoMercField As String

    ''' <summary>
    ''' PesoBruto, PesoNeto and PesoTara are stored independently and no property derives one from
    ''' another. Setting PesoBruto to 100 and PesoTara to 10 leaves PesoNeto at 0, and it is written
    ''' as "0" unless it is explicitly set to 90.
    ''' </summary>
    Private pesoBrutoField As Decimal

    Private pesoNetoField As Decimal

    Private pesoTaraField As Decimal

    Private numPiezasField As Integer

    ''' <summary>
    ''' An Integer cannot be Nothing, so this flag decides whether NumPiezas is written. Leaving it
    ''' False omits the attribute even when NumPiezas is non-zero.
    ''' </summary>
    Private numPiezasFieldSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property UnidadPesoMerc() As String
        Get
            Return Me.unidadPesoMercField
        End Get
        Set(value As String)
            Me.unidadPesoMercField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PesoBruto() As Decimal
        Get
            Return Me.pesoBrutoField
        End Get
        Set(value As Decimal)
            Me.pesoBrutoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PesoNeto() As Decimal
        Get
            Return Me.pesoNetoField
        End Get
        Set(value As Decimal)
            Me.pesoNetoField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PesoTara() As Decimal
        Get
            Return Me.pesoTaraField
        End Get
        Set(value As Decimal)
            Me.pesoTaraField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NumPiezas() As Integer
        Get
            Return Me.numPiezasField
        End Get
        Set(value As Integer)
            Me.numPiezasField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property NumPiezasSpecified() As Boolean
        Get
            Return Me.numPiezasFieldSpecified
        End Get
        Set(value As Boolean)
            Me.numPiezasFieldSpecified = value
        End Set
    End Property
End Class


''' <summary>
''' Road-transport data. It holds one vehicle identification, one insurance block and a list of
''' trailers as child elements, plus two permit strings as attributes.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasAutotransporte

    Private identificacionVehicularField As CartaPorteMercanciasAutotransporteIdentificacionVehicular

    Private segurosField As CartaPorteMercanciasAutotransporteSeguros

    Private remolquesField() As CartaPorteMercanciasAutotransporteRemolque

    Private permSCTField As String

    Private numPermisoSCTField As String

    ''' <summary>
    ''' Written as a child element named IdentificacionVehicular, or omitted while Nothing.
    ''' </summary>
    Public Property IdentificacionVehicular() As CartaPorteMercanciasAutotransporteIdentificacionVehicular
        Get
            Return Me.identificacionVehicularField
        End Get
        Set(value As CartaPorteMercanciasAutotransporteIdentificacionVehicular)
            Me.identificacionVehicularField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a child element named Seguros, or omitted while Nothing.
    ''' </summary>
    Public Property Seguros() As CartaPorteMercanciasAutotransporteSeguros
        Get
            Return Me.segurosField
        End Get
        Set(value As CartaPorteMercanciasAutotransporteSeguros)
            Me.segurosField = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the goods-line arrays, this array is written inside a wrapper Remolques element with
    ''' one Remolque child per item. A Nothing array writes no wrapper, while an empty array still
    ''' writes an empty Remolques element. IsNullable:=False means Nothing items are not written as
    ''' nil elements.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("Remolque", IsNullable:=False)>
    Public Property Remolques() As CartaPorteMercanciasAutotransporteRemolque()
        Get
            Return Me.remolquesField
        End Get
        Set(value As CartaPorteMercanciasAutotransporteRemolque())
            Me.remolquesField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PermSCT() As String
        Get
            Return Me.permSCTField
        End Get
        Set(value As String)
            Me.permSCTField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property NumPermisoSCT() As String
        Get
            Return Me.numPermisoSCTField
        End Get
        Set(value As String)
            Me.numPermisoSCTField = value
        End Set
    End Property
End Class

''' <summary>
''' Vehicle identification. All four attributes have no flags, so the two numeric ones are always
''' written and default to 0 when unset.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasAutotransporteIdentificacionVehicular

    Private configVehicularField As c_ConfigAutotransporte

    Private pesoBrutoVehicularField As Decimal

    Private placaVMField As String

    ''' <summary>
    ''' Stored as an Integer, so the model year is written as plain digits with no range check.
    ''' </summary>
    Private anioModeloVMField As Integer

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ConfigVehicular() As c_ConfigAutotransporte
        Get
            Return Me.configVehicularField
        End Get
        Set(value As c_ConfigAutotransporte)
            Me.configVehicularField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PesoBrutoVehicular() As Decimal
        Get
            Return Me.pesoBrutoVehicularField
        End Get
        Set(value As Decimal)
            Me.pesoBrutoVehicularField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PlacaVM() As String
        Get
            Return Me.placaVMField
        End Get
        Set(value As String)
            Me.placaVMField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AnioModeloVM() As Integer
        Get
            Return Me.anioModeloVMField
        End Get
        Set(value As Integer)
            Me.anioModeloVMField = value
        End Set
    End Property
End Class

''' <summary>
''' Insurance block made of six plain string attributes and an optional premium.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasAutotransporteSeguros

    Private aseguraRespCivilField As String

    Private polizaRespCivilField As String

    Private aseguraMedAmbienteField As String

    Private polizaMedAmbienteField As String

    Private aseguraCargaField As String

    Private polizaCargaField As String

    ''' <summary>
    ''' PrimaSeguro is written only while PrimaSeguroSpecified is True, so an unset premium is
    ''' omitted rather than sent as "0".
    ''' </summary>
    Private primaSeguroField As Decimal

    Private primaSeguroFieldSpecified As Boolean

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AseguraRespCivil() As String
        Get
            Return Me.aseguraRespCivilField
        End Get
        Set(value As String)
            Me.aseguraRespCivilField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PolizaRespCivil() As String
        Get
            Return Me.polizaRespCivilField
        End Get
        Set(value As String)
            Me.polizaRespCivilField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AseguraMedAmbiente() As String
        Get
            Return Me.aseguraMedAmbienteField
        End Get
        Set(value As String)
            Me.aseguraMedAmbienteField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PolizaMedAmbiente() As String
        Get
            Return Me.polizaMedAmbienteField
        End Get
        Set(value As String)
            Me.polizaMedAmbienteField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AseguraCarga() As String
        Get
            Return Me.aseguraCargaField
        End Get
        Set(value As String)
            Me.aseguraCargaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PolizaCarga() As String
        Get
            Return Me.polizaCargaField
        End Get
        Set(value As String)
            Me.polizaCargaField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PrimaSeguro() As Decimal
        Get
            Return Me.primaSeguroField
        End Get
        Set(value As Decimal)
            Me.primaSeguroField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property PrimaSeguroSpecified() As Boolean
        Get
            Return Me.primaSeguroFieldSpecified
        End Get
        Set(value As Boolean)
            Me.primaSeguroFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' One trailer, written as a Remolque element inside the Remolques wrapper. Both attributes are
''' strings written only when not Nothing.
''' </summary>
<Serializable(), System.CodeDom.Compiler.GeneratedCode("xsd", "4.6.1055.0"), DebuggerStepThrough(), DesignerCategory("code")>
<XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/CartaPorte31")>
Public Class CartaPorteMercanciasAutotransporteRemolque

    Private subTipoRemField As String

    Private placaField As String

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property SubTipoRem() As String
        Get
            Return Me.subTipoRemField
        End Get
        Set(value As String)
            Me.subTipoRemField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Placa() As String
        Get
            Return Me.placaField
        End Get
        Set(value As String)
            Me.placaField = value
        End Set
    End Property
End Class
