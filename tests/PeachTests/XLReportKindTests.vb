' XLReport.aspx default requests whose report name (or rptExtraOptions) picks GenerateXLData's report-specific step, as XLSX.
<Collection("sites")>
Public Class XLReportKindTests
    ''' <summary>
    ''' The shared TestCompany fixture, used for its site URL, root folder and added companies.
    ''' </summary>
    Private ReadOnly co As TestCompany

    Public Sub New(co As TestCompany)
        Me.co = co
    End Sub

    ' A company of their own (business date 15/03/2024, their own GLInfo), so other tests' rows don't move the totals.
    Private Shared own As String
    ''' <summary>
    ''' The first access adds the XKIND company, and the shared field keeps it for every later
    ''' instance and test in the class.
    ''' </summary>
    Private ReadOnly Property Folder As String
        Get
            If own Is Nothing Then own = co.AddCompany("XKIND")
            Return own
        End Get
    End Property
    ''' <summary>
    ''' Every test's rows go into this one pbs.mdb, so each test uses its own code prefix (XKR, XKC,
    ''' XKS, …) and filters on it.
    ''' </summary>
    Private ReadOnly Property Pbs As String
        Get
            Return Path.Combine(Folder, "pbs.mdb")
        End Get
    End Property

    ' Defines report rptName from cols ("field|text|total|formula"), adds rows with sql, requests it and returns the XLSX text.
    Private Function Report(rptName As String, cols As String(), sql As String, where As String, Optional grp As String = "", Optional summ As Boolean = False,
                            Optional opts As String = "", Optional order As String = "") As String
        ' Column definitions live in the shared report database under FentaZa/reports, keyed by
        ' report name.
        Dim rpt = Path.Combine(co.Root, "FentaZa", "reports", "peachrpt.mdb")
        ' rptName is "kind|name|" and its second field is the report name, so "P|XK Ranking|"
        ' defines columns for "XK Ranking".
        Dim name = rptName.Split("|")(1)
        ' Old columns for the name are deleted first, so a second call with the same name replaces
        ' them. ColOrder counts from 1, and a column string "field|text|total|formula" fills the
        ' four fields, with Total defaulting to 0 and Formula to empty. For example,
        ' "@iegenval|Sales|1|" gives Field @iegenval, Text Sales, Total 1 and Formula "".
        TestCompany.Sql(rpt, "delete from RptCols where RptName = '" & name & "'; insert into RptCols (RptName, ColOrder, Field, Text, Total, Formula) values " &
                        String.Join(", ", cols.Select(Function(c, i) String.Format("('{0}', {1}, '{2}', '{3}', {4}, '{5}')", name, i + 1, c.Split("|")(0), c.Split("|")(1), If(c.Split("|").Length > 2, c.Split("|")(2), "0"), If(c.Split("|").Length > 3, c.Split("|")(3), "")))) & ";")
        ' The company row and pin code are added only when missing, so repeated calls leave one of
        ' each. The caller's rows are added after them.
        TestCompany.Sql(Pbs, "insert into Info (Name, PbsDate) select 'Test Company', '2024-03-15 00:00:00' where not exists (select * from Info); " &
                        "insert into UserList (Field, Value) select 'option_reportpincode', '1234' where not exists (select * from UserList where Field = 'option_reportpincode'); " & sql)
        ' The key is "@", the first 20 characters of the company name, "@", then the pin code, all
        ' read back from the database. With the rows above, that starts "@Test Company@".
        Dim key = "@" & Left(TestCompany.Sql(Pbs, "select Name from Info limit 1").Trim(), 20) & "@" & TestCompany.Sql(Pbs, "select Value from UserList where Field = 'option_reportpincode' limit 1").Trim()
        ' Eighteen "~"-separated values: position 1 is rptName, 2 the where clause, 3 the company
        ' folder, 5 the grouping field, 7 the summary flag, 9 the extra options, 16 the key and 17
        ' the sort order. The rest stay fixed.
        Dim q = String.Join("~", {"False", rptName, where, Folder, "2", grp, "", summ.ToString(), "false", opts, "false", "false", "false", "false", "false", "", key, order})
        ' The joined request goes through TestCompany.NumericX as the x parameter. The download is
        ' the XLSX file itself.
        Dim b = New WebClient().DownloadData(co.Url & "/peachonline/XLReport.aspx?x=" & TestCompany.NumericX(q))
        Return TestCompany.XlsxText(b)
    End Function

    ''' <summary>
    ''' Each fragment must appear in the sheet text. Fragments such as "&gt;20&lt;" match a cell
    ''' whose whole value is 20, not one containing 20.
    ''' </summary>
    Private Shared Sub Has(text As String, ParamArray parts As String())
        For Each s In parts
            Assert.Contains(s, text)
        Next
    End Sub

    ' Every bucket column of the product reconciliation.
    Private Shared ReadOnly ProductReconciliationColumns As String() = {"product.part|Part", "product.zerostock|Zero", "product.openval|Open|1", "@iegenval|Sales|1|", "@gigenval|Goods In|1|",
        "@iedatedval|IE Dated|0|", "@iepriorval|IE Prior|0|", "@iefwdval|IE Fwd|0|", "@iezeroval|IE Zero|0|", "@gisuspendedval|GI Susp|0|", "@gizeroval|GI Zero|0|",
        "@gidatedval|GI Dated|0|", "@gipriorval|GI Prior|0|", "@gifwdval|GI Fwd|0|", "@stgenval|ST|0|", "@scgenval|SC|0|", "@ktgenval|KT|0|", "@btval|BT|0|",
        "product.instkval|Closing|1", "@varianceval|Variance|1|"}

    <Fact>
    Public Sub ProductReconciliation()
        ' XKR-A sells 2 at cost 10 (20 in Sales) and has a KM row of 2 at cost 4 (8). XKR-B
        ' receives 3 at cost 5 (15).
        Dim t = Report("P|XK Product Reconciliation|", ProductReconciliationColumns,
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); " &
                       "insert into Product (Part, Descr, OpenVal, InStkVal) values ('XKR-A', 'Recon A', 100, 88), ('XKR-B', 'Recon B', 50, 70); " &
                       "insert into Pbstrans (ID, TrnType, DueDate, Suspended) values ('XKRI1', 'IE', '2024-03-05 00:00:00', 0), ('XKRG1', 'GI', '2024-03-06 00:00:00', 0); " &
                       "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Nett) values ('XKRI1', 'IE', 'XKR-A', '2024-03-05 00:00:00', 2, 10, 30), " &
                       "('XKRG1', 'GI', 'XKR-B', '2024-03-06 00:00:00', 3, 5, 15), ('XKRK1', 'KM', 'XKR-A', '2024-03-07 00:00:00', 2, 4, 0);",
                       "where product.part like 'XKR*'", order:="Part_|Ascending")
        ' Report totals: opening 150 (100 + 50), closing 158 (88 + 70), and a variance of −5
        ' across both parts.
        Has(t, "XKR-A", "XKR-B", ">20<", ">15<", ">8<", "Report Total", ">150<", ">158<", ">-5<")
    End Sub
    ' A part held in three areas gives three rows with one key; each later row gets its own dotted key.
    <Fact>
    Public Sub ProductReconciliationRepeatedPart()
        ' Adding a ProdCsgn column gives XJR-A one row per area. Each row carries the part's
        ' opening 20, so the opening total is 60.
        Dim t = Report("P|XK Product Reconciliation Areas|", ProductReconciliationColumns.Concat({"prodcsgn.area|Area"}).ToArray(),
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); insert into Product (Part, Descr, OpenVal, InStkVal) values ('XJR-A', 'Areas A', 20, 20); " &
                       "insert into ProdCsgn (Part, Area) values ('XJR-A', 'XJR1'), ('XJR-A', 'XJR2'), ('XJR-A', 'XJR3');",
                       "where product.part like 'XJR*'", order:="Part_|Ascending")
        Has(t, "XJR1", "XJR2", "XJR3", ">60<")
    End Sub
    ' With area= the area's ProdCsgn opening and closing stand in, and movements out of the area (a BT here) count.
    <Fact>
    Public Sub ProductReconciliationArea()
        ' The opening of 100 and closing of 70 come from the area's ProdCsgn row. The transfer out
        ' carries nett 30.
        Dim t = Report("P|XK Product Reconciliation Area|", {"product.part|Part", "prodcsgn.openval|Open|1", "@iegenval|Sales|1|", "@iezeroval|IE Zero|0|", "@gigenval|Goods In|1|",
                       "@gisuspendedval|GI Susp|0|", "@gizeroval|GI Zero|0|", "@ktgenval|KT|0|", "@stgenval|ST|0|", "@scgenval|SC|0|", "@btval|BT|1|", "prodcsgn.instkval|Closing|1", "@varianceval|Variance|1|"},
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); " &
                       "insert into Product (Part, Descr) values ('XKQ-A', 'Area A'); insert into ProdCsgn (Part, Area, OpenVal, InStkVal) values ('XKQ-A', 'XKQA', 100, 70); " &
                       "insert into Stktrans (ID, TrnType, Part, FromArea, ToArea, DueDate, Supp, Nett) values ('XKQB1', 'BT', 'XKQ-A', 'XKQA', 'XKQB', '2024-03-08 00:00:00', 3, 30);",
                       "where product.part like 'XKQ*' and prodcsgn.area = 'XKQA'", opts:="area=XKQA")
        ' The transfer shows as −30 in the BT column.
        Has(t, "XKQ-A", ">100<", ">-30<", ">70<")
        ' No cell holds a positive 30, so a movement out of the area counts only as a reduction.
        Assert.DoesNotContain(">30<", t)
    End Sub
    ' Also as a summary grouped by a field that AddGrouping labels (customer.area): the step finds each bucket by the raw area.
    <Theory>
    <InlineData("XKC", "")>
    <InlineData("XKV", "customer.area")>
    Public Sub CustomerReconciliation(p As String, grp As String)
        ' Builds a summed calculated column whose field and heading are both the bucket name, e.g.
        ' "@variance|variance|1|".
        Dim f = Function(n As String) "@" & n & "|" & n & "|1|"
        ' Replace swaps the "XKC" prefix in codes, IDs and the area for p, so the two theory rows
        ' write separate customers. The grouped run's area is then XKV.
        Dim t = Report("C|XK Customer Reconciliation|", {"customer.custcode|Code", "customer.openbal|Open|1", f("invgenmtd"), f("invdatedmtd"), f("invpriormtd"), f("invfwdmtd"),
                       f("recgenmtd"), f("recdatedmtd"), f("custrcptprior"), f("cashsalemtd"), f("priorfwd"), f("fwddated"), "customer.total|Balance|1", f("variance")},
                       ("insert into Customer (CustCode, Name, Area, OpenBal, Total) values ('XKC1', 'Recon One', 'XKC', 100, 120), ('XKC2', 'Recon Two', 'XKC', 0, 45); " &
                       "insert into Pbstrans (ID, TrnType, CustCode, BillTo, PmtMethod, Date, DueDate, Total, Received) values " &
                       "('XKCI1', 'IE', 'XKC1', 'XKC1', '9', '2024-03-05 00:00:00', '2024-03-05 00:00:00', 50, 0), ('XKCR1', 'CR', 'XKC1', 'XKC1', '1', '2024-03-06 00:00:00', '2024-03-06 00:00:00', 0, 30), " &
                       "('XKCI2', 'IE', 'XKC2', 'XKC2', '9', '2024-03-07 00:00:00', '2024-03-07 00:00:00', 40, 0);").Replace("XKC", p),
                       "where customer.custcode like '" & p & "*'", grp, grp > "", order:="CustCode_|Ascending")
        ' Ungrouped, the second customer's row must appear; grouped by area, the area label p must
        ' appear. Opening 100 + invoices 90 (50 + 40) − receipt 30 = 160 against balances of 165
        ' (120 + 45), giving the variance of −5. grp > "" makes every grouped run a summary.
        Has(t, If(grp = "", p & "2", p), ">90<", ">30<", ">165<", ">-5<")
    End Sub

    <Fact>
    Public Sub SupplierReconciliation()
        Dim f = Function(n As String) "@" & n & "|" & n & "|1|"
        Dim t = Report("S|XK Supplier Reconciliation|", {"supplier.suppcode|Code", "supplier.openbal|Open|1", f("invgenmtd"), f("invdatedmtd"), f("invfwdmtd"), f("invpriormtd"),
                       f("recgenmtd"), f("recdatedmtd"), f("recpriormtd"), f("priorfwd"), f("fwddated"), "supplier.total|Balance|1", f("variance")},
                       "insert into Supplier (SuppCode, Name, OpenBal, Total) values ('XKS1', 'Supp One', 200, 240), ('XKS2', 'Supp Two', 0, 12); " &
                       "insert into Pbstrans (ID, TrnType, SuppCode, BillTo, Date, DueDate, Total, Received) values " &
                       "('XKSG1', 'GI', 'XKS1', 'XKS1', '2024-03-05 00:00:00', '2024-03-05 00:00:00', 60, 0), ('XKSP1', 'SP', 'XKS1', 'XKS1', '2024-03-06 00:00:00', '2024-03-06 00:00:00', 0, 20), " &
                       "('XKSG2', 'GI', 'XKS2', 'XKS2', '2024-03-07 00:00:00', '2024-03-07 00:00:00', 10, 0);",
                       "where supplier.suppcode like 'XKS*'", order:="SuppCode_|Ascending")
        ' Opening 200 + invoices 70 (60 + 10) − payment 20 = 250 against balances of 252 (240 +
        ' 12), giving −2.
        Has(t, "XKS1", "XKS2", ">70<", ">20<", ">252<", ">-2<")
    End Sub
    ' The GL reconciliations: one row per due date in the rptExtraOptions range, the ledger control account from GLInfo.
    Private Function GLRecon(kind As String, dateFld As String, cols As String, sql As String, month As String) As String
        Return Report("T|XK GL " & kind & " Reconciliation|", {dateFld & "|Date"}.Concat(cols.Split(" "c).Select(Function(n) "@" & n & "|" & n & "|1|")).ToArray(),
                      "insert into GLInfo (CustCtrl, DepositCtrl, StockCtrl, CredCtrl) select '1200', '1210', '1300', '2100' where not exists (select * from GLInfo); " & sql,
                      "where " & dateFld & " >= #01/" & month & "# and " & dateFld & " <= #28/" & month & "#", dateFld, True, "fromdate=01/" & month & ",todate=28/" & month)
    End Function

    <Fact>
    Public Sub GLCustomerReconciliation()
        ' Transactions total 160 (100 + 60), ledger account 1200 has debits of 150 (100 + 50), and
        ' the variance is 10. Each due date is its own row.
        Dim t = GLRecon("Customer", "pbstrans.duedate", "tsinvoices tsreceipts tsjournals tsnett GLInvoices GLReceipts GLJournals glnett glvariance",
                        "insert into Pbstrans (ID, TrnType, PmtMethod, DueDate, Total) values ('XKGC1', 'IE', '9', '2023-02-03 00:00:00', 100), ('XKGC2', 'IE', '9', '2023-02-04 00:00:00', 60); " &
                        "insert into GLTrn (GLCode, TrnType, Reference, DueDate, Debit) values ('1200', 'IE', 'Daily Sales', '2023-02-03 00:00:00', 100), ('1200', 'IE', 'Daily Sales', '2023-02-04 00:00:00', 50);", "Feb/2023")
        Has(t, ">3/02/2023", ">4/02/2023", ">160<", ">150<", ">10<")
    End Sub

    <Fact>
    Public Sub GLProductReconciliation()
        ' The expected 20, 15 and 5 agree with the GI's 30 less the sale's cost of 10 (5 × 2), the
        ' ledger's 25 debit less its 10 credit, and the difference between them.
        Dim t = GLRecon("Product", "stktrans.duedate", "tscogs tscogsns tsgi tsgins tsgisuspended glunposted tsst glcogs glcogsns glnegqtyvar glbi glgi glst gljnl tsnett glnetttrading glnettposting glvariance",
                        "insert into Product (Part, Descr) values ('XKG-A', 'GL Recon A'); insert into Pbstrans (ID, TrnType, DueDate) values ('XKGP1', 'IE', '2023-01-10 00:00:00'), ('XKGP2', 'GI', '2023-01-11 00:00:00'); " &
                        "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Nett) values ('XKGP1', 'IE', 'XKG-A', '2023-01-10 00:00:00', 5, 2, 0), ('XKGP2', 'GI', 'XKG-A', '2023-01-11 00:00:00', 3, 10, 30); " &
                        "insert into GLTrn (GLCode, TrnType, Reference, DueDate, Debit, Credit) values ('1300', 'GJ', 'Daily COGS', '2023-01-10 00:00:00', 0, 10), ('1300', 'CI', 'GI', '2023-01-11 00:00:00', 25, 0);", "Jan/2023")
        Has(t, ">10/01/2023", ">11/01/2023", ">20<", ">15<", ">5<")
    End Sub
    ' A GI stock row with no Pbstrans row (Suspended null) counts as not suspended.
    <Fact>
    Public Sub GLProductReconciliationStockRowWithoutTransaction()
        ' XKZG1 has stock lines but no Pbstrans row, yet its 3 × 10 = 30 must still be counted.
        Dim t = GLRecon("Product", "stktrans.duedate", "tscogs tscogsns tsgi tsgins tsgisuspended glunposted tsst glcogs glcogsns glnegqtyvar glbi glgi glst gljnl tsnett glnetttrading glnettposting glvariance",
                        "insert into Product (Part, Descr) values ('XKZ-A', 'GL Recon Z'); insert into Pbstrans (ID, TrnType, DueDate) values ('XKZP1', 'IE', '2023-04-10 00:00:00'); " &
                        "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Nett) values ('XKZP1', 'IE', 'XKZ-A', '2023-04-10 00:00:00', 5, 2, 0), ('XKZG1', 'GI', 'XKZ-A', '2023-04-11 00:00:00', 3, 10, 30);", "Apr/2023")
        Has(t, ">10/04/2023", ">11/04/2023", ">30<")
    End Sub

    <Fact>
    Public Sub GLSupplierReconciliation()
        ' Supplier invoices of 80 less payments of 30 give 50. Account 2100's 80 credit less its
        ' 25 debit gives 55, and the variance is −5.
        Dim t = GLRecon("Supplier", "pbstrans.duedate", "tsinvoices tsbatchinv tspayments glinvoices glpayments gljournals tsnett glnett glvariance",
                        "insert into Pbstrans (ID, TrnType, EnteredFrom, GLCode, DueDate, Total, Received) values ('XKGS1', 'GI', 'GI', '5000', '2022-12-05 00:00:00', 80, 0), ('XKGS2', 'SP', 'SP', '', '2022-12-06 00:00:00', 0, 30); " &
                        "insert into GLTrn (GLCode, TrnType, Reference, DueDate, Debit, Credit) values ('2100', 'CI', 'GI', '2022-12-05 00:00:00', 0, 80), ('2100', 'CP', 'SP', '2022-12-06 00:00:00', 25, 0);", "Dec/2022")
        Has(t, ">5/12/2022", ">6/12/2022", ">50<", ">55<", ">-5<")
    End Sub
    <Fact>
    Public Sub RebalanceCustomers()
        ' As at 31/01/2024: XKB1 shows 95, its 70 plus the 25 receipt entered after that date.
        ' XKB2 has 40 from December, and its February invoice of 33 appears only as invoiced
        ' since. 135 is 95 + 40.
        Dim t = Report("C|XK Customer Balances|", {"customer.custcode|Code", "customer.priorcurrent|Current|1", "customer.priorthirtydays|30 Days|1", "customer.priorsixtydays|60 Days|1",
                       "customer.priorninetydays|90 Days|1", "customer.priorpaid|Paid|1", "customer.priortotal|Total|1", "customer.priorinvoiced|Invoiced Since|1",
                       "@CustomerPriorApplied|Applied|1|", "@CustomerSinceApplied|Applied Since|1|"},
                       "insert into Customer (CustCode, Name) values ('XKB1', 'Bal One'), ('XKB2', 'Bal Two'); " &
                       "insert into Pbstrans (ID, TrnType, BillTo, PmtMethod, DueDate, Total, UnPaid) values ('IEXKB1', 'IE', 'XKB1', '9', '2024-01-10 00:00:00', 70, 70), " &
                       "('IEXKB2', 'IE', 'XKB2', '9', '2023-12-10 00:00:00', 40, 40), ('IEXKB3', 'IE', 'XKB2', '9', '2024-02-10 00:00:00', 33, 33); " &
                       "insert into InvPmt (Reference, CustSupp, TrnDate, ApplyDate, Amount) values ('CRXKB1', 'XKB1', '2024-02-05 00:00:00', '2024-01-20 00:00:00', 25);",
                       "where customer.custcode like 'XKB*'", opts:="asat=31/01/2024", order:="CustCode_|Ascending")
        Has(t, "XKB1", "XKB2", ">95<", ">40<", ">33<", ">25<", ">135<")
    End Sub

    <Fact>
    Public Sub RebalanceSuppliers()
        ' As at 31/01/2024: XKT1 shows 60 (50 + the 10 paid after the date), XKT2 20 from
        ' November, and 44 invoiced since. 80 is 60 + 20.
        Dim t = Report("S|XK Supplier Balances|", {"supplier.suppcode|Code", "supplier.priorcurrent|Current|1", "supplier.priorthirtydays|30 Days|1", "supplier.priorsixtydays|60 Days|1",
                       "supplier.priorninetydays|90 Days|1", "supplier.priorpaid|Paid|1", "supplier.priortotal|Total|1", "supplier.priorinvoiced|Invoiced Since|1",
                       "@SupplierPriorApplied|Applied|1|", "@SupplierSinceApplied|Applied Since|1|"},
                       "insert into Supplier (SuppCode, Name, PriorInvoiced) values ('XKT1', 'Bal Supp One', 0), ('XKT2', 'Bal Supp Two', 11); " &
                       "insert into Pbstrans (ID, TrnType, BillTo, DueDate, Total, UnPaid) values ('GIXKT1', 'GI', 'XKT1', '2024-01-05 00:00:00', 50, 50), " &
                       "('GIXKT2', 'GI', 'XKT2', '2023-11-05 00:00:00', 20, 20), ('GIXKT3', 'GI', 'XKT2', '2024-02-10 00:00:00', 44, 44); " &
                       "insert into InvPmt (Reference, CustSupp, TrnDate, ApplyDate, Amount) values ('SPXKT1', 'XKT1', '2024-02-03 00:00:00', '2024-01-15 00:00:00', 10);",
                       "where supplier.suppcode like 'XKT*'", opts:="asat=31/01/2024", order:="SuppCode_|Ascending")
        Has(t, "XKT1", "XKT2", ">60<", ">20<", ">44<", ">10<", ">80<")
    End Sub

    <Fact>
    Public Sub RebalanceProducts()
        ' Stock as at 29/02/2024 takes back later movements: XKP-A's 10 plus 2 sold afterwards
        ' gives 12, valued 12 × 5 = 60. XKP-B's 6 less 4 received afterwards gives 2, so the
        ' quantity total is 14.
        Dim t = Report("P|XK Stock Balances|", {"product.part|Part", "product.instkqty|In Stock|1", "product.avecost|Ave Cost", "product.fwdieqty|Sold Since|1", "product.fwdieval|Sold Value|1",
                       "product.fwdgiqty|Received Since|1", "product.fwdgival|Received Value|1", "product.closingqty|Qty as at|1", "product.closingval|Value as at|1"},
                       "insert into Product (Part, Descr, InStkQty, AveCost) values ('XKP-A', 'Bal A', 10, 5), ('XKP-B', 'Bal B', 6, 2); " &
                       "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Price) values ('XKPI1', 'IE', 'XKP-A', '2024-03-20 00:00:00', 2, 5, 9), ('XKPG1', 'GI', 'XKP-B', '2024-03-21 00:00:00', 4, 3, 3);",
                       "where product.part like 'XKP*'", opts:="asat=29/02/2024", order:="Part_|Ascending")
        Has(t, "XKP-A", "XKP-B", ">12<", ">60<", ">14<")
    End Sub
    ' Filtered by area: a finished transfer out of the area after the date comes back into its balance (10 + 4).
    <Fact>
    Public Sub RebalanceProductsInArea()
        ' The transfer has status F and is dated after the as-at date, so it shows as −4, and the
        ' area balance is 10 + 4 = 14 at an average cost of 5, giving 70.
        Dim t = Report("P|XK Area Stock Balances|", {"product.part|Part", "prodcsgn.instkqty|In Stock|1", "product.avecost|Ave Cost", "product.fwdieqty|Sold Since|1", "product.fwdieval|Sold Value|1",
                       "product.fwdgiqty|Received Since|1", "product.fwdgival|Received Value|1", "product.closingqty|Qty as at|1", "product.closingval|Value as at|1"},
                       "insert into Product (Part, Descr, AveCost) values ('XKW-A', 'Area Bal A', 5); insert into ProdCsgn (Part, Area, InStkQty) values ('XKW-A', 'XKWA', 10); " &
                       "insert into Stktrans (ID, TrnType, Part, FromArea, ToArea, Status, DueDate, Supp, Price) values ('XKWB1', 'BT', 'XKW-A', 'XKWA', 'XKWB', 'F', '2024-03-20 00:00:00', 4, 5);",
                       "where product.part like 'XKW*' and prodcsgn.area = 'XKWA'", opts:="asat=29/02/2024", order:="Part_|Ascending")
        Has(t, "XKW-A", ">-4<", ">14<", ">70<")
    End Sub
    ' A ledger report grouped by account type then account, each account's movements summed by its type's debit/credit side.
    Private Function Ledger(rptName As String, prefix As String, accounts As String, Optional opts As String = "") As String
        ' The flag after each type is its Debit side: 1 for expenses and assets, 0 for income,
        ' capital and liabilities.
        Dim types = {"Income|0", "Direct Expenses|1", "Overhead Expenses|1", "Capital & Reserves|0", "Current Assets|1", "Current Liabilities|0", "Non Current Assets|1", "Non Current Liabilities|0"}
        Dim sql = String.Concat(types.Select(Function(g) String.Format("insert into GLType (GLType, Debit) select '{0}', {1} where not exists (select * from GLType where GLType = '{0}'); ", g.Split("|")(0), g.Split("|")(1))))
        For Each a In accounts.Split(";"c)
            Dim f = a.Split("|")
            sql &= String.Format("insert into GLedger (GLCode, Name, Type) values ('{0}', 'Account {0}', '{1}'); insert into GLTrn (GLCode, TrnType, DueDate, Debit, Credit) values ('{0}', 'GJ', '2024-03-01 00:00:00', {2}, {3}); ", f(0), f(1), f(2), f(3))
        Next
        ' Summed, and signed by the type's side: a debit-side account reads debit − credit and a
        ' credit-side account reads credit − debit, so both show positive amounts.
        Dim amount = "|1|iif(gltype.debit, gltrn.debit - gltrn.credit, gltrn.credit - gltrn.debit)"
        Return Report("G|" & rptName & "|", If(opts = "", {"gledger.glcode|Code", "gledger.name|Account", "@amount|Amount" & amount},
                      {"gledger.type|Type", "@ly|Last Year" & amount, "@gply|LY %|0|", "gledger.glcode|Code", "gledger.name|Account", "@ytd|This Year" & amount, "@gpytd|YTD %|0|"}),
                      sql, "where gledger.glcode like '" & prefix & "*'", "gledger.type", opts:=opts)
    End Function

    <Fact>
    Public Sub ProfitAndLoss()
        ' Income totals 1200 (1000 + 200). Gross profit is 1200 − 400 = 800, and nett profit is
        ' 800 − 250 = 550.
        Dim t = Ledger("XK Profit and Loss", "XKL", "XKL4000|Income|0|1000;XKL4100|Income|0|200;XKL5000|Direct Expenses|400|0;XKL6000|Overhead Expenses|250|0")
        Has(t, "Total Income", ">1200<", "Gross Profit", ">800<", "Nett Profit", ">550<")
        ' Gross Profit must come earlier in the sheet text than the Income group's heading.
        Assert.True(t.IndexOf("Gross Profit") < t.IndexOf("Type: Income"))
    End Sub

    ' "False:True" in rptExtraOptions: each line's share of its section total, columns 1 (last year) and 5 (this year).
    <Fact>
    Public Sub ProfitAndLossPercentages()
        ' Each share is a fraction of the 1200 income: 1000 → 0.83, 200 → 0.17, gross 800 → 0.67,
        ' nett 550 → 0.46.
        Dim t = Ledger("XK Profit and Loss Percent", "XKQ", "XKQ4000|Income|0|1000;XKQ4100|Income|0|200;XKQ5000|Direct Expenses|400|0;XKQ6000|Overhead Expenses|250|0", "False:True")
        Has(t, "Gross Profit", ">800<", "Nett Profit", ">550<", ">0.83<", ">0.17<", ">0.67<", ">0.46<")
    End Sub

    <Fact>
    Public Sub BalanceSheet()
        ' Current assets are 600 (500 + 100), working capital is 600 − 200 = 400, and nett assets
        ' are 400 + 800 − 300 = 900.
        Dim t = Ledger("XK Balance Sheet", "XKA", "XKA100|Current Assets|500|0;XKA110|Current Assets|100|0;XKA200|Current Liabilities|0|200;XKA300|Non Current Assets|800|0;XKA400|Non Current Liabilities|0|300")
        Has(t, "Total Current Assets", ">600<", "Working Capital", ">400<", "Nett Assets", ">900<")
    End Sub

    ' A 12-month report that is also a balance sheet gets the profit rows and the balance-sheet rows.
    <Fact>
    Public Sub ProfitAndBalanceSheet()
        ' Gross profit is 1000 − 400 = 600 and nett profit 600 − 250 = 350, while the balance
        ' sheet gives working capital 600 − 200 = 400 and nett assets 400 + 800 − 300 = 900.
        Dim t = Ledger("XK 12 Month Balance Sheet", "XJB", "XJB4000|Income|0|1000;XJB5000|Direct Expenses|400|0;XJB6000|Overhead Expenses|250|0;XJB100|Current Assets|600|0;" &
                       "XJB200|Current Liabilities|0|200;XJB300|Non Current Assets|800|0;XJB400|Non Current Liabilities|0|300")
        Has(t, "Gross Profit", ">600<", "Nett Profit", ">350<", "Working Capital", ">400<", "Nett Assets", ">900<")
    End Sub

    <Fact>
    Public Sub TrialBalance()
        ' The sheet's XML escapes "&" as "&amp;". Debits of 1650 (700 + 900 + 50) less credits of
        ' 1600 (1000 + 300 + 200 + 100) give the nett balance of 50.
        Dim t = Ledger("XK Trial Balance", "XKT", "XKT1|Income|0|1000;XKT2|Overhead Expenses|700|0;XKT3|Capital & Reserves|0|300;XKT4|Current Liabilities|0|200;XKT5|Current Assets|900|0;XKT6|Non Current Liabilities|0|100;XKT7|Current Assets|50|0")
        Has(t, "Total Capital &amp; Reserves", "Nett Balance", ">50<")
    End Sub
    <Fact>
    Public Sub CustomerPriceList()
        ' XKPL1 is on price level 2, so XKL-A's price is its Price2 of 8. XKL-B's special price of
        ' 17.5 and customer part MY-B come from CustPrce.
        Dim t = Report("P|XK Customer Price List|", {"product.part|Part", "product.descr|Description", "product.price1|List Price", "@custspecialprice|Your Price|0|", "@custpartno|Your Part|0|"},
                       "insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); insert into Customer (CustCode, Name, PriceLvl) values ('XKPL1', 'Price List Co', '2'); " &
                       "insert into Product (Part, Descr, Price1, Price2) values ('XKL-A', 'List A', 10, 8), ('XKL-B', 'List B', 20, 0); " &
                       "insert into CustPrce (CustCode, Part, Price, CustomerPart) values ('XKPL1', 'XKL-B', 17.5, 'MY-B');",
                       "where product.part like 'XKL*'", opts:="custcode=XKPL1", order:="Part_|Ascending")
        Has(t, "XKL-A", "XKL-B", "Your Price", ">8<", ">17.5<", "MY-B")
    End Sub
    <Fact>
    Public Sub SalesByMonth()
        ' Month columns run backwards from March: XKM-A has 100 in January and 50 in March (150),
        ' XKM-B 70 in February, 220 in all.
        Dim sales = "insert into Pbstrans (ID, TrnType, DueDate) values ('XKM1', 'IE', '2024-01-10 00:00:00'), ('XKM2', 'IE', '2024-02-10 00:00:00'), ('XKM3', 'IE', '2024-03-10 00:00:00'); " &
                    "insert into Stktrans (ID, TrnType, Part, GrpCode, DueDate, Supp, Nett) values ('XKM1', 'IE', 'XKM-A', 'MA', '2024-01-10 00:00:00', 1, 100), ('XKM2', 'IE', 'XKM-B', 'MB', '2024-02-10 00:00:00', 2, 70), " &
                    "('XKM3', 'IE', 'XKM-A', 'MA', '2024-03-10 00:00:00', 1, 50);"
        ' These rows go into velvatix.mdb rather than pbs.mdb, and no other rows are added, so the
        ' report must read its sales from there.
        TestCompany.Sql(Path.Combine(Folder, "velvatix.mdb"), sales)
        Dim t = Report("T|XK Sales by Month|", {"stktrans.part|Part", "stktrans.grpcode|Group", "stktrans.subgroup|Sub Group", "stktrans.location|Location", "@m1|Mar|1|", "@m2|Feb|1|", "@m3|Jan|1|", "@totytd|Total|1|"},
                       "",
                       "where pbstrans.duedate >= #01/Jan/2024# and pbstrans.duedate <= #31/Mar/2024# and stktrans.part like 'XKM*'", "stktrans.part", True, "$ Sales,12 Month,")
        Has(t, "XKM-A", "XKM-B", ">50<", ">70<", ">100<", ">150<", ">220<")
    End Sub
    <Fact>
    Public Sub DangerousGoods()
        ' Weight is 2.5 × 4 + 10 × 2 = 30, volume 5 × 4 + 20 × 2 = 60, and stock 4 + 2 = 6. The
        ' step also renames headings, which the asserts check for.
        Dim t = Report("P|XK Dangerous Goods|", {"product.dgcode|UN", "dnggoods.description|DG", "dnggoods.dgclass|Class", "product.part|Part", "product.instkqty|Stock",
                       "@weight|Weight|1|product.weight * product.instkqty", "@volume|Volume|1|product.volume * product.instkqty"},
                       "insert into DngGoods (UNCode, Description, DGClass) values ('1203', 'Petrol', '3'), ('1993', 'Diesel', '3'); " &
                       "insert into Product (Part, Descr, DGCode, InStkQty, Weight, Volume) values ('XKD-A', 'DG A', '1203', 4, 2.5, 5), ('XKD-B', 'DG B', '1993', 2, 10, 20);",
                       "where product.part like 'XKD*'", order:="Part_|Ascending")
        Has(t, "UN Code", "Petrol", "Diesel", "Total Weight (KG)", "In Stk", ">30<", ">60<", ">6<")
    End Sub

    <Fact>
    Public Sub CustomerBudget()
        ' For each of a, b and v: twelve monthly columns, then a YTD column and a year column.
        Dim cols As New List(Of String) From {"customer.custcode|Code", "customer.budget|Budget|1"}
        For Each c In "abv"
            cols.AddRange(Enumerable.Range(1, 12).Select(Function(m) "@" & c & m & "|" & c & m & "|1|"))
            cols.AddRange({"@" & c & "TotalYTD|" & c & " YTD|1|", "@" & c & "Total|" & c & " Year|1|"})
        Next
        Dim t = Report("C|XK Customer Budget|", cols.ToArray(),
                       "insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); update Info set YearEndMth = 12; " &
                       "insert into Customer (CustCode, Name, Budget) values ('XKU1', 'Budget One', 1200), ('XKU2', 'Budget Two', 2400); " &
                       "insert into CustGrph (CustCode, Year, Month, SalesVal) values ('XKU1', 2023, 7, 170), ('XKU1', 2024, 1, 90), ('XKU1', 2024, 2, 60), ('XKU2', 2023, 8, 300), ('XKU2', 2024, 3, 40);",
                       "where customer.custcode like 'XKU*'", order:="CustCode_|Ascending")
        ' With a December year end, XKU1's 2024 sales are 150 (90 + 60), which is 150 − 1200 =
        ' −1050 against budget. XKU2 has 40 − 2400 = −2360, and the sales total 190.
        Has(t, "XKU1", "XKU2", ">150<", ">1200<", ">-1050<", ">-2360<", ">190<")
        ' Rolling 12 months (April 2023 to March 2024) with a June year end: the report month is before the year end month.
        Try
            ' From April 2023 to March 2024: XKU1 has 320 (170 + 90 + 60), which is −880 against
            ' 1200. XKU2 has 340 (300 + 40), which is −2060 against 2400.
            t = Report("C|XK Customer Budget|", cols.ToArray(), "update Info set YearEndMth = 6;", "where customer.custcode like 'XKU*'", opts:="rolling12=true", order:="CustCode_|Ascending")
            Has(t, "XKU1", "XKU2", ">320<", ">-880<", ">-2060<")
        Finally
            ' Restored even on failure, since Info is shared with every other test in the class.
            TestCompany.Sql(Pbs, "update Info set YearEndMth = 12;")
        End Try
    End Sub
    ' Per part and warehouse: stock, orders and the 3-month average, with the step's formula columns.
    Private Function Warehouse(kind As String, prefix As String, Optional csgn As String = "('{0}-A', 'N', 1, 8.66), ('{0}-A', 'S', 9, 0), ('{0}-B', 'N', 10, 8.66)",
                               Optional opts As String = "cboRODisplayMths=3,txtROFactor=3") As String
        Dim cols As New List(Of String) From {"product.part|Part", "prodcsgn.area|Area", "product.grpcode|Group", "product.codefield|Code", "product.currcost|Cost", "product.volume|Volume",
            "prodcsgn.instkqty|In Stock", "prodcsgn.custordqty|Cust Ord", "prodcsgn.bkordqty|Back Ord", "prodcsgn.suppordqty|Supp Ord", "prodcsgn.ave3month|Ave 3 Mth"}
        cols.AddRange("transitqty packsize aveweeks factorweeks weekscover suggmoq calcord suggord suggpacks availableStock".Split(" "c).Select(Function(n) "@" & n & "|" & n & "|1|"))
        Return Report("P|XK Warehouse " & kind & "|", cols.ToArray(),
                      "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); " &
                      "insert into Product (Part, Descr) values ('" & prefix & "-A', 'Warehouse A'), ('" & prefix & "-B', 'Warehouse B'); " &
                      "insert into ProdCsgn (Part, Area, InStkQty, Ave3Month) values " & String.Format(csgn, prefix) & ";",
                      "where product.part like '" & prefix & "*'", opts:=opts, order:="Part_|Ascending,prodcsgn.area|Ascending")
    End Function

    <Fact>
    Public Sub WarehouseReorder()
        Has(Warehouse("Reorder", "XKW"), "XKW-A", "XKW-B", ">5<", ">24<", ">-4<")
    End Sub
    ' Positive quantities only: the last part (reorder -4) is dropped as any other part is.
    <Fact>
    Public Sub WarehouseReorderPositiveOnly()
        ' Without S stock, the B part is the one whose quantity comes out negative, and the
        ' positive-only option must drop it.
        Dim t = Warehouse("Reorder", "XKY", "('{0}-A', 'N', 1, 8.66), ('{0}-B', 'N', 10, 8.66)", "cboRODisplayMths=3,txtROFactor=3,chkROPosQtyOnly=True")
        Assert.Contains("XKY-A", t)
        Assert.DoesNotContain("XKY-B", t)
    End Sub

    <Fact>
    Public Sub WarehouseTransfer()
        Has(Warehouse("Transfer", "XKX"), "XKX-A", "XKX-B", ">5<", ">9<")
        ' Stock in transit to a warehouse adds to what it has available.
        TestCompany.Sql(Pbs, "insert into Stktrans (ID, Part, ToArea, Supp, Status) values ('BTXKO', 'XKO-A', 'N', 2, 'T');")
        Has(Warehouse("Transfer", "XKO", "('{0}-A', 'N', 200, 8.66), ('{0}-B', 'N', 200, 8.66)"), "XKO-A", "XKO-B", ">196<", ">194<")
    End Sub

    <Fact>
    Public Sub TillTotals()
        ' Method 1 takes 55 and method 2 takes 80, 135 in all.
        Dim cols As New List(Of String) From {"pbstrans.id|Docket", "pbstrans.trntype|Type", "pbstrans.pmtmethod|Method", "pbstrans.tendered|Tendered", "pbstrans.change|Change",
            "pbstrans.paid|Paid", "pbstrans.total|Total|1", "pbstrans.priorpayments|Prior", "pbstrans.received|Received"}
        cols.AddRange("cash tilltotal eftpos paypal mastercard visa amex direct cashsales receipts accsales cheque".Split(" "c).Select(Function(n) "@" & n & "|" & n & "|1|"))
        Dim t = Report("T|XK Till Totals|", cols.ToArray(),
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); " &
                       "insert into Pbstrans (ID, TrnType, PmtMethod, DueDate, Paid, Total, Received) values ('XKTT1', 'IE', '1', '2024-03-14 00:00:00', 55, 55, 55), ('XKTT2', 'IE', '2', '2024-03-14 00:00:00', 0, 80, 80);",
                       "where pbstrans.id like 'XKTT*'", order:="ID_|Ascending")
        Has(t, "XKTT1", "XKTT2", ">55<", ">80<", ">135<")
    End Sub
    ' 24 months of sales value (s1 = 23 months before the business date's month, s24 = that month) and its totals.
    Private Shared Function StatCols(key As String) As String()
        Return {key & "|Code"}.Concat(Enumerable.Range(1, 24).Select(Function(m) "@s" & m & "|s" & m & "|1|")).Concat({"@sTotal|Total|1|", "@sTotalCurr|This Year|1|", "@sTotalPrior|Last Year|1|"}).ToArray()
    End Function

    <Fact>
    Public Sub ProductStatistics()
        ' XKG-S has 140 (100 + 40), XKG-T 30, and the grand total is 170.
        Dim t = Report("P|XK Product Statistics|", StatCols("product.part"),
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); " &
                       "insert into Product (Part, Descr) values ('XKG-S', 'Stats A'), ('XKG-T', 'Stats B'); " &
                       "insert into ProdGrph (Part, Year, Month, SalesQty, SalesVal) values ('XKG-S', 2024, 3, 2, 100), ('XKG-S', 2023, 6, 1, 40), ('XKG-S', 2021, 6, 1, 99), ('XKG-T', 2024, 2, 3, 30);",
                       "where product.part like 'XKG-[ST]*'", order:="Part_|Ascending")
        Has(t, "XKG-S", "XKG-T", ">100<", ">40<", ">140<", ">30<", ">170<")
        Assert.DoesNotContain(">99<", t)
    End Sub
    ' A ProdCsgn column gives a part one row per area (three here); the report keeps one row per part.
    <Fact>
    Public Sub ProductStatisticsOneRowPerPart()
        ' Three ProdCsgn rows would triple the part; one row with its 100 is expected.
        Dim t = Report("P|XK Product Statistics Areas|", StatCols("product.part").Concat({"prodcsgn.instkqty|Area Stock"}).ToArray(),
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); " &
                       "insert into Product (Part, Descr) values ('XKH-A', 'Stats Areas'); insert into ProdCsgn (Part, Area, InStkQty) values ('XKH-A', 'N', 1), ('XKH-A', 'S', 2), ('XKH-A', 'W', 3); " &
                       "insert into ProdGrph (Part, Year, Month, SalesQty, SalesVal) values ('XKH-A', 2024, 3, 2, 100);",
                       "where product.part like 'XKH*'", order:="Part_|Ascending")
        Has(t, "XKH-A", ">100<")
    End Sub

    <Fact>
    Public Sub CustomerStatistics()
        ' XKS-A has 140 (100 + 40), XKS-B 30, and the total is 170.
        Dim t = Report("C|XK Customer Statistics|", StatCols("customer.custcode"),
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); insert into PbsInfo (GSTIncPrice, TaxRateG) select 0, 10 where not exists (select * from PbsInfo); " &
                       "insert into Customer (CustCode, Name) values ('XKS-A', 'Stats One'), ('XKS-B', 'Stats Two'); " &
                       "insert into CustGrph (CustCode, Year, Month, SalesVal) values ('XKS-A', 2024, 3, 100), ('XKS-A', 2023, 6, 40), ('XKS-B', 2024, 2, 30);",
                       "where customer.custcode like 'XKS-*'", order:="CustCode_|Ascending")
        Has(t, "XKS-A", "XKS-B", ">100<", ">40<", ">140<", ">30<", ">170<")
    End Sub
    <Fact>
    Public Sub DailyDockets()
        ' The where clause drops WI stock lines, yet the sheet still shows workshop and
        ' labour-only figures. The labour on the WI dockets, 80 and 15, gives 95, and the all-in
        ' 455 is 200 + 60 + 100 + 80 + 15.
        Dim t = Report("T|XK Daily Dockets|", {"customer.customertype|Type", "product.dgcode|Section", "@dailynett|Today|1|iif(stktrans.duedate = #15/03/2024#, stktrans.nett, 0)",
                       "@mtdnett|MTD|1|iif(month(stktrans.duedate) = 3, stktrans.nett, 0)", "@ytdnett|YTD|1|stktrans.nett", "@dailyprofit|Today GP|1|iif(stktrans.duedate = #15/03/2024#, stktrans.profit, 0)",
                       "@mtdprofit|MTD GP|1|iif(month(stktrans.duedate) = 3, stktrans.profit, 0)", "@ytdprofit|YTD GP|1|stktrans.profit", "@dailygp|Today %|0|", "@mtdgp|MTD %|0|", "@ytdgp|YTD %|0|"},
                       "insert into Customer (CustCode, Name, CustomerType) values ('XKDC1', 'Docket One', 'Retail'), ('XKDC2', 'Docket Two', 'Trade'); " &
                       "insert into Pbstrans (ID, TrnType, CustCode, BillTo, EnteredFrom, DueDate, Labour) values ('XKDD1', 'IE', 'XKDC1', 'XKDC1', 'IE', '2024-03-15 00:00:00', 0), " &
                       "('XKDD2', 'IE', 'XKDC2', 'XKDC2', 'IE', '2024-02-10 00:00:00', 0), ('XKDD3', 'IE', 'XKDC1', 'XKDC1', 'WI', '2024-03-15 00:00:00', 80), ('XKDD4', 'IE', 'XKDC1', 'XKDC1', 'WI', '2024-03-12 00:00:00', 15); " &
                       "insert into Stktrans (ID, TrnType, Part, EnteredFrom, DueDate, Nett, Profit) values ('XKDD1', 'IE', 'XKDP', 'IE', '2024-03-15 00:00:00', 200, 40), " &
                       "('XKDD2', 'IE', 'XKDP', 'IE', '2024-02-10 00:00:00', 60, 20), ('XKDD3', 'IE', 'XKDP', 'WI', '2024-03-15 00:00:00', 100, 20);",
                       "where stktrans.duedate >= datevalue(#01/Jan/2024#) and stktrans.duedate <= datevalue(#31/Mar/2024#) and stktrans.enteredfrom <> 'WI' and pbstrans.id like 'XKDD*'",
                       "customer.customertype", True)
        Has(t, "Sales", "Workshop", "Labour Only", "Retail", "Trade", ">200<", ">60<", ">100<", ">80<", ">95<", ">455<", ">175<", ">380<", ">140<")
    End Sub
    ' A transaction summary from more than 24 months back reads the filed years too; whole-number columns are summed per group.
    <Fact>
    Public Sub FiledTransactionsSummary()
        ' The filed-year database is built once from the schema in pbs.sql and holds one 2022
        ' invoice of 10.
        Dim filed = Path.Combine(Folder, "PBST2022.mdb")
        If Not File.Exists(filed) Then TestCompany.Sql(filed, File.ReadAllText(Path.Combine(co.Root, "PeachOnlineServer", "pbs.sql")) &
                                                       "insert into Pbstrans (ID, TrnType, DueDate, Total) values ('XKF1', 'IE', '2022-05-01 00:00:00', 10);")
        Dim t = Report("T|XK Filed Summary|", {"pbstrans.trntype|Type", "pbstrans.total|Total|1", "@dockets|Dockets|1|1"},
                       "insert into Pbstrans (ID, TrnType, DueDate, Total) values ('XKF2', 'IE', '2024-03-01 00:00:00', 20), ('XKF3', 'CE', '2024-03-02 00:00:00', 5);",
                       "where pbstrans.duedate >= datevalue(#01/Jan/2022#) and pbstrans.id like 'XKF*'", "pbstrans.trntype", True)
        ' The IE row totals 30 (10 filed + 20 current), and the Dockets cell next to it holds 2, a
        ' whole number summed per group.
        Assert.Matches("<v>30</v></c><c r=""C\d+"" s=""\d+""><v>2</v>", t)
    End Sub
    ' Summary grouped on product.grpcode with no [group] row: each code keeps its own row ("FRUIT - ").
    <Fact>
    Public Sub SummaryByGroupWithoutGroupRow()
        ' FRUIT sums to 20 (12 + 8), TOOLS to 45, and the total is 65.
        Dim t = Report("P|XK Group Summary|", {"product.part|Part", "product.instkval|Stock Value|1"},
                       "insert into Product (Part, Descr, GrpCode, InStkVal) values ('XKJ-A', 'Apple', 'FRUIT', 12), ('XKJ-B', 'Pear', 'FRUIT', 8), ('XKJ-C', 'Saw', 'TOOLS', 45);",
                       "where product.part like 'XKJ*'", "product.grpcode", True)
        Has(t, "FRUIT -", "TOOLS -", ">20<", ">45<", ">65<")
    End Sub

    <Fact>
    Public Sub RankingReport()
        ' XKN-A's sales are 60 (40 + 20) and XKN-B's 90. Stock is 15 (12 + 3) at a value of 165
        ' (120 + 45). The step adds the line-number and sales-period headings.
        Dim t = Report("P|XK Ranking|", {"product.part|Part", "product.descr|Description", "product.brand|Brand", "product.lpurdate|Last In", "product.lsaledate|Last Out",
                       "@closingstockqty|Stock|1|product.instkqty", "@closingstockvalue|Stock Value|1|product.instkval", "product.currcost|Cost", "product.avecost|Ave Cost", "product.grpcode|Group", "product.location|Location"},
                       "insert into Product (Part, Descr, InStkQty, InStkVal) values ('XKN-A', 'Rank A', 12, 120), ('XKN-B', 'Rank B', 3, 45); " &
                       "insert into ProdGrph (Part, Year, Month, SalesQty, SalesVal) values ('XKN-A', 2024, 2, 4, 40), ('XKN-A', 2023, 12, 2, 20), ('XKN-B', 2024, 1, 6, 90);",
                       "where product.part like 'XKN*'", order:="Part_|Ascending")
        Has(t, "XKN-A", "XKN-B", "Line No", "Total Sales Value", "February 2024, 24 Qty", ">60<", ">90<", ">15<", ">165<")
    End Sub

    <Fact>
    Public Sub SalesByItem()
        ' 20 + 15 = 35 in sales.
        Dim t = Report("T|XK Sales by Item|", {"stktrans.part|Part", "stktrans.supp|Qty|1", "stktrans.nett|Sales|1"},
                       "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Nett) values ('XKSI1', 'IE', 'XKI-A', '2024-03-01 00:00:00', 2, 20), ('XKSI2', 'IE', 'XKI-B', '2024-03-02 00:00:00', 1, 15); " &
                       "insert into Pbstrans (ID, TrnType, DueDate) values ('XKSI1', 'IE', '2024-03-01 00:00:00'), ('XKSI2', 'IE', '2024-03-02 00:00:00');",
                       "where stktrans.part like 'XKI*'", order:="stktrans.part|Ascending")
        Has(t, "XKI-A", "XKI-B", ">35<")
    End Sub
    <Fact>
    Public Sub BankDepositSummary()
        ' The expected totals pair method 1 with cash (50), method 4 with cards (80), and method 8
        ' with cheques (30).
        Dim t = Report("T|XK Bank Deposit|", {"pbstrans.id|Docket", "pbstrans.pmtmethod|Method", "pbstrans.total|Total|1", "pbstrans.received|Received|1", "pbstrans.tendered|Tendered|1"},
                       "insert into Pbstrans (ID, TrnType, EnteredFrom, PmtMethod, DueDate, Total, Received) values ('XKBD1', 'IE', 'IE', '1', '2024-03-14 00:00:00', 50, 50), " &
                       "('XKBD2', 'IE', 'IE', '4', '2024-03-14 00:00:00', 80, 80), ('XKBD3', 'IE', 'IE', '8', '2024-03-14 00:00:00', 30, 30);",
                       "where pbstrans.id like 'XKBD*'", order:="ID_|Ascending")
        Has(t, "XKBD1", "XKBD3", "Total Cards", "$80.00", "Total Cheques", "$30.00", "Total Cash", "$50.00", "Total Banking")
    End Sub

    <Fact>
    Public Sub GLDetailedListing()
        ' The reference "Opening Balance: $100.00" starts XKE1's running balance at 100. It
        ' becomes 150 after the 50 debit and 130 after the 20 credit, marked DR because Current
        ' Assets is a debit-side type.
        Dim t = Report("G|XK GL Detailed Listing|", {"gledger.glcode|Account", "gltrn.id|ID", "gltrn.reference|Reference", "gltrn.duedate|Date", "gltrn.debit|Debit|1", "gltrn.credit|Credit|1",
                       "gltype.debit|Side", "@Nett|Nett|1|gltrn.debit - gltrn.credit", "@Balance|Balance|0|"},
                       "insert into GLType (GLType, Debit) select 'Current Assets', 1 where not exists (select * from GLType where GLType = 'Current Assets'); " &
                       "insert into GLedger (GLCode, Name, Type) values ('XKE1', 'Detail One', 'Current Assets'), ('XKE2', 'Detail Two', 'Current Assets'); " &
                       "insert into GLTrn (GLCode, ID, TrnType, Reference, DueDate, Debit, Credit) values ('XKE1', 'BTOpen1', 'GJ', 'Opening Balance: $100.00', '2024-03-01 00:00:00', 0, 0), " &
                       "('XKE1', 'J1', 'GJ', 'Sale', '2024-03-02 00:00:00', 50, 0), ('XKE1', 'J2', 'GJ', 'Refund', '2024-03-03 00:00:00', 0, 20), ('XKE2', 'J3', 'GJ', 'Fee', '2024-03-02 00:00:00', 7, 0);",
                       "where gledger.glcode like 'XKE*'", "gledger.glcode", order:="gltrn.duedate|Ascending")
        Has(t, "Opening Balance", ">150<", ">130<", ">DR<", ">7<")
        ' XKE1's total line holds its balance as its last line does; no line of these debit-side accounts is CR.
        Assert.Equal(2, RegularExpressions.Regex.Matches(t, "<v>130</v>").Count)
        Assert.DoesNotContain(">CR<", t)
    End Sub
    ' rptExtraOptions "true", grouped by glcode: after each account the statement and calculated balances and the variance.
    <Fact>
    Public Sub GLBankRecView()
        ' The N/A columns pass values in: a ledger balance of 500, a statement balance of 480, and
        ' a statement date. Their headings must never reach the sheet.
        Dim t = Report("G|XK GL Bank Rec|", {"@glname|Account|0|gledger.name", "@glcode|Code|0|gledger.glcode", "@reference|Reference|0|gltrn.reference", "@debit|Deposits|1|gltrn.debit",
                       "@credit|Cheques|1|gltrn.credit", "@gltype|Debit Side|0|gltype.debit", "@BalYTD|N/A|0|500", "@stmtbalance|N/A|0|480", "@stmtdate|N/A|0|gltrn.reference"},
                       "insert into GLType (GLType, Debit) select 'Current Assets', 1 where not exists (select * from GLType where GLType = 'Current Assets'); " &
                       "insert into GLedger (GLCode, Name, Type) values ('XKK1', 'Bank Account', 'Current Assets'); " &
                       "insert into GLTrn (GLCode, ID, TrnType, Reference, DueDate, Debit, Credit) values ('XKK1', 'C1', 'CP', 'Cheque 101', '2024-03-02 00:00:00', 0, 30), " &
                       "('XKK1', 'D1', 'CR', 'Deposit 7', '2024-03-03 00:00:00', 10, 0);",
                       "where gledger.glcode like 'XKK*'", "glcode", opts:="true", order:="gltrn.duedate|Ascending")
        ' Each account is followed by its reconciliation lines, ending in a variance of −40.
        Has(t, "Cheque 101", "Deposit 7", "GL Balance:", "Unpresented Cheques:", "Bank Statement Balance:", "Calculated Balance:", "Variance:", ">500<", ">520<", ">-40<")
        Assert.DoesNotContain("N/A", t)
    End Sub
End Class
