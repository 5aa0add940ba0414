Option Compare Text
Option Strict Off
Imports System.Drawing
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Writes dtData to a new single-sheet GemBox workbook and returns it in an Xitem with a result
    ''' text. Rows 0-2 hold the company, report name and filters/date, row 3 holds the column
    ''' headers and the data starts at row 4.
    ''' </summary>
    Public Function exportDStoXLS(ByVal dtData As DataTable, ByVal RptName As String, ByVal CompanyName As String, ByVal PBSDate As String, ByVal RptFilters As String, Optional ByVal RptFormat As Integer = 2) As Xitem 'export datatable to Excel

        ' Both exits fill this. xEF holds the workbook even on failure, and xResult is either
        ' "Success" or "!" followed by the exception message.
        Dim xReturn As New Xitem 'Declare Xitem which is returned as part of the function

        'Declare the various font styles/size as required
        Dim title_style As Font_Style 'font style for minor header, title, 
        ' Of these Font_Style values, only title_style's size and weight are read below. The
        ' others are only assigned.
        Dim footer_style As Font_Style 'date and user
        Dim page_header_style As Font_Style 'font style for like of header on page 2 onwards
        Dim page_footer_style As Font_Style 'Page x of  x

        SpreadsheetInfo.SetLicense("YOUR-GEMBOX-LICENSE-KEY")
        Dim ef As New ExcelFile 'Gembox excel file 

        'place all the stuff into the excel sheet
        title_style = New Font_Style With {.name = "Arial", .size = 250, .weight = 200, .underline = False, .italic = False}
        ' GemBox font sizes are in twentieths of a point, so 250 is 12.5pt and 200 is 10pt.
        footer_style = New Font_Style With {.name = "Arial", .size = 220, .weight = 600, .underline = False, .italic = True}
        page_header_style = New Font_Style With {.name = "Arial", .size = 220, .weight = 400, .underline = False, .italic = True}
        page_footer_style = New Font_Style With {.name = "Arial", .size = 200, .weight = 400, .underline = False, .italic = False}
        Dim default_style As New Font_Style With {.name = "Arial", .size = 200, .weight = 400, .underline = False, .italic = False}
        Dim header_style As New Font_Style With {.name = "Arial", .size = 200, .weight = 600, .underline = False, .italic = False}

        Dim ws As ExcelWorksheet
        Dim ec As ExcelCell
        Dim dtCols, dtDbCols, colwidth As Integer
        Dim intColStart As Integer
        Dim CompFloatList As New List(Of Integer)
        Dim CompRightAlignList As New List(Of Integer)
        Dim X As Integer
        Dim strColType, ColName As String
        Dim ColFont As ExcelFont
        Dim xTitleRows 'rows holding the titles and the column headers

        Dim xFillCol1 As Integer
        Dim xRow As Integer
        Dim intTotCols As Integer

        Dim xFillCol2 As Integer
        Dim xFillLeft, xFillRight As Integer
        Dim uFontObj As ExcelHeaderFooterCharacterFormatting 'required to handle Unicode symbols when setting a font.
        Dim eEx As Exception 'generic error message

        Try
            ' A non-empty date gets a prefix here, so the same wording appears both in the row-2
            ' cell and in the page header further on.
            If PBSDate > "" Then PBSDate = " as at: " & PBSDate

            ' Sets the workbook's default font to 10pt dark grey. Cells that get no explicit font
            ' settings inherit it.
            ef.Styles.Normal.Font.Size = 200
            ef.Styles.Normal.Font.Color = ColorTranslator.FromHtml("#3c3c3c")

            ' Before truncating to 30 characters, the report name loses "/", "*", "#" and ":" ("/"
            ' becomes "&"), because these characters are not accepted in a worksheet name.
            ws = ef.Worksheets.Add(Mid(RptName.Replace("/", "&").Replace("*", "").Replace("#", "").Replace(":", ""), 1, 30))
            Dim hf As SheetHeaderFooter = ws.HeadersFooters
            ' startFill is the zero-based index of the header row. Both the frozen-pane split and
            ' the print area are computed from it.
            Dim startFill As Integer = 3
            xFillCol1 = 0 'start on the first row

            ' Row 0 is the company name, row 1 the report name and row 2 the filters followed by
            ' the date. All three sit in column A, left aligned.
            ec = ws.Cells(xFillCol1, 0)
            ec.Value = CompanyName
            ec.Style.Font.Color = Drawing.Color.DimGray
            ec.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            ec.Style.Font.Size = title_style.size
            ec.Style.Font.Weight = title_style.weight
            'The minor titles start 1 rows after the main one, and are all left aligned.
            ec = ws.Cells(xFillCol1 + 1, 0)
            ec.Value = RptName
            ec.Style.Font.Color = Drawing.Color.DimGray
            ec.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            ec.Style.Font.Size = title_style.size
            ec.Style.Font.Weight = title_style.weight
            ec = ws.Cells(xFillCol1 + 2, 0)
            ec.Value = RptFilters & " " & PBSDate
            ec.Style.Font.Color = Drawing.Color.DimGray
            ec.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            ec.Style.Font.Size = 220
            xFillCol1 = startFill

            ' XLSDEF carries a per-row style marker, and the row loop reads it unconditionally.
            ' Adding the column when it is absent keeps that lookup from failing. The caller's
            ' table is changed by this.
            If Not dtData.Columns.Contains("XLSDEF") Then dtData.Columns.Add("XLSDEF")

            'Now the main titles are done, we do the column headers, and work our way across.
            dtCols = -1

            For xColTot = 0 To dtData.Columns.Count - 1
                ' The XLSDEF column is never written to the sheet. dtCols counts only the written
                ' columns, so the sheet columns stay contiguous.
                If UCase(dtData.Columns(xColTot).ColumnName) <> "XLSDEF" Then
                    dtCols = dtCols + 1
                    ec = ws.Cells(xFillCol1, dtCols)
                    ec.Style.WrapText = True
                    ec.Row.SetHeight(10, LengthUnit.Millimeter)
                    ec.Style.VerticalAlignment = VerticalAlignmentStyle.Center
                    ec.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#4c68a2"))
                    ec.Style.Font.Color = Drawing.Color.White
                    ec.Value = dtData.Columns(xColTot).ColumnName
                    ' convert to uppercase if string length = 2
                    If ec.Value.length = 2 Then ec.Value = UCase(ec.Value)
                    ' Left alignment is set column-wide here. Alignments chosen later per cell or
                    ' per column override it.
                    ws.Columns(dtCols).Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
                End If
            Next

            ' Freezes rows 0-3, so the titles and headers stay visible while scrolling. startFill
            ' + 2 gives "A5", the top-left cell of the scrolling pane, and Trim removes the
            ' leading space that Str adds.
            ws.Panes = New WorksheetPanes(PanesState.Frozen, 0, startFill + 1, "A" & Trim(Str(startFill + 2)), PanePosition.BottomLeft)

            CompFloatList = New List(Of Integer)
            CompRightAlignList = New List(Of Integer)

            ' Data row xRow is written to sheet row xRow + 4, directly below the header row.
            For xRow = 0 To dtData.Rows.Count - 1
                dtCols = -1
                For xColTot = 0 To dtData.Columns.Count - 1
                    If UCase(dtData.Columns(xColTot).ColumnName) <> "XLSDEF" Then
                        dtCols = dtCols + 1
                        ec = ws.Cells(xRow + xFillCol1 + 1, dtCols)
                        ec.Style.WrapText = False
                        ec.Row.SetHeight(7, LengthUnit.Millimeter)
                        ec.Style.VerticalAlignment = VerticalAlignmentStyle.Center
                        ec.Style.Font.Color = Drawing.Color.Black
                        ' A blank marker gives alternating stripes: even rows are WhiteSmoke and
                        ' odd rows are white. "H:" makes the row bold. "S:" gives it a light blue
                        ' fill. "G:" gives it the header's dark blue fill with white text. Any
                        ' other marker gets no fill.
                        If Trim(dtData.Rows(xRow)("XLSDEF") & "") = "" Then
                            If xRow Mod 2 = 0 Then
                                ec.Style.FillPattern.SetSolid(Drawing.Color.WhiteSmoke)
                            Else
                                ec.Style.FillPattern.SetSolid(Drawing.Color.White)
                            End If
                        Else
                            If Trim(dtData.Rows(xRow)("XLSDEF") & "") = "H:" Then
                                ec.Style.Font.Color = Drawing.Color.Black
                                ec.Style.Font.Weight = 600
                            End If
                            If Trim(dtData.Rows(xRow)("XLSDEF") & "") = "S:" Then
                                ec.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#cde4f2"))
                                ec.Style.Font.Color = Drawing.Color.Black
                            End If
                            If Trim(dtData.Rows(xRow)("XLSDEF") & "") = "G:" Then
                                ec.Style.FillPattern.SetSolid(ColorTranslator.FromHtml("#4c68a2"))
                                ec.Style.Font.Color = Drawing.Color.White
                            End If
                        End If
                        ' Branches on the .NET type name. Strings and dates are written as trimmed
                        ' text, so dates reach the sheet as text rather than as date values.
                        strColType = dtData.Columns(xColTot).DataType.Name
                        If strColType = "String" Or strColType = "DateTime" Then
                            ec.Value = Trim(dtData.Rows(xRow)(xColTot) & "")
                        ElseIf strColType = "Boolean" Then
                            ec.Value = dtData.Rows(xRow)(xColTot)
                        Else
                            ' A missing or blank ExcelAlignment property counts as not set. A
                            ' column without it is queued for right alignment, except the first
                            ' column.
                            If dtData.Columns(xColTot).ExtendedProperties.Item("ExcelAlignment") > "" Then
                                If dtData.Columns(xColTot).ExtendedProperties.Item("ExcelAlignment") = "Left" Then
                                    ec.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
                                End If
                                If dtData.Columns(xColTot).ExtendedProperties.Item("ExcelAlignment") = "Center" Then
                                    ec.Style.HorizontalAlignment = HorizontalAlignmentStyle.Center
                                End If
                                If dtData.Columns(xColTot).ExtendedProperties.Item("ExcelAlignment") = "Right" Then
                                    ec.Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
                                End If
                            Else
                                If Not CompRightAlignList.Contains(dtCols) And dtCols > 0 Then
                                    CompRightAlignList.Add(dtCols)
                                End If
                            End If
                            If dtData.Columns(xColTot).ExtendedProperties.Item("ExcelFormat") > "" Then
                                ' A column-specific ExcelFormat rounds through text and back to a
                                ' number. For example, 3.14159 with "0.00" gives "3.14" and is
                                ' written as 3.14.
                                ec.Value = ParseFormattedNumber(Format(Val(Convert.ToString(dtData.Rows(xRow)(xColTot), System.Globalization.CultureInfo.InvariantCulture)), CStr(dtData.Columns(xColTot).ExtendedProperties.Item("ExcelFormat"))))
                            Else
                                ' Columns whose name contains "qty" are rounded to whole numbers:
                                ' 3.6 becomes "4", and 0 becomes "", which Val turns into 0. All
                                ' other numeric columns are rounded to two decimals, for example
                                ' 1234.5 becomes "1234.50", and are queued for the "#.00" column
                                ' format.
                                If InStr(LCase(dtData.Columns(xColTot).ColumnName), "qty") = 0 Then
                                    ec.Value = Convert.ToDecimal(Format(Val(dtData.Rows(xRow)(xColTot) & ""), "#.#0"))
                                    If Not CompFloatList.Contains(dtCols) Then
                                        CompFloatList.Add(dtCols)  'List of columns that should be Decimals
                                    End If
                                Else
                                    ec.Value = Val(Format(Val(dtData.Rows(xRow)(xColTot) & ""), "#"))
                                End If
                            End If
                        End If
                        ' The ExtendedProperty "ExcelBorder" = "BorderRight" draws a thin black
                        ' right border on every data cell of that column.
                        If dtData.Columns(xColTot).ExtendedProperties.Item("ExcelBorder") = "BorderRight" Then
                            ec.Style.Borders.SetBorders(MultipleBorders.Right, SpreadsheetColor.FromName(ColorName.Black), LineStyle.Thin)
                        End If
                    End If

                Next

            Next

            'carry the styles of the title and header rows across the columns
            xTitleRows = xFillCol1
            ' For rows 0 to 3, the fill and font of column A are copied to the other columns, so
            ' the title and header styling spans the table's width.
            For xTitleRow As Integer = 0 To xTitleRows
                intColStart = 4
                For xTitleCol As Integer = 1 To dtData.Columns.Count - 2 'sheet columns: the table's less XLSDEF
                    ws.Cells(xTitleRow, xTitleCol).Style.FillPattern = ws.Cells(xTitleRow, 0).Style.FillPattern
                    ws.Cells(xTitleRow, xTitleCol).Style.Font = ws.Cells(xTitleRow, 0).Style.Font
                Next
            Next

            ' These two passes run after all rows are written, so each queued column is formatted
            ' once as a whole column, not cell by cell.
            For X = 0 To CompFloatList.Count - 1
                ws.Columns(CompFloatList(X)).Style.NumberFormat = "#.00"
            Next

            For X = 0 To CompRightAlignList.Count - 1
                ws.Columns(CompRightAlignList(X)).Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
            Next

            ' Repeats sheet row 3, the header row, at the top of every printed page.
            ws.NamedRanges.SetPrintTitles(ws.Rows(3), 1)

            ws.PrintOptions.FitWorksheetWidthToPages = 1
            ws.ViewOptions.ShowGridLines = False
            ws.PrintOptions.PrintGridlines = False
            ws.ViewOptions.ViewType = ViewType.Normal

            Dim blnPortrait As Boolean = True
            ' The count includes XLSDEF, so a table with eight or more columns including the
            ' marker prints in landscape.
            If dtData.Columns.Count > 7 Then blnPortrait = False

            ws.PrintOptions.Portrait = blnPortrait
            ws.PrintOptions.HorizontalCentered = True
            ws.PrintOptions.LeftMargin = 0.3
            ws.PrintOptions.RightMargin = 0.3
            ' Derives the column letters of the last column from its first cell's position. "C1"
            ' has a digit second, so it keeps "C". "AB1" has a letter second, so it keeps "AB".
            ' The row count plus one is then appended.
            Dim LastCellPosition As String = ws.Columns.Last.Cells.StartPosition & Trim(Str(ws.Rows.Count + 1))
            If Val(Mid(LastCellPosition, 2, 1)) = 0 Then
                LastCellPosition = Mid(ws.Columns.Last.Cells.StartPosition, 1, 2) & Trim(Str(ws.Rows.Count + 1))
            Else
                LastCellPosition = Mid(ws.Columns.Last.Cells.StartPosition, 1, 1) & Trim(Str(ws.Rows.Count + 1))
            End If
            ' The print area starts at the header row. Rows 0-2 are left out because the page
            ' header repeats their content.
            ws.NamedRanges.SetPrintArea(ws.Cells.GetSubrange("A" & Trim(Str(startFill + 1)), LastCellPosition))
            ws.ViewOptions.ViewType = ViewType.PageLayout
            ws.ViewOptions.ShowZeroValues = False

            'Next we need to auto-fit the columns, to help formatting for reasonable screen sizes.
            intTotCols = ws.CalculateMaxUsedColumns
            Dim sCateg As String = ""
            Dim iColumnWidth As Integer

            ' An ExcelWidth property is used verbatim. Otherwise the column is auto-fitted from
            ' row 1 down. Names and descriptions are then capped at 10000, "message" is fixed at
            ' 15000, and the first column is capped at 6500. All values are in GemBox column-width
            ' units.
            For dtCols = 0 To intTotCols - 1
                dtDbCols = dtCols + If(dtCols >= dtData.Columns.IndexOf("XLSDEF"), 1, 0)
                If dtData.Columns(dtDbCols).ExtendedProperties.Item("ExcelWidth") > "" Then
                    ws.Columns(dtCols).Width = Val(dtData.Columns(dtDbCols).ExtendedProperties.Item("ExcelWidth"))
                Else
                    ws.Columns(dtCols).AutoFit(1, ws.Rows(1), ws.Rows(ws.Rows.Count - 1))
                    sCateg = LCase(dtData.Columns(dtDbCols).ColumnName)
                    If sCateg = "name" Or InStr(sCateg, "desc") > 0 Then
                        If ws.Columns(dtCols).Width > 10000 Then ws.Columns(dtCols).Width = 10000
                    End If
                    If (sCateg = "message") Then ws.Columns(dtCols).Width = 15000
                    If dtCols = 0 Then
                        If ws.Columns(dtCols).Width > 6500 Then ws.Columns(dtCols).Width = 6500
                    End If
                End If
            Next

            ColFont = New ExcelFont()
            ColFont.Size = 250
            ColFont.Name = "Arial"

            ' A failure while building headers or footers is only logged. The workbook is still
            ' returned with "Success".
            Try
                ' Every page, the first page included, gets "Printed <date>" on the left and "Page
                ' n of m" on the right.
                hf.FirstPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
                hf.DefaultPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
                hf.FirstPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)
                hf.DefaultPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.NumberOfPages)

                hf.AlignWithMargins = True
                hf.ScaleWithDoc = True
                If RptFormat = 1 Then 'split this into B format
                    hf.FirstPage.Header.CenterSection.Content = "&""Arial,Regular""&12&I" & CompanyName
                    hf.DefaultPage.Header.CenterSection.Content = "&""Arial,Regular""&12&I" & CompanyName

                    hf.FirstPage.Header.LeftSection.Content = "&""Arial,Regular""&12&I" & RptName & ControlChars.NewLine & "&""Arial,Regular""&10&I" & RptFilters
                    hf.DefaultPage.Header.LeftSection.Content = "&""Arial,Regular""&12&I" & RptName & ControlChars.NewLine & "&""Arial,Regular""&10&I" & RptFilters
                    If PBSDate > "" Then
                        hf.FirstPage.Header.RightSection.Content = "&""Arial,Regular""&10&I" & PBSDate
                        hf.DefaultPage.Header.RightSection.Content = "&""Arial,Regular""&10&I" & PBSDate
                    End If
                Else
                    ' The default format appends plain text in ColFont. The filters are limited to
                    ' their first 200 characters on a second line.
                    Dim strNameFilter As String = RptName
                    If RptFilters > "" Then strNameFilter = RptName & ControlChars.NewLine & Mid(RptFilters, 1, 200)

                    hf.FirstPage.Header.CenterSection.Append(CompanyName)

                    hf.DefaultPage.Header.CenterSection.Append(CompanyName)
                    hf.FirstPage.Header.LeftSection.Append(strNameFilter, ColFont)
                    hf.DefaultPage.Header.LeftSection.Append(strNameFilter, ColFont)

                    If PBSDate > "" Then
                        hf.FirstPage.Header.RightSection.Append(PBSDate)
                        hf.DefaultPage.Header.RightSection.Append(PBSDate)
                    End If
                End If
            Catch eEx
                addToLogFile("Reports headerFooter error: " & eEx.Message)
            End Try
            ws.Protected = False 'dont want protection on worksheet
            ws.ProtectionSettings.AllowEditingObjects = False

            xReturn.xEF = ef
            xReturn.xResult = "Success"
            Return xReturn

        Catch ex As Exception
            ' The sheet is returned as far as it was built. Callers can tell failure by the
            ' leading "!".
            xReturn.xEF = ef
            xReturn.xResult = "!" & ex.Message
            Return xReturn

        End Try
    End Function

    ''' <summary>
    ''' Builds an OR clause that tests slqField against each comma-separated value, with single
    ''' quotes doubled. For example, "A,B'C" with field "code" gives "(code = 'A' or code =
    ''' 'B''C')". Values are not trimmed, so "A, B" compares against ' B'. An empty list still
    ''' yields one item, "(code = '')".
    ''' </summary>
    Public Function extendCsgnArea(ByVal csgnArray, ByVal slqField) As String

        Dim tmpArray() As String
        Dim xStr As String = ""

        ' iterate csgn limit based on splitting tmp array by commas
        tmpArray = csgnArray.split(",")
        For i = 0 To tmpArray.Count - 1
            ' The separator goes before every value except the first, so the clause never starts
            ' or ends with "or".
            If xStr > "" Then
                xStr += " or "
            End If
            xStr = xStr & slqField & " = '" & Replace(tmpArray(i), "'", "''") & "'"
        Next

        ' append brackets if string not blank
        If xStr > "" Then
            xStr = "(" & xStr & ")"
        End If

        Return xStr

    End Function

    Private Function ParseFormattedNumber(ByVal s As String) As Double
        Dim d As Double
        If Not Double.TryParse(s, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture, d) Then Return Val(s)
        Return d
    End Function


End Class
