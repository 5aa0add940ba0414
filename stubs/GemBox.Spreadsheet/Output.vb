' Reading and writing files for the workbook model: XLSX/XLS through NPOI, PDF and XPS written by hand.
Imports System.Drawing
Imports System.IO.Compression
Imports NPOI.XSSF.UserModel
Imports SS = NPOI.SS.UserModel

Namespace GemBox.Spreadsheet

    Friend Module Output

        Function Load(fs As Stream, xls As Boolean) As ExcelFile
            Dim wb As SS.IWorkbook = If(xls, CType(New NPOI.HSSF.UserModel.HSSFWorkbook(fs), SS.IWorkbook), New XSSFWorkbook(fs))
            Dim ef As New ExcelFile
            For i = 0 To wb.NumberOfSheets - 1
                Dim sh = wb.GetSheetAt(i), ws = ef.Worksheets.Add(sh.SheetName)
                For r = 0 To sh.LastRowNum
                    Dim xr = sh.GetRow(r)
                    If xr Is Nothing Then Continue For
                    ' Only sheet names and cell values are copied here, so styles, number formats,
                    ' column widths, row heights and merged ranges in the file are lost; GemBox
                    ' loads them with the workbook.
                    For Each xc In xr.Cells
                        ws.Cells(r, xc.ColumnIndex).Value = CellValue(xc, xc.CellType)
                    Next
                Next
            Next
            Return ef
        End Function

        Private Function CellValue(c As SS.ICell, t As SS.CellType) As Object
            Select Case t
                Case SS.CellType.Numeric : Return If(SS.DateUtil.IsCellDateFormatted(c), CObj(c.DateCellValue), c.NumericCellValue)
                Case SS.CellType.String : Return c.StringCellValue
                Case SS.CellType.Boolean : Return c.BooleanCellValue
                ' A formula cell yields only its cached result and the formula itself is dropped;
                ' GemBox keeps the formula on the loaded cell.
                Case SS.CellType.Formula : Return CellValue(c, c.CachedFormulaResultType)
            End Select
            Return Nothing
        End Function

        Sub SaveXlsx(ef As ExcelFile, stream As Stream)
            Dim wb As New XSSFWorkbook, cache As New Dictionary(Of String, SS.ICellStyle)
            For Each ws In ef.Worksheets
                Dim sh = DirectCast(wb.CreateSheet(ws.Name), XSSFSheet)
                For Each col In ws.Columns
                    sh.SetColumnWidth(col.Index, Math.Min(col.Width, 255 * 256))
                    If col.HasStyle Then sh.SetDefaultColumnStyle(col.Index, StyleOf(wb, cache, col.Style, col.Style.NumberFormat))
                Next
                For Each r In ws.Rows
                    Dim xr = sh.CreateRow(r.Index)
                    If r.Height > 0 Then xr.HeightInPoints = CSng(Math.Min(r.Height, 409))
                    For Each c In r.AllocatedCells
                        Dim xc = xr.CreateCell(c.Column), v = c.Value, fmt = c.Style.NumberFormat
                        If TypeOf v Is Boolean Then
                            xc.SetCellValue(CBool(v))
                        ElseIf TypeOf v Is DateTime Then
                            xc.SetCellValue(CDate(v)) : If fmt = "" Then fmt = "yyyy-mm-dd"
                        ElseIf v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso TypeOf v IsNot String AndAlso IsNumeric(v) Then
                            xc.SetCellValue(CDbl(v))
                        ElseIf v IsNot Nothing AndAlso Not IsDBNull(v) Then
                            xc.SetCellValue(CStr(v))
                        End If
                        xc.CellStyle = StyleOf(wb, cache, c.Style, fmt)
                    Next
                Next
                If ws.Panes IsNot Nothing Then
                    Dim tl = CellRange.Parse(ws.Panes.TopLeftCell)
                    sh.CreateFreezePane(CInt(ws.Panes.XSplit), CInt(ws.Panes.YSplit), tl.Item2, tl.Item1)
                End If
                With ws.PrintOptions
                    If .FitWorksheetWidthToPages > 0 Then sh.FitToPage = True : sh.PrintSetup.FitWidth = CShort(.FitWorksheetWidthToPages) : sh.PrintSetup.FitHeight = 0
                    sh.IsPrintGridlines = .PrintGridlines
                    sh.PrintSetup.Landscape = Not .Portrait
                    sh.HorizontallyCenter = .HorizontalCentered
                    sh.SetMargin(SS.MarginType.LeftMargin, .LeftMargin)
                    sh.SetMargin(SS.MarginType.RightMargin, .RightMargin)
                End With
                sh.DisplayGridlines = ws.ViewOptions.ShowGridLines
                sh.DisplayZeros = ws.ViewOptions.ShowZeroValues
                If ws.ViewOptions.ViewType = ViewType.PageLayout Then
                    sh.GetCTWorksheet().sheetViews.sheetView(0).view = NPOI.OpenXmlFormats.Spreadsheet.ST_SheetViewType.pageLayout
                End If
                With ws.NamedRanges
                    If .PrintArea IsNot Nothing Then wb.SetPrintArea(wb.GetSheetIndex(sh), .PrintArea.C1, .PrintArea.C2, .PrintArea.R1, .PrintArea.R2)
                    If .TitleRow IsNot Nothing Then sh.RepeatingRows = NPOI.SS.Util.CellRangeAddress.ValueOf((.TitleRow.Index + 1) & ":" & (.TitleRow.Index + .TitleRows))
                End With
                With ws.HeadersFooters
                    SetHF(sh.FirstHeader, .FirstPage.Header) : SetHF(sh.FirstFooter, .FirstPage.Footer)
                    SetHF(sh.Header, .DefaultPage.Header) : SetHF(sh.Footer, .DefaultPage.Footer)
                End With
                ' ProtectionSettings, such as AllowEditingObjects, is not written by this stub;
                ' GemBox saves those flags along with the sheet protection.
                If ws.Protected Then sh.ProtectSheet("")
            Next
            wb.Write(stream, True)
        End Sub

        Private Sub SetHF(hf As SS.IHeaderFooter, c As HeaderFooterPageContent)
            hf.Left = c.LeftSection.Content : hf.Center = c.CenterSection.Content : hf.Right = c.RightSection.Content
        End Sub

        Private Function Rgb(c As Color) As XSSFColor
            Return New XSSFColor(New Byte() {255, c.R, c.G, c.B})
        End Function

        Private Function StyleOf(wb As XSSFWorkbook, cache As Dictionary(Of String, SS.ICellStyle), s As CellStyle, fmt As String) As SS.ICellStyle
            Dim f = s.Font
            Dim key = String.Join("|", s.HorizontalAlignment, s.VerticalAlignment, s.WrapText, fmt, f.Name, f.Size, f.Weight, f.Color.ToArgb(),
                If(s.FillPattern.Solid.HasValue, s.FillPattern.Solid.Value.ToArgb(), 0), String.Join(",", s.Borders.Sides.Select(Function(b) b.Key & b.Value.ToString())))
            If cache.ContainsKey(key) Then Return cache(key)
            Dim st = DirectCast(wb.CreateCellStyle(), XSSFCellStyle)
            st.Alignment = CType([Enum].Parse(GetType(SS.HorizontalAlignment), s.HorizontalAlignment.ToString()), SS.HorizontalAlignment)
            st.VerticalAlignment = CType([Enum].Parse(GetType(SS.VerticalAlignment), s.VerticalAlignment.ToString()), SS.VerticalAlignment)
            st.WrapText = s.WrapText
            If fmt > "" Then st.DataFormat = wb.CreateDataFormat().GetFormat(fmt)
            Dim xf = DirectCast(wb.CreateFont(), XSSFFont)
            xf.FontName = f.Name : xf.FontHeight = f.Size : xf.IsBold = f.Weight > 400 : xf.SetColor(Rgb(f.Color))
            st.SetFont(xf)
            If s.FillPattern.Solid.HasValue Then st.FillPattern = SS.FillPattern.SolidForeground : st.SetFillForegroundColor(Rgb(s.FillPattern.Solid.Value))
            For Each b In s.Borders.Sides
                Dim bs = If(b.Value.Item2 = LineStyle.Thin, SS.BorderStyle.Thin, SS.BorderStyle.None), bc = Rgb(b.Value.Item1)
                If b.Key = MultipleBorders.Bottom Then st.BorderBottom = bs : st.SetBottomBorderColor(bc)
                If b.Key = MultipleBorders.Right Then st.BorderRight = bs : st.SetRightBorderColor(bc)
            Next
            cache(key) = st
            Return st
        End Function

        ' Pages of text lines: each row's cell texts joined by spaces; a new page when one is full and for each sheet.
        Private Function Pages(ef As ExcelFile) As List(Of Tuple(Of List(Of String), Integer, Integer))
            Dim res As New List(Of Tuple(Of List(Of String), Integer, Integer))
            For Each ws In ef.Worksheets
                Dim w = If(ws.PrintOptions.Portrait, 595, 842), h = If(ws.PrintOptions.Portrait, 842, 595), per = (h - 72) \ 11
                Dim page As List(Of String) = Nothing
                For Each r In ws.Rows
                    If page Is Nothing OrElse page.Count = per Then page = New List(Of String) : res.Add(Tuple.Create(page, w, h))
                    page.Add(String.Join(" ", r.AllocatedCells.Select(Function(c) c.Text.Replace(vbCr, "").Replace(vbLf, " "))).TrimEnd())
                Next
            Next
            If res.Count = 0 Then res.Add(Tuple.Create(New List(Of String), 595, 842))
            Return res
        End Function

        ''' <summary>
        ''' Styles, column widths, headers, footers, the print area and print titles are not applied
        ''' to this PDF; GemBox lays the PDF pages out with them.
        ''' </summary>
        Sub SavePdf(ef As ExcelFile, stream As Stream)
            Dim enc = Encoding.GetEncoding(28591), ms As New MemoryStream, offs As New List(Of Long)
            Dim put = Sub(s As String)
                          Dim b = enc.GetBytes(s)
                          ms.Write(b, 0, b.Length)
                      End Sub
            Dim obj = Sub(body As String)
                          offs.Add(ms.Position)
                          put(offs.Count & " 0 obj" & vbLf & body & vbLf & "endobj" & vbLf)
                      End Sub
            Dim pg = Pages(ef)
            put("%PDF-1.4" & vbLf)
            obj("<< /Type /Catalog /Pages 2 0 R >>")
            obj("<< /Type /Pages /Count " & pg.Count & " /Kids [" & String.Join(" ", pg.Select(Function(p, i) (4 + 2 * i) & " 0 R")) & "] >>")
            obj("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For i = 0 To pg.Count - 1
                Dim p = pg(i), sb As New StringBuilder("BT /F1 9 Tf 11 TL 36 " & (p.Item3 - 36) & " Td" & vbLf)
                For Each l In p.Item1
                    Dim t = New String(l.Select(Function(ch) If(AscW(ch) > 255, "?"c, ch)).ToArray())
                    sb.Append("(" & t.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '" & vbLf)
                Next
                sb.Append("ET")
                obj("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & p.Item2 & " " & p.Item3 & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>")
                obj("<< /Length " & enc.GetByteCount(sb.ToString()) & " >>" & vbLf & "stream" & vbLf & sb.ToString() & vbLf & "endstream")
            Next
            Dim xref = ms.Position
            put("xref" & vbLf & "0 " & (offs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offs
                put(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            put("trailer" & vbLf & "<< /Size " & (offs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            ms.WriteTo(stream)
        End Sub

        ' A valid XPS package with one blank fixed page per PDF page (text needs an embedded font).
        Sub SaveXps(ef As ExcelFile, stream As Stream)
            Const ns = "xmlns=""http://schemas.microsoft.com/xps/2005/06"""
            Dim pg = Pages(ef), ms As New MemoryStream
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Dim part = Sub(name As String, text As String)
                               Using w As New StreamWriter(zip.CreateEntry(name).Open())
                                   w.Write(text)
                               End Using
                           End Sub
                part("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/>" &
                     "<Default Extension=""fdseq"" ContentType=""application/vnd.ms-package.xps-fixeddocumentsequence+xml""/><Default Extension=""fdoc"" ContentType=""application/vnd.ms-package.xps-fixeddocument+xml""/>" &
                     "<Default Extension=""fpage"" ContentType=""application/vnd.ms-package.xps-fixedpage+xml""/></Types>")
                part("_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""R0"" Type=""http://schemas.microsoft.com/xps/2005/06/fixedrepresentation"" Target=""/FixedDocSeq.fdseq""/></Relationships>")
                part("FixedDocSeq.fdseq", "<FixedDocumentSequence " & ns & "><DocumentReference Source=""/Documents/1/FixedDoc.fdoc""/></FixedDocumentSequence>")
                part("Documents/1/FixedDoc.fdoc", "<FixedDocument " & ns & ">" & String.Concat(pg.Select(Function(p, i) "<PageContent Source=""Pages/" & (i + 1) & ".fpage""/>")) & "</FixedDocument>")
                For i = 0 To pg.Count - 1
                    part("Documents/1/Pages/" & (i + 1) & ".fpage", "<FixedPage Width=""" & pg(i).Item2 * 4 \ 3 & """ Height=""" & pg(i).Item3 * 4 \ 3 & """ " & ns & " xml:lang=""en-US""/>")
                Next
            End Using
            ms.WriteTo(stream)
        End Sub

    End Module

End Namespace
