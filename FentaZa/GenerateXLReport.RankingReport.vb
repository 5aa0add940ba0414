' Option Compare Text makes plain string comparisons in this file ignore case, including the
' title-row check in the numbering loop and the Area > "" tests.
Option Compare Text

Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

#Region "RankingReport"

    ''' <summary>
    ''' One entry of colArray, which describes a report column: field name, heading text, number
    ''' format, width and total/border/formula settings. Display is never assigned here, so it keeps
    ''' its default of False.
    ''' </summary>
    Private Structure colDetails
        Dim Display As Boolean
        Dim Field As String
        Dim Text As String
        Dim Format As String
        Dim Width As Integer
        Dim Total As Boolean
        Dim Border As Boolean
        Dim Formula As String
        Dim RowNumber As Integer
        Dim OrgFormula As String
    End Structure

    ''' <summary>
    ''' Adds columns to the caller's product table and fills them from three queries run in order:
    ''' non-revenue parts, monthly sales history and SO transit transactions. Those columns are
    ''' prior-month sales, totals, averages, shipments, stock-on-hand-plus-transit and the HLM
    ''' ratios. Each query goes to the local database when serverIP is empty, otherwise through
    ''' NetObj.GetServerData. Errors are not thrown; they are reported through the returned table's
    ''' name.
    ''' </summary>
    Friend Function generateRankingAUReport(dtProd As DataTable, ByVal SrchSQL As String, pbsdate As String, DBLocation As String, GroupBy1 As String, GroupBy2 As String, ByVal serverIP As String) As DataTable
        ' An empty input comes back untouched, so no non-revenue rows or extra columns are added.
        If dtProd.Rows.Count = 0 Then Return dtProd

        Dim itmRow As DataRow
        Dim gRow As DataRow
        Dim dsProd As DataSet
        Dim dsGraph As DataSet
        Dim dsStkT As DataSet

        Dim strSql As String
        Dim i As Integer
        Dim r As Integer
        Dim Area As String
        Dim SrchPos As Integer
        Dim Suz As Integer
        Dim Srch2 As String

        Dim strmonth As String

        Dim runDate As Date
        Dim intYear As Integer
        Dim intMonth As Integer
        Dim FUMonth As Integer
        Dim FUYear As Integer

        Dim subMonthArray() As String

        Dim dtProdN As DataTable

        'Calculate time
        Dim sw As New Stopwatch
        Dim arrTime As New List(Of String)
        Dim passSql As String

        Dim arrList3 As New List(Of String)

        ' Progress is published once, before any query runs.
        Args.Data = ""
        Args.DataFunction = "Scanning Prior Months Sales..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = ""
        RaiseEvent Report_Progress("FentaZa", Args)

        dtProdN = New DataTable
        Try
            ' dtProdN refers to the same DataTable object as dtProd, so every row and column added
            ' below also changes the caller's table.
            dtProdN = dtProd

            ' The stopwatch is stopped and restarted without a reset, so each arrTime entry holds
            ' the total elapsed time so far, not the time of that step.
            sw.Start()

            'Add Non Rev Part
            'Get any other non rev parts to add at end of report
            passSql = Mid(SrchSQL, 1, InStr(LCase(SrchSQL), " where ", CompareMethod.Text))
            passSql &= " where Product.brand = 'NON' order by product.part"
            dsProd = New DataSet
            If serverIP = "" Then
                dsProd = NetObj.GetPBSData(passSql, "NonRev", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                ' Rewrites '<' and '&' before the SQL is placed in the query string, where a raw
                ' '&' would start a new parameter.
                passSql = passSql.Replace("<", "`").Replace("&", "^")
                Dim url As String = "f=getpbsdatadx&sql=" & passSql & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsProd = NetObj.GetServerData(serverIP, url)
            End If

            Dim addnt As String = "#### NON REVENUE ####"

            For i = 0 To dsProd.Tables(0).Rows.Count - 1
                ' The title row is added only when at least one non-revenue part exists. It is
                ' later found by its ProductPart text, to restart line numbering.
                If i = 0 Then
                    'Add Title Line
                    dtProdN.Rows.Add(dtProdN.NewRow)
                    dtProdN.Rows(dtProdN.Rows.Count - 1)("ProductPart") = addnt
                End If
                dtProdN.ImportRow(dsProd.Tables(0).Rows(i))
            Next

            sw.Stop()
            arrTime.Add("Getting NonRev Prod: " & sw.ElapsedMilliseconds)

            sw.Start()
            'Add New Columns
            For i = 0 To dtProdN.Columns.Count - 1
                ' The new columns are placed relative to the closing-stock-value column. Exit For
                ' stops the scan because the column list has just changed. If that column is
                ' missing, no HLM column exists, and the later HLM assignment throws into the
                ' Catch.
                If LCase(dtProdN.Columns(i).ColumnName) = "formula_closingstockvalue" Then
                    dtProdN.Columns.Add("HLM", GetType(System.Double)).SetOrdinal(i + 1)
                    addToColArray(i + 1, "HLM", "HLM", "#.###", 10)

                    dtProdN.Columns.Add("Month LO", GetType(System.Double)).SetOrdinal(i + 4)
                    addToColArray(i + 4, "Month LO", "Month LO", "#", 10)

                    dtProdN.Columns.Add("Month LI", GetType(System.Double)).SetOrdinal(i + 5)
                    addToColArray(i + 5, "Month LI", "Month LI", "#", 10)
                    Exit For
                End If
            Next

            'Get Area if used
            Area = ""
            ' Copies the first "(prodcsgn.area ...)" clause up to its closing bracket, searching
            ' at most 100 characters. For example, "(prodcsgn.area = 'N1')" becomes "(grph.area =
            ' 'N1')", which filters the consignment graph table.
            If InStr(LCase(SrchSQL), "(prodcsgn.area", CompareMethod.Text) > 0 Then
                SrchPos = InStr(SrchSQL, "(prodcsgn.area", CompareMethod.Text)
                Srch2 = Mid(SrchSQL, SrchPos, 100)
                Suz = InStr(Srch2, ")", CompareMethod.Text)
                Area = Mid(SrchSQL, SrchPos, Suz)
                Area = Replace(Area, "prodcsgn.", "grph.", , , CompareMethod.Text)
            End If

            'Get/Add Sales 6 Month Prior
            runDate = CDate(pbsdate)

            intYear = Year(DateAdd(DateInterval.Month, -6, runDate))
            intMonth = Month(DateAdd(DateInterval.Month, -6, runDate))

            FUYear = Year(runDate)
            FUMonth = Month(runDate)

            strSql = "select part, year, month, salesqty, salesval "
            If Area > "" Then
                strSql &= "from csgnGrph as grph where " & Area & " and "
            Else
                strSql &= "from prodGrph as grph where "
            End If

            ' Months are compared as year*12+month. For run month 3 of year Y, the range is month
            ' 9 of Y-1 through month 3 of Y, which is seven months. Rows for the run month itself
            ' find no matching column and are skipped.
            strSql &= "  ((grph.Year*12) + grph.Month) >=((" & Str(intYear) & "*12)+" & Str(intMonth) & ") and "
            strSql &= "  ((grph.Year*12) + grph.Month) <=((" & Str(FUYear) & "*12)+" & Str(FUMonth) & ") "
            strSql &= " and grph.salesqty <> 0"
            strSql &= " order by grph.Part,grph.Year,grph.Month"

            dsGraph = New DataSet
            If serverIP = "" Then
                dsGraph = NetObj.GetPBSData(strSql, "Graph", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                strSql = strSql.Replace("<", "`").Replace("&", "^")
                Dim url As String = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsGraph = NetObj.GetServerData(serverIP, url)
            End If

            sw.Stop()
            arrTime.Add("Getting Graph stats: " & sw.ElapsedMilliseconds)

            sw.Start()
            'Add New Columns Sales
            Dim colPace As Integer = 4
            ' Each column is inserted at ordinal 4, which pushes the earlier ones right. The final
            ' order is Total Sales Qty, Total Sales Value, Average Sales Qty, Average Sales Value.
            ' colArray gets the same inserts, so it ends in the same order.
            dtProdN.Columns.Add("Average Sales Value", GetType(System.Double)).SetOrdinal(colPace)
            addToColArray(colPace, "Average Sales Value", "Average Sales Value", "#.##", 15)
            dtProdN.Columns.Add("Average Sales Qty", GetType(System.Double)).SetOrdinal(colPace)
            addToColArray(colPace, "Average Sales Qty", "Average Sales Qty", "#.##", 15)
            dtProdN.Columns.Add("Total Sales Value", GetType(System.Double)).SetOrdinal(colPace)
            addToColArray(colPace, "Total Sales Value", "Total Sales Value", "#.##", 15)
            dtProdN.Columns.Add("Total Sales Qty", GetType(System.Double)).SetOrdinal(colPace)
            addToColArray(colPace, "Total Sales Qty", "Total Sales Qty", "#.##", 15)

            subMonthArray = "January,February,March,April,May,June,July,August,Septembe,October,November,December".Split(","c)
            Dim arrList As New List(Of String)

            For i = 1 To 6
                intYear = Year(DateAdd(DateInterval.Month, -i, runDate))
                intMonth = Month(DateAdd(DateInterval.Month, -i, runDate))
                ' The heading is month name, year, then the last two digits of the year. Str adds
                ' a leading space that Right discards. The lookup at the Graph rows rebuilds this
                ' exact text, so both must change together.
                strmonth = subMonthArray(intMonth - 1) & " " & intYear & ", " & Right(Str(intYear), 2)
                ' Months go from most recent (i=1) to oldest, each inserted at ordinal 4, so the
                ' oldest month ends up leftmost. Within each month, Qty comes before Value.
                dtProdN.Columns.Add(strmonth & " Value", GetType(System.Double)).SetOrdinal(colPace)
                dtProdN.Columns.Add(strmonth & " Qty", GetType(System.Double)).SetOrdinal(colPace)
                addToColArray(colPace, strmonth & " Value", strmonth & " Value", "#.##", 15)
                addToColArray(colPace, strmonth & " Qty", strmonth & " Qty", "#.##", 15)
                arrList.Insert(0, subMonthArray(intMonth - 1) & " " & intYear)
            Next

            'Add Data
            Dim primKey(0) As Object
            ' Rows.Find needs this primary key. Setting it throws if ProductPart values repeat,
            ' and that exception lands in the Catch.
            dtProdN.PrimaryKey = {dtProdN.Columns("ProductPart")}
            For i = 0 To dsGraph.Tables(0).Rows.Count - 1
                gRow = dsGraph.Tables(0).Rows(i)
                primKey(0) = xTrim(gRow("Part")) & ""
                itmRow = dtProdN.Rows.Find(primKey)
                If Not IsNothing(itmRow) Then
                    strmonth = subMonthArray(CInt(Val(gRow("month")) - 1)) & " " & Val(gRow("year")) & ", " & Right(Str(Val(gRow("year"))), 2)
                    If dtProdN.Columns.Contains(strmonth & " Qty") Then
                        itmRow(strmonth & " Qty") = Val(gRow("salesqty") & "")
                        itmRow(strmonth & " Value") = Val(gRow("salesval") & "")

                        ' Totals accumulate over the part's rows. Zero-quantity months are
                        ' excluded by the query. The averages always divide by 6, whatever number
                        ' of months had sales: sales of 12 and 6 give a total of 18 and an average
                        ' of 3.
                        itmRow("Total Sales Qty") = Val(itmRow("Total Sales Qty") & "") + Val(gRow("salesqty") & "")
                        itmRow("Total Sales Value") = Val(itmRow("Total Sales Value") & "") + Val(gRow("salesval") & "")

                        itmRow("Average Sales Qty") = Val(itmRow("Total Sales Qty") & "") / 6
                        itmRow("Average Sales Value") = Val(itmRow("Total Sales Value") & "") / 6
                    End If
                End If
            Next

            sw.Stop()
            arrTime.Add("Add Graph stats: " & sw.ElapsedMilliseconds)

            'Get SO Trans
            sw.Start()
            strSql = "select invno, part, transitqty, price from pbo.stktrans where "
            If Area > "" Then
                ' The stock transaction table names the area column fromarea, so the grph.area
                ' clause is renamed again.
                strSql &= " " & Replace(Area, "grph.area", "fromarea", , , CompareMethod.Text) & " and "
            End If
            ' 'SO*' uses the asterisk wildcard of the Access/Jet LIKE syntax used against pbs.mdb.
            strSql &= " id like 'SO*' and invno is not null"
            strSql &= " order by id, shipdate"
            dsStkT = New DataSet
            If serverIP = "" Then
                dsStkT = NetObj.GetPBSData(strSql, "SuppOrd", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                strSql = strSql.Replace("<", "`").Replace("&", "^")
                Dim url As String = "f=getpbsdatadx&sql=" & strSql & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsStkT = NetObj.GetServerData(serverIP, url)
            End If

            sw.Stop()
            arrTime.Add("Getting SO Trans: " & sw.ElapsedMilliseconds)

            dtProdN.Columns.Add("Total On Shipment Qty", GetType(System.Double))
            ' Position Nothing becomes 0, which addToColArray treats as "append", matching the
            ' table columns added at the end.
            addToColArray(Nothing, "Total On Shipment Qty", "Total On Shipment Qty", "#", 15)
            dtProdN.Columns.Add("Total On Shipment Value", GetType(System.Double))
            addToColArray(Nothing, "Total On Shipment Value", "Total On Shipment Value", "#.##", 15)

            dtProdN.Columns.Add("SOH II Qty", GetType(System.Double))
            addToColArray(Nothing, "SOH II Qty", "SOH II Qty", "#", 10)
            dtProdN.Columns.Add("SOH II Value", GetType(System.Double))
            addToColArray(Nothing, "SOH II Value", "SOH II Value", "#.##", 10)

            dtProdN.Columns.Add("HLM II", GetType(System.Double))
            addToColArray(Nothing, "HLM II", "HLM II", "#.##", 10)

            Dim startPosColInv As Integer
            ' Invoice columns go to fixed ordinal 30, so the table needs at least 30 columns by
            ' now. Each new invoice is placed left of the earlier ones, with Value before Qty.
            startPosColInv = 30

            For i = 0 To dsStkT.Tables(0).Rows.Count - 1
                gRow = dsStkT.Tables(0).Rows(i)
                primKey(0) = xTrim(gRow("Part")) & ""
                itmRow = dtProdN.Rows.Find(primKey)
                If Not IsNothing(itmRow) Then
                    strmonth = "Inv No " & xTrim(gRow("invno"))
                    If Not dtProdN.Columns.Contains(strmonth & " Qty") Then
                        dtProdN.Columns.Add(strmonth & " Qty", GetType(System.Double)).SetOrdinal(startPosColInv)
                        dtProdN.Columns.Add(strmonth & " Value", GetType(System.Double)).SetOrdinal(startPosColInv)
                        addToColArray(startPosColInv, strmonth & " Qty", strmonth & " Qty", "#.##", 15)
                        addToColArray(startPosColInv, strmonth & " Value", strmonth & " Value", "#.##", 15)

                    End If
                    ' A second row for the same part and invoice overwrites these two cells, but
                    ' is still added to the shipment totals.
                    itmRow(strmonth & " Qty") = Val(gRow("transitqty") & "")
                    itmRow(strmonth & " Value") = Val(gRow("transitqty") & "") * Val(gRow("price") & "")

                    itmRow("Total On Shipment Qty") = Val(itmRow("Total On Shipment Qty") & "") + Val(gRow("transitqty") & "")
                    itmRow("Total On Shipment Value") = Val(itmRow("Total On Shipment Value") & "") + Val(gRow("transitqty") & "") * Val(gRow("price") & "")

                End If
            Next

            ' Dropping the key removes its uniqueness and not-null rules before the numbering loop
            ' rewrites ProductPart.
            dtProdN.PrimaryKey = Nothing
            dtProdN.Columns("ProductPart").AllowDBNull = True

            ' Moves runDate to the last day of its month. Day 17 of month 5 goes to day 1 of month
            ' 5, then day 1 of month 6, then the last day of month 5.
            runDate = DateSerial(Year(runDate), Month(runDate), 1)
            runDate = DateAdd(DateInterval.Month, 1, runDate)
            runDate = DateAdd(DateInterval.Day, -1, runDate)

            'Get Line No
            dtProdN.Columns.Add("Line No", GetType(System.Int32)).SetOrdinal(0)
            ' Position -1 puts the Line No entry first in colArray, matching ordinal 0 in the
            ' table.
            addToColArray(-1, "Line No", "Line No", "", 0)

            Dim lineNo As Integer = 0
            For r = 0 To dtProdN.Rows.Count - 1
                itmRow = dtProdN.Rows(r)
                lineNo += 1
                itmRow("Line No") = lineNo
                If Trim(itmRow("ProductPart") & "") = addnt Then
                    lineNo = 0
                    itmRow("Line No") = lineNo
                    itmRow("ProductPart") = ""
                End If

                ' HLM is closing stock divided by average monthly sales: 30 units at 3 a month
                ' gives 10. It stays empty when the average is zero.
                If Val(itmRow("Average Sales Qty") & "") <> 0 Then
                    itmRow("HLM") = Val(itmRow("formula_closingstockqty") & "") / Val(itmRow("Average Sales Qty") & "")
                End If

                If IsDate(itmRow("productlpurdate")) Then
                    ' Age in months is days since the date, divided by 30 and rounded by CInt,
                    ' which rounds halves to even: 75 days gives 2.5, which becomes 2.
                    itmRow("Month LI") = CInt(DateDiff(DateInterval.Day, CDate(itmRow("productlpurdate")), runDate) / 30)
                End If

                If IsDate(itmRow("productlsaledate")) Then
                    itmRow("Month LO") = CInt(DateDiff(DateInterval.Day, CDate(itmRow("productlsaledate")), runDate) / 30)
                End If

                ' SOH II adds stock still on shipment to closing stock. HLM II applies the same
                ' months-of-cover division to that sum.
                itmRow("SOH II Qty") = Val(itmRow("formula_closingstockqty") & "") + Val(itmRow("Total On Shipment Qty") & "")
                itmRow("SOH II Value") = Val(itmRow("formula_closingstockvalue") & "") + Val(itmRow("Total On Shipment Value") & "")
                If Val(itmRow("Average Sales Qty") & "") <> 0 Then
                    itmRow("HLM II") = Val(itmRow("SOH II Qty") & "") / Val(itmRow("Average Sales Qty") & "")
                End If

            Next r

        Catch ex As Exception
            ' The table is returned with whatever was added before the failure, and a name
            ' starting with "!" marks the error.
            dtProdN.TableName = "!" & ex.Message
        End Try

        arrTime.Add("End---hover to see times")

        Return dtProdN

    End Function

    ''' <summary>
    ''' Inserts a column description into colArray. Position 0 means append and -1 means insert
    ''' first, so index 0 can only be reached through -1. Any exception, such as a position beyond
    ''' the list, is swallowed and the entry is not added.
    ''' </summary>
    Private Sub addToColArray(ByVal cPosition As Integer, ByVal cField As String, ByVal cText As String, Optional cFormat As String = "", Optional cWidth As Integer = 0, Optional cTotal As Boolean = False, Optional cBorder As Boolean = False, Optional cFormula As String = "", Optional cRowNumber As Integer = 0)
        Dim cols As New colDetails
        Try
            cols.Field = cField
            cols.Text = cText
            cols.Format = cFormat
            cols.Width = cWidth
            cols.Total = cTotal
            cols.Border = cBorder
            cols.Formula = cFormula
            cols.RowNumber = cRowNumber
            cols.OrgFormula = ""

            If cPosition = 0 Then
                cPosition = colArray.Count
            End If
            If cPosition = -1 Then
                cPosition = 0
            End If

            colArray.Insert(cPosition, cols)
        Catch ex As Exception
            Dim errMsg = ex.Message
        End Try
    End Sub

    Private Function checkColExists(cField As String) As Boolean
        Dim fCtr As Integer
        Try
            For fCtr = 0 To colArray.Count - 1
                ' Matches on a case-insensitive substring, so a short name such as "Qty" matches
                ' any field containing it. An empty cField makes InStr return 1, so any non-empty
                ' colArray gives True.
                If InStr(LCase(colArray(fCtr).field), LCase(cField), CompareMethod.Text) > 0 Then
                    Return True
                End If
            Next
            ' An empty colArray returns False.
            Return False
        Catch ex As Exception
        End Try
        Return False
    End Function

#End Region


    ''' <summary>
    ''' Returns the input table unchanged; none of the other arguments is used.
    ''' </summary>
    Friend Function generateSalesByItem(dtProd As DataTable, ByVal SrchSQL As String, pbsdate As String, DBLocation As String, GroupBy1 As String, GroupBy2 As String, ByVal serverIP As String) As DataTable

        Return dtProd

    End Function

End Class
