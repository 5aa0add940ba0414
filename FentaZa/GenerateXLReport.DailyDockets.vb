' Builds report datasets from SQL text and converts a spreadsheet into the DX text format.
' GetDailyDocReport runs one query twice, once as given and once with the WI filter flipped, then
' adds a labour summary and stacks the three results under heading rows. getFiledTransactions
' gathers the same query from yearly PBST files through getPriorDBSQL, sorts the rows by the
' query's group and order columns, and can collapse them into group totals. Each query runs
' locally through NetObj.GetPBSData when serverIP is empty; otherwise an encoded request string
' goes to getServerData. Errors are not thrown to callers: they come back as a DataSetName or
' string that starts with "!".
Option Compare Text

Imports System.IO
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns one table holding the "Sales" rows, the "Workshop" rows and the "Labour Only" rows,
    ''' each block headed by a row that fills only productdgcode; gp columns come back multiplied by
    ''' 100.
    ''' </summary>
    Friend Function GetDailyDocReport(ByVal SrchSQL As String, _
                                        ByVal pbsdate As String, _
                                        ByVal DBLocation As String, _
                                        ByVal GroupBy1 As String, _
                                        ByVal GroupBy2 As String, _
                                        ByVal serverIP As String) As DataSet
        Dim ds As New DataSet
        Dim nds As New DataSet
        Dim wds As New DataSet
        Dim usql As String = SrchSQL
        Dim dxData As String

        Try

            If serverIP = "" Then
                nds = NetObj.GetPBSData(usql, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                ' The query travels inside an &-separated request string, so "&" and "<" are
                ' replaced with "^" and "`" to keep the query in one field.
                usql = usql.Replace("<", "`").Replace("&", "^")
                dxData = "f=getpbsdatadx&sql=" & usql & _
                 "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                nds = NetObj.getServerData(serverIP, dxData)
            End If

            ' On the server path usql is already encoded, so both the plain "<>" and the encoded
            ' "`>" forms are flipped to "= 'WI'". The join also changes from custcode to billto.
            usql = usql.Replace("stktrans.enteredfrom <> 'WI'", "stktrans.enteredfrom = 'WI'")
            usql = usql.Replace("stktrans.enteredfrom `> 'WI'", "stktrans.enteredfrom = 'WI'")
            usql = usql.Replace("pbstrans.custcode = customer.custcode", _
                                "pbstrans.billto = customer.custcode")

            If serverIP = "" Then
                wds = NetObj.GetPBSData(usql, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                usql = usql.Replace("<", "`").Replace("&", "^")
                dxData = "f=getpbsdatadx&sql=" & usql & _
                 "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                wds = NetObj.getServerData(serverIP, dxData)
            End If

            ' Both first columns are made String so that dt, cloned from the first result, accepts
            ' the second result in Merge without a type clash.
            ChangeDataTableColumnDataType(nds.Tables(0), nds.Tables(0).Columns(0).ColumnName, GetType(System.String))
            ChangeDataTableColumnDataType(wds.Tables(0), wds.Tables(0).Columns(0).ColumnName, GetType(System.String))
            Dim dt As New DataTable("Sales")

            ' The clone replaces the table created on the line above, so dt takes the first
            ' result's schema and table name.
            dt = nds.Tables(0).Clone
            Dim newRow As DataRow
            newRow = dt.NewRow
            ' A heading row is added only when its block has rows, so an empty block leaves no
            ' stray label.
            If nds.Tables(0).Rows.Count > 0 Then
                newRow("productdgcode") = "Sales"
                dt.Rows.Add(newRow)
                dt.Merge(nds.Tables(0))
            End If

            If wds.Tables(0).Rows.Count > 0 Then
                newRow = dt.NewRow
                newRow("productdgcode") = "Workshop"
                dt.Rows.Add(newRow)
                dt.Merge(wds.Tables(0))
            End If

            Dim fromDate As String = ""
            Dim toDate As String = ""
            Dim tmp As String

            ' Pulls the two dates from the WHERE clause. For example, "where stktrans.duedate >=
            ' datevalue(#d1#) and stktrans.duedate <= datevalue(#d2#)" splits on "@" into three
            ' parts, and the text between the first pair of "#" in parts 1 and 2 gives d1 and d2.
            ' The "`=" form covers the encoded "<=". If fewer than two comparisons are found, the
            ' indexing fails and the Catch reports it.
            tmp = Mid(usql, InStr(usql, " where ", CompareMethod.Text), usql.Length)
            tmp = tmp.Replace("stktrans.duedate >= datevalue", "@")
            tmp = tmp.Replace("stktrans.duedate <= datevalue", "@")
            tmp = tmp.Replace("stktrans.duedate `= datevalue", "@")
            Dim arr() As String = tmp.Split("@"c)
            fromDate = arr(1).Split("#"c)(1)
            toDate = arr(2).Split("#"c)(1)

            ' Labour per customer type: dailynett sums rows whose duedate equals pbsdate, mtdnett
            ' sums rows in the same month number, and ytdnett sums the whole from/to range.
            usql = "SELECT customer.customertype as customercustomertype, 'Labour' as productdgcode, "
            usql &= "sum(iif(pbstrans.duedate = format(#info.pbsdate#, 'dd/mmm/yyyy'), pbstrans.labour, 0)) as dailynett, "
            usql &= "sum(iif(month(pbstrans.duedate) = month(#info.pbsdate#), pbstrans.labour, 0)) as mtdnett, "
            usql &= "sum(pbstrans.labour) as ytdnett "
            usql &= "FROM Pbstrans left join customer on pbstrans.billto = customer.custcode "
            usql &= "where (pbstrans.trntype = 'IE' and pbstrans.enteredfrom = 'WI') and "
            usql &= "(pbstrans.duedate>=#" & fromDate & "# and pbstrans.duedate<=#" & toDate & "#) "
            usql &= "group by customer.customertype"
            ' The placeholder sits between "#" delimiters, so pbsdate becomes a date literal in
            ' the query.
            usql = usql.Replace("info.pbsdate", pbsdate)

            Dim nds2 As New DataSet
            If serverIP = "" Then
                nds2 = NetObj.GetPBSData(usql, "stktrans", DBLocation, "pbs.mdb", 0, False, "", "", False, "")
            Else
                usql = usql.Replace("<", "`").Replace("&", "^")
                dxData = "f=getpbsdatadx&sql=" & usql & _
                 "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                nds2 = NetObj.getServerData(serverIP, dxData)
            End If

            Dim r As Integer = 0
            ' For labour the profit columns simply copy the nett values through xVal.
            nds2.Tables(0).Columns.Add("dailyprofit", GetType(System.Double))
            nds2.Tables(0).Columns.Add("mtdprofit", GetType(System.Double))
            nds2.Tables(0).Columns.Add("ytdprofit", GetType(System.Double))

            For r = 0 To nds2.Tables(0).Rows.Count - 1
                nds2.Tables(0).Rows(r)("dailyprofit") = xVal(nds2.Tables(0).Rows(r)("dailynett"))
                nds2.Tables(0).Rows(r)("mtdprofit") = xVal(nds2.Tables(0).Rows(r)("mtdnett"))
                nds2.Tables(0).Rows(r)("ytdprofit") = xVal(nds2.Tables(0).Rows(r)("ytdnett"))
            Next

            If nds2.Tables(0).Rows.Count > 0 Then
                newRow = dt.NewRow
                newRow("productdgcode") = "Labour Only"
                dt.Rows.Add(newRow)
            End If

            ' Merge throws when same-named columns differ in type, so each dt column's type is
            ' applied to the labour table first.
            For Each c As DataColumn In dt.Columns
                ChangeDataTableColumnDataType(nds2.Tables(0), c.ColumnName, c.DataType)
            Next
            dt.Merge(nds2.Tables(0))
            Dim x As Integer = 0
            Dim dr As DataRow

            ' Turns gp fractions into percentages: 0.25 becomes 25. Values for which xVal gives
            ' zero, including heading rows, are left unchanged.
            For x = 0 To dt.Rows.Count - 1
                dr = dt.Rows(x)
                If xVal(dr("dailygp")) <> 0 Then dr("dailygp") = xVal(dr("dailygp")) * 100
                If xVal(dr("mtdgp")) <> 0 Then dr("mtdgp") = xVal(dr("mtdgp")) * 100
                If xVal(dr("ytdgp")) <> 0 Then dr("ytdgp") = xVal(dr("ytdgp")) * 100
            Next

            ds.Tables.Add(dt)

        Catch ex As Exception
            ' The dataset may have no tables in this case; callers detect failure by the leading
            ' "!".
            ds.DataSetName = "!" & ex.Message
        End Try
        Return ds
    End Function

    Friend Function getFiledTransactions(ByVal ds As DataSet, _
                                    ByVal SrchSQL As String, _
                                    ByVal pbsDate As String, _
                                    ByVal fromDate As String, _
                                    ByVal fromTable As String, _
                                    ByVal DBLocation As String, _
                                    ByVal GroupBy1 As String, _
                                    ByVal GroupBy2 As String, _
                                    ByVal serverIP As String) As DataSet

        Dim newDT As DataTable
        Dim nView As DataView
        Dim arr() As String
        Dim orderBys As String
        Dim o As Integer
        Dim newDT2 As DataTable
        Dim dr As DataRow
        Dim grp1 As String
        Dim grp2 As String
        Dim x As Integer
        Dim dr1 As DataRow
        Dim c1 As String
        Dim changeBreak As Boolean
        Dim k As Integer
        Dim colName As String
        Dim colType As String

        Try
            ' Collects rows from the yearly files, then turns a "!" result back into an exception
            ' so the Catch below handles it the same way as local errors.
            ds = getPriorDBSQL(False, ds, SrchSQL, pbsDate, fromDate, fromTable, DBLocation, serverIP)
            If Mid(ds.DataSetName, 1, 1) = "!" Then
                Throw New Exception(ds.DataSetName)
            End If
            orderBys = ""
            If InStr(LCase(SrchSQL), "order by", CompareMethod.Text) > 0 Or _
             InStr(LCase(SrchSQL), "group by", CompareMethod.Text) > 0 Then
                If InStr(LCase(SrchSQL), "group by", CompareMethod.Text) > 0 Then
                    ' Takes up to 100 characters from "group by" and drops the dots. For example,
                    ' "group by stktrans.a order by stktrans.b" becomes " stktransa , stktransb",
                    ' so the group columns sort first and the order columns follow.
                    orderBys = Mid(SrchSQL, InStr(LCase(SrchSQL), "group by", CompareMethod.Text), 100). _
                     Replace("group by", "").Replace(".", "")
                    orderBys = orderBys.Replace("order by", ",")
                End If
                If orderBys = "" Then
                    If InStr(LCase(SrchSQL), "order by", CompareMethod.Text) > 0 Then
                        orderBys = Mid(SrchSQL, InStr(LCase(SrchSQL), "order by", CompareMethod.Text), 100). _
                         Replace("order by", "").Replace(".", "")
                    End If
                End If
                ' After spaces are removed and the text is split on commas, only names that exist
                ' as columns are kept, without repeats.
                arr = Trim(orderBys).Replace(" ", "").Split(","c)

                orderBys = ""
                For o = 0 To arr.Length - 1
                    If ds.Tables(0).Columns.Contains(arr(o)) Then
                        If InStr(orderBys, arr(o), CompareMethod.Text) = 0 Then
                            If orderBys > "" Then orderBys &= ","
                            orderBys &= arr(o)
                        End If
                    End If
                Next
                ' The sorted copy replaces the original table. Reset empties ds so that the sorted
                ' table becomes Tables(0).
                nView = New DataView(ds.Tables(0))
                nView.Sort = orderBys
                newDT = New DataTable
                newDT = nView.ToTable
                ds.Reset()
                ds.Tables.Add(newDT)
            End If

            ' Collapses rows only when the class-level summaryOnly flag is set. Only consecutive
            ' rows are compared, so the sort above is what keeps rows of one group together.
            If summaryOnly = True _
                And (GroupBy1 > "" Or GroupBy2 > "") Then
                newDT2 = New DataTable
                newDT2 = ds.Tables(0).Clone

                If GroupBy1 > "" Or GroupBy2 > "" Then
                    grp1 = GroupBy1.Replace(".", "")
                    grp2 = GroupBy2.Replace(".", "")

                    c1 = ""
                    For x = 0 To ds.Tables(0).Rows.Count - 1
                        dr = ds.Tables(0).Rows(x)
                        changeBreak = False
                        ' The group key is the grp1 value, or "grp1_grp2" when both groupings are
                        ' given. c1 starts empty, so the first row always opens a group.
                        If GroupBy1 > "" And GroupBy2 > "" Then
                            If c1 <> xTrim(dr(grp1)) & "_" & xTrim(dr(grp2)) Then
                                changeBreak = True
                            End If
                        Else
                            If c1 <> xTrim(dr(grp1)) Then
                                changeBreak = True
                            End If
                        End If
                        ' The first row of a group is copied into the summary: numeric columns go
                        ' through xVal and all other columns are stored as trimmed text.
                        If changeBreak = True Then
                            dr1 = newDT2.NewRow
                            For k = 0 To ds.Tables(0).Columns.Count - 1
                                colName = ds.Tables(0).Columns(k).ColumnName
                                colType = ds.Tables(0).Columns(k).DataType.Name
                                If colType = "Double" Or _
                                        colType = "Int32" Or _
                                        colType = "Int64" Or _
                                        colType = "Single" Or _
                                        colType = "Decimal" Then
                                    dr1(colName) = xVal(dr(colName))
                                Else
                                    dr1(colName) = xTrim(dr(colName))
                                End If
                            Next
                            newDT2.Rows.Add(dr1)
                            c1 = xTrim(dr(grp1))
                            If GroupBy2 > "" Then
                                c1 = xTrim(dr(grp1)) & "_" & xTrim(dr(grp2))
                            End If
                        Else
                            ' Later rows of the same group add only their numeric columns to the
                            ' last summary row. For example, qty 2 and 3 give 5, and text keeps
                            ' the first row's value.
                            dr1 = newDT2.Rows(newDT2.Rows.Count - 1)
                            For k = 0 To ds.Tables(0).Columns.Count - 1
                                colName = ds.Tables(0).Columns(k).ColumnName
                                colType = ds.Tables(0).Columns(k).DataType.Name
                                If colType = "Double" Or _
                                        colType = "Int32" Or _
                                        colType = "Int64" Or _
                                        colType = "Single" Or _
                                        colType = "Decimal" Then
                                    dr1(colName) = xVal(dr1(colName)) + xVal(dr(colName))
                                End If
                            Next
                        End If
                    Next
                End If
                ' The summary table replaces the detail rows in ds.
                ds.Reset()
                ds.Tables.Add(newDT2)
            End If

        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Runs SrchSQL against the PBST files for the year of fromDate and the two following years,
    ''' and merges each result into ds.Tables(0), which must already exist.
    ''' </summary>
    Friend Function getPriorDBSQL(ByVal recordCount As Boolean, _
                                  ByVal ds As DataSet, _
                                  ByVal SrchSQL As String, _
                                  ByVal pbsDate As String, _
                                  ByVal fromDate As String, _
                                  ByVal fromTable As String, _
                                  ByVal DBLocation As String, _
                                  ByVal serverIP As String) As DataSet

        Dim dxFiles As String
        Dim nds As New DataSet
        Dim yr, i As Integer
        Dim fn As String
        Dim FNexists As Boolean
        Dim z As Integer
        Dim dr As DataRow
        Dim sql, nsql As String
        Dim pds As DataSet
        Dim dxData As String

        ' Lists the PBST*.mdb files either locally or through the server. The list's "filename"
        ' column is searched below.
        If serverIP = "" Then
            dxFiles = NetObj.GetFileListDX(DBLocation, "PBST*.mdb", True)
            nds = NetObj.createDataSetFromDX(dxFiles)
        Else
            dxData = "f=getFileListDX&lcn=" & _
                     DBLocation & _
                     "&fileName=PBST*.mdb"
            nds = NetObj.getServerData(serverIP, dxData)
        End If

        ' For a fromDate in year Y, the files PBSTY, PBST(Y+1) and PBST(Y+2) are tried in turn.
        ' Years without a file are skipped.
        For z = 0 To 2
            yr = Year(fromDate) + z
            fn = "PBST" & yr
            FNexists = False
            For i = 0 To nds.Tables(0).Rows.Count - 1
                dr = nds.Tables(0).Rows(i)
                If LCase(dr("filename")) = LCase(fn) & ".mdb" Then
                    FNexists = True
                    Exit For
                End If
            Next

            If FNexists = True Then

                sql = SrchSQL
                nsql = ""
                ' The patterns are tested in order, and only the first match is rewritten: its
                ' tables are prefixed with the file name, for example "from pbstrans" becomes
                ' "from PBSTY.pbstrans".
                If InStr(LCase(sql), "pbstrans left join stktrans", CompareMethod.Text) > 0 Then
                    nsql = sql.Replace("pbstrans left join stktrans", fn & ".pbstrans left join " & fn & ".stktrans")
                Else
                    If InStr(LCase(sql), "pbstrans right join stktrans", CompareMethod.Text) > 0 Then
                        nsql = sql.Replace("pbstrans right join stktrans", fn & ".pbstrans right join " & fn & ".stktrans")
                    Else
                        If InStr(LCase(sql), "pbstrans inner join stktrans", CompareMethod.Text) > 0 Then
                            nsql = sql.Replace("pbstrans inner join stktrans", fn & ".pbstrans inner join " & fn & ".stktrans")
                        Else
                            If InStr(LCase(sql), "stktrans left join pbstrans", CompareMethod.Text) > 0 Then
                                nsql = sql.Replace("stktrans left join pbstrans", fn & ".stktrans left join " & fn & ".pbstrans")
                            Else
                                If InStr(LCase(sql), "stktrans right join pbstrans", CompareMethod.Text) > 0 Then
                                    nsql = sql.Replace("stktrans right join pbstrans", fn & ".stktrans right join " & fn & ".pbstrans")
                                Else
                                    If InStr(LCase(sql), "stktrans inner join pbstrans", CompareMethod.Text) > 0 Then
                                        nsql = sql.Replace("stktrans inner join pbstrans", fn & ".stktrans inner join " & fn & ".pbstrans")
                                    Else
                                        If InStr(LCase(sql), "from pbstrans", CompareMethod.Text) > 0 Then
                                            nsql = sql.Replace("from pbstrans", "from " & fn & ".pbstrans")
                                        Else
                                            If InStr(LCase(sql), "from stktrans", CompareMethod.Text) > 0 Then
                                                nsql = sql.Replace("from stktrans", "from " & fn & ".stktrans")
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' When no pattern matches, Exit For leaves the year loop, so the remaining years
                ' are not queried either.
                If nsql > "" Then
                    sql = nsql

                    pds = New DataSet
                    If serverIP = "" Then
                        pds = NetObj.GetPBSData(sql, fromTable, DBLocation, "", 0, False, "", "", False, "")
                    Else
                        sql = sql.Replace("<", "`").Replace("&", "^")
                        dxData = "f=getpbsdatadx&sql=" & sql & _
                                    "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                        pds = NetObj.getServerData(serverIP, dxData)
                    End If
                    If Mid(pds.DataSetName, 1, 1) = "!" Then
                        Throw New Exception(pds.DataSetName)
                    End If

                    ' For a count(*) query in record-count mode, the scalar counts are added
                    ' together (120 plus 35 gives 155) instead of merging rows. Every other case
                    ' merges the rows.
                    If recordCount = True Then
                        If InStr(sql, "count(*)", CompareMethod.Text) = 0 Then
                            ds.Tables(0).Merge(pds.Tables(0))

                        Else
                            ds.Tables(0).Rows(0)(0) += _
                            pds.Tables(0).Rows(0)(0)
                        End If
                    Else
                        ds.Tables(0).Merge(pds.Tables(0))
                    End If

                Else
                    Exit For
                End If
            End If
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Appends one timestamped line to the log file next to the application's base directory. Empty
    ''' messages are ignored and every error is swallowed.
    ''' </summary>
    Public Sub addToLogFile(ByVal msg As String)

        Dim sw As StreamWriter

        If msg = "" Then
            Exit Sub
        End If

        Dim logFN As String = System.AppDomain.CurrentDomain.BaseDirectory & "PbsV12Log.txt"
        Dim fs As FileStream

        Try
            ' Append mode creates the file when it is missing. FileShare.Write lets other writers
            ' open the file at the same time.
            fs = New FileStream(logFN, FileMode.Append, FileAccess.Write, FileShare.Write)
            sw = New StreamWriter(fs)
            Try
                ' Line breaks become spaces so that each entry stays on one log line.
                msg = msg.Replace(vbLf, " ").Replace(vbCr, " ")
                sw.WriteLine("# " & Now & " : " & msg)
            Catch ex As Exception

            End Try
            sw.Close()
            fs.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the first worksheet, with row 0 as the column names and later rows as string data, and
    ''' returns it as DX text, or "!" plus the message on failure.
    ''' </summary>
    Public Function convertXLSToDx(ByRef xlsFilePath As String) As String

        Dim newDS As DataSet
        Dim colName As String
        Dim s, r, c As Integer
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dxOut As String
        Dim xlsFile As ExcelFile
        Dim path As String
        Dim ws As ExcelWorksheet
        Dim cols As New List(Of String)

        Try

            SpreadsheetInfo.SetLicense("GEMBOX-LICENSE-KEY")
            xlsFile = New ExcelFile
            dt = New DataTable
            path = xlsFilePath
            ' Only a path ending in ".xlsx" uses the XLSX loader; any other extension is loaded as
            ' XLS.
            If LCase(Mid(path, Len(path) + 1 - 5, 5)) = ".xlsx" Then
                xlsFile = ExcelFile.Load(path, LoadOptions.XlsxDefault)
            Else
                xlsFile = ExcelFile.Load(path, LoadOptions.XlsDefault)
            End If

            s = 0
            ws = xlsFile.Worksheets(0)
            r = ws.Rows.Count
            ' The column count comes from the allocated cells of the header row and is stored in
            ' the class-level colCount.
            colCount = ws.Rows(0).AllocatedCells.Count
            cols = New List(Of String)
            colName = ""
            If r > 0 Then
                For c = 0 To colCount - 1
                    colName = xTrim(ws.Cells(0, c).Value)
                    ' A blank header becomes "col" plus its index, and a repeated name gets the
                    ' index appended. For example, a second "Amount" in column 3 becomes
                    ' "Amount3".
                    If colName = "" Then
                        colName = "col" & c
                    End If
                    If dt.Columns.Contains(colName) Then
                        colName &= c
                    End If
                    cols.Add(colName)
                    dt.Columns.Add(colName, Type.GetType("System.String"))
                Next
            End If

            ' Data starts at sheet row 1. Rows whose first cell is blank are skipped, and every
            ' value is stored as trimmed text.
            For s = 1 To r - 1

                If xTrim(ws.Cells(s, 0).Value) > "" Then
                    dr = dt.NewRow
                    For c = 0 To colCount - 1
                        dr(cols(c)) = Trim(ws.Cells(s, c).Value & "")
                    Next
                    dt.Rows.Add(dr)
                End If

            Next

            newDS = New DataSet
            newDS.Tables.Add(dt)
            dxOut = NetObj.createDXFromDataSet(newDS)

            convertXLSToDx = dxOut

        Catch ex As Exception
            convertXLSToDx = "!" & ex.Message
        End Try

    End Function

End Class
