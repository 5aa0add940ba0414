' Builds three date-range reports as spreadsheets. Each function reads the company name from the
' info table and builds an Access-style SQL string with # date literals. It sends that string to
' the server through NetObj and gets back a DataSet. Marker rows are then added to the first table
' and tagged in an extra XLSDEF column: "S:" for a subtotal, "G:" for a grand total or "H:" for a
' group header. Columns are then renamed and the table goes to exportDStoXLS. All three use
' Tables(0) without a check, so they rely on the query returning at least one table.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports GemBox.Spreadsheet
Imports PeachOnlineServer

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Lists each 'ie' transaction in the date range with its total spread into one column per
    ''' payment method, then adds a subtotal row and a grand total row. The dbLcn and serverIP
    ''' values only go into the command strings sent through NetObj.
    ''' </summary>
    Function mobile_report3(ByVal dateFrom As String, ByVal dateTo As String, _
                            ByVal csgnArea As String, ByVal activeOnly As Boolean, _
                            ByVal dbLcn As String, ByVal serverIP As String) As Xitem

        Dim compName As String = "Sales By Payment Method"
        Dim coName As String = ""
        Dim areaText As String = ""
        Dim csgnList As String = ""
        Dim lstYr As String = ""
        Dim oDate As String = ""
        Dim pbsDate As String = ""
        Dim results As String = ""
        Dim sql As String = ""
        Dim sdate As String = ""
        Dim edate As String = ""
        Dim dsIn As DataSet
        Dim dsQ As DataSet
        Dim dtInfo As DataTable
        Dim fld As String
        Dim fld2 As String
        Dim subtitle As String = ""
        Dim i As Integer
        Dim k As Integer
        Dim rTitle1 As String = ""
        Dim rTitle2 As String = ""
        Dim title As String = ""
        Dim cmd As String = ""
        Dim xi As New Xitem
        Dim xsdef As String = ""
        Dim tmpCSGN As String = ""

        ' Dates are rewritten with the month as letters for the # literals in the query, so day
        ' and month can't be swapped; CDate throws on text it can't read as a date.
        sdate = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        edate = Format(CDate(dateTo), "dd/MMM/yyyy").ToString

        tmpCSGN = csgnArea

        lstYr = ""
        title = ""

        dtInfo = New DataTable
        'fetch company name
        title = "Select Name, pbsdate from info"

        cmd = "f=getpbsdatadx&sql=" & title & "&lcn=" & dbLcn & _
            "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        ' The info query is fetched with GetServerDataDX and turned into a typed table; only the
        ' Name in its first row is used.
        results = NetObj.GetServerDataDX(serverIP, cmd)
        dtInfo = NetObj.CreateTypedDataTableFromDX(results)

        ' With no info row, coName and areaText stay empty and the sheet carries no date line.
        If dtInfo.Rows.Count > 0 Then
            coName = dtInfo.Rows(0).Item("Name")
            subtitle = ""
            areaText = "Date Range: " & sdate & " - " & edate

            ' Option Compare Text makes this a text comparison: an area such as "north" sorts
            ' after "." and is shown, while a blank value does not.
            If tmpCSGN > "." Then areaText = areaText & "  Csgn: " & tmpCSGN

        End If

        'first recordset
        title = "Select 'Daily Summary' as Type, CustCode, Name, ID as Invoice, DueDate, Total, "

        ' Each method column carries the invoice total only when pmtmethod matches its code, and 0
        ' otherwise.
        title = title & "iif(pmtmethod = '1', total, 0) as Cash, "
        title = title & "iif(pmtmethod = '2', total, 0) as EftPos, "
        title = title & "iif(pmtmethod = '3', total, 0) as PayPal, "
        title = title & "iif(pmtmethod = '4', total, 0) as Mastcard, "
        title = title & "iif(pmtmethod = '5', total, 0) as Visa, "
        title = title & "iif(pmtmethod = '6', total, 0) as Amex, "
        title = title & "iif(pmtmethod = '7', total, 0) as Direct, "
        title = title & "iif(pmtmethod = '8', total, 0) as Cheque, "
        ' COD takes every invoice not on code '9', so it equals the sum of the columns for codes 1
        ' to 8 plus any other code; it is renamed "Total Rec." before export.
        title = title & "iif(pmtmethod <> '9', total, 0) as COD, "
        title = title & "iif(pmtmethod = '9', total, 0) as Account "

        title = title & "FROM Pbstrans "
        ' Both end dates are included in the range.
        title = title & "where Pbstrans.trntype = 'ie' and (Pbstrans.duedate >=#" & sdate & "# and Pbstrans.duedate <= #" & edate & "#) "

        ' A comma-separated area list is turned into a condition by extendCsgnArea. A single area
        ' is compared directly, with each quote doubled so a value holding an apostrophe stays
        ' inside the SQL literal.
        If tmpCSGN > "." Then
            If InStr(tmpCSGN, ",", CompareMethod.Text) > 0 Then
                title = title & " and " & extendCsgnArea(tmpCSGN, "pbstrans.area")

            Else
                title = title & " and Pbstrans.area = '" & Replace(tmpCSGN, "'", "''") & "' "

            End If

        End If

        title = title & " Order by duedate ASC"

        dsIn = New DataSet
        ' The query passes through fnWeb, so each '<' (as in the COD test's '<>') and each '&' is
        ' swapped before it enters this '&'-separated command; the info query above is sent
        ' unchanged.
        cmd = "f=getpbsdatadx&sql=" & fnWeb(title) & "&lcn=" & dbLcn & _
            "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dsIn = NetObj.GetServerData(serverIP, cmd)


        If dsIn.Tables.Count > 0 Then
            'add total just after detail, but before grand total
            dsIn.Tables(0).Columns.Add("XLSDEF")

            Dim xRow As DataRow = dsIn.Tables(0).NewRow
            xRow.Item("Type") = "SUBTOTAL"
            xRow.Item("XLSDEF") = "S:"
            ' The loop runs before the subtotal row is added to the table, so the row is never
            ' counted in itself.
            For i = 0 To dsIn.Tables(0).Rows.Count - 1

                ' The new row's cells start as DBNull; appending "" and calling Val turns them
                ' into 0 on the first pass. Detail totals of 10 and 15 leave 25.
                xRow.Item("total") = Val(xRow.Item("total") & "") + Val(dsIn.Tables(0).Rows(i).Item("total") & "")
                xRow.Item("cash") = Val(xRow.Item("cash") & "") + Val(dsIn.Tables(0).Rows(i).Item("cash") & "")
                xRow.Item("eftpos") = Val(xRow.Item("eftpos") & "") + Val(dsIn.Tables(0).Rows(i).Item("eftpos") & "")
                xRow.Item("paypal") = Val(xRow.Item("paypal") & "") + Val(dsIn.Tables(0).Rows(i).Item("paypal") & "")
                xRow.Item("mastcard") = Val(xRow.Item("mastcard") & "") + Val(dsIn.Tables(0).Rows(i).Item("mastcard") & "")
                xRow.Item("visa") = Val(xRow.Item("visa") & "") + Val(dsIn.Tables(0).Rows(i).Item("visa") & "")
                xRow.Item("amex") = Val(xRow.Item("amex") & "") + Val(dsIn.Tables(0).Rows(i).Item("amex") & "")
                xRow.Item("direct") = Val(xRow.Item("direct") & "") + Val(dsIn.Tables(0).Rows(i).Item("direct") & "")
                xRow.Item("cheque") = Val(xRow.Item("cheque") & "") + Val(dsIn.Tables(0).Rows(i).Item("cheque") & "")
                xRow.Item("cod") = Val(xRow.Item("cod") & "") + Val(dsIn.Tables(0).Rows(i).Item("cod") & "")
                xRow.Item("account") = Val(xRow.Item("account") & "") + Val(dsIn.Tables(0).Rows(i).Item("account") & "")

            Next
            ' The subtotal goes after the last detail row; with no detail rows it is still added,
            ' with its sums left empty.
            dsIn.Tables(0).Rows.Add(xRow)

        End If

        dsQ = New DataSet
        ' The grand total is built on a copy, so dsIn keeps only the subtotal.
        dsQ = dsIn.Copy

        If dsQ.Tables.Count > 0 Then

            Dim xRow As DataRow = dsQ.Tables(0).NewRow
            xRow.Item("Type") = "GRAND TOTAL"
            xRow.Item("XLSDEF") = "G:"

            For k = 0 To dsQ.Tables(0).Rows.Count - 1
                ' Only rows marked "S:" are summed, so details aren't counted twice; with the
                ' single subtotal above, the grand total repeats its figures.
                If Trim(dsQ.Tables(0).Rows(k).Item("XLSDEF") & "") = "S:" Then

                    xRow.Item("total") = Val(xRow.Item("total") & "") + Val(dsQ.Tables(0).Rows(k).Item("total") & "")
                    xRow.Item("cash") = Val(xRow.Item("cash") & "") + Val(dsQ.Tables(0).Rows(k).Item("cash") & "")
                    xRow.Item("eftpos") = Val(xRow.Item("eftpos") & "") + Val(dsQ.Tables(0).Rows(k).Item("eftpos") & "")
                    xRow.Item("paypal") = Val(xRow.Item("paypal") & "") + Val(dsQ.Tables(0).Rows(k).Item("paypal") & "")
                    xRow.Item("mastcard") = Val(xRow.Item("mastcard") & "") + Val(dsQ.Tables(0).Rows(k).Item("mastcard") & "")
                    xRow.Item("visa") = Val(xRow.Item("visa") & "") + Val(dsQ.Tables(0).Rows(k).Item("visa") & "")
                    xRow.Item("amex") = Val(xRow.Item("amex") & "") + Val(dsQ.Tables(0).Rows(k).Item("amex") & "")
                    xRow.Item("direct") = Val(xRow.Item("direct") & "") + Val(dsQ.Tables(0).Rows(k).Item("direct") & "")
                    xRow.Item("cheque") = Val(xRow.Item("cheque") & "") + Val(dsQ.Tables(0).Rows(k).Item("cheque") & "")
                    xRow.Item("cod") = Val(xRow.Item("cod") & "") + Val(dsQ.Tables(0).Rows(k).Item("cod") & "")
                    xRow.Item("account") = Val(xRow.Item("account") & "") + Val(dsQ.Tables(0).Rows(k).Item("account") & "")

                End If

            Next

            dsQ.Tables(0).Rows.Add(xRow)

        End If

        ' Border hints are attached as column extended properties. They stay with each column when
        ' it is renamed below.
        dsQ.Tables(0).Columns("cheque").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsQ.Tables(0).Columns("COD").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsQ.Tables(0).Columns("DueDate").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsQ.Tables(0).Columns("Total").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        ' Renaming comes last because every lookup above uses the query's names; DataColumn
        ' lookups ignore case, which is why "cash" finds "Cash".
        dsQ.Tables(0).Columns("Name").ColumnName = "Customer Name"
        dsQ.Tables(0).Columns("DueDate").ColumnName = "Inv Date"
        dsQ.Tables(0).Columns("Total").ColumnName = "Inv Total"
        dsQ.Tables(0).Columns("COD").ColumnName = "Total Rec."


        xi = exportDStoXLS(dsQ.Tables(0), compName, coName, subtitle, areaText, 2)

        Return xi

    End Function

    ''' <summary>
    ''' Totals sales, cost of goods and profit for each invoice date in the range, with GP as profit
    ''' over sales in percent. It then adds subtotal and grand total rows built the same way as in
    ''' mobile_report3.
    ''' </summary>
    Function mobile_report4(ByVal dateFrom As String, ByVal dateTo As String, _
                            ByVal csgnArea As String, ByVal activeOnly As Boolean, _
                            ByVal dbLcn As String, ByVal serverIP As String) As Xitem

        Dim compName As String = "Total Sales Summary"
        Dim coName As String = ""
        Dim areaText As String = ""
        Dim csgnList As String = ""
        Dim lstYr As String = ""
        Dim oDate As String = ""
        Dim pbsDate As String = ""
        Dim results As String = ""
        Dim sql As String = ""
        Dim sdate As String = ""
        Dim edate As String = ""
        Dim dsIn As DataSet
        Dim dsQ As DataSet
        Dim dtInfo As DataTable
        Dim fld As String
        Dim fld2 As String
        Dim subtitle As String = ""
        Dim i As Integer
        Dim k As Integer
        Dim rTitle1 As String = ""
        Dim rTitle2 As String = ""
        Dim title As String = ""
        Dim cmd As String = ""
        Dim xi As New Xitem
        Dim xsdef As String = ""
        Dim tmpCSGN As String = ""

        sdate = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        edate = Format(CDate(dateTo), "dd/MMM/yyyy").ToString

        tmpCSGN = csgnArea

        lstYr = ""
        title = ""

        dtInfo = New DataTable
        'fetch company name
        title = "Select Name, pbsdate from info"

        cmd = "f=getpbsdatadx&sql=" & title & "&lcn=" & dbLcn & _
            "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        results = NetObj.GetServerDataDX(serverIP, cmd)
        dtInfo = NetObj.CreateTypedDataTableFromDX(results)

        If dtInfo.Rows.Count > 0 Then
            coName = dtInfo.Rows(0).Item("Name")
            subtitle = ""
            areaText = "Date Range: " & sdate & " - " & edate

            If tmpCSGN > "." Then areaText = areaText & "  Csgn: " & tmpCSGN

        End If


        'first recordset
        title = "Select 'Daily Summary' as Type, duedate, Sum(subtotal) as TotalSales, Sum(COGS) as TotalCOGS, sum(Profit) as TotalProfit, "

        ' GP uses the TotalProfit and TotalSales aliases and is 0 when either is 0; profit 30 on
        ' sales 120 gives 25.
        title = title & " iif(TotalProfit <> 0 and TotalSales <> 0, (TotalProfit/TotalSales)*100, 0) as GP "
        title = title & "FROM Pbstrans "
        title = title & "where Pbstrans.trntype = 'ie' and (Pbstrans.duedate >=#" & sdate & "# and Pbstrans.duedate <= #" & edate & "#) "

        If tmpCSGN > "." Then
            If InStr(tmpCSGN, ",", CompareMethod.Text) > 0 Then
                title = title & " and " & extendCsgnArea(tmpCSGN, "pbstrans.area")

            Else
                title = title & " and Pbstrans.area = '" & Replace(tmpCSGN, "'", "''") & "' "

            End If

        End If

        ' Grouping by duedate gives one row per date. No ORDER BY is given, so the database
        ' decides the row order.
        title = title & " GROUP BY duedate"

        dsIn = New DataSet
        cmd = "f=getpbsdatadx&sql=" & fnWeb(title) & "&lcn=" & dbLcn & _
            "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dsIn = NetObj.GetServerData(serverIP, cmd)

        If dsIn.Tables.Count > 0 Then
            'add total just after detail, but before grand total
            dsIn.Tables(0).Columns.Add("XLSDEF")

            Dim xRow As DataRow = dsIn.Tables(0).NewRow
            xRow.Item("Type") = "SUBTOTAL"
            xRow.Item("XLSDEF") = "S:"
            For i = 0 To dsIn.Tables(0).Rows.Count - 1

                xRow.Item("TotalSales") = Val(xRow.Item("TotalSales") & "") + Val(dsIn.Tables(0).Rows(i).Item("TotalSales") & "")
                xRow.Item("TotalCOGS") = Val(xRow.Item("TotalCOGS") & "") + Val(dsIn.Tables(0).Rows(i).Item("TotalCOGS") & "")
                xRow.Item("TotalProfit") = Val(xRow.Item("TotalProfit") & "") + Val(dsIn.Tables(0).Rows(i).Item("TotalProfit") & "")

            Next

            ' GP is recomputed from the summed columns rather than added across days. Days of
            ' sales 100 with profit 10 and sales 300 with profit 90 give 100/400*100 = 25, not 10
            ' + 30 = 40; zero sales give 0.
            xRow.Item("GP") = If(Val(xRow.Item("TotalSales") & "") <> 0, Val(xRow.Item("TotalProfit") & "") / Val(xRow.Item("TotalSales") & "") * 100, 0)
            dsIn.Tables(0).Rows.Add(xRow)

        End If

        dsQ = New DataSet
        dsQ = dsIn.Copy

        If dsQ.Tables.Count > 0 Then

            Dim xRow As DataRow = dsQ.Tables(0).NewRow
            xRow.Item("Type") = "GRAND TOTAL"
            xRow.Item("XLSDEF") = "G:"

            For k = 0 To dsQ.Tables(0).Rows.Count - 1
                If Trim(dsQ.Tables(0).Rows(k).Item("XLSDEF") & "") = "S:" Then

                    xRow.Item("TotalSales") = Val(xRow.Item("TotalSales") & "") + Val(dsQ.Tables(0).Rows(k).Item("TotalSales") & "")
                    xRow.Item("TotalCOGS") = Val(xRow.Item("TotalCOGS") & "") + Val(dsQ.Tables(0).Rows(k).Item("TotalCOGS") & "")
                    xRow.Item("TotalProfit") = Val(xRow.Item("TotalProfit") & "") + Val(dsQ.Tables(0).Rows(k).Item("TotalProfit") & "")

                End If

            Next

            ' The grand total's GP is recomputed the same way from its own sums.
            xRow.Item("GP") = If(Val(xRow.Item("TotalSales") & "") <> 0, Val(xRow.Item("TotalProfit") & "") / Val(xRow.Item("TotalSales") & "") * 100, 0)
            dsQ.Tables(0).Rows.Add(xRow)

        End If

        dsQ.Tables(0).Columns("DueDate").ColumnName = "Inv Date"
        dsQ.Tables(0).Columns("TotalSales").ColumnName = "Sales (Ex GST)"
        ' The leading spaces are part of the new column names.
        dsQ.Tables(0).Columns("TotalCOGS").ColumnName = "    COGS"
        dsQ.Tables(0).Columns("TotalProfit").ColumnName = "    Profit"
        dsQ.Tables(0).Columns("GP").ColumnName = "      GP%"

        xi = exportDStoXLS(dsQ.Tables(0), compName, coName, subtitle, areaText, 2)

        Return xi

    End Function

    ''' <summary>
    ''' Lists finished branch transfers in the date range, one row per part and from-to area pair
    ''' with its quantity summed, and inserts a header row before each new pair.
    ''' </summary>
    Function mobile_report5(ByVal dateFrom As String, ByVal dateTo As String, _
                            ByVal csgnArea As String, ByVal activeOnly As Boolean, _
                            ByVal dbLcn As String, ByVal serverIP As String) As Xitem

        Dim compName As String = "Branch Transfers"
        Dim coName As String = ""
        Dim areaText As String = ""
        Dim msg As String = ""
        Dim pbsDate As String = ""
        Dim results As String = ""
        Dim sql As String = ""
        Dim sdate As String = ""
        Dim edate As String = ""
        Dim dsIn As DataSet
        Dim dsQ As DataSet
        Dim dtInfo As DataTable
        Dim subtitle As String = ""
        Dim i As Integer
        Dim k As Integer
        Dim rTitle1 As String = ""
        Dim rTitle2 As String = ""
        Dim title As String = ""
        Dim cmd As String = ""
        Dim xi As New Xitem

        sdate = Format(CDate(dateFrom), "dd/MMM/yyyy").ToString
        edate = Format(CDate(dateTo), "dd/MMM/yyyy").ToString

        subtitle = ""
        dtInfo = New DataTable

        'fetch company name
        title = "Select Name, pbsdate from info"

        cmd = "f=getpbsdatadx&sql=" & title & "&lcn=" & dbLcn & _
            "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
        results = NetObj.GetServerDataDX(serverIP, cmd)
        dtInfo = NetObj.CreateTypedDataTableFromDX(results)

        If dtInfo.Rows.Count > 0 Then
            coName = dtInfo.Rows(0).Item("Name")
            subtitle = ""
            areaText = "Date Range: " & sdate & " - " & edate

        End If

        'first recordset
        title = "SELECT Part, [Desc], sum(Supp) as Qty, FromArea, ToArea, FromArea &' : '& ToArea as AreaGrp "
        ' In Access SQL, 'BT*' matches ids that start with BT; only rows with status 'F' are read.
        title = title & "FROM stktrans where id like 'BT*' and (duedate >=#" & sdate & "# and duedate <= #" & edate & "#) "
        title = title & " and status = 'F' "
        ' When activeOnly is True, transfers whose from and to areas share their first two
        ' characters are left out, e.g. "NW1" to "NW2".
        If activeOnly = True Then title = title & " and mid(fromarea, 1, 2) <> mid(toarea, 1, 2) "
        title = title & "group by FromArea &' : '& ToArea, fromarea, toarea, Part, [Desc] "
        ' Sorting on the joined "FromArea : ToArea" text keeps each pair's rows together, which
        ' the header loop below depends on.
        title = title & "order by FromArea &' : '& ToArea"

        dsQ = New DataSet
        cmd = "f=getpbsdatadx&sql=" & fnWeb(title) & "&lcn=" & dbLcn & _
            "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
        dsQ = NetObj.GetServerData(serverIP, cmd)


        If dsQ.Tables.Count > 0 Then
            'adds group header lines before each new group
            dsQ.Tables(0).Columns.Add("XLSDEF")
            If dsQ.Tables(0).Rows.Count > 0 Then
                Dim tmp1 As String = ""
                Dim areaGrp As String = ""
                Dim dRow As DataRow
                Dim hdrRow As DataRow

                areaGrp = ""
                ' k follows the row count as headers are inserted, since the table grows while it
                ' is walked.
                k = dsQ.Tables(0).Rows.Count
                i = 0
                Do While i < k
                    dRow = dsQ.Tables(0).Rows(i)
                    ' xTrim turns a DBNull group into an empty string. A header is added only when
                    ' the group differs from the previous one, so the first row gets one if its
                    ' group text isn't blank.
                    If xTrim(dRow("AreaGrp")) <> areaGrp Then
                        areaGrp = xTrim(dRow("AreaGrp"))
                        hdrRow = dsQ.Tables(0).NewRow
                        ' Splitting at ':' keeps the spaces around it, so "A : B" becomes "From: A
                        ' To:  B".
                        hdrRow("Part") = "From: " & areaGrp.Split(":"c)(0) & " To: " & areaGrp.Split(":"c)(1)
                        hdrRow("XLSDEF") = "H:"

                        ' Inserting at i pushes the current detail row down to i + 1.
                        dsQ.Tables(0).Rows.InsertAt(hdrRow, i)

                        k = k + 1

                    End If

                    ' After a header insert, this step lands on the shifted detail row, whose
                    ' group now matches, so the header row itself is never compared.
                    i = i + 1
                Loop

            End If

        End If

        dsIn = New DataSet
        ' The suffix is added even when the info query found no row, leaving " (All Areas)" on its
        ' own.
        areaText = areaText & " (All Areas)"
        dsIn = dsQ.Copy

        ' AreaGrp is removed only from the copy, after the headers have used it, so it never
        ' reaches the sheet.
        dsIn.Tables(0).Columns.Remove("AreaGrp")


        ' Width, alignment and border hints are stored as string extended properties on the
        ' columns before the table is passed to exportDStoXLS.
        dsIn.Tables(0).Columns("Qty").ExtendedProperties.Add("ExcelWidth", "2500")
        dsIn.Tables(0).Columns("Qty").ExtendedProperties.Add("ExcelAlignment", "Center")
        dsIn.Tables(0).Columns("Qty").ExtendedProperties.Add("ExcelBorder", "BorderRight")
        dsIn.Tables(0).Columns("FromArea").ExtendedProperties.Add("ExcelBorder", "BorderRight")


        xi = exportDStoXLS(dsIn.Tables(0), compName, coName, subtitle, areaText, 2)

        Return xi

    End Function
End Class
