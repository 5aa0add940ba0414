Option Compare Text

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' The SQL must contain " group by", ",0 as" and " from ", and must hold two dates written
    ''' as #start# ... #end#. reportOptions is read as "measure,period,reportType".
    ''' </summary>
    Friend Function GetDataByMonth(ByVal SrchSQL As String, ByVal DBLocation As String, ByVal reportOptions As String, ByVal GroupBy1 As String, ByVal GroupBy2 As String, ByVal serverIP As String, Optional ByVal reportDate As String = "") As DataSet

        ' Split runs before the Try, so if reportOptions has fewer than three comma-separated
        ' parts, the IndexOutOfRangeException reaches the caller instead of coming back as an
        ' error DataSet.
        Dim custCode As String = reportOptions.Split(",")(0)
        Dim monthCount As String = reportOptions.Split(",")(1) ' this is year to date in months etc.
        Dim reportType As String = reportOptions.Split(",")(2)

        Dim newrow, row, row2 As DataRow
        Dim ds4, ds5, ds6 As New DataSet
        Dim dtYTD, dtLY, dt As DataTable

        Dim srchsql3 As String

        Dim gb1col, gb2col, seldatecol, monthcol, namecol, Ycol, datamonth, datatype As Integer
        ' Indices 1 to 24 map m1 to m24 to column positions and index 0 is not used. A value
        ' of 0 means the column was not found, because position 0 is always the first group
        ' column.
        Dim rowmth(24) As Integer ' m1 to m24 columns
        Dim totytdcol, totlycol As Integer
        Dim finytdcol, finlycol As Integer
        Dim mtdcol, lymtdcol As Integer
        Dim ytdcol, lyytdcol As Integer

        Dim GbVB2 As String = ""
        Dim GbVB1 As String = ""
        Dim DateString As String = ""
        Dim col As Integer = 0
        Dim grandRowCount As Integer = 0
        Dim rowCount As Integer = 0
        Dim visualgroupby As String = ""
        Dim rtn As String

        gb1col = 0
        gb2col = 0
        seldatecol = 0
        namecol = 0
        monthcol = 0
        Ycol = 0
        datamonth = 0
        totytdcol = 0
        totlycol = 0
        finytdcol = 0
        finlycol = 0
        mtdcol = 0
        lymtdcol = 0
        ytdcol = 0
        lyytdcol = 0

        Dim swc As New System.Diagnostics.Stopwatch
        Dim swc1 As New System.Diagnostics.Stopwatch
        Dim swc3 As New System.Diagnostics.Stopwatch
        Dim swc4 As New System.Diagnostics.Stopwatch
        swc.Start()

        Dim currentmonth As Integer
        Dim row1month As Integer
        Dim row1Amt As Double
        Try

            '---------------------------------------------------
            ' Set progress event
            '---------------------------------------------------
            Args.Data = ""
            Args.DataFunction = "Creating Report Rows..."
            Args.DataDuration = swc.ElapsedMilliseconds
            Args.DataSuccess = True
            Args.FormName = "" ' signifies no thread or messages to the main UI thread
            ' The sender is the string "FentaZa" rather than this instance.
            RaiseEvent Report_Progress("FentaZa", Args)

            ' This function either does a primary groupby sql query or a direct ds to ds join

            Dim i As Integer = InStr(SrchSQL, " group by", CompareMethod.Text)
            If i > 0 Then
                ' Splices the extra condition in just before " group by" so that it joins the
                ' existing filter. This query's table is kept only as the output table, and
                ' the month queries fill in its rows.
                srchsql3 = Mid(SrchSQL, 1, i - 1) & " and pbstrans.id = 'XTABLE'" & Mid(SrchSQL, i, Len(SrchSQL) - i + 1)
            Else
                Throw New Exception("Report must be grouped...")
            End If

            ' the only difference to below would be that the lsts need to be translated to tables

            If serverIP = "" Then
                ' stktrans
                ds4 = NetObj.GetVELVATIXData(srchsql3, "stktrans", DBLocation, "velvatix.mdb", 0, False, "", "", False, "")
            Else
                ' The SQL travels inside an &-separated request string, so "&" and "<" in it
                ' are replaced before the request string is built.
                srchsql3 = srchsql3.Replace("<", "`").Replace("&", "^")
                Dim sql78s As String = "f=getpbsdatadx&sql=" & srchsql3 & "&lcn=" & DBLocation + "&db=velvatix.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds4 = NetObj.GetServerData(serverIP, sql78s)
            End If

            ' new 30.04.2014 - error on return
            If Mid(ds4.DataSetName, 1, 1) = "!" Then
                ' we have an error condition
                Throw New Exception(ds4.DataSetName)
            End If

            ' dt becomes the result table, and the columns this query returns decide which m1
            ' to m24, total, MTD and YTD columns get filled later.
            dt = ds4.Tables(0)
            col = 0

            ' need to scroll through columns to get column numbers of dates and datacols
            For i = 0 To dt.Columns.Count - 1

                ' Under Option Compare Text these equality tests ignore case, so the LCase
                ' only normalises the name. col always equals i here.
                Dim colname As String = LCase(dt.Columns(i).ColumnName)

                ' GroupBy1 and GroupBy2 only set gb1col and gb2col. The loops below always
                ' read the keys from columns 0 and 2.
                If colname = GroupBy1 Then gb1col = col
                If colname = GroupBy2 Then gb2col = col

                If colname = custCode Then seldatecol = col
                If colname = "name" Then namecol = col
                If colname = "m1" Then rowmth(1) = col
                If colname = "m2" Then rowmth(2) = col
                If colname = "m3" Then rowmth(3) = col
                If colname = "m4" Then rowmth(4) = col
                If colname = "m5" Then rowmth(5) = col
                If colname = "m6" Then rowmth(6) = col
                If colname = "m7" Then rowmth(7) = col
                If colname = "m8" Then rowmth(8) = col
                If colname = "m9" Then rowmth(9) = col
                If colname = "m10" Then rowmth(10) = col
                If colname = "m11" Then rowmth(11) = col
                If colname = "m12" Then rowmth(12) = col
                If colname = "m13" Then rowmth(13) = col
                If colname = "m14" Then rowmth(14) = col
                If colname = "m15" Then rowmth(15) = col
                If colname = "m16" Then rowmth(16) = col
                If colname = "m17" Then rowmth(17) = col
                If colname = "m18" Then rowmth(18) = col
                If colname = "m19" Then rowmth(19) = col
                If colname = "m20" Then rowmth(20) = col
                If colname = "m21" Then rowmth(21) = col
                If colname = "m22" Then rowmth(22) = col
                If colname = "m23" Then rowmth(23) = col
                If colname = "m24" Then rowmth(24) = col

                If colname = "totytd" Then totytdcol = col
                If colname = "totly" Then totlycol = col
                If colname = "finytd" Then finytdcol = col
                If colname = "finly" Then finlycol = col
                If colname = "mtd" Then mtdcol = col
                If colname = "mtdly" Then lymtdcol = col
                If colname = "ytd" Then ytdcol = col
                If colname = "ytdly" Then lyytdcol = col

                col += 1
            Next

            ' get ytd data region or ly or fin year region by m1 - m12 and m12 - m24 etc...
            DateString = SrchSQL.Split("#")(1)
            ' For "... >= #01/Jul/2015# and ... <= #31/Mar/2016# group by ...", Split("#")
            ' gives the start date in element 1 and the end date in element 3.
            Dim dtdate As DateTime = CDate(DateString)
            Dim enddatestring As String = SrchSQL.Split("#")(3)
            ' A reportDate that parses as a date replaces the end date taken from the SQL.
            If IsDate(reportDate) Then enddatestring = reportDate
            Dim enddate As DateTime = CDate(enddatestring)

            ' For "24 Month" the current window covers 12 months ending at enddate. An end
            ' date of 15/Mar/2016 gives dtdate 15/Apr/2015, which becomes "01/Apr/2015" below.
            If monthCount = "24 Month" Then
                dtdate = DateAdd(DateInterval.Month, -11, enddate)
            End If
            ' For "Fin Ytd" the start date moves forward one year, and the previous-year
            ' window below moves it back again.
            If monthCount = "Fin Ytd" Then
                dtdate = DateAdd(DateInterval.Year, 1, dtdate)
            End If

            ' "01" is copied literally, so the window always starts on the first of the month.
            Dim monstartdate As String = dtdate.ToString("01/MMM/yyyy")    ' hard coding to 01/mth/year
            Dim monenddate As String = enddate.ToString("dd/MMM/yyyy")

            Dim index As Integer = InStr(SrchSQL, " from ", CompareMethod.Text)
            ' mainFilters runs from " from " to the end of the SQL, so it keeps the where,
            ' group by and order by parts intact.
            Dim mainFilters As String = Mid(SrchSQL, index, Len(SrchSQL) - index + 1)
            Dim index2 As Integer = InStr(SrchSQL, ",0 as", CompareMethod.Text)
            ' Keeps the select list up to the first ",0 as", which drops the placeholder value
            ' columns so that a month and a sum column can be appended instead.
            Dim sqlStringSection1 As String = Mid(SrchSQL, 1, index2 - 1)
            Dim selcol As String = "stktrans.supp"

            ' Any measure other than these three keeps the quantity column stktrans.supp.
            If LCase(custCode) = "qty sold" Then selcol = "stktrans.supp"
            If LCase(custCode) = "$ sales" Then selcol = "stktrans.nett"
            If LCase(custCode) = "$ profit" Then selcol = "stktrans.profit"

            ' The result columns are read by position in the loops below: 0 to 3 are the two
            ' keys and their names, 4 is trnmonth and 5 is the summed amount.
            srchsql3 = sqlStringSection1 & ",month(pbstrans.duedate) as trnmonth,sum(" + selcol + ") as " + selcol.Replace(".", "") + mainFilters
            If InStr(LCase(srchsql3), "order by", CompareMethod.Text) > 0 Then
                ' Adds the month to both the group by and the order by. "group by a order by
                ' a" becomes "group by a , Month(...) order by a, Month(...)". Like the InStr
                ' test, the Replace here ignores case.
                srchsql3 = Replace(srchsql3, "order by", ", Month(pbstrans.duedate) order by", 1, -1, CompareMethod.Text) & ", Month(pbstrans.duedate)"
            Else
                srchsql3 &= ", Month(pbstrans.duedate)"
            End If

            '---------------------------------------------------
            ' Set progress event
            '---------------------------------------------------
            Args.Data = ""
            Args.DataFunction = "Generating YTD Months ..."
            Args.DataDuration = swc.ElapsedMilliseconds
            Args.DataSuccess = True
            Args.FormName = "" ' signifies no thread or messages to the main UI thread
            RaiseEvent Report_Progress("FentaZa", Args) ' raise the event with the above args

            ' The window is applied by textual replacement, so the dates must appear in
            ' srchsql3 exactly as extracted. srchsql3 itself stays unchanged for the
            ' previous-year query.
            Dim ytdsql As String = srchsql3.Replace(DateString, monstartdate).Replace(SrchSQL.Split("#")(3), monenddate)
            If serverIP = "" Then
                ' stktrans
                ds5 = NetObj.GetVELVATIXData(ytdsql, "stktrans", DBLocation, "velvatix.mdb", 0, False, "", "", False, "")
            Else
                ytdsql = ytdsql.Replace("<", "`").Replace("&", "^")
                Dim sql78s As String = "f=getpbsdatadx&sql=" & ytdsql & "&lcn=" & DBLocation + "&db=velvatix.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds5 = NetObj.GetServerData(serverIP, sql78s)
            End If

            ' new 30.04.2014 - error on return
            If Mid(ds5.DataSetName, 1, 1) = "!" Then
                ' we have an error condition
                Throw New Exception(ds5.DataSetName)
            End If

            dtYTD = ds5.Tables(0)
            swc1.Stop()

            ' Month positions are counted back from the end date's month, so m1 is always the
            ' month that enddate falls in.
            currentmonth = Month(enddate)
            datamonth = 0
            row1month = 0
            row1Amt = 0.0

            swc3.Start()

            ' ok we now have the columns to use so iterate through the table
            For i = 0 To dtYTD.Rows.Count - 1

                ' Reports at row 0 and then every 1000 rows.
                If i Mod 1000 = 0 Then
                    Args.Data = ""
                    Args.DataFunction = "Generating YTD Months:" & Str(i)
                    Args.DataDuration = swc.ElapsedMilliseconds
                    Args.DataSuccess = True
                    Args.FormName = "" ' signifies no thread or messages to the main UI thread
                    RaiseEvent Report_Progress("FentaZa", Args) ' raise the event with the above args
                End If

                row = dtYTD.Rows(i)

                datatype += 1

                newrow = dt.NewRow

                ' An output row starts only when the key pair differs from the previous row.
                ' Rows for one pair must therefore arrive consecutively, or the pair is split
                ' over several output rows.
                If UCase(Trim(row(0) & "")) <> GbVB1 Or UCase(Trim(row(2) & "")) <> GbVB2 Then
                    newrow(0) = UCase(Trim(row(0) & ""))
                    newrow(1) = UCase(Trim(row(1) & ""))
                    newrow(2) = UCase(Trim(row(2) & ""))
                    newrow(3) = UCase(Trim(row(3) & ""))
                    dt.Rows.Add(newrow)
                    rowCount += 1

                    GbVB1 = newrow(0)
                    GbVB2 = newrow(2)

                End If

                ' Always accumulates into the most recently added output row.
                row2 = dt.Rows(rowCount - 1)

                row1month = Val(row(4) & "")
                row1Amt = Val(row(5) & "")

                ' With enddate in March (currentmonth 3), month 3 maps to m1, month 1 maps to
                ' m3, and month 4 gives 0, which wraps to m12. Month 12 gives -8, which wraps
                ' to m4.
                datamonth = currentmonth + 1 - row1month

                If datamonth < 1 Then datamonth += 12

                ' Val of an empty or DBNull cell is 0, so the first amount simply becomes the
                ' cell value.
                If rowmth(datamonth) > 0 Then row2(rowmth(datamonth)) = Val(row2(rowmth(datamonth)) & "") + row1Amt

                'most recent 12 months
                If totytdcol > 0 Then row2(totytdcol) = Val(row2(totytdcol) & "") + row1Amt

                If finytdcol > 0 Then ' starts at the beginning of the year
                    ' The financial year starts in July. With currentmonth 9, months 7 to 9
                    ' count. With currentmonth 3, months 1 to 3 and 7 to 12 count.
                    If currentmonth >= 7 And (row1month >= 7 And row1month <= currentmonth) Then row2(finytdcol) = Val(row2(finytdcol) & "") + row1Amt
                    If currentmonth <= 6 And ((row1month >= 1 And row1month <= currentmonth) Or (row1month >= 7 And row1month <= 12)) Then row2(finytdcol) = Val(row2(finytdcol) & "") + row1Amt
                End If

                If mtdcol > 0 Then
                    ' MTD takes only the rows whose month equals the end date's month.
                    If Val(row(4) & "") = Month(enddate) Then
                        row2(mtdcol) = Val(row2(mtdcol) & "") + row1Amt
                    End If
                End If

                ' YTD adds every row in the current window, so it gives the same total as
                ' totytd.
                If ytdcol > 0 Then
                    row2(ytdcol) = Val(row2(ytdcol) & "") + row1Amt
                End If

            Next

            ' The key is needed for Rows.Find in the previous-year loop. If any key pair is
            ' duplicated or null, setting it throws, and the catch returns an error set.
            dt.PrimaryKey = {dt.Columns(0), dt.Columns(2)} ' hard code the keys to the stk code column and cust column to speedyup the searching

            swc3.Stop()

            ' next row or previous 12 months column values
            If monthCount = "24 Month" Or monthCount = "Fin Ytd" Then

                Dim ytdstartdate As DateTime = Nothing
                Dim ytdenddate As DateTime = Nothing

                If monthCount = "24 Month" Then
                    ' For "24 Month" with an end date of 15/Mar/2016, this gives 15/Apr/2014
                    ' to 15/Mar/2015, which is sent as "01/Apr/2014" to "15/Mar/2015".
                    ytdstartdate = DateAdd(DateInterval.Month, -23, enddate)
                    ytdenddate = DateAdd(DateInterval.Month, -12, enddate)
                End If
                If monthCount = "Fin Ytd" Then
                    ' For "Fin Ytd" the window is the current one shifted back 12 months.
                    ytdstartdate = DateAdd(DateInterval.Month, -12, dtdate)
                    ytdenddate = DateAdd(DateInterval.Month, -12, enddate)
                End If

                Dim lymonstartdate As String = ytdstartdate.ToString("01/MMM/yyyy")
                Dim lymonenddate As String = ytdenddate.ToString("dd/MMM/yyyy")

                Args.Data = ""
                Args.DataFunction = "Generating LY Months ..."
                Args.DataDuration = swc.ElapsedMilliseconds
                Args.DataSuccess = True
                Args.FormName = "" ' signifies no thread or messages to the main UI thread
                RaiseEvent Report_Progress("FentaZa", Args) ' raise the event with the above args

                ' Starts again from srchsql3, which still holds the dates originally extracted
                ' from the SQL.
                Dim lysql As String = srchsql3.Replace(DateString, lymonstartdate).Replace(SrchSQL.Split("#")(3), lymonenddate)

                If serverIP = "" Then
                    ' stktrans
                    ds6 = NetObj.GetVELVATIXData(lysql, "stktrans", DBLocation, "velvatix.mdb", 0, False, "", "", False, "")
                Else
                    lysql = lysql.Replace("<", "`").Replace("&", "^")
                    Dim sql78s As String = "f=getpbsdatadx&sql=" & lysql & "&lcn=" & DBLocation + "&db=velvatix.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                    ds6 = NetObj.GetServerData(serverIP, sql78s)
                End If

                ' new 30.04.2014 - error on return
                If Mid(ds6.DataSetName, 1, 1) = "!" Then
                    ' we have an error condition
                    Throw New Exception(ds6.DataSetName)
                End If

                dtLY = ds6.Tables(0)
                GbVB1 = ""
                GbVB2 = ""

                Dim fkey(1) As Object
                swc4.Start()

                For i = 0 To dtLY.Rows.Count - 1

                    If i Mod 1000 = 0 Then
                        Args.Data = ""
                        Args.DataFunction = "Generating LY Months:" & Str(i)
                        Args.DataDuration = swc.ElapsedMilliseconds
                        Args.DataSuccess = True
                        Args.FormName = "" ' signifies no thread or messages to the main UI thread
                        RaiseEvent Report_Progress("FentaZa", Args) ' raise the event with the above args
                    End If

                    row = dtLY.Rows(i)

                    datatype += 1

                    fkey(0) = UCase(Trim(row(0) & ""))
                    fkey(1) = UCase(Trim(row(2) & ""))
                    ' Matches previous-year rows to current rows by key, in any order. A pair
                    ' with no sales this period gets a new row holding only previous-year
                    ' values.
                    row2 = dt.Rows.Find(fkey)

                    If row2 Is Nothing Then
                        newrow = dt.NewRow
                        newrow(0) = UCase(Trim(row(0) & ""))
                        newrow(1) = UCase(Trim(row(1) & ""))
                        newrow(2) = UCase(Trim(row(2) & ""))
                        newrow(3) = UCase(Trim(row(3) & ""))
                        dt.Rows.Add(newrow)
                        grandRowCount += 1
                    Else
                        newrow = row2
                    End If

                    row1month = Val(row(4) & "")
                    row1Amt = Val(row(5) & "")

                    datamonth = currentmonth + 1 - row1month
                    If datamonth < 1 Then datamonth += 12
                    ' Shifts previous-year months to m13 to m24. With currentmonth 3, last
                    ' March lands in m13 and last April in m24.
                    datamonth += 12

                    If rowmth(datamonth) > 0 Then newrow(rowmth(datamonth)) = Val(newrow(rowmth(datamonth)) & "") + row1Amt

                    If totlycol > 0 Then
                        newrow(totlycol) = Val(newrow(totlycol) & "") + row1Amt
                    End If

                    If finlycol > 0 Then ' starts at the beginning of the year
                        ' Uses the same July-based financial-year rule as the current period,
                        ' applied to the previous-year window.
                        If currentmonth >= 7 And (row1month >= 7 And row1month <= currentmonth) Then newrow(finlycol) = Val(newrow(finlycol) & "") + row1Amt
                        If currentmonth <= 6 And ((row1month >= 1 And row1month <= currentmonth) Or (row1month >= 7 And row1month <= 12)) Then newrow(finlycol) = Val(newrow(finlycol) & "") + row1Amt
                    End If

                    If lymtdcol > 0 Then
                        ' Compares against the current end month, so LY MTD is the same
                        ' calendar month one window earlier.
                        If Val(row(4) & "") = Month(enddate) Then
                            newrow(lymtdcol) = Val(newrow(lymtdcol) & "") + row1Amt
                        End If
                    End If

                    If lyytdcol > 0 Then
                        newrow(lyytdcol) = Val(newrow(lyytdcol) & "") + row1Amt
                    End If
                Next

            End If

            swc4.Stop()

            ' Making columns part of a primary key sets AllowDBNull to False, and clearing the
            ' key leaves it that way, so nulls are allowed again here.
            dt.PrimaryKey = Nothing ' reset the primary key
            dt.Columns(0).AllowDBNull = True
            dt.Columns(2).AllowDBNull = True ' 08.02.2016 added in case the clipper files had some missing data

            swc.Stop()

            Dim ds2 As New DataSet

            If LCase(reportType) = "performance" Then

                Dim dv As New DataView

                dv = dt.DefaultView
                ' The table must contain columns named customercustcode and totytd. ToTable
                ' copies the rows in the sorted order.
                dv.Sort = "customercustcode, totytd desc"
                ds2.Tables.Add(dv.ToTable)
            Else
                ' Returns a copy, so the caller gets a table that is separate from dt.
                ds2.Tables.Add(dt.Copy)
            End If

            Return ds2

        Catch ex As Exception
            rtn = ex.Message
            ' Uses the same "!" prefix that the checks above look for, with the message cut to
            ' 250 characters. ds4 is returned either as retrieved or as the empty set created
            ' at declaration.
            ds4.DataSetName = "!" & Mid(rtn, 1, 250)
            Return ds4
        End Try

    End Function

End Class
