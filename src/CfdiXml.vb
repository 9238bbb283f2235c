Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Xsl

''' <summary>
''' Writing, reading and the cadena original of the CFDI files, called unqualified by the builders
''' of generacionfactura.clscfd.
''' </summary>
Public Module CfdiXml

    ''' <summary>
    ''' Writes a Comprobante to ruta, replacing the file, with the cfdi prefix the readers look up
    ''' ("cfdi:Comprobante", ...). xsi:schemaLocation is left to the callers.
    ''' </summary>
    Public Sub CreaXML(comprobante As Comprobante, ruta As String, sobrescribir As Boolean)
        Escribe(comprobante, ruta, "cfdi", "http://www.sat.gob.mx/cfd/4", "xsi", "http://www.w3.org/2001/XMLSchema-instance")
    End Sub

    ''' <summary>
    ''' Like CreaXML for the payment receipts: also declares the pago20 prefix on the root, since
    ''' the callers add nothing but schemaLocation afterwards.
    ''' </summary>
    Public Sub CreaXMLFP(comprobante As Comprobante, ruta As String, sobrescribir As Boolean)
        Escribe(comprobante, ruta, "cfdi", "http://www.sat.gob.mx/cfd/4", "xsi", "http://www.w3.org/2001/XMLSchema-instance",
                "pago20", "http://www.sat.gob.mx/Pagos20")
    End Sub

    ''' <summary>Writes the Pagos complement alone; its root is later imported into Complemento.</summary>
    Public Sub CreaXMLpagos(pagos As Pagos, ruta As String, sobrescribir As Boolean)
        Escribe(pagos, ruta, "pago20", "http://www.sat.gob.mx/Pagos20")
    End Sub

    ''' <summary>Writes the CartaPorte complement alone; its root is later imported into Complemento.</summary>
    Public Sub CreaXMLCartaporte(cartaPorte As CartaPorte, ruta As String, sobrescribir As Boolean)
        Escribe(cartaPorte, ruta, "cartaporte31", "http://www.sat.gob.mx/CartaPorte31")
    End Sub

    ''' <summary>prefijos holds prefix, namespace pairs; nothing else is declared.</summary>
    Private Sub Escribe(obj As Object, ruta As String, ParamArray prefijos() As String)
        Dim ns As New XmlSerializerNamespaces()
        For i As Integer = 0 To prefijos.Length - 1 Step 2
            ns.Add(prefijos(i), prefijos(i + 1))
        Next
        Dim ajustes As New XmlWriterSettings() With {.Encoding = New UTF8Encoding(False), .Indent = True}
        Using escritor As XmlWriter = XmlWriter.Create(ruta, ajustes)
            Dim ser As New XmlSerializer(obj.GetType())
            ser.Serialize(escritor, obj, ns)
        End Using
    End Sub

    ''' <summary>
    ''' The value of the attribute atributo of nodo, or "" when nodo is not an element or has no
    ''' such attribute.
    ''' </summary>
    Public Function VarXml(nodo As Object, atributo As String) As String
        Dim elemento As XmlElement = TryCast(nodo, XmlElement)
        If elemento Is Nothing Then Return ""
        Return elemento.GetAttribute(atributo)
    End Function

    Public Function ReadFile(ruta As String) As Byte()
        Return File.ReadAllBytes(ruta)
    End Function

    ''' <summary>The cadena original: the XSLT at rutaXslt applied to the file at rutaXml.</summary>
    Public Function GetCadenaOriginal(rutaXml As String, rutaXslt As String) As String
        Dim xslt As New XslCompiledTransform()
        xslt.Load(rutaXslt)
        Using salida As New StringWriter()
            xslt.Transform(rutaXml, Nothing, salida)
            Return salida.ToString()
        End Using
    End Function
End Module
