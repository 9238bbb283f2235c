' Stand-in for Crystal Reports' CrystalDecisions.CrystalReports.Engine.ReportDocument (the report
' renderer is not rebuilt). It keeps what a job puts in the report and ExportToDisk writes a
' one-page PDF that lists it: the report file, each table of the data source with its row count
' (the same for each subreport) and each parameter as "name: value".
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Private titulo As String = ""
        Private archivo As String = ""
        Private tablas As New List(Of String)
        Private ReadOnly nombres As New List(Of String)
        Private ReadOnly valores As New Dictionary(Of String, Object)
        Private ReadOnly subinformes As New List(Of ReportDocument)

        ''' <summary>Reads the report file (its one line is the report title); a missing file throws.</summary>
        Public Sub Load(filename As String)
            titulo = File.ReadAllText(filename).Trim()
            archivo = Path.GetFileName(filename)
        End Sub

        Public Sub SetDataSource(dataSet As DataSet)
            tablas = New List(Of String)
            For Each tabla As DataTable In dataSet.Tables
                tablas.Add("Table " & tabla.TableName & ": " & tabla.Rows.Count & " rows")
            Next
        End Sub

        ''' <summary>A collection of objects is one table named after the element type.</summary>
        Public Sub SetDataSource(enumerable As IEnumerable)
            Dim tipo As Type = enumerable.GetType()
            Dim filas As Integer = 0
            For Each fila In enumerable
                filas += 1
            Next
            tablas = New List(Of String) From {"Table " & If(tipo.IsArray, tipo.GetElementType().Name, tipo.Name) & ": " & filas & " rows"}
        End Sub

        Public Sub SetParameterValue(name As String, val As Object)
            If Not valores.ContainsKey(name) Then nombres.Add(name)
            valores(name) = val
        End Sub

        ''' <summary>The subreport at the given index; each one has a data source of its own.</summary>
        Public ReadOnly Property Subreports(index As Integer) As ReportDocument
            Get
                While subinformes.Count <= index
                    subinformes.Add(New ReportDocument())
                End While
                Return subinformes(index)
            End Get
        End Property

        Public Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            Dim lineas As New List(Of String) From {titulo, "Report: " & archivo}
            lineas.AddRange(tablas)
            For i As Integer = 0 To subinformes.Count - 1
                For Each tabla As String In subinformes(i).tablas
                    lineas.Add("Subreport " & i & " " & tabla)
                Next
            Next
            For Each nombre As String In nombres
                Dim texto As String = Convert.ToString(valores(nombre), CultureInfo.InvariantCulture)
                lineas.Add(nombre & ": " & If(texto, "").Replace(vbCr, " ").Replace(vbLf, " "))
            Next
            File.WriteAllBytes(fileName, EscribirPdf(lineas))
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose()
        End Sub

        ''' <summary>
        ''' A Letter page in Helvetica (WinAnsiEncoding), one text line per entry. The font shrinks
        ''' when there are many lines, and a line too long for the width is narrowed (Tz).
        ''' </summary>
        Private Shared Function EscribirPdf(lineas As List(Of String)) As Byte()
            Dim interlineado As Double = Math.Min(14.0, 720.0 / lineas.Count)
            Dim letra As Double = interlineado * 0.8
            Dim contenido As New StringBuilder()
            contenido.AppendFormat(CultureInfo.InvariantCulture, "BT /F1 {0:0.##} Tf {1:0.##} TL 36 {2:0.##} Td" & vbLf, letra, interlineado, 756 - letra)
            For Each linea As String In lineas
                Dim ancho As Double = 0
                Dim hex As New StringBuilder()
                For Each c As Char In linea
                    ' Latin-1 letters (á, ó, ñ...) have the same codes in WinAnsiEncoding.
                    Dim codigo As Integer = AscW(c)
                    If codigo < 32 OrElse (codigo > 126 AndAlso codigo < 160) OrElse codigo > 255 Then codigo = 63
                    hex.Append(codigo.ToString("X2"))
                    ' Rough Helvetica widths, in thousandths of the font size.
                    ancho += If("WMm@%".Contains(c), 1000, If(Char.IsUpper(c) OrElse c = "w"c, 780, If(" ijlftrI.,:;!|'()[]-".Contains(c), 340, 560)))
                Next
                Dim escala As Double = Math.Min(100.0, 100.0 * 540.0 / Math.Max(1.0, ancho * letra / 1000.0))
                contenido.AppendFormat(CultureInfo.InvariantCulture, "{0:0.##} Tz <{1}> Tj T*" & vbLf, escala, hex)
            Next
            contenido.Append("ET")

            Dim objetos As String() = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                "<< /Length " & contenido.Length & " >>" & vbLf & "stream" & vbLf & contenido.ToString() & vbLf & "endstream"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim posiciones As New List(Of Integer)
            For i As Integer = 0 To objetos.Length - 1
                posiciones.Add(pdf.Length)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim inicioXref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & objetos.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each posicion As Integer In posiciones
                pdf.Append(posicion.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & objetos.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & inicioXref & vbLf & "%%EOF" & vbLf)
            ' Every character above is ASCII (the text is in hex strings), so lengths are byte offsets.
            Return Encoding.ASCII.GetBytes(pdf.ToString())
        End Function

    End Class

End Namespace
