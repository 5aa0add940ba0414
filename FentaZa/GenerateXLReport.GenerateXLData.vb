' Builds an Excel report from the column definitions stored for a report. It first checks a
' validation key and pin against the database, then reads the report's columns, moves the group
' fields to the front, and assembles a select statement with per-column expressions, joins, where,
' group by and order by. Unless only the SQL is wanted, it fetches the rows and hands them to a
' report-kind step chosen by name and options. It then walks the rows to interleave header,
' subtotal and total rows, tagged in a Comments column, and maps tags and column formatting for
' exportDStoXLS. Class state (colArray, the col* arrays, the total arrays, captionColumn,
' summaryOnly, reportType and the is* flags) carries the setup into loadColArrays and addTotalRow,
' so those helpers depend on GenerateXLData having run the earlier steps first. Option Compare
' Text makes the =, <>, > and InStr string tests in this file case-insensitive.
Option Compare Text
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Builds a column report: the SQL from the report's column definitions (PeachRpt RptCols), the rows,
    ''' group and total rows, and the workbook. SQLOnly returns the SQL text in xResult and in a one-cell workbook
    ''' (XLReport.aspx streams the workbook).
    ''' </summary>
    Public Function GenerateXLData(ByVal SQLOnly As Boolean, ByVal RptName As String, ByVal WhereSQL As String, ByVal DBLocation As String,
                                   ByVal RptFormat As Integer, ByVal GrpByFld As String, ByVal GrpFld2 As String, ByVal summ1 As Boolean,
                                   ByVal summ2 As Boolean, ByVal rptExtraOptions As String, ByVal Outline As Boolean, ByVal showAverages As Boolean,
                                   ByVal showPercOfTotal As Boolean, ByVal PrintPreview As Boolean, ByVal isIE As Boolean, ByVal FormName As String,
                                   ByVal ServerIP As String, ByVal OrderBySQL As String) As Xitem
        ' xItem is returned on every path, and the Catch block fills it with the error text, so
        ' callers get errors as an xResult starting with "!" rather than as an exception.
        Dim xItem As New Xitem
        Dim dsMain As DataSet
        Dim dtInfo, dtRpt, dt As DataTable
        Dim dr As DataRow
        Dim sqlStr, mainTable, sel, fld, expr, grpBy, ordBy As String
        ' Default database file for the report rows; replaced when DBLocation names an .mdb file.
        Dim db As String = "pbs.mdb"
        Dim tbls As New List(Of String)
        Dim grpFlds As New List(Of String)
        ' Maps each @ formula column to its expanded SQL expression so later formulas can inline
        ' earlier ones; keys ignore case, like the rest of the SQL.
        Dim exprs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim cols As colDetails
        Dim i, r, nGrp As Integer

        ' The progress event is raised before any work, carrying the form name so listeners know
        ' which form the step belongs to.
        Args.Data = ""
        Args.DataFunction = "Creating Report Rows..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = FormName
        RaiseEvent Report_Progress("FentaZa", Args)

        Try
            ' ServerIP may carry "server@key@pin", e.g. "host@AB12@99" gives ServerIP "host", key
            ' "AB12" and pin "99"; without an "@" the key stays empty and the check below throws.
            validationKey = "" : validationPinCode = ""
            Dim key As String = ServerIP
            If key > "" Then
                If InStr(key, "@") > 0 Then
                    ServerIP = key.Split("@")(0)
                    validationKey = key.Split("@")(1)
                    If key.Split("@").Length > 2 Then validationPinCode = key.Split("@")(2)
                End If
            End If
            ' An empty key always fails; an empty pin fails unless bypassKeyValidation is set.
            If validationKey = "" Or (validationPinCode = "" And (Not bypassKeyValidation)) Then Throw New ArgumentException("Validation not provided")

            ' When DBLocation names an .mdb file, its last path segment becomes db and the folder
            ' becomes dbLoc, e.g. "d:\\data\\x.mdb" gives db "x.mdb" and dbLoc "d:\data";
            ' otherwise dbLoc keeps the location exactly as passed.
            Dim dbLoc As String = DBLocation
            DBLocation = DBLocation.Replace("\\", "\")
            If InStr(LCase(DBLocation), ".mdb") > 0 Then
                db = DBLocation.Split("\")(DBLocation.Split("\").Length - 1)
                dbLoc = DBLocation.Replace("\" & db, "")
            End If

            ' Info is always read from pbs.mdb in dbLoc, whatever db is. A DataSetName starting
            ' with "!" is how the data calls report an error, the rest being the message.
            dsMain = getXLData("select name, pbsdate from info", "Info", dbLoc, "pbs.mdb", ServerIP)
            If Mid(dsMain.DataSetName, 1, 1) = "!" Or dsMain.Tables.Count = 0 Then Throw New Exception(Mid(dsMain.DataSetName, 2))
            dtInfo = dsMain.Tables(0).Copy
            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data Not found...")
            ' Both sides keep only letters, digits, '-', '/' and '.', and the key must match the
            ' first 20 characters of the Info name ignoring case, e.g. key "Ab Cd" becomes "AbCd".
            If validationKey > "" And Not bypassKeyValidation Then
                Dim valKeyTrim As String = Regex.Replace(validationKey, "[^A-Za-z0-9\-/.]", "")
                Dim compVal As String = Regex.Replace(Mid(dtInfo.Rows(0)("Name"), 1, 20), "[^A-Za-z0-9\-/.]", "")
                If LCase(valKeyTrim) <> LCase(compVal) Then Throw New ArgumentException("Validation failed")
            End If
            ' The pin row must exist even when validation is bypassed, otherwise the report stops
            ' with "Report Key not setup...".
            dsMain = getXLData("Select value from userlist where field = 'option_reportpincode'", "userlist", dbLoc, "pbs.mdb", ServerIP)
            If dsMain.Tables.Count = 0 Then Throw New Exception(Mid(dsMain.DataSetName, 2))
            If dsMain.Tables(0).Rows.Count = 0 Then Throw New ArgumentException("Report Key not setup...")
            If validationPinCode > "" And (Not bypassKeyValidation) Then
                If LCase(validationPinCode) <> LCase(dsMain.Tables(0).Rows(0)("Value")) Then Throw New ArgumentException("Validation Pin failed")
            End If

            ' RptName is "type|name", e.g. "C|Customer List" gives type "C" and name "Customer
            ' List"; the type letter picks the main table that unqualified fields are prefixed
            ' with.
            reportType = UCase(Trim(RptName.Split("|")(0)))
            reportName = RptName
            If InStr(RptName, "|") > 0 Then reportName = Trim(RptName.Split("|")(1))
            If reportType = "C" Then
                mainTable = "customer"
            ElseIf reportType = "P" Then
                mainTable = "product"
            ElseIf reportType = "S" Then
                mainTable = "supplier"
            ElseIf reportType = "T" Then
                mainTable = "pbstrans"
            ElseIf reportType = "G" Then
                mainTable = "gledger"
            Else
                Throw New ArgumentException("Unknown Report Type: " & reportType)
            End If
            ' summaryOnly needs both summ1 and a first group field; it turns columns into
            ' aggregates and adds a group by clause.
            summaryOnly = summ1 And GrpByFld > ""
            matchBillTo = xTrue(getReportParam(rptExtraOptions, "matchbillto"))
            matchKitParent = xTrue(getReportParam(rptExtraOptions, "matchkitparent"))
            orderByPerformance = xTrue(getReportParam(rptExtraOptions, "orderbyperformance"))
            ' captionColumn and rptTextOptions are class state, reset here because an earlier call
            ' may have changed them; the Detailed GL step moves captionColumn later.
            captionColumn = 0
            rptTextOptions = ""

            '---------------------------------------------------
            ' Column definitions
            '---------------------------------------------------
            sqlStr = "select * from RptCols where RptName = '" & reportName.Replace("'", "''") & "' order by ColOrder"
            ' Column definitions come from peachrpt.mdb in ./reports, read locally or through the
            ' same server request form getXLData uses.
            If ServerIP = "" Then
                dsMain = NetObj.GetPBSData(sqlStr, "RptCols", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "")
            Else
                dsMain = NetObj.GetServerData(ServerIP, "f=getpbsdatadx&sql=" & fnWeb(sqlStr) & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false")
            End If
            If Mid(dsMain.DataSetName, 1, 1) = "!" Or dsMain.Tables.Count = 0 Then Throw New Exception(Mid(dsMain.DataSetName, 2))
            dtRpt = dsMain.Tables(0)
            If dtRpt.Rows.Count = 0 Then Throw New ArgumentException("Report not defined: " & reportName)

            colArray.Clear()
            ' Rows whose Field starts with "!" are skipped. OrgFormula keeps the formula as
            ' written, while Formula is overwritten with the expanded SQL further down.
            For Each dr In dtRpt.Rows
                If Mid(xTrim(dr("Field")), 1, 1) <> "!" Then
                    cols = New colDetails
                    cols.Display = True
                    cols.Field = xTrim(dr("Field"))
                    cols.Text = xTrim(dr("Text"))
                    cols.Format = xTrim(dr("Format"))
                    cols.Width = xVal(dr("Width"))
                    cols.Total = xTrue(dr("Total"))
                    cols.Border = xTrue(dr("Border"))
                    cols.OrgFormula = xTrim(dr("Formula"))
                    cols.Formula = cols.OrgFormula
                    cols.RowNumber = xVal(dr("RowNumber"))
                    colArray.Add(cols)
                End If
            Next

            ' group fields lead the columns: an existing column is moved to the front, otherwise one is added
            For Each fld In {GrpFld2, GrpByFld}
                ' GrpFld2 is handled first and GrpByFld last, each inserted at position 0, so
                ' GrpByFld ends as column 0 and GrpFld2 as column 1; GrpFld2 is ignored without
                ' GrpByFld. An unqualified name gets the main table, e.g. "area" on a customer
                ' report becomes "customer.area".
                If fld > "" And GrpByFld > "" Then
                    If InStr(fld, ".") = 0 Then fld = mainTable & "." & fld
                    grpFlds.Insert(0, fld)
                    cols = New colDetails
                    cols.Display = True
                    cols.Field = fld
                    ' A newly added group column is headed by the part after the last dot in
                    ' proper case, e.g. "customer.area" gives "Area"; an existing column with the
                    ' same alias replaces it and keeps its own settings.
                    cols.Text = StrConv(Mid(fld, InStrRev(fld, ".") + 1), VbStrConv.ProperCase)
                    For i = 0 To colArray.Count - 1
                        If fieldAlias(colArray(i).Field) = fieldAlias(fld) Then
                            cols = colArray(i)
                            colArray.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    colArray.Insert(0, cols)
                End If
            Next
            ' nGrp is 0, 1 or 2 and counts the leading group columns that the SQL and the row loop
            ' treat specially.
            nGrp = grpFlds.Count

            '---------------------------------------------------
            ' SQL
            '---------------------------------------------------
            sel = "" : grpBy = ""
            For i = 0 To colArray.Count - 1
                cols = colArray(i)
                ' pbo- table prefixes become plain table names in the SQL, while cols.Field keeps
                ' them so addTables still records the pbo- tables that decide on sql999.
                fld = cols.Field.Replace("pbo-stktrans.", "stktrans.").Replace("pbo-pbstrans.", "pbstrans.")
                If Mid(fld, 1, 1) = "@" Then
                    expr = cols.Formula
                    ' An @ column with no formula selects '' for @custpartno and 0.0 otherwise.
                    If expr = "" Then expr = If(fld = "@custpartno", "''", "0.0")
                    ' Each reference to an earlier formula column is replaced by its bracketed
                    ' expression, e.g. with @gp stored as "sum(x)-sum(y)", "@gp/sum(x)" becomes
                    ' "(sum(x)-sum(y))/sum(x)"; references to later or unknown columns stay as
                    ' written.
                    expr = Regex.Replace(expr, "@\w+", Function(m As Match) If(exprs.ContainsKey(m.Value), "(" & exprs(m.Value) & ")", m.Value))
                    ' In summary mode only a formula without @ references is wrapped in sum
                    ' (totalled columns) or first; a formula built from other formulas already
                    ' contains their aggregates.
                    If summaryOnly And Not Regex.IsMatch(cols.Formula, "@\w") Then expr = If(cols.Total, "sum(", "first(") & expr & ")"
                    cols.Formula = expr
                    exprs(fld) = expr
                ElseIf i < nGrp Then
                    expr = fld
                    ' the reconciliation kinds find their rows by the raw group code, so theirs stays unlabelled
                    If summaryOnly And AddGrouping(fld) > "" And InStr(reportName, "Reconciliation") = 0 Then expr = Trim(AddGrouping(fld))
                    grpFlds(i) = expr
                ElseIf summaryOnly Then
                    ' Non-group columns in summary mode are aggregated: totalled ones summed, the
                    ' others take the first value of the group.
                    expr = If(cols.Total, "sum(", "first(") & fld & ")"
                Else
                    expr = fld
                End If
                colArray(i) = cols
                sel &= expr & " as " & fieldAlias(cols.Field) & If(i < nGrp, ", ", ",")
                ' Group columns collect their text in grpBy only for table discovery below; other
                ' columns pass their field, original formula and expression so tables used only
                ' inside formulas are joined too.
                If i < nGrp Then grpBy &= " " & cols.Field & " " & expr Else addTables(tbls, cols.Field & " " & cols.OrgFormula & " " & expr)
            Next
            sel = Trim(sel).TrimEnd(",")
            addTables(tbls, grpBy)

            ' A where clause without the leading keyword gets one; tables are collected before the
            ' pbo- rewrite so prefixed names still reach tbls.
            WhereSQL = Trim(WhereSQL)
            If WhereSQL > "" And Mid(WhereSQL, 1, 5) <> "where" Then WhereSQL = "where " & WhereSQL
            addTables(tbls, WhereSQL)
            WhereSQL = WhereSQL.Replace("pbo-stktrans.", "stktrans.").Replace("pbo-pbstrans.", "pbstrans.")

            grpBy = ""
            ' Ordering always starts with the group expressions so rows arrive grouped; the
            ' total-row loop depends on this because it closes a group whenever adjacent rows
            ' differ.
            ordBy = String.Join(", ", grpFlds)
            If summaryOnly Then grpBy = " group by " & ordBy
            If Not summaryOnly Then
                ' OrderBySQL is a comma list of "field|direction" entries, e.g. "name|descending,
                ' code_" on a customer report gives "customer.name desc, customer.code"; it is
                ' ignored in summary mode.
                For Each fld In (OrderBySQL & "").Split(",")
                    expr = Trim(fld.Split("|")(0)).TrimEnd("_")
                    If expr > "" Then
                        If InStr(expr, ".") = 0 Then expr = mainTable & "." & expr
                        addTables(tbls, expr)
                        If ordBy > "" Then ordBy &= ", "
                        ordBy &= expr.Replace("pbo-stktrans.", "stktrans.").Replace("pbo-pbstrans.", "pbstrans.")
                        If fld.Split("|").Length > 1 AndAlso Mid(Trim(fld.Split("|")(1)), 1, 4) = "desc" Then ordBy &= " desc"
                    End If
                Next
            End If
            If ordBy > "" Then ordBy = " order by " & ordBy

            ' CreateTableJoins builds the from and join clauses from the main table and every
            ' table collected above.
            sqlStr = "select " & sel & CreateTableJoins(mainTable, tbls) & " " & WhereSQL & grpBy & ordBy
            ' Comparisons with null written as "= null" or "=null" are logged and rewritten as "is
            ' null"; the test ignores spaces, but the rewrite handles just those two spellings.
            If InStr(LCase(sqlStr.Replace(" ", "")), "=null") > 0 Then
                addToLogFile("**isNullFix** GenXLData: rptname: " & RptName & " ---- sql: " & sqlStr)
                sqlStr = sqlStr.Replace("= null", "is null") : sqlStr = sqlStr.Replace("=null", "is null")
            End If
            sqlStr = ucaseWhereSQL(sqlStr)
            If tbls.Contains("pbo-stktrans") Or tbls.Contains("pbo-pbstrans") Then sqlStr = sql999(sqlStr)

            ' No rows are read in this mode; the sheet named "SQL" holds the statement in its
            ' first cell.
            If SQLOnly Then
                xItem.xEF = New ExcelFile : xItem.xResult = sqlStr
                xItem.xEF.Worksheets.Add("SQL").Cells(0, 0).Value = sqlStr
                Return xItem
            End If

            '---------------------------------------------------
            ' Rows
            '---------------------------------------------------
            ' sales by month (GetDataByMonth) reads its rows from velvatix.mdb
            If InStr(reportName, "by Month") > 0 And InStr(LCase(DBLocation), ".mdb") = 0 Then db = "velvatix.mdb"
            dsMain = getXLData(sqlStr, "data", dbLoc, db, ServerIP)
            If Mid(dsMain.DataSetName, 1, 1) = "!" Or dsMain.Tables.Count = 0 Then Throw New Exception(Mid(dsMain.DataSetName, 2))
            Dim pbsDate As String = xTrim(dtInfo.Rows(0)("PbsDate"))
            Dim searchstring As String = "pbstrans.duedate >= datevalue(#"
            ' For transaction reports with a due date lower bound, the date between the "#" marks
            ' is read; when it lies 24 or more months before pbsDate (e.g. a from date 25 months
            ' back), getFiledTransactions replaces the rows, given the group fields.
            If reportType = "T" And InStr(sqlStr, searchstring) > 0 Then
                Dim fromDate As String = Mid(sqlStr, InStr(sqlStr, searchstring) + Len(searchstring)).Split("#")(0)
                If IsDate(fromDate) And IsDate(pbsDate) Then
                    If DateDiff(DateInterval.Month, CDate(fromDate), CDate(pbsDate)) >= 24 Then
                        dsMain = getFiledTransactions(dsMain, sqlStr, pbsDate, fromDate, "data", dbLoc, If(nGrp > 0, colArray(0).Field, ""), If(nGrp > 1, colArray(1).Field, ""), ServerIP)
                        If Mid(dsMain.DataSetName, 1, 1) = "!" Then Throw New Exception(Mid(dsMain.DataSetName, 2))
                    End If
                End If
            End If
            ' An empty result ends the report, returned as "!No Data to View...".
            If dsMain.Tables(0).Rows.Count = 0 Then Throw New Exception("No Data to View...")
            dt = dsMain.Tables(0)

            '---------------------------------------------------
            ' Report-specific step, chosen by the report's name (README lists them) and rptExtraOptions
            '---------------------------------------------------
            Dim kind As String = reportName, opt As String = rptExtraOptions
            ' grpKey and grp2 are the full field names of the group columns, passed to the
            ' report-kind steps.
            Dim grpKey As String = If(nGrp > 0, colArray(0).Field, ""), grp2 As String = If(nGrp > 1, colArray(1).Field, "")
            Dim asAt As String = getReportParam(opt, "asat")
            Dim recFrom As String = getReportParam(opt, "fromdate"), recTo As String = getReportParam(opt, "todate")
            ' The reconciliation period defaults to the first of pbsDate's month through pbsDate
            ' itself.
            If recFrom = "" Then recFrom = Format(CDate(pbsDate), "01/MMM/yyyy")
            If recTo = "" Then recTo = Format(CDate(pbsDate), "dd/MMM/yyyy")
            ' These flags are class state read later by addTotalRow and the GL helpers; report
            ' names are matched as case-insensitive substrings.
            isProfitLoss = reportType = "G" And InStr(kind, "Profit") > 0
            isBalanceSheet = reportType = "G" And InStr(kind, "Balance Sheet") > 0
            isTrialBalance = reportType = "G" And InStr(kind, "Trial Balance") > 0
            is12MonthGLRpt = reportType = "G" And InStr(kind, "12 Month") > 0
            isDetailedGLRpt = reportType = "G" And InStr(kind, "Detailed") > 0
            ' Detailed GL listings put captions in the first column after the group columns.
            If isDetailedGLRpt Then captionColumn = nGrp
            isBankRecReport = reportType = "G" And InStr(kind, "Bank Rec") > 0
            isProdGrphReport = reportType = "P" And InStr(kind, "Statistics") > 0
            isCustGrphReport = reportType = "C" And InStr(kind, "Statistics") > 0
            isCustomerSpecialPriceList = reportType = "P" And InStr(kind, "Price List") > 0
            isSpecial12MthReport = InStr(kind, "by Month") > 0
            dailyDocReport = InStr(kind, "Daily Docket") > 0
            ' bareSql drops "formula_" from the aliases so formula columns carry their plain names
            ' in the steps that take it.
            Dim bareSql As String = sqlStr.Replace(" as formula_", " as ")
            ' Dangerous Goods reports return their own workbook here and skip every step below.
            If InStr(kind, "Dangerous Goods") > 0 Then Return exportDGReport(bareSql, dtInfo, dbLoc, ServerIP, Trim(cleanReportText(WhereSQL) & " " & rptTextOptions), RptFormat)
            ' Only the first matching branch runs, so the GL reconciliations must be tested before
            ' the general "Reconciliation" cases, whose text their names also contain.
            If InStr(kind, "GL Product Reconciliation") > 0 Then
                dt = GLProductReconciliation(summaryOnly, grpKey, dbLoc, dt, FormName, ServerIP, recFrom, recTo)
            ElseIf InStr(kind, "GL Customer Reconciliation") > 0 Then
                dt = GLCustomerReconciliation(summaryOnly, grpKey, dbLoc, dt, FormName, ServerIP, recFrom, recTo)
            ElseIf InStr(kind, "GL Supplier Reconciliation") > 0 Then
                dt = GLSupplierReconciliation(summaryOnly, grpKey, dbLoc, dt, FormName, ServerIP, recFrom, recTo)
            ElseIf InStr(kind, "Reconciliation") > 0 And reportType = "P" Then
                dt = ProductReconciliation(summaryOnly, grpKey, getReportParam(opt, "area"), reportName, dbLoc, dt, FormName, ServerIP)
            ElseIf InStr(kind, "Reconciliation") > 0 And reportType = "C" Then
                dt = CustomerReconciliation(summaryOnly, grpKey, dbLoc, dt, FormName, ServerIP)
            ElseIf InStr(kind, "Reconciliation") > 0 And reportType = "S" Then
                dt = SupplierReconciliation(summaryOnly, grpKey, dbLoc, dt, FormName, ServerIP)
            ElseIf asAt > "" And reportType = "C" Then
                dt = RebalanceCustomers(asAt, dbLoc, dt, FormName, ServerIP)
            ElseIf asAt > "" And reportType = "S" Then
                dt = RebalanceSuppliers(asAt, dbLoc, dt, FormName, ServerIP)
            ElseIf asAt > "" And reportType = "P" Then
                dt = RebalanceProducts(asAt, dbLoc, dt, WhereSQL, FormName, ServerIP)
            ElseIf InStr(kind, "Budget") > 0 Then
                dt = GenerateCustomerBudget(summaryOnly, grpKey, grp2, Mid(WhereSQL, 7), dbLoc, dt, FormName, ServerIP, xTrue(getReportParam(opt, "rolling12")))
            ElseIf InStr(kind, "Warehouse Reorder") > 0 Then
                dt = GenerateWarehouseReorder(dbLoc, dt, ServerIP, opt)
            ElseIf InStr(kind, "Warehouse Transfer") > 0 Then
                dt = GenerateWarehouseTransfer(dbLoc, dt, ServerIP, opt)
            ElseIf InStr(kind, "Till Totals") > 0 Then
                dt = calculateTillTotals(dbLoc, dt, ServerIP, opt)
            ElseIf isCustomerSpecialPriceList Then
                ' The customer code is the first comma item of the options when that item has no
                ' "=", otherwise the custcode parameter.
                dt = GenerateCustomerPricing(dbLoc, If(InStr(Split(opt, ",")(0), "=") > 0, getReportParam(opt, "custcode"), Split(opt, ",")(0)), dt, FormName, xTrue(getReportParam(opt, "f8only")), xTrue(getReportParam(opt, "qtybreaks")),
                                             xTrue(getReportParam(opt, "multirow")), ServerIP, getReportParam(opt, "pricingdate"), xTrue(getReportParam(opt, "future")), xTrue(getReportParam(opt, "gst")))
            ElseIf isProdGrphReport Then
                dt = GenerateProdGrphStats(dbLoc, dt, sqlStr, grpKey, grp2, reportName, opt, FormName, ServerIP)
            ElseIf isCustGrphReport Then
                dt = GenerateCustGrphStats(dbLoc, dt, sqlStr, grpKey, grp2, reportName, opt, FormName, ServerIP)
            ElseIf isSpecial12MthReport Then
                ' Placeholders left by empty formulas, sum(0.0) or first(0.0), are turned into a
                ' plain 0 before the by-month query.
                dsMain = GetDataByMonth(Regex.Replace(bareSql, "(sum|first)\(0\.0\) as ", "0 as "), dbLoc, opt, fieldAlias(grpKey), fieldAlias(grp2), ServerIP)
                If Mid(dsMain.DataSetName, 1, 1) = "!" Then Throw New Exception(Mid(dsMain.DataSetName, 2))
                dt = dsMain.Tables(0)
            ElseIf dailyDocReport Then
                dsMain = GetDailyDocReport(bareSql, pbsDate, dbLoc, grpKey, grp2, ServerIP)
                If Mid(dsMain.DataSetName, 1, 1) = "!" Then Throw New Exception(Mid(dsMain.DataSetName, 2))
                dt = dsMain.Tables(0)
            ElseIf InStr(kind, "Ranking") > 0 Then
                dt = generateRankingAUReport(dt, sqlStr, pbsDate, dbLoc, grpKey, grp2, ServerIP)
            ElseIf InStr(kind, "Sales by Item") > 0 Then
                dt = generateSalesByItem(dt, sqlStr, pbsDate, dbLoc, grpKey, grp2, ServerIP)
            End If
            ' The report-kind steps signal an error by a table name starting with "!".
            If Mid(dt.TableName, 1, 1) = "!" Then Throw New Exception(Mid(dt.TableName, 2))

            ' loadColArrays sizes the total and column arrays from colArray; the GL tallies follow
            ' it because their size depends on colCount, and each call starts them empty.
            loadColArrays()
            ReDim GPTotal(colCount) : ReDim NPTotal(colCount) : ReDim WCTotal(colCount) : ReDim NATotal(colCount) : ReDim NBTotal(colCount)
            ReDim GLINTotal(colCount) : ReDim GLDETotal(colCount) : ReDim GLOETotal(colCount) : ReDim GLCRTotal(colCount)
            ReDim GLCATotal(colCount) : ReDim GLCLTotal(colCount) : ReDim GLNCATotal(colCount) : ReDim GLNCLTotal(colCount)

            '---------------------------------------------------
            ' Group, subtotal and total rows
            '---------------------------------------------------
            If Not dt.Columns.Contains("Comments") Then dt.Columns.Add("Comments", GetType(System.String))
            ' The caption column becomes a string column so header and total rows can hold text
            ' captions in it.
            If nGrp > 0 Or colTotal.Contains(True) Then ChangeDataTableColumnDataType(dt, dt.Columns(captionColumn).ColumnName, GetType(System.String))
            ' dtOut has the same columns and receives data rows and inserted rows in report order.
            Dim dtOut As DataTable = dt.Clone
            Dim k1, k2, p1, p2, caption As String
            p1 = "" : p2 = ""
            ' For group keys A, A, B the output is H:A, row, row, T:Total A, H:B, row, then
            ' T:Total B and G:Report Total after the loop; a change in either key first closes the
            ' subgroup with an S: row.
            For r = 0 To dt.Rows.Count - 1
                dr = dt.Rows(r)
                k1 = If(nGrp > 0, xTrim(dr(0)), "")
                k2 = If(nGrp > 1, xTrim(dr(1)), "")
                If r > 0 Then
                    If nGrp > 1 And (k1 <> p1 Or k2 <> p2) And Not summaryOnly Then addTotalRow(dtOut, "S:Total " & p2, SubGroupTotalValue)
                    ' In summary mode there are no headers or S: rows, and T: rows appear only
                    ' with two group fields, since each row already is one first-level group.
                    If nGrp > 0 And k1 <> p1 And (nGrp > 1 Or Not summaryOnly) Then addTotalRow(dtOut, "T:Total " & p1, SubTotalValue)
                End If
                If nGrp > 0 And (r = 0 Or k1 <> p1) And Not summaryOnly Then
                    ' The header caption comes from getGroupCaption for the field name after the
                    ' last dot of the first group column.
                    caption = getGroupCaption(dt, r, Mid(colField(0), InStrRev(colField(0), ".") + 1))
                    addTotalRow(dtOut, "H:" & colText(0) & ": " & k1 & If(caption > "", " - " & caption, ""), Nothing)
                End If
                dtOut.ImportRow(dr)
                ' Totalled values go into all three accumulators; addTotalRow clears the subgroup
                ' and group arrays after writing them, while the grand total keeps growing.
                For i = 0 To colCount - 1
                    If colTotal(i) Then
                        SubGroupTotalValue(i) += xVal(dr(i)) : SubTotalValue(i) += xVal(dr(i)) : TotalValue(i) += xVal(dr(i))
                    End If
                Next
                p1 = k1 : p2 = k2
            Next
            ' Closes the last open groups with the same conditions used inside the loop.
            If nGrp > 1 And Not summaryOnly Then addTotalRow(dtOut, "S:Total " & p2, SubGroupTotalValue)
            If nGrp > 0 And (nGrp > 1 Or Not summaryOnly) Then addTotalRow(dtOut, "T:Total " & p1, SubTotalValue)
            ' A grand total row is added only when at least one column is totalled.
            If colTotal.Contains(True) Then addTotalRow(dtOut, "G:Report Total", TotalValue)
            dt = dtOut
            ' For GL statements, insertGLCalculations adds its computed rows, and any row with a
            ' blank caption takes the Comments text after its two-character tag.
            If isProfitLoss Or isBalanceSheet Or isTrialBalance Or is12MonthGLRpt Then
                insertGLCalculations(dt)
                If isProfitLoss Then dt = calcProfitLossPerc(dt, opt)
                For Each dr In dt.Rows
                    If xTrim(dr(captionColumn)) = "" Then dr(captionColumn) = Mid(xTrim(dr("Comments")), 3)
                Next
            End If
            If isDetailedGLRpt Then dt = GLDetailedListing(dt)
            If isBankRecReport Then
                ' Walking backwards keeps the inserts from shifting rows not yet visited; each
                ' group total gets a blank "T:" row after it before GLBankRecView.
                For r = dt.Rows.Count - 1 To 0 Step -1
                    If Mid(xTrim(dt.Rows(r)("Comments")), 1, 8) = "T:Total " Then dt.Rows.InsertAt(dt.NewRow, r + 1) : dt.Rows(r + 1)("Comments") = "T:"
                Next
                dt = GLBankRecView(dt, GrpByFld, opt)
            End If
            If InStr(kind, "Bank Deposit") > 0 Then
                ' Columns 1 to 4 become strings so the deposit summary rows can be imported into
                ' them.
                For i = 1 To 4
                    ChangeDataTableColumnDataType(dt, dt.Columns(i).ColumnName, GetType(System.String))
                Next
                Dim dtDep As DataTable = dt.Clone
                dtDep.Columns.Remove("Comments")
                For Each dr In AddBankDepositSummary(dtDep, Mid(WhereSQL, 7), getReportParam(opt, "cash"), dbLoc, "pbstrans", ServerIP).Rows
                    dt.ImportRow(dr)
                Next
            End If

            '---------------------------------------------------
            ' Workbook
            '---------------------------------------------------
            dt.Columns.Add("XLSDEF")
            ' XLSDEF keeps only the two-character tag, with T: turned into S: so group and
            ' subgroup totals share one style; H: and G: pass through and data rows stay empty.
            For Each dr In dt.Rows
                dr("XLSDEF") = Mid(xTrim(dr("Comments")), 1, 2).Replace("T:", "S:")
            Next
            dt.Columns.Remove("Comments")
            ' Formats are attached only to columns that are neither strings nor dates; widths are
            ' in 1/256 of a character, e.g. width 12 gives 3072; a column is renamed to its
            ' heading unless that name is already taken.
            For i = 0 To colCount - 1
                With dt.Columns(i)
                    If colFormat(i) > "" And .DataType.Name <> "String" And .DataType.Name <> "DateTime" Then .ExtendedProperties("ExcelFormat") = colFormat(i)
                    If colWidth(i) > 0 Then .ExtendedProperties("ExcelWidth") = CStr(colWidth(i) * 256)
                    If colBorder(i) Then .ExtendedProperties("ExcelBorder") = "BorderRight"
                    If colText(i) > "" And Not dt.Columns.Contains(colText(i)) Then .ColumnName = colText(i)
                End With
            Next
            Dim rptFilters As String = Trim(cleanReportText(WhereSQL) & " " & rptTextOptions)
            ' exportDStoXLS builds the workbook with the company name, pbsDate and the filter
            ' text.
            xItem = exportDStoXLS(dt, reportName, xTrim(dtInfo.Rows(0)("Name")), pbsDate, rptFilters, RptFormat)
            Return xItem

        Catch ex As Exception
            ' The workbook is never left null, so callers can stream it even on error.
            If IsNothing(xItem.xEF) Then xItem.xEF = New ExcelFile
            xItem.xResult = "!" & ex.Message
            Return xItem
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query either locally or through the server's getpbsdatadx request, passing the
    ''' SQL through fnWeb for the request text.
    ''' </summary>
    Private Function getXLData(ByVal sql As String, ByVal tbl As String, ByVal dbLoc As String, ByVal db As String, ByVal serverIP As String) As DataSet
        If serverIP = "" Then Return NetObj.GetPBSData(sql, tbl, dbLoc, db, 0, False, "", "", False, "")
        Return NetObj.GetServerData(serverIP, "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & dbLoc & "&db=" & db & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false")
    End Function

    ' "customer.custcode" -> customercustcode, "[group].name" -> groupname, "@gp" -> formula_gp
    Private Function fieldAlias(ByVal fld As String) As String
        ' pbo- prefixes are dropped so prefixed and plain names get the same alias; dots,
        ' brackets, parentheses and whitespace are then removed.
        If Mid(fld, 1, 1) = "@" Then Return "formula_" & Mid(fld, 2)
        fld = fld.Replace("pbo-stktrans.", "stktrans.").Replace("pbo-pbstrans.", "pbstrans.")
        Return Regex.Replace(fld, "[\.\[\]\(\)\s]", "")
    End Function

    ' the tables named as "table.field" in the text, in the form CreateTableJoins lists them
    Private Sub addTables(ByVal tbls As List(Of String), ByVal txt As String)
        ' Matches a run of lower-case letters, underscores, brackets or hyphens before a dot and a
        ' letter, so names like "pbo-stktrans" and "[group]" are found while numbers such as 0.0
        ' are not; tables are kept once, in order of first appearance.
        For Each m As Match In Regex.Matches(LCase(txt), "([a-z_\[\]\-]+)\.[a-z_]")
            If Not tbls.Contains(m.Groups(1).Value) Then tbls.Add(m.Groups(1).Value)
        Next
    End Sub

    ''' <summary>
    ''' ReDim gives each array colCount + 1 slots, one more than the columns; the row loop and
    ''' addTotalRow index these arrays by column position.
    ''' </summary>
    Private Sub loadColArrays()
        colCount = colArray.Count
        ReDim TotalValue(colCount)
        ReDim SubTotalValue(colCount)
        ReDim SubGroupTotalValue(colCount)
        ReDim colText(colCount)
        ReDim colField(colCount)
        ReDim colTotal(colCount)
        ReDim colFormat(colCount)
        ReDim colWidth(colCount)
        ReDim colBorder(colCount)
        ReDim colFormula(colCount)
        ReDim colRowNumber(colCount)
        ReDim colOrgFormula(colCount)
        For i = 0 To colArray.Count - 1
            colText(i) = colArray(i).Text
            colField(i) = colArray(i).field
            colTotal(i) = colArray(i).total
            colFormat(i) = colArray(i).format
            colWidth(i) = colArray(i).width
            colBorder(i) = colArray(i).border
            colFormula(i) = colArray(i).formula
            colRowNumber(i) = colArray(i).rownumber
            colOrgFormula(i) = colArray(i).orgformula
        Next
    End Sub

    ' adds a H:/S:/T:/G: row: the caption in captionColumn, the totals (a ratio of two @ columns recomputed from their totals,
    ' the rest summed), then clears them; the GL detailed listing's S:/T: rows name their group field ("T:glcode")
    Private Sub addTotalRow(ByVal dt As DataTable, ByVal comments As String, ByVal totals() As Double)
        ' The caption is the comment text after its two-character tag.
        Dim dr As DataRow = dt.NewRow
        dr("Comments") = comments
        dr(captionColumn) = Mid(comments, 3)
        ' In Detailed GL listings the comment becomes the tag plus the group field name, with the
        ' subgroup using column 1 and the group column 0.
        If isDetailedGLRpt And (totals Is SubTotalValue Or totals Is SubGroupTotalValue) Then
            Dim grpFld As String = colField(If(totals Is SubGroupTotalValue, 1, 0))
            dr("Comments") = Mid(comments, 1, 2) & Mid(grpFld, InStrRev(grpFld, ".") + 1)
        End If
        If Not IsNothing(totals) Then
            For i = 0 To colCount - 1
                If colTotal(i) And i <> captionColumn Then
                    ' A totalled @ column whose original formula is one ratio of two @ columns,
                    ' optionally with constants around it such as "@gp / @sales * 100", is
                    ' recomputed from the totals instead of summing per-row values; the ratio is
                    ' formatted with a "." decimal so DataTable.Compute can evaluate it.
                    If Mid(colField(i), 1, 1) = "@" And Regex.IsMatch(colOrgFormula(i), "^[\d\s.()*+/-]*@\w+\s*/\s*@\w+[\d\s.()*+/-]*$") Then
                        Dim ratio As String = getSubTotalPercentage("", totals, i).ToString("0.###############", Globalization.CultureInfo.InvariantCulture)
                        dr(i) = CDbl(New DataTable().Compute(Regex.Replace(colOrgFormula(i), "@\w+\s*/\s*@\w+", "(" & ratio & ")"), ""))
                    Else
                        dr(i) = totals(i)
                    End If
                End If
            Next
            ' GL group totals also feed the GL tallies and the profit and loss, balance sheet and
            ' trial balance calculations.
            If totals Is SubTotalValue And reportType = "G" Then
                tallyGLTotals(dt, dr) : calcProfitLoss(0, dt, dr) : calcBalanceSheet(0, dt, dr) : calcTrialBalance(0, dt, dr)
            End If
            ' Subtotal arrays are cleared for the next group while the grand total keeps
            ' accumulating; header rows pass Nothing and clear nothing.
            If Not totals Is TotalValue Then Array.Clear(totals, 0, totals.Length)
        End If
        dt.Rows.Add(dr)
    End Sub

End Class
