' Builds SQL text for an Access-style database reached through NetObj, and turns the query results
' into an Excel report for mobile requests. generateMobileReport unpacks a "~"-delimited parameter
' string and passes the dates, consignment area, flag and connection details to a numbered report
' function. mobile_report1 runs three queries in order: the company name, a crosstab of parts per
' invoice, and the invoice payments. It then merges the payment data into the crosstab rows,
' appends a grand total row and hands the table to exportDStoXLS. ucaseWhereSQL and sql999 rewrite
' SQL strings on their own, and Option Compare Text makes the VB string comparisons and InStr
' calls here case-insensitive.
Option Compare Text
Imports System.Data.OleDb
Imports PBSv5.Common
Imports FentaZa.Common
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Charts
Imports GemBox.Spreadsheet.ConditionalFormatting
Imports GemBox.Common

Partial Public Class GenerateXLReport
    ''' <summary>
    ''' Upper-cases the text inside quoted literals after the first "where ", which is found
    ''' case-insensitively. It then converts double quotes to single quotes and re-cases a fixed set
    ''' of literals. With no "where " the scan is skipped, but the conversions still run. Example:
    ''' where a = "abc" becomes where a = 'ABC'.
    ''' </summary>
    Public Function ucaseWhereSQL(ByVal sqlString As String) As String
        Dim i, ln, intPos As Integer, wchar As String = "", intQuoteMarked As Boolean = False
        intPos = InStr(LCase(sqlString), "where ")
        If intPos > 0 Then
            ln = Len(sqlString)
            ' Single and double quotes share one flag, so either kind opens or closes a literal,
            ' and the quote characters themselves are kept. Only characters read while the flag is
            ' set are upper-cased.
            For i = intPos To ln
                wchar = Mid(sqlString, i, 1)
                If wchar = """" Or wchar = "'" Then
                    If Not intQuoteMarked Then
                        intQuoteMarked = True
                    Else
                        intQuoteMarked = False
                    End If
                Else
                    If intQuoteMarked Then
                        wchar = UCase(wchar)
                    End If
                End If
                ' The Mid statement overwrites one character in place, so the string length and
                ' the loop positions stay fixed.
                Mid(sqlString, i, 1) = wchar
            Next
        End If

        sqlString = sqlString.Replace(Chr(34), Chr(39))
        ' String.Replace is ordinal and ignores Option Compare Text, so each of these calls
        ' matches only the exact lowercase spelling shown. For example, 'curr' becomes 'Curr'.
        sqlString = sqlString.Replace("'curr'", "'Curr'").Replace("'prior'", "'Prior'")
        sqlString = sqlString.Replace("'sales'", "'Sales'").Replace("'profit'", "'Profit'").Replace("'gp%'", "'GP%'")
        sqlString = sqlString.Replace("'actual'", "'Actual'").Replace("'budget'", "'Budget'").Replace("'future'", "'Future'")
        sqlString = sqlString.Replace("'var ytd'", "'Var YTD'").Replace("'variance ytd'", "'Variance YTD'")
        sqlString = sqlString.Replace("'variance'", "'Variance'")
        sqlString = sqlString.Replace("'cash'", "'Cash'")
        sqlString = sqlString.Replace("'eftpos'", "'EftPos'")
        sqlString = sqlString.Replace("'paypal'", "'PayPal'")
        sqlString = sqlString.Replace("'mastercard'", "'Mastercard'")
        sqlString = sqlString.Replace("'master card'", "'Mastercard'")
        sqlString = sqlString.Replace("'visa'", "'Visa'")
        sqlString = sqlString.Replace("'amex/other'", "'Amex/Other'")
        sqlString = sqlString.Replace("'direct pmt'", "'Direct Pmt'")
        sqlString = sqlString.Replace("'cheque'", "'Cheque'")
        sqlString = sqlString.Replace("'account'", "'Account'")
        ' Only these exact comma-separated pairs with no space are re-cased; 'y', 'n' with a space
        ' is left as it is.
        sqlString = sqlString.Replace("'y','n'", "'Y','N'")
        sqlString = sqlString.Replace("'n','y'", "'N','Y'")
        sqlString = sqlString.Replace("'true','false'", "'True','False'")
        sqlString = sqlString.Replace("'false','true'", "'False','True'")
        sqlString = sqlString.Replace("'yes','no'", "'Yes','No'")
        sqlString = sqlString.Replace("'no','yes'", "'No','Yes'")

        Return sqlString
    End Function

    ''' <summary>
    ''' Prefixes references to the pbstrans and stktrans tables with pbo., matching
    ''' case-insensitively and replacing every occurrence (count -1). Only the listed forms are
    ''' rewritten: after pbs., from or join, or after an opening parenthesis with or without one
    ''' space. A bare name after a comma is left alone. Example: FROM StkTrans becomes from
    ''' pbo.stktrans, because the replacement text is inserted as written.
    ''' </summary>
    Public Function sql999(ByVal sql As String) As String
        sql = Replace(sql, "pbs.pbstrans", "pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from pbstrans", "from pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join pbstrans", "join pbo.pbstrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(pbstrans ", "(pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( pbstrans ", "( pbo.pbstrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "pbs.stktrans", "pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "from stktrans", "from pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "join stktrans", "join pbo.stktrans", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "(stktrans ", "(pbo.stktrans ", 1, -1, CompareMethod.Text)
        sql = Replace(sql, "( stktrans ", "( pbo.stktrans ", 1, -1, CompareMethod.Text)
        Return sql
    End Function
    Public Function generateMobileReport(ByVal params As String) As Xitem
        Dim dbLcn, serverIP As String
        Dim rTp As Integer
        Dim dfrom, dto As String, areaNo As String, activeOnly As String
        ' Fields are read by position: 1 is the report type, 2 and 3 are the date range, 4 is the
        ' consignment area, 5 is the active flag, 6 is the server address and 7 is the database
        ' location; index 0 is not read. Fewer than eight fields throws IndexOutOfRangeException,
        ' and Val turns a non-numeric type into 0.
        rTp = Val(params.Split("~")(1))
        dfrom = params.Split("~")(2)
        dto = params.Split("~")(3)
        areaNo = params.Split("~")(4)
        activeOnly = params.Split("~")(5)
        serverIP = params.Split("~")(6)
        dbLcn = params.Split("~")(7)
        ' A type outside 1 to 5 returns this empty Xitem. CBool throws on a flag that is not True,
        ' False or numeric.
        generateMobileReport = New Xitem
        If rTp = 1 Then
            generateMobileReport = mobile_report1(dfrom, dto, areaNo, CBool(activeOnly), dbLcn, serverIP) 'Parts Sold on Invoices 
        ElseIf rTp = 2 Then
            generateMobileReport = mobile_report2(dfrom, dto, areaNo, CBool(activeOnly), dbLcn, serverIP)
        ElseIf rTp = 3 Then
            generateMobileReport = mobile_report3(dfrom, dto, areaNo, CBool(activeOnly), dbLcn, serverIP)
        ElseIf rTp = 4 Then
            generateMobileReport = mobile_report4(dfrom, dto, areaNo, CBool(activeOnly), dbLcn, serverIP)
        ElseIf rTp = 5 Then
            generateMobileReport = mobile_report5(dfrom, dto, areaNo, CBool(activeOnly), dbLcn, serverIP)
        End If
    End Function
    ''' <summary>
    ''' Each server reply is converted with CreateTypedDataTableFromDX. Problems are reported
    ''' through xResult strings that begin with "!".
    ''' </summary>
    Public Function mobile_report1(ByVal dateFrom As String, dateTo As String, ByVal csgnArea As String, activeOnly As Boolean, dbLcn As String, serverIP As String) As Xitem
        'CUSTOMER/INVOICE/PARTS SOLD GRID
        Dim title As String = "Customer Invoices Parts Sold", cnum As String = ""
        Dim r As DataRow, xtrX As DataSet, ds As DataSet, dt, dtTmp As DataTable
        Dim dtef, dtet, areaNo, sql, serverData, dxSQL, repCode, xParams As String
        Dim sumFld As Double
        Dim subTitle As String
        Dim pmtDV As DataView
        subTitle = ""
        repCode = ""
        ' The dates are parsed by CDate and rewritten with a month name, so the values placed
        ' between # marks in the queries below read the same whatever the day-month order.
        dtef = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        dtet = Format(CDate(dateTo), "dd/MMM/yyyy").ToString
        areaNo = csgnArea
        xParams = "" : sql = "" : serverData = ""
        xtrX = New DataSet
        mobile_report1 = New Xitem
        ' The company Name from info becomes the report header cnum. If info returns no rows, cnum
        ' and subTitle stay empty.
        sql = "Select Name, pbsdate from info" : xParams = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        serverData = NetObj.GetServerDataDX(serverIP, xParams)
        dt = NetObj.CreateTypedDataTableFromDX(serverData)
        If dt.Rows.Count > 0 Then
            cnum = dt.Rows(0)("Name")
            repCode = ""
            subTitle = "Date Range: " & dtef & " - " & dtet
            ' Under Option Compare Text an empty area sorts before ".", so no consignment filter
            ' or subtitle text is added for it.
            If areaNo > "." Then subTitle += "  Csgn: " & areaNo
        End If
        ' Access crosstab: one row per customer, invoice and salesman, and one column per distinct
        ' Part holding the summed Supp value, so the column count depends on the data.
        sql = "TRANSFORM Sum([Supp]) AS [The Value] "
        sql += "SELECT stktrans.Reference as CustCode, pbstrans.name as CustomerName, stktrans.ID as Invoice, pbstrans.salesman as SalesRep "
        sql += "FROM STKTRANS inner join pbstrans on stktrans.id = pbstrans.id "
        sql += "where stktrans.trntype = 'ie' and (stktrans.duedate >=#" & dtef & "# and stktrans.duedate <= #" & dtet & "#) "
        If areaNo > "." Then
            ' A comma-separated area list is expanded by extendCsgnArea, and a single area becomes
            ' an equality test; apostrophes are doubled in both cases.
            If InStr(areaNo, ",") > 0 Then
                sql += " and " & extendCsgnArea(areaNo.Replace("'", "''"), "stktrans.fromarea")
            Else
                sql += " and stktrans.fromarea = '" & areaNo.Replace("'", "''") & "' "
            End If
        End If
        sql += "GROUP BY stktrans.Reference, pbstrans.name, stktrans.ID, pbstrans.salesman "
        sql += "PIVOT Part"
        sql = fnWeb(sql)
        dt.Reset()
        xParams = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        serverData = NetObj.GetServerDataDX(serverIP, xParams)
        ' A reply starting with "!" is a server error. The two crosstab size errors are turned
        ' into a message asking for a smaller area.
        If Mid(serverData, 1, 1) = "!" Then
            If InStr(LCase(serverData), "record is too large") > 0 Then
                mobile_report1.xResult = "!Too Many Parts for this View, try a smaller Csgn/Branch..."
                Exit Function
            End If
            If InStr(LCase(serverData), "too many crosstab column headers ") > 0 Then
                mobile_report1.xResult = "!Too Many Parts for this View, try a smaller Csgn/Branch..."
                Exit Function
            End If
        End If
        dt = NetObj.CreateTypedDataTableFromDX(serverData)

        ' The crosstab becomes table Sales at index 0. ds below is a copy of xtrX, so ds.Tables(0)
        ' and ds.Tables("Sales") are the same table.
        xtrX.Tables.Add(dt.Copy)
        xtrX.Tables(0).TableName = "Sales"
        ' Payments use the same invoice type and dates but are filtered on pbstrans.area instead
        ' of stktrans.fromarea.
        sql = "Select id, total, pmtmethod, ChequeNo from pbstrans "
        sql += "where pbstrans.trntype = 'ie' and (pbstrans.duedate >=#" & dtef & "# and pbstrans.duedate <= #" & dtet & "#) "
        If areaNo > "." Then
            If InStr(areaNo, ",") > 0 Then
                sql += " and " & extendCsgnArea(areaNo.Replace("'", "''"), "pbstrans.area")
            Else
                sql += " and pbstrans.area = '" & areaNo.Replace("'", "''") & "' "
            End If
        End If
        sql += " order by id"
        dt.Reset()
        xParams = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLcn & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        serverData = NetObj.GetServerDataDX(serverIP, xParams)
        dt = NetObj.CreateTypedDataTableFromDX(serverData)
        dtTmp = New DataTable : dtTmp = dt.Copy
        ds = New DataSet : ds = xtrX.Copy
        ' The payment columns are appended after the part columns, so they fall inside the
        ' index-4-onward range handled by the totals loop.
        ds.Tables(0).Columns.Add("PmtMethod", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add("PmtInvoice", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add("PmtChequeNo", System.Type.GetType("System.String"))
        ds.Tables(0).Columns.Add("PmtCheque", System.Type.GetType("System.Double"))
        ds.Tables(0).Columns.Add("PmtEFTCards", System.Type.GetType("System.Double"))
        ds.Tables(0).Columns.Add("PmtCash", System.Type.GetType("System.Double"))
        ds.Tables(0).Columns.Add("PmtAccount", System.Type.GetType("System.Double"))

        pmtDV = New DataView
        pmtDV.Table = dtTmp
        ' Each crosstab row is matched to its invoice in the payment view. Only the first match is
        ' used, and a row with no match keeps null payment columns.
        For z As Integer = 0 To ds.Tables(0).Rows.Count - 1
            pmtDV.RowFilter = "ID = '" & xTrim(ds.Tables(0).Rows(z)("Invoice")) & "'"
            If pmtDV.Count > 0 Then
                r = ds.Tables(0).Rows(z)
                r("PmtMethod") = xTrim(pmtDV.Item(0)("PmtMethod"))
                r("PmtInvoice") = xTrim(pmtDV.Item(0)("ID"))
                r("PmtChequeNo") = xTrim(pmtDV.Item(0)("ChequeNo"))

                ' Code 1 is Cash, 8 is Cheque, 9 is Account, and any other code falls to
                ' EFT/Cards. The total goes only into the matching amount column: code 8 with
                ' total 120.5 sets PmtMethod to Cheque and PmtCheque to 120.5, leaving the other
                ' three null.
                If xVal(r("PmtMethod")) = 1 Then
                    r("PmtMethod") = "Cash" : r("PmtCash") = xVal(pmtDV.Item(0)("total"))
                Else
                    If xVal(r("PmtMethod")) = 8 Then
                        r("PmtMethod") = "Cheque" : r("PmtCheque") = xVal(pmtDV.Item(0)("total"))
                    Else
                        If xVal(r("PmtMethod")) = 9 Then
                            r("PmtMethod") = "Account" : r("PmtAccount") = xVal(pmtDV.Item(0)("total"))
                        Else
                            r("PmtMethod") = "EFT/Cards" : r("PmtEFTCards") = xVal(pmtDV.Item(0)("total"))
                        End If
                    End If
                End If
            End If
        Next
        If ds.Tables.Count > 0 Then
            ' An empty crosstab returns "!No Data to View..." instead of a workbook.
            If ds.Tables(0).Rows.Count > 0 Then
                ' The total row carries "G:" in XLSDEF, which exportDStoXLS receives with the rest
                ' of the table.
                ds.Tables(0).Columns.Add("XLSDEF")
                ' A crosstab column named "<>" is dropped if present, so it is neither totalled
                ' nor exported.
                If ds.Tables("Sales").Columns.Contains("<>") Then ds.Tables("Sales").Columns.Remove("<>")
                r = ds.Tables("Sales").NewRow
                r("CustCode") = "Grand Total"
                r("XLSDEF") = "G:"
                sumFld = 0
                ds.Tables("Sales").Columns.Item(0).ExtendedProperties.Add("ExcelWidth", "4000")
                dxSQL = ""
                ' Columns 0 to 3 are the key and name columns, and index 4 onward holds the part
                ' and payment columns. Each of these gets Excel format, border and alignment
                ' properties, and the amount columns switch to two decimals.
                For x As Integer = 4 To ds.Tables("Sales").Columns.Count - 1
                    If ds.Tables("Sales").Columns.Item(x).ColumnName <> "XLSDEF" Then
                        ds.Tables("Sales").Columns.Item(x).ExtendedProperties.Add("ExcelFormat", "#")
                        ds.Tables("Sales").Columns.Item(x).ExtendedProperties.Add("ExcelBorder", "BorderRight")
                        ds.Tables("Sales").Columns.Item(x).ExtendedProperties.Add("ExcelAlignment", "Center")
                        dxSQL = LCase(ds.Tables("Sales").Columns.Item(x).ColumnName)
                        If dxSQL = "pmtcheque" Or dxSQL = "pmteftcards" Or dxSQL = "pmtcash" Or dxSQL = "pmtaccount" Then
                            ds.Tables("Sales").Columns.Item(x).ExtendedProperties.Item("ExcelFormat") = "##0.00"
                        End If
                        ' The three text payment columns are skipped, and every other column is
                        ' summed over the data rows, with Val(x & "") reading nulls as 0. Example:
                        ' 2, null and 3 give 5. The total row is not added yet, so it does not
                        ' count itself.
                        If dxSQL <> "pmtmethod" And dxSQL <> "pmtinvoice" And dxSQL <> "pmtchequeno" Then
                            sumFld = 0
                            For y As Integer = 0 To ds.Tables("Sales").Rows.Count - 1
                                sumFld += Val(ds.Tables("Sales").Rows(y).Item(x) & "")
                            Next
                            r(x) = sumFld
                        End If
                    End If
                Next
                ds.Tables("Sales").Rows.Add(r)
                ' Two columns get spaced headings just before export; the final argument 2 is
                ' passed through to exportDStoXLS.
                ds.Tables(0).Columns("CustomerName").ColumnName = "Customer Name"
                ds.Tables(0).Columns("SalesRep").ColumnName = "Sales Rep"
                mobile_report1 = exportDStoXLS(ds.Tables("Sales"), title, cnum, repCode, subTitle, 2)
            Else : mobile_report1.xResult = "!No Data to View..."
            End If
        End If

    End Function
End Class
