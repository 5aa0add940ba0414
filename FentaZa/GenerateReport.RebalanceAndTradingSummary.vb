Option Compare Text
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.Handlers
Imports System.IO.Path
Imports System.IO.File
Imports System.Math
Imports System.Web.Configuration
Imports GemBox.Spreadsheet
Imports GemBox.Spreadsheet.Drawing
Imports Microsoft
Imports Microsoft.Reporting
Imports Microsoft.Reporting.WebForms
Imports System.Web.UI.Page
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class GenerateReport

    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Inside calc24mthReport this field is shadowed by the parameter of the same name, so that
    ''' method works only on the DataSet passed to it.
    ''' </summary>
    Dim dsRpt As New DataSet
    Dim rw_details, rw_grp1, rw_grp2, rw_summ1, rw_summ2 As Boolean

    ''' <summary>
    ''' Rebuilds each supplier's aged prior balance as at dxDate. The Prior columns are cleared,
    ''' then unpaid GI invoices are added into calendar-month buckets by due date, then SP payments
    ''' are added by apply date. The same table is returned with its values changed. dxDate is
    ''' converted to a Date implicitly, so a string that cannot be parsed throws before the Try.
    ''' </summary>
    Public Function RebalanceSuppliers(ByVal dxDate As String, ByVal dbLocation As String,
                                       ByVal dtSupplier As Data.DataTable) As Data.DataTable
        'calculate prior balance for suppliers 
        Dim xDate As Date = dxDate
        Try
            ''REBALANCE SUPPLIER BALANCE 
            For j As Integer = 0 To dtSupplier.Rows.Count - 1
                ' The buckets are rebuilt from zero, so a second call on the same table replaces
                ' the figures instead of adding to them.
                dtSupplier.Rows(j)("PriorCurrent") = 0
                dtSupplier.Rows(j)("PriorThirtyDays") = 0
                dtSupplier.Rows(j)("PriorSixtyDays") = 0
                dtSupplier.Rows(j)("PriorNinetyDays") = 0
                dtSupplier.Rows(j)("PriorPaid") = 0
                dtSupplier.Rows(j)("PriorTotal") = 0
            Next
            'RELOOP MONTH
            Dim pKey(1) As DataColumn
            ' Rows.Find below needs this key. A duplicate or null SuppCode makes this assignment
            ' throw, which reaches the Catch after the Prior columns have already been zeroed.
            pKey(0) = dtSupplier.Columns("SuppCode")
            dtSupplier.PrimaryKey = pKey

            Dim sSql As String
            Dim dtP As New Data.DataTable
            ' The query uses Jet-style syntax: a * wildcard in Like and #date# literals. Invoices
            ' due after xDate are never fetched, so no bucket receives future amounts.
            sSql = "Select id,suppcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans where (ID like 'GI*' ) "
            sSql = sSql & "and (UnPaid is not null and Unpaid<>0) and DueDate <=#" & Format(xDate, "dd/MMM/yyyy") & "#"
            dtP = NetObj.GetPBSData(sSql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            Dim supplier As String
            Dim sysY2M, duedateY2M As Integer
            ' Months are counted as year*12+month so that month differences carry correctly across
            ' a year end. With xDate in March of year Y the index is Y*12+3. A due date in January
            ' of Y gives Y*12+1, which is two less and goes to PriorSixtyDays. A due date in
            ' December of Y-1 gives Y*12, which is three less and goes to PriorNinetyDays.
            sysY2M = Year(xDate) * 12 + Month(xDate)
            For r = 0 To dtP.Rows.Count - 1
                ' Rows flagged DontPost or Suspended add nothing to any bucket.
                If dtP.Rows(r)("DontPost") = False And _
                    dtP.Rows(r)("Suspended") = False Then
                    duedateY2M = Year(dtP.Rows(r)("DueDate")) * 12 + Month(dtP.Rows(r)("DueDate"))
                    supplier = dtP.Rows(r)("BillTo") & ""
                    ' The invoice's BillTo is matched against the SuppCode key. Invoices for
                    ' suppliers not in dtSupplier are skipped.
                    Dim dr As DataRow = dtSupplier.Rows.Find(supplier)
                    If Not IsNothing(dr) Then
                        ' Ageing is by calendar month, not by day count: any due date in the same
                        ' month as xDate is current, whatever its day. PriorTotal is recomputed
                        ' after every row, so it always equals the sum of the four buckets.
                        If duedateY2M = sysY2M Then
                            dr("PriorCurrent") = Val(dr("PriorCurrent") & "") + Val(dtP.Rows(r)("UnPaid") & "")
                        End If
                        If duedateY2M = sysY2M - 1 Then
                            dr("PriorThirtyDays") = Val(dr("PriorThirtyDays") & "") + Val(dtP.Rows(r)("UnPaid") & "")
                        End If
                        If duedateY2M = sysY2M - 2 Then
                            dr("PriorSixtyDays") = Val(dr("PriorSixtyDays") & "") + Val(dtP.Rows(r)("UnPaid") & "")
                        End If
                        ' Everything three or more months old collects here, so no invoice fetched
                        ' by the query is left unbucketed.
                        If duedateY2M <= sysY2M - 3 Then
                            dr("PriorNinetyDays") = Val(dr("PriorNinetyDays") & "") + Val(dtP.Rows(r)("UnPaid") & "")
                        End If
                        'calculate total 
                        dr("PriorTotal") = Val(dr("PriorCurrent") & "") + Val(dr("PriorThirtyDays") & "") + _
                                            Val(dr("PriorSixtyDays") & "") + Val(dr("PriorNinetyDays") & "")
                    End If
                End If
            Next

            ' This selects SP payments recorded after xDate but applied on or before it.
            sSql = "Select * from InvPmt where Reference Like 'SP*' "
            sSql = sSql & " and (TrnDate >#" & Format(xDate, "dd/MMM/yyyy") & "#"
            sSql = sSql & " and ApplyDate <=#" & Format(xDate, "dd/MMM/yyyy") & "#)"
            sSql = sSql & " order by TrnDate"
            Dim dtS, dt As New Data.DataTable
            dtS = NetObj.GetPBSData(sSql, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            For j = 0 To dtS.Rows.Count - 1
                ' Payments are bucketed by the month of ApplyDate, using the same month index as
                ' the invoices. Their CustSupp value is matched against SuppCode.
                Dim applyY2M As Integer = Year(dtS.Rows(j)("ApplyDate")) * 12 + Month(dtS.Rows(j)("ApplyDate"))
                sysY2M = Year(xDate) * 12 + Month(xDate)
                supplier = dtS.Rows(j)("CustSupp") & ""
                Dim dr As DataRow = dtSupplier.Rows.Find(supplier)
                If Not IsNothing(dr) Then
                    If applyY2M = sysY2M Then
                        dr("PriorCurrent") = Val(dr("PriorCurrent") & "") + Val(dtS.Rows(j)("Amount") & "")
                    End If
                    If applyY2M = sysY2M - 1 Then
                        dr("PriorThirtyDays") = Val(dr("PriorThirtyDays") & "") + Val(dtS.Rows(j)("Amount") & "")
                    End If
                    If applyY2M = sysY2M - 2 Then
                        dr("PriorSixtyDays") = Val(dr("PriorSixtyDays") & "") + Val(dtS.Rows(j)("Amount") & "")
                    End If
                    If applyY2M <= sysY2M - 3 Then
                        dr("PriorNinetyDays") = Val(dr("PriorNinetyDays") & "") + Val(dtS.Rows(j)("Amount") & "")
                    End If
                    ' PriorPaid keeps a running sum of these payment amounts but is not part of
                    ' PriorTotal.
                    dr("PriorPaid") = Val(dr("PriorPaid") & "") + Val(dtS.Rows(j)("Amount") & "")
                    'calculate total 
                    dr("PriorTotal") = Val(dr("PriorCurrent") & "") + Val(dr("PriorThirtyDays") & "") + _
                                        Val(dr("PriorSixtyDays") & "") + Val(dr("PriorNinetyDays") & "")
                End If

            Next
            RebalanceSuppliers = dtSupplier
        Catch ex As Exception
            ' On failure the table is still returned, with its name set to "!" followed by the
            ' error message, and with whatever partial values were written.
            dtSupplier.TableName = "!" & ex.Message
            RebalanceSuppliers = dtSupplier
        End Try
    End Function

    ''' <summary>
    ''' Adds derived summary values to dtPBO in place. Which values depends on tbl: product applies
    ''' the consignment adjustment, stktrans splits stock values by transaction type, and pbstrans
    ''' adds day, month and financial-year columns. Any other tbl returns the table unchanged. The
    ''' stktrans and pbstrans branches add columns, so a second call on the same table throws
    ''' DuplicateNameException and returns through the error path.
    ''' </summary>
    Public Function CalcTradingSummary(ByVal dbLocation As String, ByVal dtPBO As Data.DataTable, _
                                       ByVal sysDate As Date, tbl As String, CsgnWH As String) As Data.DataTable
        Dim i As Integer
        Dim r As DataRow

        ' Converting to a short date string and back drops the time part, so the DueDate equality
        ' test below compares whole days.
        sysDate = sysDate.ToShortDateString
        Try
            If tbl = "product" Then
                ' With no consignment warehouse given, the total is just the product value.
                If CsgnWH = "" Then
                    If dtPBO.Rows.Count > 0 Then
                        dtPBO.Rows(0)("totalvalue") = Val(dtPBO.Rows(0)("prodvalue") & "")
                    End If
                Else
                    'adjust consignment
                    'get consign stock value at a CSGN warehouse 
                    'value to deduct from prod the different of deduction at product is CSGN stock

                    Dim dt As New Data.DataTable
                    Dim sSql As String
                    ' Single quotes in the warehouse name are doubled so that the name stays
                    ' inside the SQL string literal.
                    sSql = "select sum(prodcsgn.instkval) as csgnvalue from prodcsgn where prodcsgn.area = '" & Strings.Replace(CsgnWH, "'", "''") & "'"
                    dt = NetObj.GetPBSData(sSql, "ProdCsgn", dbLocation, "", 0, False, "", "", False, "").Tables(0)
                    ' The first row is rewritten from the warehouse sum. For example, prodvalue
                    ' 1000 and a warehouse sum of 300 give csgnvalue 700 and prodvalue 300, so
                    ' totalvalue 1000 equals the original prodvalue. If the sum is null, Val gives
                    ' 0, so csgnvalue takes the whole value and prodvalue becomes 0.
                    If dt.Rows.Count > 0 Then
                        'adjust into csgnvalue and prodvalue
                        dtPBO.Rows(0)("csgnvalue") = Val(dtPBO.Rows(0)("prodvalue") & "") - Val(dt.Rows(0)("csgnvalue") & "")
                        dtPBO.Rows(0)("prodvalue") = Val(dt.Rows(0)("csgnvalue") & "")
                        dtPBO.Rows(0)("totalvalue") = Val(dtPBO.Rows(0)("csgnvalue") & "") + Val(dtPBO.Rows(0)("prodvalue") & "")
                    End If
                End If
            End If
            If tbl = "stktrans" Then
                dtPBO.Columns.Add("coval", Type.GetType("System.Double"))
                dtPBO.Columns.Add("soval", Type.GetType("System.Double"))
                dtPBO.Columns.Add("boval", Type.GetType("System.Double"))
                i = 0
                For i = 0 To dtPBO.Rows.Count - 1
                    r = dtPBO.Rows(i)
                    ' Under Option Compare Text this comparison ignores case. Rows of any other
                    ' type leave coval and soval null.
                    If r("trntype") = "CO" Then
                        r("coval") = Val(r("stknett") & "")
                    ElseIf r("trntype") = "SO" Then
                        r("soval") = Val(r("stknett") & "")
                    End If
                Next
            End If
            ' The existing parts and subtotal columns are recalculated for every row, and each row
            ' is then copied into the day or month columns where it matches sysDate.
            If tbl = "pbstrans" Then
                dtPBO.Columns.Add("dparts", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mparts", Type.GetType("System.Double"))
                dtPBO.Columns.Add("yparts", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dlabour", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mlabour", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ylabour", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dfreight", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mfreight", Type.GetType("System.Double"))
                dtPBO.Columns.Add("yfreight", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dsubtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("msubtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ysubtotal", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dgst", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mgst", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ygst", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mtotal", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ytotal", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dprofit", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mprofit", Type.GetType("System.Double"))
                dtPBO.Columns.Add("yprofit", Type.GetType("System.Double"))

                dtPBO.Columns.Add("dcogs", Type.GetType("System.Double"))
                dtPBO.Columns.Add("mcogs", Type.GetType("System.Double"))
                dtPBO.Columns.Add("ycogs", Type.GetType("System.Double"))
                dtPBO.Columns.Add("fyear", Type.GetType("System.String"))
                dtPBO.Columns.Add("sysdate", Type.GetType("System.DateTime"))

                Dim j As Integer = 0
                For j = 0 To dtPBO.Rows.Count - 1
                    r = dtPBO.Rows(j)
                    r("sysdate") = sysDate
                    ' For example, total 1150, gst 150, freight 50 and labour 200 give parts 750
                    ' and subtotal 950.
                    r("parts") = Val(r("total") & "") - Val(r("gst") & "") - Val(r("freight") & "") - Val(r("labour") & "")
                    r("subtotal") = Val(r("parts") & "") + Val(r("labour") & "")
                    ' A row counts for the day only when DueDate equals sysDate exactly, and
                    ' sysDate has no time part.
                    If r("DueDate") = sysDate Then
                        r("dparts") = Val(r("parts") & "")
                        r("dlabour") = Val(r("labour") & "")
                        r("dfreight") = Val(r("freight") & "")
                        r("dsubtotal") = Val(r("subtotal") & "")
                        r("dgst") = Val(r("gst") & "")
                        r("dtotal") = Val(r("total") & "")
                        r("dprofit") = Val(r("profit") & "")
                        r("dcogs") = Val(r("cogs") & "")
                    End If
                    ' A row counts for the month when its dtemth and dteyr fields match the month
                    ' and year of sysDate.
                    If r("dtemth") = Month(sysDate) And r("dteyr") = Year(sysDate) Then
                        r("mparts") = Val(r("parts") & "")
                        r("mlabour") = Val(r("labour") & "")
                        r("mfreight") = Val(r("freight") & "")
                        r("msubtotal") = Val(r("subtotal") & "")
                        r("mgst") = Val(r("gst") & "")
                        r("mtotal") = Val(r("total") & "")
                        r("mprofit") = Val(r("profit") & "")
                        r("mcogs") = Val(r("cogs") & "")
                    End If

                    ' fyear is set from isFinYear and then isPriorFinYear. If both return True, LY
                    ' wins because it is assigned last. If neither does, fyear stays null.
                    If isFinYear(r("dtemth"), r("dteyr"), sysDate) Then
                        r("fyear") = "TY"
                    End If
                    If isPriorFinYear(r("dtemth"), r("dteyr"), sysDate) Then
                        r("fyear") = "LY"
                    End If
                Next
            End If
            CalcTradingSummary = dtPBO
        Catch ex As Exception
            dtPBO.TableName = "!" & ex.Message
            CalcTradingSummary = dtPBO
        End Try
    End Function

    ''' <summary>
    ''' Adds twelve monthly value columns to the Pbstrans table. Each row's chosen value is put into
    ''' the single column that matches how many calendar months its due date lies before the info
    ''' table's pbsdate. The DataSet is changed in place and returned.
    ''' </summary>
    Public Function calc24mthReport(ByVal dsRpt As DataSet, ByVal rptFile As String) As DataSet
        Try
            '0 checking lists '
            dsRpt.Tables("Pbstrans").Columns.Add("m1", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m2", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m3", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m4", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m5", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m6", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m7", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m8", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m9", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m10", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m11", Type.GetType("System.Double"))
            dsRpt.Tables("Pbstrans").Columns.Add("m12", Type.GetType("System.Double"))

            ' Formatting and then converting back to a Date drops any time part of pbsdate.
            Dim sysDate As Date = Format(dsRpt.Tables("info").Rows(0)("pbsdate"), "dd/MMM/yyyy")
            Dim useField As String = "supp" 'default
            ' The value summed depends on the report file name: 12s.rdl uses nett, 12p.rdl uses
            ' profit, and any other name uses supp.
            If InStr(LCase(rptFile), "12s.rdl") > 0 Then useField = "nett"
            If InStr(LCase(rptFile), "12p.rdl") > 0 Then useField = "profit"

            For i = 0 To dsRpt.Tables("Pbstrans").Rows.Count - 1
                Dim r As DataRow = dsRpt.Tables("Pbstrans").Rows(i)
                Dim duedate As Date = Format(r("duedate"), "dd/MMM/yyyy")
                Dim useValue As Double = Val(r(useField) & "")
                ' DateDiff by month counts month boundaries crossed, not elapsed days. A due date
                ' on the last day of the previous month therefore gives 1, and a due date earlier
                ' in the same month gives 0.
                Dim month_diff As Double = DateDiff(DateInterval.Month, duedate, sysDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                'clear mth 
                r("m1") = 0
                r("m2") = 0
                r("m3") = 0
                r("m4") = 0
                r("m5") = 0
                r("m6") = 0
                r("m7") = 0
                r("m8") = 0
                r("m9") = 0
                r("m10") = 0
                r("m11") = 0
                r("m12") = 0
                '12 mth
                Select Case month_diff
                    Case 11 '12 back
                        r("m1") = Val(r("m1") & "") + useValue
                    Case 10
                        r("m2") = Val(r("m2") & "") + useValue
                    Case 9
                        r("m3") = Val(r("m3") & "") + useValue
                    Case 8
                        r("m4") = Val(r("m4") & "") + useValue
                    Case 7
                        r("m5") = Val(r("m5") & "") + useValue
                    Case 6
                        r("m6") = Val(r("m6") & "") + useValue
                    Case 5
                        r("m7") = Val(r("m7") & "") + useValue
                    Case 4
                        r("m8") = Val(r("m8") & "") + useValue
                    Case 3
                        r("m9") = Val(r("m9") & "") + useValue
                    Case 2
                        r("m10") = Val(r("m10") & "") + useValue
                    Case 1
                        r("m11") = Val(r("m11") & "") + useValue
                    Case 0
                        r("m12") = Val(r("m12") & "") + useValue
                End Select
            Next
            calc24mthReport = dsRpt
        Catch ex As Exception
            ' The error message is placed on the first table's name, which need not be Pbstrans.
            dsRpt.Tables(0).TableName = "!" & ex.Message
            calc24mthReport = dsRpt
        End Try
    End Function

End Class
