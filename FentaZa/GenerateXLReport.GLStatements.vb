Option Compare Text

Imports System
Imports GemBox.Spreadsheet
Imports FentaZa.xFuncs
Imports System.Web
Imports FentaZa.HtmlTable
Imports Microsoft.Reporting.WebForms
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Called once per ledger row. It adds or subtracts the current subtotals only when the row is
    ''' a profit-and-loss section total, and returns rwCnt unchanged. Option Compare Text makes
    ''' these comparisons case-insensitive. Example: income 1000, direct expenses 400 and overheads
    ''' 250 give gross profit 600 and nett profit 350.
    ''' </summary>
    Public Function calcProfitLoss(rwCnt As Integer, dt As DataTable, dr As DataRow) As Integer

        If dr("Comments") = "T:Total Income" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then
                    ' Val(x & "") turns the Double into text and reads it back as a number. The
                    ' result is added to the existing element, so meeting the same total row twice
                    ' counts it twice.
                    GPTotal(j) = Val(GPTotal(j) & "") + SubTotalValue(j)
                    NPTotal(j) = Val(NPTotal(j) & "") + SubTotalValue(j)
                End If
            Next
        End If
        If dr("Comments") = "T:Total Direct Expenses" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then
                    GPTotal(j) = Val(GPTotal(j) & "") - SubTotalValue(j)
                    NPTotal(j) = Val(NPTotal(j) & "") - SubTotalValue(j)
                End If
            Next
        End If
        ' Overheads reduce only nett profit. Gross profit stops at direct expenses.
        If dr("Comments") = "T:Total Overhead Expenses" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NPTotal(j) = Val(NPTotal(j) & "") - SubTotalValue(j)
            Next
        End If

        Return rwCnt
    End Function

    ''' <summary>
    ''' Works out working capital as current assets minus current liabilities, and nett assets as
    ''' that figure plus non-current assets minus non-current liabilities. Example: current assets
    ''' 500, current liabilities 200, non-current assets 800 and non-current liabilities 300 give
    ''' working capital 300 and nett assets 800.
    ''' </summary>
    Public Function calcBalanceSheet(rwCnt As Integer, dt As DataTable, dr As DataRow) As Integer

        If dr("Comments") = "T:Total Current Assets" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then
                    WCTotal(j) = Val(WCTotal(j) & "") + SubTotalValue(j)
                    NATotal(j) = Val(NATotal(j) & "") + SubTotalValue(j)
                End If
            Next
        End If
        If dr("Comments") = "T:Total Current Liabilities" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then
                    WCTotal(j) = Val(WCTotal(j) & "") - SubTotalValue(j)
                    NATotal(j) = Val(NATotal(j) & "") - SubTotalValue(j)
                End If
            Next
        End If
        If dr("Comments") = "T:Total Non Current Assets" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NATotal(j) = Val(NATotal(j) & "") + SubTotalValue(j)
            Next
        End If
        If dr("Comments") = "T:Total Non Current Liabilities" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NATotal(j) = Val(NATotal(j) & "") - SubTotalValue(j)
            Next
        End If

        Return rwCnt
    End Function

    ''' <summary>
    ''' Adds debit-side sections and subtracts credit-side sections into one running balance per
    ''' column. Example: income 1000, expenses 700, capital 300, current liabilities 200, current
    ''' assets 900, non-current assets 0 and non-current liabilities 100 give
    ''' -1000+700-300-200+900-100 = 0.
    ''' </summary>
    Public Function calcTrialBalance(rwCnt As Integer, dt As DataTable, dr As DataRow) As Integer

        If dr("Comments") = "T:Total Income" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NBTotal(j) = Val(NBTotal(j) & "") - SubTotalValue(j)
            Next
        End If

        If dr("Comments") = "T:Total Direct Expenses" Or dr("Comments") = "T:Total Overhead Expenses" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NBTotal(j) = Val(NBTotal(j) & "") + SubTotalValue(j)
            Next
        End If
        If dr("Comments") = "T:Total Capital & Reserves" Or dr("Comments") = "T:Total Current Liabilities" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NBTotal(j) = Val(NBTotal(j) & "") - SubTotalValue(j)
            Next
        End If
        If dr("Comments") = "T:Total Current Assets" Or dr("Comments") = "T:Total Non Current Assets" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NBTotal(j) = Val(NBTotal(j) & "") + SubTotalValue(j)
            Next
        End If
        If dr("Comments") = "T:Total Non Current Liabilities" Then
            For j = 0 To colCount - 1
                If colTotal(j) Then NBTotal(j) = Val(NBTotal(j) & "") - SubTotalValue(j)
            Next
        End If

        Return rwCnt
    End Function

    ''' <summary>
    ''' Strips known select-list fragments from the SQL, then fetches the data locally or from a
    ''' server. It gives the columns readable headers, appends a "Report Total" row and hands the
    ''' table to exportDStoXLS. Any failure leaves an empty ExcelFile and a result string that
    ''' starts with "!".
    ''' </summary>
    Public Function exportDGReport(DGSql As String, dtInfo As DataTable, DBLocation As String, serverIP As String, reportText As String, RptFormat As Integer) As Xitem

        Dim XLSout As New Xitem
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow
        Dim url As String

        Try
            ' The longer fragments must be stripped before the shorter ones in the next group.
            ' Each fragment at 137 and 138 is the start of the one at 132 and 133, so running them
            ' first would leave a trailing "first(product.dgcode) as productdgcode," behind.
            DGSql = DGSql.Replace("product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(product.part) as productpart,first(product.dgcode) as productdgcode,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.dgcode) as productdgcode,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,first(product.dgcode) as productdgcode,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,first(product.dgcode) as productdgcode,", "")

            DGSql = DGSql.Replace("first(dnggoods.description) as dnggoodsdescription,first(product.part) as productpart,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,", "")
            DGSql = DGSql.Replace("prodcsgn.area as prodcsgnarea, product.dgcode as productdgcode, first(dnggoods.description) as dnggoodsdescription,first(prodcsgn.part) as prodcsgnpart,first(product.descr) as productdescr,", "")

            If serverIP = "" Then
                ds = NetObj.GetPBSData(DGSql, "DGN", DBLocation, "", 0, False, "", "", False, "")
            Else
                ' The SQL is sent inside a query string, where "&" separates parameters. These two
                ' characters are swapped before the SQL is joined into the url.
                DGSql = DGSql.Replace("<", "`").Replace("&", "^")
                url = "f=getpbsdatadx&sql=" & DGSql & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, url)
            End If

            ' An empty DataSet is turned into an exception so it takes the same "!" error path as
            ' a failed connection.
            If ds.Tables.Count = 0 Then Throw New ArgumentException("Error Connecting...")

            dt = New DataTable
            dt = ds.Tables(0)

            If dt.Columns.Contains("productdgcode") Then dt.Columns("productdgcode").ColumnName = "UN Code"
            If dt.Columns.Contains("dnggoodsdescription") Then dt.Columns("dnggoodsdescription").ColumnName = "DG Description"
            If dt.Columns.Contains("dnggoodsdgclass") Then dt.Columns("dnggoodsdgclass").ColumnName = "DG Class"
            If dt.Columns.Contains("dnggoodspackinggroup") Then dt.Columns("dnggoodspackinggroup").ColumnName = "Packing Group"
            If dt.Columns.Contains("dnggoodshazchemcode") Then dt.Columns("dnggoodshazchemcode").ColumnName = "Hazchem Code"
            ' Both stock quantity columns become "In Stk", so the query should carry only one of
            ' them. Renaming both would give two columns the same name and end in the Catch.
            If dt.Columns.Contains("productunitsale") Then dt.Columns("productunitsale").ColumnName = "Type of Package"
            If dt.Columns.Contains("productinstkqty") Then dt.Columns("productinstkqty").ColumnName = "In Stk"
            If dt.Columns.Contains("prodcsgninstkqty") Then dt.Columns("prodcsgninstkqty").ColumnName = "In Stk"
            If dt.Columns.Contains("prodcsgnarea") Then dt.Columns("prodcsgnarea").ColumnName = "Area"

            ' XLSDEF is set only on the total row appended below; data rows leave it empty.
            dt.Columns.Add("XLSDEF")

            ' "UN Code" becomes a String column so the total row can store the text "Report Total"
            ' in it.
            ChangeDataTableColumnDataType(dt, "UN Code", GetType(System.String))

            ' The total row is built before it is added, so the loop below sums only the data rows
            ' and never counts the row into itself.
            dr = dt.NewRow()
            dr("UN Code") = "Report Total"
            dr("XLSDEF") = "G:"
            ' The columns "weight", "volume" and "In Stk" must exist. If one is missing, the
            ' lookup throws and the export ends in the Catch.
            For i = 0 To dt.Rows.Count - 1
                dr("weight") = xVal(dr("weight")) + xVal(dt.Rows(i)("weight"))
                dr("volume") = xVal(dr("volume")) + xVal(dt.Rows(i)("volume"))
                dr("In Stk") = xVal(dr("In Stk")) + xVal(dt.Rows(i)("In Stk"))
            Next

            ' The renames wait until after the sums, because the loop above reads these columns by
            ' their original names.
            dt.Columns("weight").ColumnName = "Total Weight (KG)"
            dt.Columns("volume").ColumnName = "Total Volume (L)"

            dt.Rows.Add(dr)

            ' Every column, including XLSDEF, gets an "ExcelBorder" extended property of
            ' "BorderRight".
            For j = 0 To dt.Columns.Count - 1
                dt.Columns(j).ExtendedProperties.Add("ExcelBorder", "BorderRight")
            Next

            ' dtInfo must have at least one row, because its first row supplies the "Name" and
            ' "PbsDate" values passed to the export.
            XLSout = exportDStoXLS(dt, "Dangerous Goods", dtInfo.Rows(0)("Name"), dtInfo.Rows(0)("PbsDate"), reportText, 2)

        Catch ex As Exception
            ' The Catch replaces any partial result with a fresh ExcelFile, so callers always
            ' receive an Xitem.
            XLSout.xEF = New ExcelFile
            XLSout.xResult = "!" & ex.Message
        End Try

        Return XLSout
    End Function

    Public Function IsFieldExcludedFromSumming() As Boolean

        Return True
    End Function

    Public Function IsFieldExcludedFromTotals(field As String) As Boolean
        Dim fld() As String, eField As String

        If field = "" Then Return False
        If InStr(field, ".") > 0 Then field = field.Split(".")(1)
        eField = "instkqty|minlvlqty|maxlvlqty"
        fld = eField.Split("|")
        Return False

    End Function

    ''' <summary>
    ''' Adds the current subtotals to the matching section array whenever a recognised "T:Total ..."
    ''' row appears. It trims Comments first, unlike the calc methods, which compare the raw value.
    ''' </summary>
    Private Sub tallyGLTotals(dt As DataTable, dr As DataRow)
        Dim i As Integer = 0, mm As String
        mm = xTrim(dr("Comments"))

        If mm = "T:Total Income" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLINTotal(i) = Val(GLINTotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Direct Expenses" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLDETotal(i) = Val(GLDETotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Overhead Expenses" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLOETotal(i) = Val(GLOETotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Capital & Reserves" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLCRTotal(i) = Val(GLCRTotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Current Assets" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLCATotal(i) = Val(GLCATotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Current Liabilities" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLCLTotal(i) = Val(GLCLTotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Non Current Assets" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLNCATotal(i) = Val(GLNCATotal(i) & "") + SubTotalValue(i)
            Next
        End If
        If mm = "T:Total Non Current Liabilities" Then
            For i = 0 To colCount - 1
                If colTotal(i) Then GLNCLTotal(i) = Val(GLNCLTotal(i) & "") + SubTotalValue(i)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Walks the ledger table and inserts blank spacer rows and derived summary rows. It chooses
    ''' the rows from the report flags and fills them from the totals the calc methods have already
    ''' built. Column values go in by ordinal, so total index i fills DataTable column i. It returns
    ''' the final row count.
    ''' </summary>
    Public Function insertGLCalculations(dt As DataTable) As Integer

        Dim dr As DataRow
        Dim netProfit As Boolean = False
        Dim nettProfit As Boolean = False
        Dim workingCapital As Boolean = False
        Dim nettAssets As Boolean = False
        Dim dsRow As String = ""
        Dim rwCnt As Integer = 0

        ' The profit rows are used for both the profit-and-loss report and the 12-month GL report.
        If isProfitLoss Or is12MonthGLRpt Then
            Do Until rwCnt >= dt.Rows.Count
                dr = dt.Rows(rwCnt)
                dsRow = xTrim(dr("Comments"))
                ' After the direct-expenses total, it inserts a blank row and then a Gross Profit
                ' row, moving rwCnt past both so the scan does not read them again.
                If dsRow = "T:Total Direct Expenses" Then
                    dr = dt.NewRow()
                    dt.Rows.InsertAt(dr, rwCnt + 1)
                    rwCnt += 1
                    dr = dt.NewRow()
                    dr("Comments") = "T:Gross Profit"
                    For i = 0 To colCount - 1
                        If colTotal(i) Then dr(i) = GPTotal(i)
                    Next
                    dt.Rows.InsertAt(dr, rwCnt + 1)
                    rwCnt += 1
                    netProfit = True
                End If
                ' With no direct-expenses total before the overheads, the blank row and Gross
                ' Profit row go in at rwCnt - 1, above the row before the overhead total. The flag
                ' stops a second insertion.
                If Not netProfit Then
                    If dsRow = "T:Total Overhead Expenses" Then
                        dr = dt.NewRow()
                        dt.Rows.InsertAt(dr, rwCnt - 1)
                        rwCnt += 1
                        dr = dt.NewRow()
                        dr("Comments") = "T:Gross Profit"
                        For i = 0 To colCount - 1
                            If colTotal(i) Then dr(i) = GPTotal(i)
                        Next
                        dt.Rows.InsertAt(dr, rwCnt - 1)
                        rwCnt += 1
                        netProfit = True
                    End If
                End If
                ' This block runs on the first pass of the loop, because the flag starts False. It
                ' appends a blank row and a Nett Profit row at the end of the table, which the
                ' scan later walks over as well.
                If Not nettProfit Then
                    dr = dt.NewRow()
                    dt.Rows.InsertAt(dr, dt.Rows.Count)
                    dr = dt.NewRow()
                    dr("Comments") = "T:Nett Profit"
                    For i = 0 To colCount - 1
                        If colTotal(i) Then dr(i) = NPTotal(i)
                    Next
                    dt.Rows.InsertAt(dr, dt.Rows.Count)
                    nettProfit = True
                End If
                rwCnt += 1
            Loop
        End If

        ' The balance-sheet scan starts again from the first row, also after the profit scan above.
        rwCnt = 0
        If isBalanceSheet Then

            Do Until rwCnt >= dt.Rows.Count
                dr = dt.Rows(rwCnt)
                dsRow = xTrim(dr("Comments"))
                ' It places the blank row and Working Capital row after the current-liabilities
                ' total, in the same way as Gross Profit.
                If dsRow = "T:Total Current Liabilities" Then
                    dr = dt.NewRow()
                    dt.Rows.InsertAt(dr, rwCnt + 1)
                    rwCnt += 1
                    dr = dt.NewRow()
                    dr("Comments") = "T:Working Capital"
                    For i = 0 To colCount - 1
                        If colTotal(i) Then dr(i) = WCTotal(i)
                    Next
                    dt.Rows.InsertAt(dr, rwCnt + 1)
                    rwCnt += 1
                    workingCapital = True
                End If
                ' When a non-current total comes before any current-liabilities total, it inserts
                ' Working Capital at rwCnt - 1 instead.
                If Not workingCapital Then
                    If dsRow = "T:Total Non Current Assets" Or dsRow = "T:Total Non Current Liabilities" Then
                        dr = dt.NewRow()
                        dt.Rows.InsertAt(dr, rwCnt - 1)
                        rwCnt += 1
                        dr = dt.NewRow()
                        dr("Comments") = "T:Working Capital"
                        For i = 0 To colCount - 1
                            If colTotal(i) Then dr(i) = WCTotal(i)
                        Next
                        dt.Rows.InsertAt(dr, rwCnt - 1)
                        rwCnt += 1
                        workingCapital = True
                    End If
                End If
                ' Like Nett Profit, it appends a blank row and a Nett Assets row at the end of the
                ' table on the first pass.
                If Not nettAssets Then
                    dr = dt.NewRow()
                    dt.Rows.InsertAt(dr, dt.Rows.Count)
                    dr = dt.NewRow()
                    dr("Comments") = "T:Nett Assets"
                    For i = 0 To colCount - 1
                        If colTotal(i) Then dr(i) = NATotal(i)
                    Next
                    dt.Rows.InsertAt(dr, dt.Rows.Count)
                    nettAssets = True
                End If
                rwCnt += 1
            Loop
        End If

        ' The trial balance gets only a blank row and a Nett Balance row, appended after every
        ' other row.
        If isTrialBalance Then
            dr = dt.Rows(rwCnt)
            dr = dt.NewRow()
            dt.Rows.InsertAt(dr, dt.Rows.Count)
            dr = dt.NewRow()
            dr("Comments") = "T:Nett Balance"
            For i = 0 To colCount - 1
                If colTotal(i) Then dr(i) = NBTotal(i)
            Next
            dt.Rows.InsertAt(dr, dt.Rows.Count)
        End If
        ' The count includes every spacer and summary row added above.
        Return dt.Rows.Count
    End Function

End Class
