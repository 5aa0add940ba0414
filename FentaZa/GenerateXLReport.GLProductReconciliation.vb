Option Compare Text
Imports PBSv7.NetObj
Imports FentaZa.BigTools
Partial Public Class GenerateXLReport
    ''' <summary>
    ''' Fills dtGLPost, a caller-supplied table with one row per day, with stock-side totals and
    ''' then ledger-side totals, and finally derives net and variance figures for each row. It
    ''' returns a new table sorted by date. On any exception it returns the input table with "!" and
    ''' the message as its TableName instead of throwing.
    ''' </summary>
    Function GLProductReconciliation(ByVal summaryOnly As Boolean, grpbyfld As String, dbLocation As String, ByVal dtGLPost As DataTable, ByVal formName As String, serverIP As String, fromReconDate As String, toReconDate As String) As DataTable
        Dim dtStktrans As New DataTable
        Args.Data = "" : Args.DataFunction = "Generating Report..." : Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = formName : RaiseEvent Report_Progress("FentaZa", Args)
        Try
            Dim getData As String
            getData = "Select Name, PbsDate from Info"
            Dim dtInfo As DataTable
            ' Each lookup reads the local database when serverIP is empty and otherwise fetches
            ' the same SQL through the server query string. Both paths take the first DataTable of
            ' the result.
            If serverIP = "" Then dtInfo = GetPBSData(getData, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0) Else _
                dtInfo = GetServerData(serverIP, "f=getpbsdatadx&sql=" & getData & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            ' An empty result throws, which lands in the Catch below, so the caller only sees this
            ' message through the returned TableName.
            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")

            ' The StockCtrl value in the first GLInfo row is the ledger code that the second pass
            ' filters on.
            getData = "Select StockCtrl from GLInfo"
            Dim dtGLInfo As DataTable
            If serverIP = "" Then dtGLInfo = GetPBSData(getData, "GLInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0) Else _
                dtGLInfo = GetServerData(serverIP, "f=getpbsdatadx&sql=" & getData & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            If dtGLInfo.Rows.Count = 0 Then Throw New ArgumentException("GLInfo Data not found...")

            ' The key on the due-date column is what lets Rows.Find locate a day's row in both
            ' passes. It is set before the rename loop, so that column must already be reachable
            ' under this name.
            Dim keyColumn(1) As DataColumn
            Dim ColumnNameStr As String = "stktransduedate"
            keyColumn(0) = dtGLPost.Columns(ColumnNameStr)
            dtGLPost.PrimaryKey = keyColumn

            ' Strips the prefix so later code can address columns by short names, for example
            ' "formula_tscogs" becomes "tscogs".
            For j As Integer = 0 To dtGLPost.Columns.Count - 1
                dtGLPost.Columns(j).ColumnName = dtGLPost.Columns(j).ColumnName.Replace("formula_", "")
            Next

            ' The inputs are parsed with CDate and rewritten with a month name rather than a month
            ' number, so the #...# date literals in the queries cannot swap day and month.
            Dim fd As Date = CDate(fromReconDate)
            Dim fromDate As String = fd.ToString("dd/MMM/yyyy")
            Dim td As Date = CDate(toReconDate)
            Dim toDate As String = td.ToString("dd/MMM/yyyy")

            ' The left joins keep every stock row even when it has no matching Pbstrans or
            ' Product, leaving Suspended and ZeroStock null. Only types IE, TI, GI and ST, parts
            ' sorting after '.', and rows inside the date range are read.
            getData = "Select stktrans.uid,stktrans.id,stktrans.part, stktrans.duedate,stktrans.trntype,stktrans.supp,stktrans.cost,stktrans.price"
            getData &= ",stktrans.nett,pbstrans.suspended,pbstrans.cogs,pbstrans.subtotal,product.zerostock"
            getData &= " from (pbs.Stktrans left join pbs.Pbstrans on stktrans.id = pbstrans.id)"
            getData &= "  left join pbs.Product on stktrans.Part = Product.Part"
            getData &= " where stktrans.DueDate >= #" & fromDate & "# and stktrans.DueDate <= #" & toDate & "#"
            getData &= " And stktrans.part > '.' "
            getData &= " and (stktrans.trntype='IE' or stktrans.trntype = 'TI' or stktrans.trntype = 'GI' or stktrans.trntype = 'ST' )"
            getData &= " order by stktrans.uid"

            If serverIP = "" Then dtStktrans = GetPBSData(getData, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0) Else _
                dtStktrans = GetServerData(serverIP, "f=getpbsdatadx&sql=" & getData & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            ' A progress event fires at rows 0, 100, 200 and so on.
            For i As Integer = 0 To dtStktrans.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = i
                    If i = 0 Then Args.DataFunction = "Scanning Transactions..." Else Args.DataFunction = "Scanning Transactions: " & Str$(i)
                    Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = formName : RaiseEvent Report_Progress("FentaZa", Args)
                End If
                ' CDate throws on a null DueDate, which aborts the whole report through the Catch.
                Dim duedate As Date = CDate(dtStktrans.Rows(i).Item("DueDate"))
                If IsDate(duedate) Then
                    Dim dtrow As DataRow
                    ' When a day has no row yet, one is added holding only the date, and the
                    ' lookup is repeated so dtrow refers to the row now in the table.
                    dtrow = dtGLPost.Rows.Find(duedate)
                    If IsNothing(dtrow) Then
                        dtrow = dtGLPost.NewRow
                        dtrow("StktransDueDate") = duedate
                        dtGLPost.Rows.Add(dtrow)
                        dtrow = dtGLPost.Rows.Find(duedate)
                    End If
                    ' Option Compare Text makes these string tests case-insensitive. COGS adds
                    ' cost times supp, so cost 2.5 with supp 4 adds 10 to tscogs, and also to
                    ' tscogsns when ZeroStock is set. Val of x & "" turns a null into 0.
                    If dtStktrans.Rows(i).Item("Trntype") = "IE" Or dtStktrans.Rows(i).Item("Trntype") = "TI" Or dtStktrans.Rows(i).Item("Trntype") = "CC" Then    'COGS
                        dtrow("tscogs") = Val(dtrow("tscogs") & "") + (Val(dtStktrans.Rows(i).Item("cost") & "") * Val(dtStktrans.Rows(i).Item("supp") & ""))
                        If Not IsDBNull(dtStktrans.Rows(i).Item("ZeroStock")) AndAlso dtStktrans.Rows(i).Item("ZeroStock") = True Then dtrow("tscogsns") = Val(dtrow("tscogsns") & "") + (Val(dtStktrans.Rows(i).Item("cost") & "") * Val(dtStktrans.Rows(i).Item("supp") & ""))
                    End If

                    ' A GI row's Nett goes to tsgi when not suspended, and to both glunposted and
                    ' tsgisuspended when suspended. It is added to tsgins for ZeroStock products
                    ' whatever the suspension state.
                    If dtStktrans.Rows(i).Item("Trntype") = "GI" Then
                        If IsDBNull(dtStktrans.Rows(i).Item("Suspended")) OrElse dtStktrans.Rows(i).Item("Suspended") = False Then dtrow("tsgi") = Val(dtrow("tsgi") & "") + Val(dtStktrans.Rows(i).Item("Nett") & "")
                        If Not IsDBNull(dtStktrans.Rows(i).Item("ZeroStock")) AndAlso dtStktrans.Rows(i).Item("ZeroStock") = True Then dtrow("tsgins") = Val(dtrow("tsgins") & "") + Val(dtStktrans.Rows(i).Item("Nett") & "")
                        If Not IsDBNull(dtStktrans.Rows(i).Item("Suspended")) AndAlso dtStktrans.Rows(i).Item("Suspended") = True Then
                            dtrow("glunposted") = Val(dtrow("glunposted") & "") + Val(dtStktrans.Rows(i).Item("Nett") & "")
                            dtrow("tsgisuspended") = Val(dtrow("tsgisuspended") & "") + Val(dtStktrans.Rows(i).Item("Nett") & "")
                        End If
                    End If

                    If dtStktrans.Rows(i).Item("Trntype") = "ST" Then dtrow("tsst") = Val(dtrow("tsst") & "") + Val(dtStktrans.Rows(i).Item("Nett") & "")
                End If

            Next
            ' dtStktrans is reused to hold the ledger rows posted to the StockCtrl code in the
            ' same date range. Single quotes in the code are doubled before it is embedded in the
            ' SQL.
            getData = "Select * from GLtrn where GLCode = '" & Trim(dtGLInfo.Rows(0).Item("StockCtrl") & "").Replace("'", "''") & "'"
            getData &= " and DueDate >=#" & fromDate & "# And DueDate <=#" & toDate & "#"
            If serverIP = "" Then dtStktrans = GetPBSData(getData, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0) Else _
                dtStktrans = GetServerData(serverIP, "f=getpbsdatadx&sql=" & getData & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
            For i As Integer = 0 To dtStktrans.Rows.Count - 1
                If i Mod 100 = 0 Then
                    Args.Data = i
                    If i = 0 Then Args.DataFunction = "Scanning Transactions..." Else Args.DataFunction = "Scanning Transactions " & Str$(i)
                    Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = formName : RaiseEvent Report_Progress("FentaZa", Args)
                End If
                Dim duedate As Date = CDate(dtStktrans.Rows(i).Item("DueDate"))
                If IsDate(duedate) Then
                    Dim dtrow As DataRow
                    dtrow = dtGLPost.Rows.Find(duedate)
                    If IsNothing(dtrow) Then
                        dtrow = dtGLPost.NewRow
                        dtrow("StktransDueDate") = duedate
                        dtGLPost.Rows.Add(dtrow)
                        dtrow = dtGLPost.Rows.Find(duedate)
                    End If

                    ' Ledger rows are bucketed by Reference text, and one row can feed several
                    ' buckets. For example, a GJ row referenced "Daily Stocktake" adds to glst but
                    ' not to gljnl.
                    If Trim(dtStktrans.Rows(i).Item("Reference") & "") = "Daily COGS" Then dtrow("glcogs") = Val(dtrow("glcogs") & "") + Val(dtStktrans.Rows(i).Item("Credit") & "")
                    If Trim(dtStktrans.Rows(i).Item("Reference") & "") = "Daily NSCOGS" Then dtrow("glcogsns") = Val(dtrow("glcogsns") & "") + Val(dtStktrans.Rows(i).Item("Credit") & "")
                    If Trim(dtStktrans.Rows(i).Item("Reference") & "") = "Neg. Qty Variance" Then dtrow("glnegqtyvar") = Val(dtrow("glnegqtyvar") & "") + Val(dtStktrans.Rows(i).Item("Debit") & "")

                    ' For CI rows, Debit goes to glbi when EnteredFrom is BCI and to glgi
                    ' otherwise.
                    If dtStktrans.Rows(i).Item("Trntype") & "" = "CI" Then
                        If Trim(dtStktrans.Rows(i).Item("EnteredFrom") & "") = "BCI" Then dtrow("glbi") = Val(dtrow("glbi") & "") + Val(dtStktrans.Rows(i).Item("Debit") & "") _
                        Else dtrow("glgi") = Val(dtrow("glgi") & "") + Val(dtStktrans.Rows(i).Item("Debit") & "")
                    End If
                    If InStr(Trim(dtStktrans.Rows(i).Item("Reference") & ""), "Daily Stocktake") > 0 Then dtrow("glst") = Val(dtrow("glst") & "") + Val(dtStktrans.Rows(i).Item("Debit") & "") - Val(dtStktrans.Rows(i).Item("Credit") & "")

                    ' Journals whose Reference begins with "Daily" are skipped here, so only other
                    ' GJ rows reach gljnl as debit minus credit.
                    If Trim(dtStktrans.Rows(i).Item("Trntype") & "") = "GJ" And Not Left(dtStktrans.Rows(i).Item("Reference") & "", 5) = "Daily" Then dtrow("gljnl") = Val(dtrow("gljnl") & "") + Val(dtStktrans.Rows(i).Item("Debit") & "") - Val(dtStktrans.Rows(i).Item("Credit") & "")

                End If

            Next
            ' This pass covers every row, including caller-supplied days with no transactions,
            ' whose blank cells count as 0.
            For i As Integer = 0 To dtGLPost.Rows.Count - 1
                Dim dtrow As DataRow = dtGLPost.Rows(i)
                ' Example: tscogs 100, tscogsns 20, tsgi 50, tsgisuspended 10, tsgins 5 and tsst
                ' -3 give -80 + 55 - 3 = -28.
                dtrow("tsnett") = -(Val(dtrow("tscogs") & "") - Val(dtrow("tscogsns") & "")) + (Val(dtrow("tsgi") & "") + Val(dtrow("tsgisuspended") & "") - Val(dtrow("tsgins") & "")) + Val(dtrow("tsst") & "")
                ' glnetttrading leaves out gljnl and glbi, while glnettposting adds both.
                dtrow("glnetttrading") = -Val(dtrow("glcogs") & "") + Val(dtrow("glgi") & "") + Val(dtrow("glnegqtyvar") & "") + Val(dtrow("glst") & "")
                dtrow("glnettposting") = -Val(dtrow("glcogs") & "") + Val(dtrow("glgi") & "") + Val(dtrow("glnegqtyvar") & "") + Val(dtrow("glst") & "") + Val(dtrow("gljnl") & "") + Val(dtrow("glbi") & "")
                ' Example: tsnett -28, glnettposting -30 and glunposted 10 give -28 + 30 - 10 =
                ' -8.
                dtrow("glvariance") = Val(dtrow("tsnett") & "") - Val(dtrow("glnettposting") & "") - Val(dtrow("glunposted") & "")
            Next

            ' The key is dropped and nulls are allowed before copying. The view then sorts by date
            ' so days appended during the scans fall into order. ToTable builds a new table, and
            ' the caller's own table keeps the renamed columns and added rows unsorted.
            dtGLPost.PrimaryKey = Nothing
            dtGLPost.Columns(ColumnNameStr).AllowDBNull = True
            Dim dv As New DataView
            dv.Table = dtGLPost
            dv.Sort = "stktransduedate"
            dtGLPost = dv.ToTable

            Return dtGLPost


        Catch ex As Exception
            ' The table returned here may be partly filled, so callers must test for a TableName
            ' beginning with "!".
            dtGLPost.TableName = "!" & ex.Message
            Return dtGLPost
        End Try
    End Function

End Class
