' Turns the result of any SQL query into a formatted GemBox worksheet. Before running the query,
' it checks a key and PIN that arrive packed into serverIP against the Info name and a userlist
' option. It reads the company name and date from the Info table, then runs the query either
' against the local database file or through the server. From the query's WHERE clause, or from a
' supplied caption, it builds a filter caption. It then writes three title rows, a header row at
' row 3 and striped data rows, followed by print area, column widths, headers and footers. Errors
' never throw: the Xitem carries the workbook and either "Success" or "!" plus the message.
Option Compare Text
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Web
Imports GemBox.Spreadsheet
Imports System.Drawing
Imports System.Text.RegularExpressions

Partial Public Class GenerateXLReport

#Region "Generate SQL Command Output 09/13/2017"
    ''' <summary>
    ''' Reads shared fields validationKey, validationPinCode, bypassKeyValidation and the
    ''' report-type flags. Callers must check whether xResult starts with "!".
    ''' </summary>
    Public Function GenerateSQLOutput(ByVal RptName As String, SQLQuery As String, ByVal DBLocation As String, ByVal isIE As Boolean, ByVal RptFormat As Integer, ByVal serverIP As String, Optional ByVal db As String = "pbs.mdb", Optional customFilterDisplay As String = "", Optional ByVal ShowCellBorders As Boolean = False) As Xitem
        Dim xItem As New Xitem
        Dim dtInfo As New DataTable
        Dim dataTable As New DataTable
        Dim dsMain As New DataSet
        Dim pbsQuery As String
        Dim PBSFilter As String = ""
        ' GemBox needs the license set before any ExcelFile is created.
        SpreadsheetInfo.SetLicense("GEMBOX-LICENSE-KEY")
        Dim ef = New ExcelFile
        Dim rowNum As Integer
        Try
            ' The validation fields are shared, so they are cleared first to stop values from a
            ' previous call from carrying over.
            validationKey = "" : validationPinCode = ""
            Dim key As String = serverIP
            If key > "" Then
                ' serverIP may be packed as host@KEY@PIN, which splits into host, key and PIN. A
                ' value like "@KEY@PIN" leaves serverIP empty, so the local database is read.
                If InStr(key, "@") > 0 Then
                    serverIP = key.Split("@")(0)
                    validationKey = key.Split("@")(1)
                    If key.Split("@").Length > 2 Then validationPinCode = key.Split("@")(2)
                End If
            End If
            ' With no "@" the key stays empty and this always throws, whatever bypassKeyValidation
            ' holds.
            If validationKey = "" Or (validationPinCode = "" And (Not bypassKeyValidation)) Then Throw New ArgumentException("Validation not provided")


            If db = "" Then db = "pbs.mdb"

            Dim dbLoc As String = DBLocation
            ' The file name is split off when the path names an .mdb file. For example,
            ' X\Data\\Sales.mdb becomes db Sales.mdb and dbLoc X\Data. Otherwise dbLoc keeps
            ' DBLocation as it was passed in.
            DBLocation = DBLocation.Replace("\\", "\")
            If InStr(LCase(DBLocation), ".mdb") > 0 Then
                db = DBLocation.Split("\")(DBLocation.Split("\").Length - 1)
                dbLoc = DBLocation.Replace("\" & db, "")
            End If


            ' The Info row is always read from pbs.mdb in dbLoc, even when db names another file.
            pbsQuery = "select name, pbsdate from info"
            If serverIP = "" Then
                dsMain = GetPBSData(pbsQuery, "Info", dbLoc & "\pbs.mdb", "", 0, False, "", "", False, "")
            Else
                dsMain = (NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & fnWeb(pbsQuery) & "&lcn=" & dbLoc & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"))
            End If
            If Mid(dsMain.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsMain.DataSetName)
            End If
            If dsMain.Tables.Count = 0 Then Throw New Exception(dsMain.DataSetName)

            ' The table is copied because dsMain is reused for the main query below.
            dtInfo = dsMain.Tables(0).Copy
            If validationKey > "" And Not bypassKeyValidation Then
                ' Only letters, digits, hyphen, slash and dot are compared, case-insensitively,
                ' against the first 20 characters of Name. For example, key "ACME TRADING LTD"
                ' matches the Name "Acme Trading, Ltd".
                Dim valKeyTrim As String = Regex.Replace(validationKey, "[^A-Za-z0-9\-/.]", "")
                Dim compVal As String = Regex.Replace(Mid(dtInfo.Rows(0)("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")
                If LCase(valKeyTrim) <> LCase(compVal) Then Throw New ArgumentException("Validation failed")
            End If

            Dim loc As String = "Select value from userlist where field = 'option_reportpincode'"
            Dim dtWARNING As DataTable = Nothing
            If serverIP = "" Then
                dtWARNING = GetPBSData(loc, "userlist", dbLoc & "\pbs.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                dtWARNING = (NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & fnWeb(loc) & "&lcn=" & dbLoc & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false")).Tables(0)
            End If
            ' The PIN option row must exist even when validation is bypassed, and only its first
            ' row is compared.
            If dtWARNING.Rows.Count = 0 Then Throw New ArgumentException("Report Key not setup...")

            If validationPinCode > "" And (Not bypassKeyValidation) Then
                If LCase(validationPinCode) <> LCase(dtWARNING.Rows(0)("Value")) Then Throw New ArgumentException("Validation Pin failed")
            End If


            ' The query is checked with spaces removed, the original is logged, and then "= null"
            ' or "=null" is rewritten as "is null".
            If InStr(LCase(SQLQuery.Replace(" ", "")), "=null") > 0 Then
                addToLogFile("**isNullFix** GenSQLOut: rptname: " & RptName & " ---- sql: " & SQLQuery)
                SQLQuery = SQLQuery.Replace("= null", "is null") : SQLQuery = SQLQuery.Replace("=null", "is null")
            End If
            If serverIP = "" Then
                dsMain = GetPBSData(SQLQuery, "data", dbLoc & "\" & db, "", 0, False, "", "", False, "")
            Else
                dsMain = (NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & fnWeb(SQLQuery) & "&lcn=" & dbLoc & "&db=" & db & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"))
            End If
            If Mid(dsMain.DataSetName, 1, 1) = "!" Then
                Throw New Exception(dsMain.DataSetName)
            End If
            If dsMain.Tables.Count = 0 Then Throw New Exception(dsMain.DataSetName)
            ' An empty result is reported as a failure, not as a blank sheet.
            If dsMain.Tables(0).Rows.Count = 0 Then Throw New Exception("No Data to View")

            dataTable = dsMain.Tables(0).Copy


            Dim sqlpart As String = ""
            ' Keeps the text from " where" up to just before " order by". For example, "select a
            ' from t where x='b' order by a" leaves "where x='b'" once trimmed.
            If InStr(LCase(SQLQuery), " where") > 0 Then sqlpart = Mid(SQLQuery, InStr(LCase(SQLQuery), " where"), SQLQuery.Length)
            If InStr(LCase(sqlpart), " order by") > 0 Then sqlpart = Mid(sqlpart, 1, InStr(LCase(sqlpart), " order by"))

            If customFilterDisplay > "" Then
                PBSFilter = customFilterDisplay
            Else
                PBSFilter = Trim(sqlpart).Replace(vbLf, "").Replace(vbCr, "")
                If Trim(PBSFilter) > "" Then PBSFilter = cleanReportText(PBSFilter)
                PBSFilter = Trim(PBSFilter)
                Dim isStr As Boolean = False
                ' Characters inside quotes are upper-cased, and then the quotes are dropped. For
                ' example, area='shop1' becomes area=SHOP1.
                For y = 1 To Len(PBSFilter)
                    If Mid(PBSFilter, y, 1) = "'" Then
                        If Not isStr Then
                            isStr = True
                        Else
                            isStr = False
                        End If
                    End If
                    If isStr = True Then
                        Mid(PBSFilter, y, 1) = UCase(Mid(PBSFilter, y, 1))
                    End If
                Next
                PBSFilter = PBSFilter.Replace("'", "")
            End If


#Region "Excel Formatting"
            Dim cell As ExcelCell

            ' GemBox font sizes are in twentieths of a point, so 200 is 10 pt, 220 is 11 pt and
            ' 250 is 12.5 pt.
            ef.Styles.Normal.Font.Size = 20 * 10
            ef.Styles.Normal.Font.Color = System.Drawing.ColorTranslator.FromHtml("#3c3c3c")

            ' The name is cleaned of characters a sheet name cannot hold, with / becoming &, and
            ' is cut to 30 characters.
            Dim ws = ef.Worksheets.Add(Mid(RptName.Replace("/", "&").Replace("*", "").Replace("#", "").Replace(":", ""), 1, 30))

            ' Rows 0 to 2 hold the company name, report name and filter caption, and row 3 holds
            ' the column headers.
            Dim setRowHeader As Integer = 3
            rowNum = 0
            cell = ws.Cells(rowNum, 0) : cell.Value = dtInfo.Rows(0)("Name") : cell.Style.Font.Color = Color.DimGray
            cell.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            cell.Style.Font.Size = 25 * 10
            cell = ws.Cells(rowNum + 1, 0) : cell.Value = RptName : cell.Style.Font.Color = Color.DimGray
            cell.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            cell.Style.Font.Size = 25 * 10
            cell = ws.Cells(rowNum + 2, 0)
            ' These report types show only the caption and leave out the " Dated:" suffix.
            If isProfitLoss Or isBalanceSheet Or isTrialBalance Or is12MonthGLRpt Then 'Prints out what the report title in formsetup
                cell.Value = Trim(PBSFilter & "") 'Leave out When Printing the pbs sql exec command (not want on a report)
            Else
                cell.Value = Trim(PBSFilter & " Dated: " & dtInfo.Rows(0)("PbsDate")) 'Leave out When Printing the pbs sql exec command (not want on a report)
            End If
            cell.Style.Font.Color = Color.DimGray
            cell.Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
            cell.Style.Font.Size = 22 * 10
            rowNum = setRowHeader
            For col = 0 To dataTable.Columns.Count - 1
                cell = ws.Cells(rowNum, col)

                cell.Style.WrapText = True
                cell.Row.SetHeight(10, LengthUnit.Millimeter)
                cell.Style.VerticalAlignment = VerticalAlignmentStyle.Center
                cell.Style.FillPattern.SetSolid(System.Drawing.ColorTranslator.FromHtml("#4c68a2"))
                cell.Style.Font.Color = Color.White
                If ShowCellBorders Then
                    cell.Style.Borders.SetBorders(MultipleBorders.Right, SpreadsheetColor.FromName(ColorName.DarkGray), LineStyle.Thin)
                    cell.Style.Borders.SetBorders(MultipleBorders.Bottom, SpreadsheetColor.FromName(ColorName.DarkGray), LineStyle.Thin)
                End If
                ' Names are proper-cased, Descr and Desc become Description, and two-letter names
                ' are upper-cased. For example, id becomes ID.
                cell.Value = StrConv(dataTable.Columns(col).ColumnName, VbStrConv.ProperCase)
                If cell.Value = "Descr" Or cell.Value = "Desc" Then cell.Value = "Description"
                If cell.Value.length = 2 Then cell.Value = UCase(cell.Value)
                ws.Columns(col).Style.HorizontalAlignment = HorizontalAlignmentStyle.Left
                cell.Style.HorizontalAlignment = HorizontalAlignmentStyle.Center

            Next
            ' Freezes the four rows down to the header, so scrolling starts at A5.
            ws.Panes = New WorksheetPanes(PanesState.Frozen, 0, setRowHeader + 1, "A" & Trim(Str(setRowHeader + 2)), PanePosition.BottomLeft)
            Dim numDecList As New List(Of Integer)
            Dim lstProperCellFormat As New List(Of Integer)
            For row = 0 To dataTable.Rows.Count - 1
                For col = 0 To dataTable.Columns.Count - 1
                    cell = ws.Cells(rowNum + row + 1, col)
                    cell.Style.WrapText = False
                    cell.Row.SetHeight(7, LengthUnit.Millimeter)
                    cell.Style.VerticalAlignment = VerticalAlignmentStyle.Center
                    cell.Style.Font.Color = Color.Black
                    If ShowCellBorders Then
                        cell.Style.Borders.SetBorders(MultipleBorders.Right, SpreadsheetColor.FromName(ColorName.DarkGray), LineStyle.Thin)
                        cell.Style.Borders.SetBorders(MultipleBorders.Bottom, SpreadsheetColor.FromName(ColorName.DarkGray), LineStyle.Thin)
                    End If
                    ' Even data rows get WhiteSmoke and odd rows white, which gives alternate
                    ' striping.
                    If row Mod 2 = 0 Then cell.Style.FillPattern.SetSolid(Color.WhiteSmoke) Else cell.Style.FillPattern.SetSolid(Color.White)

                    Dim dataType As String = dataTable.Columns(col).DataType.Name
                    ' Dates are written as trimmed text, not as date values.
                    If dataType = "String" Or dataType = "DateTime" Then  'string var
                        cell.Value = Trim(dataTable.Rows(row).Item(col) & "")  'THis is causing an overflow on a saved filter
                    ElseIf dataType = "Boolean" Then
                        cell.Value = dataTable.Rows(row).Item(col)
                    Else  'numeric var
                        cell.Style.HorizontalAlignment = HorizontalAlignmentStyle.Right
                        If Not lstProperCellFormat.Contains(col) And col > 0 Then lstProperCellFormat.Add(col)
                        ' Numeric columns whose names lack qty and uid are rounded to two
                        ' decimals, so 12.347 becomes 12.35. The other numeric columns are rounded
                        ' to whole numbers, so 4.6 becomes 5.
                        If InStr(LCase(dataTable.Columns(col).ColumnName), "qty") = 0 And InStr(LCase(dataTable.Columns(col).ColumnName), "uid") = 0 Then
                            cell.Value = Convert.ToDecimal(Format(Val(dataTable.Rows(row).Item(col) & ""), "#.#0"))
                            If Not numDecList.Contains(col) Then numDecList.Add(col)
                        Else
                            cell.Value = Val(Format(Val(dataTable.Rows(row).Item(col) & ""), "#"))
                        End If
                    End If
                Next
            Next

            ' Only columns that received a two-decimal value get the #.00 number format.
            For i = 0 To numDecList.Count - 1
                ws.Columns(numDecList(i)).Style.NumberFormat = "#.00"
            Next

            ' Header row 3 is repeated at the top of each printed page.
            ws.NamedRanges.SetPrintTitles(ws.Rows(3), 1)
            ws.PrintOptions.FitWorksheetWidthToPages = 1
            ws.ViewOptions.ShowGridLines = False
            ws.PrintOptions.PrintGridlines = False
            ws.ViewOptions.ViewType = ViewType.Normal

            Dim ptrait As Boolean = True
            ' More than six columns switches printing to landscape.
            If dataTable.Columns.Count > 6 Then ptrait = False
            ws.PrintOptions.Portrait = ptrait
            ws.PrintOptions.HorizontalCentered = True
            ws.PrintOptions.LeftMargin = 0.3
            ws.PrintOptions.RightMargin = 0.3

            ' Builds the bottom-right print cell from the last column's letters. For "C1" the
            ' second character is a digit, so one letter is kept. For "AB1" it is not, so two
            ' letters are kept. The row is the used row count plus one.
            Dim lastPrintCell As String = ws.Columns.Last.Cells.StartPosition & Trim(Str(ws.Rows.Count + 1))
            If Val(Mid(lastPrintCell, 2, 1)) = 0 Then
                lastPrintCell = Mid(ws.Columns.Last.Cells.StartPosition, 1, 2) & Trim(Str(ws.Rows.Count + 1))
            Else
                lastPrintCell = Mid(ws.Columns.Last.Cells.StartPosition, 1, 1) & Trim(Str(ws.Rows.Count + 1))
            End If
            ws.NamedRanges.SetPrintArea(ws.Cells.GetSubrange("A" & Trim(Str(setRowHeader + 1)), lastPrintCell))
            ws.ViewOptions.ViewType = ViewType.PageLayout
            ws.ViewOptions.ShowZeroValues = False

            Dim maxNumColm As Integer = ws.CalculateMaxUsedColumns()
            Dim colname As String = ""
            For col = 0 To maxNumColm - 1
                ' After autofitting from row 1, name and desc columns are capped at 10000, message
                ' is fixed at 15000 and the first column is capped at 6500.
                ws.Columns(col).AutoFit(1, ws.Rows(1), ws.Rows(ws.Rows.Count - 1))
                colname = LCase(dataTable.Columns(col).ColumnName)
                If colname = "name" Or InStr(colname, "desc") > 0 Then
                    If ws.Columns(col).Width > 10000 Then ws.Columns(col).Width = 10000
                End If
                If colname = "message" Then ws.Columns(col).Width = 15000
                If col = 0 Then If ws.Columns(col).Width > 6500 Then ws.Columns(col).Width = 6500
            Next

            ' The first page and later pages get identical headers and footers, so both sections
            ' are set.
            Dim headerFont As New ExcelFont : headerFont.Size = 25 * 10 : headerFont.Name = "Arial"
            'Page Header and Footer information
            ws.HeadersFooters.FirstPage.Header.LeftSection.Append(dtInfo.Rows(0)("Name") & vbCrLf & RptName & vbCrLf & PBSFilter, headerFont)
            ws.HeadersFooters.DefaultPage.Header.LeftSection.Append(dtInfo.Rows(0)("Name") & vbCrLf & RptName & vbCrLf & PBSFilter, headerFont)
            ws.HeadersFooters.FirstPage.Header.RightSection.Append(dtInfo.Rows(0)("PbsDate"))
            ws.HeadersFooters.DefaultPage.Header.RightSection.Append(dtInfo.Rows(0)("PbsDate"))
            ws.HeadersFooters.FirstPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
            ws.HeadersFooters.DefaultPage.Footer.LeftSection.Append("Printed ").Append(HeaderFooterFieldType.Date)
            ws.HeadersFooters.FirstPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.PageCount)
            ws.HeadersFooters.DefaultPage.Footer.RightSection.Append("Page ").Append(HeaderFooterFieldType.PageNumber).Append(" of ").Append(HeaderFooterFieldType.PageCount)
            ws.HeadersFooters.AlignWithMargins = True
            ws.HeadersFooters.ScaleWithDoc = True
            ws.Protected = False
            ws.ProtectionSettings.AllowEditingObjects = False
#End Region

            xItem.xEF = ef : xItem.xResult = "Success"

            Return xItem
        Catch ex As Exception
            ' The workbook is returned even after a failure, possibly partly built.
            xItem.xEF = ef : xItem.xResult = "!" & ex.Message
            Return xItem
        End Try
    End Function
#End Region

End Class
