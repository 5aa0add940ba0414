' Stands in for Microsoft ReportViewer WebForms (Microsoft.Reporting.WebForms), a report engine not served by any
' registry: it reads the RDL's data sets and fields and renders the bound tables plainly (HTML table, PDF, SpreadsheetML).
Namespace Microsoft.Reporting.WebForms

    ''' <summary>
    ''' Microsoft's ProcessingMode also has Remote; only Local exists in this stub, and it is the
    ''' viewer's default as it is in the library.
    ''' </summary>
    Public Enum ProcessingMode
        Local = 0
    End Enum

    ''' <summary>
    ''' Microsoft's Warning carries a code, message and severity; this stub's Warning is empty, and
    ''' Render always hands back an empty array.
    ''' </summary>
    Public NotInheritable Class Warning
    End Class

    Public NotInheritable Class ReportDataSource
        Friend ReadOnly Name As String
        ''' <summary>
        ''' Microsoft's ReportDataSource takes any object (a DataTable, an IEnumerable or a data
        ''' source control); this stub accepts only a DataTable.
        ''' </summary>
        Friend ReadOnly Value As DataTable

        Public Sub New(name As String, dataSourceValue As DataTable)
            Me.Name = name
            Value = dataSourceValue
        End Sub
    End Class

    Public NotInheritable Class ReportDataSourceCollection
        Inherits System.Collections.ObjectModel.Collection(Of ReportDataSource)
    End Class

    Public NotInheritable Class ReportPageSettings
        Public ReadOnly Property PaperSize As System.Drawing.Printing.PaperSize

        Friend Sub New(size As System.Drawing.Printing.PaperSize)
            PaperSize = size
        End Sub
    End Class

    Public Class ReportViewer
        Inherits WebControl

        ''' <summary>
        ''' This stub declares ReportRefresh but never raises it, whereas Microsoft's viewer raises
        ''' it when the report is refreshed.
        ''' </summary>
        Public Event ReportRefresh As System.ComponentModel.CancelEventHandler

        Public ReadOnly Property LocalReport As New LocalReport
        Public Property ProcessingMode As ProcessingMode = ProcessingMode.Local

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        ''' <summary>
        ''' Microsoft's viewer renders a toolbar and the report's own layout; this stub ignores the
        ''' layout and writes only the title and each data set's rows as one table.
        ''' </summary>
        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            If Not LocalReport.HasDefinition Then Return
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            WriteRow(writer, HtmlTextWriterTag.Th, {LocalReport.Title()})
            For Each block In LocalReport.Blocks()
                For i = 0 To block.Count - 1
                    WriteRow(writer, If(i = 0, HtmlTextWriterTag.Th, HtmlTextWriterTag.Td), block(i))
                Next
            Next
            writer.RenderEndTag()
        End Sub

        Private Shared Sub WriteRow(writer As HtmlTextWriter, tag As HtmlTextWriterTag, cells As Object())
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            For Each v In cells
                writer.RenderBeginTag(tag)
                writer.WriteEncodedText(LocalReport.Text(v))
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub
    End Class

    Public NotInheritable Class LocalReport
        Private _path As String = ""
        Private _definition As XDocument

        Public Property DisplayName As String = ""
        Public Property EnableExternalImages As Boolean
        Public Property EnableHyperlinks As Boolean
        Public ReadOnly Property DataSources As New ReportDataSourceCollection

        Public Property ReportPath As String
            Get
                Return _path
            End Get
            Set(value As String)
                _path = If(value, "")
                _definition = Nothing
            End Set
        End Property

        Public Sub LoadReportDefinition(report As Stream)
            _definition = XDocument.Load(report)
        End Sub

        ''' <summary>
        ''' Microsoft's Refresh reprocesses the report; this stub only drops a definition loaded
        ''' from ReportPath, so the next read loads the file again.
        ''' </summary>
        Public Sub Refresh()
            If _path <> "" Then _definition = Nothing
        End Sub

        Friend ReadOnly Property HasDefinition As Boolean
            Get
                Return _definition IsNot Nothing OrElse _path <> ""
            End Get
        End Property

        Private Function Definition() As XDocument
            If _definition Is Nothing Then
                If _path = "" Then Throw New InvalidOperationException("The report definition has not been specified.")
                _definition = XDocument.Load(_path)
            End If
            Return _definition
        End Function

        Private Shared Function Named(parent As XContainer, name As String) As IEnumerable(Of XElement)
            Return parent.Descendants().Where(Function(e) e.Name.LocalName = name)
        End Function

        Public Function GetDefaultPageSettings() As ReportPageSettings
            Dim root = Definition()
            Return New ReportPageSettings(New System.Drawing.Printing.PaperSize("Custom", Length(root, "PageWidth", 827), Length(root, "PageHeight", 1169)))
        End Function

        ' An RDL size ("21cm", "8.5in", "210mm", "595pt", "50pc") in hundredths of an inch.
        Private Shared Function Length(root As XDocument, name As String, fallback As Integer) As Integer
            Dim e = Named(root, name).FirstOrDefault()
            If e Is Nothing Then Return fallback
            Dim s = e.Value.Trim().ToLowerInvariant()
            Dim n = Val(s)
            Select Case If(s.Length > 2, s.Substring(s.Length - 2), "")
                Case "cm" : n /= 2.54
                Case "mm" : n /= 25.4
                Case "pt" : n /= 72
                Case "pc" : n /= 6
            End Select
            Return If(n > 0, CInt(n * 100), fallback)
        End Function

        Friend Function Title() As String
            If DisplayName <> "" Then Return DisplayName
            Dim d = Definition().Root.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Description")
            Return If(d Is Nothing, "", d.Value)
        End Function

        ' For each RDL data set with a bound table: a header row of its fields, then the table's rows.
        Friend Function Blocks() As List(Of List(Of Object()))
            Dim result As New List(Of List(Of Object()))
            For Each ds In Named(Definition(), "DataSet")
                Dim name = CStr(ds.Attribute("Name"))
                Dim src = DataSources.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
                If src Is Nothing OrElse src.Value Is Nothing Then Continue For
                Dim t = src.Value
                Dim heads As New List(Of Object), cols As New List(Of DataColumn)
                For Each f In Named(ds, "Field")
                    Dim df = f.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "DataField")
                    If df IsNot Nothing AndAlso t.Columns.Contains(df.Value) Then
                        heads.Add(CStr(f.Attribute("Name")))
                        cols.Add(t.Columns(df.Value))
                    End If
                Next
                If cols.Count = 0 Then
                    For Each c As DataColumn In t.Columns
                        heads.Add(c.ColumnName)
                        cols.Add(c)
                    Next
                End If
                Dim block As New List(Of Object()) From {heads.ToArray()}
                For Each r As DataRow In t.Rows
                    If r.RowState <> DataRowState.Deleted Then block.Add(cols.Select(Function(c) r(c)).ToArray())
                Next
                result.Add(block)
            Next
            Return result
        End Function

        Friend Shared Function Text(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return Convert.ToString(v)
        End Function

        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                               ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            streams = New String() {}
            warnings = New Warning() {}
            encoding = Nothing
            ' Microsoft's LocalReport also renders Word, Image and other formats, and its "Excel"
            ' output is a binary workbook; this stub takes only PDF and Excel, writes
            ' SpreadsheetML text under the xls extension, and throws for any other format.
            Select Case UCase(format)
                Case "PDF"
                    mimeType = "application/pdf"
                    fileNameExtension = "pdf"
                    Return Pdf()
                Case "EXCEL"
                    mimeType = "application/vnd.ms-excel"
                    fileNameExtension = "xls"
                    Return Excel()
            End Select
            Throw New ArgumentOutOfRangeException(NameOf(format), format, "Rendering extension not supported.")
        End Function

        ' Helvetica 9pt, one line per row, values separated by spaces.
        Private Function Pdf() As Byte()
            Dim size = GetDefaultPageSettings().PaperSize
            Dim pw = size.Width * 72 \ 100, ph = size.Height * 72 \ 100
            Dim lines As New List(Of String) From {Title()}
            For Each block In Blocks()
                lines.Add("")
                For Each r In block
                    lines.Add(String.Join(" ", r.Select(Function(v) Text(v))))
                Next
            Next
            Dim perPage = Math.Max(1, (ph - 72) \ 12)
            Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            For i = 0 To lines.Count - 1 Step perPage
                Dim c As New StringBuilder("BT /F1 9 Tf 12 TL 36 " & (ph - 36) & " Td")
                For Each l In lines.Skip(i).Take(perPage)
                    c.Append(" (" & PdfString(l) & ") '")
                Next
                c.Append(" ET")
                kids.Add((objs.Count + 1) & " 0 R")
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & pw & " " & ph & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (objs.Count + 2) & " 0 R >>")
                objs.Add("<< /Length " & c.Length & " >>" & vbLf & "stream" & vbLf & c.ToString() & vbLf & "endstream")
            Next
            objs(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"
            Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objs.Count - 1
                offsets.Add(sb.Length)
                sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = sb.Length
            sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                sb.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return System.Text.Encoding.GetEncoding(28591).GetBytes(sb.ToString())
        End Function

        Private Shared Function PdfString(s As String) As String
            Dim sb As New StringBuilder
            For Each ch In s
                If ch = "\"c OrElse ch = "("c OrElse ch = ")"c Then
                    sb.Append("\"c).Append(ch)
                ElseIf AscW(ch) < 32 Then
                    sb.Append(" "c)
                ElseIf AscW(ch) > 255 Then
                    sb.Append("?"c)
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

        ' SpreadsheetML 2003: the title row, then each block after an empty row.
        Private Function Excel() As Byte()
            Dim x As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim table As New XElement(x + "Table", ExcelRow(x, {Title()}))
            For Each block In Blocks()
                table.Add(New XElement(x + "Row"))
                For Each r In block
                    table.Add(ExcelRow(x, r))
                Next
            Next
            Dim doc As New XDocument(New XProcessingInstruction("mso-application", "progid=""Excel.Sheet"""),
                New XElement(x + "Workbook", New XAttribute(XNamespace.Xmlns + "ss", x.NamespaceName), New XAttribute("xmlns", x.NamespaceName),
                    New XElement(x + "Styles", New XElement(x + "Style", New XAttribute(x + "ID", "d"),
                        New XElement(x + "NumberFormat", New XAttribute(x + "Format", "Short Date")))),
                    New XElement(x + "Worksheet", New XAttribute(x + "Name", "Report"), table)))
            Using ms As New MemoryStream
                doc.Save(ms, SaveOptions.DisableFormatting)
                Return ms.ToArray()
            End Using
        End Function

        Private Shared Function ExcelRow(x As XNamespace, cells As Object()) As XElement
            Dim row As New XElement(x + "Row")
            For Each v In cells
                Dim kind = "String", s = Text(v)
                Dim cell As New XElement(x + "Cell")
                If TypeOf v Is DateTime Then
                    kind = "DateTime"
                    s = CDate(v).ToString("s")
                    cell.Add(New XAttribute(x + "StyleID", "d"))
                ElseIf TypeOf v Is Boolean Then
                    kind = "Boolean"
                    s = If(CBool(v), "1", "0")
                ElseIf v IsNot Nothing AndAlso Convert.GetTypeCode(v) >= TypeCode.SByte AndAlso Convert.GetTypeCode(v) <= TypeCode.Decimal Then
                    kind = "Number"
                    s = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                Else
                    s = System.Text.RegularExpressions.Regex.Replace(s, "[\x00-\x08\x0B\x0C\x0E-\x1F]", "")
                End If
                cell.Add(New XElement(x + "Data", New XAttribute(x + "Type", kind), s))
                row.Add(cell)
            Next
            Return row
        End Function
    End Class
End Namespace
