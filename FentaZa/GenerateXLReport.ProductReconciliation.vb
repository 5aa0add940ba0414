Option Compare Text
Option Explicit On
Imports System.Data.OleDb

Partial Public Class GenerateXLReport
    ''' <summary>
    ''' Produces a reconciliation table for the month that holds the business date in Info. It does
    ''' this by adding up one month's stock transactions into the rows of the caller's dtProduct.
    ''' First it reads the business date and a transaction UID boundary (baseDay), and gives
    ''' dtProduct a primary key on the product or group column. It then pulls the matching stktrans
    ''' rows and adds each one's quantity or value into buckets of its product or group row, split
    ''' by transaction type and by whether its due date falls before, inside or after the month.
    ''' Last, it works out a variance column from opening stock, the buckets and closing stock, and
    ''' can drop rows whose variance is zero. On any failure it returns dtProduct with an
    ''' error-marked TableName rather than throwing.
    ''' </summary>
    Public Function ProductReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal area As String, ByVal rptName As String, ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable
        Dim proddatetime As String
        Dim dtStkTrans As New DataTable
        Dim prevProductPart As String
        ' Set from the report name below; switches every bucket and the variance between quantity
        ' (supp) and value (cost or nett) columns.
        Dim quantityOnlyReport As Boolean = False
        Dim valueOnlyReport As Boolean = False
        Dim ctr As Integer
        Dim dtStkHead As DataTable
        Dim dtstktransProduct As DataTable

        ' Only assigned once the whole Try block succeeds, so it is reached only on the normal
        ' path.
        Dim rtnTable As DataTable

        ' Kept as a "dd/MMM/yyyy" string because it is spliced into Access-style #date# literals
        ' in the SQL below.
        Dim firstDayMonth As String
        ' UID boundary between transactions entered before the month and those entered in it;
        ' every "gen" and "zero" bucket is gated on UID >= baseDay.
        Dim baseDay As Double
        Dim p As Integer

        ' Mode comes from the text of reportName: "qty" anywhere selects quantity buckets, "var"
        ' anywhere turns on the final non-zero-variance filter. The two can both be set.
        If InStr(LCase(reportName), "qty") > 0 Then quantityOnlyReport = True
        If InStr(LCase(reportName), "var") > 0 Then valueOnlyReport = True

        ' One progress event goes out before any data access, so the caller's form can show
        ' activity even if the first query fails.
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)

        ' Any exception in this block ends in the Catch, which returns dtProduct with TableName
        ' set to "!" plus the message; callers detect failure by that prefix rather than by an
        ' exception.
        Try
            Dim ds As DataSet
            Dim sqlx As String
            Dim product As String

            ' PbsDate in Info is the business date that fixes which month is reconciled; only the
            ' first row is used.
            sqlx = "Select Name, PbsDate from Info"
            ' Every query follows the same split: an empty serverIP reads the local database
            ' through GetPBSData, otherwise the SQL goes inside a request string to GetServerData
            ' on that server.
            If serverIP = "" Then
                ds = NetObj.GetPBSData(sqlx, "Info", dbLocation, "", 0, False, "", "", False, "")
                dtStkHead = ds.Tables(0)
            Else
                Dim strReq = "f=getpbsdatadx&sql=" & sqlx & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0" & _
                        "&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, strReq)
                dtStkHead = ds.Tables(0)
            End If
            ' Without an Info row there is no business date, so the report stops here and the
            ' Catch turns this into the "!" table name.
            If dtStkHead.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If

            ' LastMthUID, when positive, supplies baseDay directly and skips the two lookup
            ' queries further down.
            sqlx = "Select LastMthUID from BusInfo"
            If serverIP = "" Then
                ds = NetObj.GetPBSData(sqlx, "BusInfo", dbLocation, "", 0, False, "", "", False, "")
                dtstktransProduct = ds.Tables(0)
            Else
                Dim strReq = "f=getpbsdatadx&sql=" & sqlx & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0" & _
                        "&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, strReq)
                dtstktransProduct = ds.Tables(0)
            End If
            If dtstktransProduct.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If

            Dim pky(1) As DataColumn

            Dim grpfld As String

            ' The row key is ProductPart for a detail report. For a summary it is the group field
            ' with its dots removed, which matches the alias given to that field in the
            ' transaction query; for example "product.cat" becomes "productcat".
            If summaryOnly = False Then
                grpfld = "ProductPart"
            Else
                grpfld = grpbyfld.Replace(".", "")
            End If

            ' Removing the "formula_" prefix lets the bucket and variance code below reach columns
            ' such as "formula_iegenqty" by the plain name "iegenqty".
            For ctr = 0 To dtProduct.Columns.Count - 1
                dtProduct.Columns(ctr).ColumnName = dtProduct.Columns(ctr).ColumnName.Replace("formula_", "")
            Next

            Dim maxNum As Integer = dtProduct.Rows.Count
            prevProductPart = ""

            ' Keys must be unique before the primary key is set. Only adjacent rows are compared,
            ' so dtProduct is expected to arrive sorted by the key column.
            For p = 0 To maxNum - 1
                ' A progress event every 1000 rows; row 0 gives the plain "Initialising ..." text.
                If p Mod 1000 = 0 Then
                    Args.Data = p
                    If p = 0 Then Args.DataFunction = "Initialising ..." Else Args.DataFunction = "Initialising: " & Str(p)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' A key equal (after trimming) to the previous row's key becomes the previous row's
                ' key with a "." appended (a blank first key becomes "."); for example rows
                ' "A","A","A" become "A","A.","A..". Transactions still look up "A", so only the
                ' first row of such a run collects totals.
                If Trim(prevProductPart) = Trim(dtProduct.Rows(p).Item(grpfld) & "") Then
                    proddatetime = ""
                    dtProduct.Rows(p).Item(grpfld) = dtProduct.Rows(Math.Max(p - 1, 0)).Item(grpfld) & "."
                Else
                    prevProductPart = dtProduct.Rows(p).Item(grpfld)
                End If
            Next

            ' The primary key is what lets Rows.Find locate each transaction's row by key in the
            ' scan loop.
            pky(0) = dtProduct.Columns(grpfld)
            dtProduct.PrimaryKey = pky

            Dim proddate As DateTime

            baseDay = 0
            ' The "01/MMM/yyyy" format pins the day to 1, so a PbsDate of the 17th turns into
            ' midnight on the 1st of the same month; proddate is the inclusive start of the month.
            proddate = Format(dtStkHead.Rows(0).Item("PbsDate"), "01/MMM/yyyy")
            firstDayMonth = proddate.ToString("dd/MMM/yyyy")

            Dim newdate As Date
            newdate = dtStkHead.Rows(0).Item("PbsDate")
            ' Adding one month to the 1st and then taking away one day gives the month's last day
            ' at midnight; for a 30-day month this gives the 30th. newdate is the inclusive end
            ' used in the "dated" comparisons.
            newdate = DateAdd(DateInterval.Month, 1, proddate)
            newdate = DateAdd(DateInterval.Day, -1, newdate)
            Dim LastdayMonth As String = newdate.ToString("dd/MMM/yyyy")

            ' Val of the text turns a null or blank LastMthUID into 0, which sends the code to the
            ' lookup branch.
            If Val(dtstktransProduct.Rows(0).Item("LastMthUID") & "") > 0 Then
                baseDay = Val(dtstktransProduct.Rows(0).Item("LastMthUID") & "")
            Else
                Dim sql1 As String
                Dim sql2 As String
                Dim dtStkTrans1 As DataTable
                Dim dtStkTrans2 As DataTable

                ' Finds the first transaction on or after the 1st of the month, taking
                ' pbstrans.date first and stktrans.uid second, and keeps its stktrans UID.
                sql1 = "SELECT top 1 date,stktrans.uid as stktransuid ,pbstrans.uid as pbstransuid,pbstrans.duedate from pbs.pbstrans inner join pbs.stktrans on stktrans.id = pbstrans.id where date >= #" & firstDayMonth & "# order by date asc ,stktrans.uid asc"
                If serverIP = "" Then
                    ds = NetObj.GetPBSData(sql1, "Stktrans", dbLocation, "", 0, False, "", "", False, "")
                    dtStkTrans1 = ds.Tables(0)
                Else
                    Dim strReq = "f=getpbsdatadx&sql=" & sql1 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0" & _
                            "&typData=true&serverIP=&pagefield=&ownerlock=false"
                    ds = NetObj.GetServerData(serverIP, strReq)
                    dtStkTrans1 = ds.Tables(0)
                End If
                ' Finds the earliest ST row due on or after the 1st. Its UID can be below the
                ' first query's when an ST row was entered ahead of the other transactions.
                sql2 = "SELECT  top 1 duedate, uid as stktransuid from pbs.stktrans where duedate>= #" & firstDayMonth & "# and trntype='ST' order by duedate asc ,stktrans.uid asc"
                If serverIP = "" Then
                    ds = NetObj.GetPBSData(sql2, "Stktrans", dbLocation, "", 0, False, "", "", False, "")
                    dtStkTrans2 = ds.Tables(0)
                Else
                    Dim strReq = "f=getpbsdatadx&sql=" & sql2 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0" & _
                            "&typData=true&serverIP=&pagefield=&ownerlock=false"
                    ds = NetObj.GetServerData(serverIP, strReq)
                    dtStkTrans2 = ds.Tables(0)
                End If
                ' baseDay takes the first query's UID, and the ST result only lowers it; for
                ' example 5200 then 5100 gives 5100. If the first query returns no rows baseDay
                ' stays 0, so every UID passes the >= baseDay tests.
                If dtStkTrans1.Rows.Count > 0 Then
                    baseDay = dtStkTrans1.Rows(0).Item("stktransuid")
                End If
                If dtStkTrans2.Rows.Count > 0 Then
                    If dtStkTrans2.Rows(0).Item("stktransuid") < baseDay Then baseDay = dtStkTrans2.Rows(0).Item("stktransuid")
                End If
            End If

            Dim sqlstktrans As String

            ' Besides part and type, the query keeps areas, dates, order number, EnteredFrom,
            ' status and the supp, cost and nett amounts, because the bucket rules below test each
            ' of them.
            sqlstktrans = "Select stktrans.uid,stktrans.part, stktrans.duedate,stktrans.supppart,stktrans.trntype,stktrans.fromarea,stktrans.toarea,stktrans.shipdate"
            sqlstktrans = sqlstktrans & ",stktrans.orderno,stktrans.enteredfrom,stktrans.supp,stktrans.cost,stktrans.price,stktrans.nett,stktrans.status,pbstrans.suspended"
            ' The group field is quoted through QuoteFieldName and aliased without dots, so
            ' summary rows can be read by the same grpfld name that keys dtProduct.
            If grpbyfld > "" Then
                sqlstktrans = sqlstktrans & "  ," & QuoteFieldName(grpbyfld) & " as " & QuoteFieldName(grpbyfld.Replace(".", ""))
            End If
            ' Left joins keep stock rows that have no pbstrans or product match; for those rows
            ' suspended and the group column come back null.
            sqlstktrans = sqlstktrans & " from (Pbs.Stktrans left join Pbs.Pbstrans on pbstrans.id=stktrans.id) left join pbs.product on product.part = stktrans.part"
            ' A row is taken if it was entered after the boundary or is due this month or later,
            ' so late-entered and forward-dated movements both reach the loop.
            sqlstktrans = sqlstktrans & " where (stktrans.UID > " & baseDay & " Or stktrans.DueDate >= #" & firstDayMonth & "#) "
            ' Leaves out rows whose part is empty or sorts at or below ".".
            sqlstktrans = sqlstktrans & " And stktrans.part > '.' "
            sqlstktrans = sqlstktrans & " and (stktrans.trntype='IE' or stktrans.trntype = 'TI' or stktrans.trntype = 'GI' or stktrans.trntype ='KM'"
            sqlstktrans = sqlstktrans & " or stktrans.trntype = 'ST' or stktrans.trntype ='CT' or stktrans.trntype ='CG' or stktrans.trntype ='BT' or stktrans.trntype = 'BF' or stktrans.trntype = 'SC')"

            ' Apostrophes in the area are doubled for the SQL literal. The query accepts the area
            ' on either side of a movement, and each bucket below then decides which side it
            ' needs.
            If area > "" Then sqlstktrans = sqlstktrans & " and (stktrans.fromarea ='" & area.Replace("'", "''") & "' or stktrans.toarea ='" & area.Replace("'", "''") & "')"

            ' Ordering by uid makes the scan follow the order in which transactions were entered.
            sqlstktrans = sqlstktrans & " order by stktrans.uid"

            If serverIP = "" Then
                ds = NetObj.GetPBSData(sqlstktrans, "stktrans", dbLocation, "", 0, False, "", "", False, "")
                dtStkTrans = ds.Tables(0)
            Else
                Dim strReq = "f=getpbsdatadx&sql=" & sqlstktrans & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0" & _
                        "&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(serverIP, strReq)
                dtStkTrans = ds.Tables(0)
            End If

            ' One pass over the transactions adds each one into the buckets of its matching row;
            ' the buckets overlap, so one transaction can feed several of them.
            For p = 0 To dtStkTrans.Rows.Count - 1
                ' A progress event every 100 transactions, because this loop is slower per row
                ' than the initialising one.
                If p Mod 100 = 0 Then
                    Args.Data = p
                    If p = 0 Then Args.DataFunction = "Scanning Transactions..." Else Args.DataFunction = "Scanning Transactions: " & Str(p)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' The detail key is the trimmed part. The summary key is the group value, or
                ' Chr(31) when the group value is blank, so ungrouped transactions do not land on
                ' a real group.
                If summaryOnly = False Then
                    product = Trim(dtStkTrans.Rows(p).Item("part") & "")
                Else
                    If xTrim(dtStkTrans.Rows(p).Item(grpfld)) > "" Then
                        product = dtStkTrans.Rows(p).Item(grpfld)
                    Else
                        product = Chr(31)
                    End If
                End If
                ' An empty key, or one starting with a control character below 31 or with a space,
                ' becomes a single space, so all such transactions look up the same " " row.
                If product.Length = 0 Then
                    product = " "
                End If
                If Asc(product) < 31 Or Asc(product) = 32 Then
                    product = " "
                End If
                If AscW(product) > 30 Then

                    Dim row As DataRow
                    If summaryOnly = False Then
                        ' Transactions whose key matches no dtProduct row are skipped without
                        ' error.
                        row = dtProduct.Rows.Find(product)
                    Else
                        row = dtProduct.Rows.Find(product)
                    End If

                    If Not IsNothing(row) Then

                        ' IE, TI and CC rows share one set of buckets, and their value is supp
                        ' times cost. For example supp 5 at cost 2 adds 10.
                        If dtStkTrans.Rows(p).Item("Trntype") = "IE" Or dtStkTrans.Rows(p).Item("Trntype") = "TI" Or dtStkTrans.Rows(p).Item("Trntype") = "CC" Then
                            ' For these types the area has to be the source (FromArea); a movement
                            ' into the selected area is not counted here.
                            If area = "" Or UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                ' "gen" counts rows entered since the boundary, whatever their due
                                ' date.
                                If dtStkTrans.Rows(p).Item("UID") >= baseDay Then
                                    If quantityOnlyReport = True Then
                                        row("iegenqty") = Val(row("iegenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("iegenval") = Val(row("iegenval") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If
                                End If
                                ' "dated" counts rows due within the month, from the 1st through
                                ' the last day, whatever their UID.
                                If dtStkTrans.Rows(p).Item("DueDate") >= proddate And dtStkTrans.Rows(p).Item("DueDate") <= newdate Then
                                    If quantityOnlyReport = True Then
                                        row("iedatedqty") = Val(row("iedatedqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("iedatedval") = Val(row("iedatedval") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If
                                End If
                                ' "prior" collects rows due before the month.
                                If dtStkTrans.Rows(p).Item("DueDate") < proddate Then
                                    If quantityOnlyReport = True Then
                                        row("iepriorqty") = Val(row("iepriorqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("iepriorval") = Val(row("iepriorval") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If
                                End If
                                ' Rows due this month but entered before baseDay are taken off
                                ' "prior". For example an earlier-entered row of supp 3 due
                                ' mid-month adds 3 to iedatedqty and takes 3 from iepriorqty.
                                If dtStkTrans.Rows(p).Item("DueDate") >= proddate And dtStkTrans.Rows(p).Item("DueDate") <= newdate And dtStkTrans.Rows(p).Item("UID") < baseDay Then
                                    If quantityOnlyReport = True Then
                                        row("iepriorqty") = Val(row("iepriorqty") & "") - Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("iepriorval") = Val(row("iepriorval") & "") - Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If
                                End If
                                ' "fwd" collects rows due after the month's last day.
                                If dtStkTrans.Rows(p).Item("DueDate") > newdate Then
                                    If quantityOnlyReport = True Then
                                        row("iefwdqty") = Val(row("iefwdqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("iefwdval") = Val(row("iefwdval") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If
                                End If
                                ' "zero" counts rows entered since the boundary when the product
                                ' row is flagged productzerostock or the order number is exactly
                                ' "No Stock Adj" after trimming.
                                If dtStkTrans.Rows(p).Item("UID") >= baseDay And (row("productzerostock") = True Or Trim(dtStkTrans.Rows(p).Item("orderno") & "") = "No Stock Adj") Then
                                    If quantityOnlyReport = True Then
                                        row("iezeroqty") = Val(row("iezeroqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("iezeroval") = Val(row("iezeroval") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If

                                End If
                            End If
                        End If

                        ' GI rows are valued by nett rather than supp times cost, and the
                        ' suspended flag from pbstrans decides which bucket they go to.
                        If dtStkTrans.Rows(p).Item("Trntype") = "GI" Then
                            If area = "" Or UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                If dtStkTrans.Rows(p).Item("UID") >= baseDay Then
                                    If quantityOnlyReport = True Then
                                        ' Suspended and unsuspended GI rows go to separate
                                        ' columns, so the variance can add them as two terms.
                                        If Not xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                            row("gigenqty") = Val(row("gigenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                        End If
                                        If xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                            row("gisuspendedqty") = Val(row("gisuspendedqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                        End If

                                    Else
                                        If Not xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                            row("gigenval") = Val(row("gigenval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                            ' The value running total is rounded to 2 decimals
                                            ' after every addition. gisuspendedval is not rounded.
                                            row("gigenval") = Math.Round(Val(row("gigenval") & ""), 2)
                                        End If
                                        If xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                            row("gisuspendedval") = Val(row("gisuspendedval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                        End If

                                    End If

                                    ' A GI entered since the boundary but shipped before the month
                                    ' starts also counts as "zero", provided its ship year is
                                    ' after 2010.
                                    If IsDate(dtStkTrans.Rows(p).Item("ShipDate")) Then
                                        If dtStkTrans.Rows(p).Item("ShipDate") < proddate And Year(dtStkTrans.Rows(p).Item("ShipDate")) > 2010 Then
                                            If quantityOnlyReport = True Then
                                                row("gizeroqty") = Val(row("gizeroqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                            Else
                                                row("gizeroval") = Val(row("gizeroval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                                row("gizeroval") = Math.Round(Val(row("gizeroval") & ""), 2)
                                            End If

                                        End If
                                    End If
                                End If
                                ' The dated, prior and forward GI buckets skip suspended rows,
                                ' unlike the gen buckets above.
                                If dtStkTrans.Rows(p).Item("DueDate") >= proddate And dtStkTrans.Rows(p).Item("DueDate") <= newdate Then
                                    If Not xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                        If quantityOnlyReport = True Then
                                            row("gidatedqty") = Val(row("gidatedqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                        Else
                                            row("gidatedval") = Val(row("gidatedval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                            row("gidatedval") = Math.Round(Val(row("gidatedval") & ""), 2)
                                        End If
                                    End If
                                End If
                                If dtStkTrans.Rows(p).Item("DueDate") < proddate Then
                                    If Not xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                        If quantityOnlyReport = True Then
                                            row("gipriorqty") = Val(row("gipriorqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                        Else
                                            row("gipriorval") = Val(row("gipriorval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                            row("gipriorval") = Math.Round(Val(row("gipriorval") & ""), 2)
                                        End If
                                    End If
                                End If
                                If dtStkTrans.Rows(p).Item("DueDate") >= proddate And dtStkTrans.Rows(p).Item("DueDate") <= newdate And dtStkTrans.Rows(p).Item("UID") < baseDay Then
                                    If Not xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                        If quantityOnlyReport = True Then
                                            row("gipriorqty") = Val(row("gipriorqty") & "") - Val(dtStkTrans.Rows(p).Item("supp") & "")
                                        Else
                                            row("gipriorval") = Val(row("gipriorval") & "") - Val(dtStkTrans.Rows(p).Item("nett") & "")
                                            row("gipriorval") = Math.Round(Val(row("gipriorval") & ""), 2)
                                        End If
                                    End If
                                End If
                                If dtStkTrans.Rows(p).Item("DueDate") > newdate Then
                                    If Not xTrue(dtStkTrans.Rows(p).Item("suspended")) Then
                                        If quantityOnlyReport = True Then
                                            row("gifwdqty") = Val(row("gifwdqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                        Else
                                            row("gifwdval") = Val(row("gifwdval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                            row("gifwdval") = Math.Round(Val(row("gifwdval") & ""), 2)
                                        End If
                                    End If
                                End If
                                ' As with IE, the zero-stock flag or the "No Stock Adj" order
                                ' number adds the row to "zero". A row that also passed the
                                ' ship-date test above is added to gizero a second time.
                                If dtStkTrans.Rows(p).Item("UID") >= baseDay And (row("productzerostock") = True Or Trim(dtStkTrans.Rows(p).Item("orderno") & "") = "No Stock Adj") Then
                                    If quantityOnlyReport = True Then
                                        row("gizeroqty") = Val(row("gizeroqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("gizeroval") = Val(row("gizeroval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                        row("gizeroval") = Math.Round(Val(row("gizeroval") & ""), 2)
                                    End If
                                End If

                            End If
                        End If

                        ' ST rows have no baseDay test, so every ST row the query returned counts,
                        ' including those taken in only by due date.
                        If dtStkTrans.Rows(p).Item("Trntype") = "ST" Then
                            If area = "" Or UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                If quantityOnlyReport = True Then
                                    row("stgenqty") = Val(row("stgenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                Else
                                    row("stgenval") = Val(row("stgenval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                End If


                            End If
                        End If
                        ' SC rows follow the same unconditional rule as ST, valued by nett.
                        If dtStkTrans.Rows(p).Item("Trntype") = "SC" Then
                            If area = "" Or UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                If quantityOnlyReport = True Then
                                    row("scgenqty") = Val(row("scgenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                Else
                                    row("scgenval") = Val(row("scgenval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                End If
                            End If
                        End If
                        ' For KM rows the quantity goes into ktgenqty, and only for rows entered
                        ' since the boundary.
                        If dtStkTrans.Rows(p).Item("Trntype") = "KM" Then
                            If area = "" Or UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                If dtStkTrans.Rows(p).Item("UID") >= baseDay Then
                                    If quantityOnlyReport = True Then
                                        row("ktgenqty") = Val(row("ktgenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("ktgenval") = Val(row("ktgenval") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "") * Val(dtStkTrans.Rows(p).Item("cost") & "")
                                    End If
                                End If
                            End If
                        End If

                        ' Movements between areas count only when one area is selected, and they
                        ' all feed the btgenqty and btval columns: movements out of the area
                        ' subtract and movements into it add.
                        If area > "" Then
                            ' For CG, a movement out of the area subtracts. A movement into it
                            ' adds only when EnteredFrom is not GI. For example with area "B", a
                            ' CG of supp 4 from "A" to "B" adds 4.
                            If dtStkTrans.Rows(p).Item("Trntype") = "CG" Then
                                If UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                    If quantityOnlyReport = True Then
                                        row("btgenqty") = Val(row("btgenqty") & "") - Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("btval") = Val(row("btval") & "") - Val(dtStkTrans.Rows(p).Item("nett") & "")
                                    End If
                                End If
                                If UCase(dtStkTrans.Rows(p).Item("ToArea") & "") = UCase(area & "") And Not Trim(dtStkTrans.Rows(p).Item("EnteredFrom") & "") = "GI" Then
                                    If quantityOnlyReport = True Then
                                        row("btgenqty") = Val(row("btgenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("btval") = Val(row("btval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                    End If
                                End If
                            End If
                            ' A CT into the selected area adds to the movement bucket; a CT out of
                            ' it is not counted.
                            If dtStkTrans.Rows(p).Item("Trntype") = "CT" Then
                                If UCase(dtStkTrans.Rows(p).Item("ToArea") & "") = UCase(area & "") Then
                                    If quantityOnlyReport = True Then
                                        row("btgenqty") = Val(row("btgenqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("btval") = Val(row("btval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                    End If
                                End If
                            End If
                            ' A BT out of the area subtracts, unless its status begins with "R".
                            If dtStkTrans.Rows(p).Item("Trntype") = "BT" And Not Mid(Trim(dtStkTrans.Rows(p).Item("Status") & ""), 1, 1) = "R" Then
                                If UCase(dtStkTrans.Rows(p).Item("FromArea") & "") = UCase(area & "") Then
                                    If quantityOnlyReport = True Then
                                        row("btgenqty") = Val(row("btgenqty") & "") - Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("btval") = Val(row("btval") & "") - Val(dtStkTrans.Rows(p).Item("nett") & "")
                                    End If
                                End If
                            End If

                            ' A BF into the area puts its quantity into producttiqty, but its
                            ' value into btval.
                            If dtStkTrans.Rows(p).Item("Trntype") = "BF" Then
                                If UCase(dtStkTrans.Rows(p).Item("ToArea") & "") = UCase(area & "") Then
                                    If quantityOnlyReport = True Then
                                        row("producttiqty") = Val(row("producttiqty") & "") + Val(dtStkTrans.Rows(p).Item("supp") & "")
                                    Else
                                        row("btval") = Val(row("btval") & "") + Val(dtStkTrans.Rows(p).Item("nett") & "")
                                    End If
                                End If
                            End If


                        End If
                    Else
                        Dim dummy As String = "dummy"
                    End If
                End If
            Next
            ' Variance for each row is opening minus IE gen, plus IE zero, GI gen and GI
            ' suspended, minus GI zero, plus the kt, st, sc and bt terms, minus closing. For
            ' example opening 100, iegen 40, gigen 30 and closing 90 give 100-40+30-90 = 0.
            For p = 0 To dtProduct.Rows.Count - 1
                With dtProduct.Rows(p)
                    ' With an area selected, the consignment opening and in-stock columns
                    ' (prodcsgn...) replace the whole-product ones.
                    If area > "" Then
                        If quantityOnlyReport = True Then
                            .Item("varianceqty") = Val(.Item("prodcsgnopenqty") & "") - Val(.Item("iegenqty") & "") + Val(.Item("iezeroqty") & "") + Val(.Item("gigenqty") & "") + Val(.Item("gisuspendedqty") & "") - Val(.Item("gizeroqty") & "") + Val(.Item("ktgenqty") & "") + Val(.Item("stgenqty") & "") + Val(.Item("scgenqty") & "") + Val(.Item("btgenqty") & "") - Val(.Item("prodcsgninstkqty") & "")
                        Else
                            .Item("varianceval") = Val(.Item("prodcsgnopenval") & "") - Val(.Item("iegenval") & "") + Val(.Item("iezeroval") & "") + Val(.Item("gigenval") & "") + Val(.Item("gisuspendedval") & "") - Val(.Item("gizeroval") & "") + Val(.Item("ktgenval") & "") + Val(.Item("stgenval") & "") + Val(.Item("scgenval") & "") + Val(.Item("btval") & "") - Val(.Item("prodcsgninstkval") & "")
                        End If
                    Else
                        If quantityOnlyReport = True Then
                            .Item("varianceqty") = Val(.Item("productopenqty") & "") - Val(.Item("iegenqty") & "") + Val(.Item("iezeroqty") & "") + Val(.Item("gigenqty") & "") + Val(.Item("gisuspendedqty") & "") - Val(.Item("gizeroqty") & "") + Val(.Item("ktgenqty") & "") + Val(.Item("stgenqty") & "") + Val(.Item("scgenqty") & "") + Val(.Item("btgenqty") & "") - Val(.Item("productinstkqty") & "")
                        Else
                            .Item("varianceval") = Val(.Item("productopenval") & "") - Val(.Item("iegenval") & "") + Val(.Item("iezeroval") & "") + Val(.Item("gigenval") & "") + Val(.Item("gisuspendedval") & "") - Val(.Item("gizeroval") & "") + Val(.Item("ktgenval") & "") + Val(.Item("stgenval") & "") + Val(.Item("scgenval") & "") + Val(.Item("btval") & "") - Val(.Item("productinstkval") & "")
                            ' In the non-area value variance only, anything within a cent of zero
                            ' is set to 0; for example -0.004 becomes 0, so rounding residue is
                            ' not kept by the variance filter.
                            If Val(.Item("varianceval") & "") > -0.01 And Val(.Item("varianceval") & "") < 0.01 Then .Item("varianceval") = 0
                        End If
                    End If
                End With
            Next

            ' Setting the primary key earlier forced AllowDBNull off on the key column. Dropping
            ' the key does not undo that, so the next line allows nulls in that column again.
            dtProduct.PrimaryKey = Nothing

            dtProduct.Columns(grpfld).AllowDBNull = True

            ' A "var" report keeps only rows with a non-zero variance, checking the qty or value
            ' column to match the mode. ToTable returns a new table, so dtProduct now refers to
            ' the filtered copy.
            If valueOnlyReport = True Then
                Dim view1 As DataView
                view1 = New DataView

                view1.Table = dtProduct
                If quantityOnlyReport = True Then
                    view1.RowFilter = "varianceqty<>0 "
                Else
                    view1.RowFilter = "varianceval<>0 "
                End If
                dtProduct = view1.ToTable
            End If

            rtnTable = dtProduct

        Catch ex As Exception
            ' On failure the partly filled dtProduct comes back with a "!"-prefixed TableName that
            ' carries the message.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct
        End Try
        Return rtnTable


    End Function

    ''' <summary>
    ''' Splits a dotted field name, strips any square brackets from each part and wraps each part in
    ''' brackets. For example "product.cat" becomes "[product].[cat]", and "[a]" stays "[a]" rather
    ''' than becoming "[[a]]".
    ''' </summary>
    Private Function QuoteFieldName(ByVal fieldName As String) As String
        Dim parts() As String = fieldName.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = "[" & parts(i).Replace("[", "").Replace("]", "") & "]"
        Next
        Return String.Join(".", parts)
    End Function

End Class
