' XLReport.aspx default requests whose report name (or rptExtraOptions) picks GenerateXLData's report-specific step, as XLSX.
<Collection("sites")>
Public Class XLReportKindTests
    Private ReadOnly co As TestCompany

    Public Sub New(co As TestCompany)
        Me.co = co
    End Sub

    Private ReadOnly Property Pbs As String
        Get
            Return Path.Combine(co.Folder, "pbs.mdb")
        End Get
    End Property

    ' Defines report rptName from cols ("field|text|total|formula"), adds rows with sql, requests it and returns the XLSX text.
    Private Function Report(rptName As String, cols As String(), sql As String, where As String, Optional grp As String = "", Optional summ As Boolean = False,
                            Optional opts As String = "", Optional order As String = "") As String
        Dim rpt = Path.Combine(co.Root, "001_FentaZa", "src", "reports", "peachrpt.mdb")
        Dim name = rptName.Split("|")(1)
        TestCompany.Sql(rpt, "delete from RptCols where RptName = '" & name & "'; insert into RptCols (RptName, ColOrder, Field, Text, Total, Formula) values " &
                        String.Join(", ", cols.Select(Function(c, i) String.Format("('{0}', {1}, '{2}', '{3}', {4}, '{5}')", name, i + 1, c.Split("|")(0), c.Split("|")(1), If(c.Split("|").Length > 2, c.Split("|")(2), "0"), If(c.Split("|").Length > 3, c.Split("|")(3), "")))) & ";")
        TestCompany.Sql(Pbs, "insert into Info (Name, PbsDate) select 'Test Company', '2024-03-15 00:00:00' where not exists (select * from Info); " &
                        "insert into UserList (Field, Value) select 'option_reportpincode', '1234' where not exists (select * from UserList where Field = 'option_reportpincode'); " & sql)
        Dim key = "@" & Left(TestCompany.Sql(Pbs, "select Name from Info limit 1").Trim(), 20) & "@" & TestCompany.Sql(Pbs, "select Value from UserList where Field = 'option_reportpincode' limit 1").Trim()
        Dim q = String.Join("~", {"False", rptName, where, co.Folder, "2", grp, "", summ.ToString(), "false", opts, "false", "false", "false", "false", "false", "", key, order})
        Dim b = New WebClient().DownloadData(co.Url & "/peachonline/XLReport.aspx?x=" & String.Concat(q.Select(Function(c) (AscW(c) + 70).ToString().Substring(1, 2))))
        If b.Length < 2 OrElse b(0) <> 80 OrElse b(1) <> 75 Then Throw New Exception("not a workbook: " & Encoding.UTF8.GetString(b))
        Dim text As New StringBuilder
        Dim zip As Object = Activator.CreateInstance(Type.GetType("System.IO.Compression.ZipArchive, System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"), New MemoryStream(b))
        For Each entry In zip.Entries
            Using r As New StreamReader(CType(entry.Open(), Stream))
                text.Append(r.ReadToEnd())
            End Using
        Next
        Return text.ToString()
    End Function

    Private Shared Sub Has(text As String, ParamArray parts As String())
        For Each s In parts
            Assert.Contains(s, text)
        Next
    End Sub

    <Fact>
    Public Sub ProductReconciliation()
        Dim t = Report("P|XK Product Reconciliation|", {"product.part|Part", "product.zerostock|Zero", "product.openval|Open|1", "@iegenval|Sales|1|0", "@gigenval|Goods In|1|0",
                       "@iedatedval|IE Dated|0|0", "@iepriorval|IE Prior|0|0", "@iefwdval|IE Fwd|0|0", "@iezeroval|IE Zero|0|0", "@gisuspendedval|GI Susp|0|0", "@gizeroval|GI Zero|0|0",
                       "@gidatedval|GI Dated|0|0", "@gipriorval|GI Prior|0|0", "@gifwdval|GI Fwd|0|0", "@stgenval|ST|0|0", "@scgenval|SC|0|0", "@ktgenval|KT|0|0", "@btgenval|BT|0|0",
                       "product.instkval|Closing|1", "@varianceval|Variance|1|0"},
                       "insert into BusInfo (LastMthUID) select 0 where not exists (select * from BusInfo); " &
                       "insert into Product (Part, Descr, OpenVal, InStkVal) values ('XKR-A', 'Recon A', 100, 80), ('XKR-B', 'Recon B', 50, 70); " &
                       "insert into Pbstrans (ID, TrnType, DueDate, Suspended) values ('XKRI1', 'IE', '2024-03-05 00:00:00', 0), ('XKRG1', 'GI', '2024-03-06 00:00:00', 0); " &
                       "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Nett) values ('XKRI1', 'IE', 'XKR-A', '2024-03-05 00:00:00', 2, 10, 30), " &
                       "('XKRG1', 'GI', 'XKR-B', '2024-03-06 00:00:00', 3, 5, 15);",
                       "where product.part like 'XKR*'", order:="Part_|Ascending")
        Has(t, "XKR-A", "XKR-B", ">20<", ">15<", "Report Total", ">150<", ">-5<")
    End Sub
    <Fact>
    Public Sub CustomerReconciliation()
        Dim f = Function(n As String) "@" & n & "|" & n & "|1|0"
        Dim t = Report("C|XK Customer Reconciliation|", {"customer.custcode|Code", "customer.openbal|Open|1", f("invgenmtd"), f("invdatedmtd"), f("invpriormtd"), f("invfwdmtd"),
                       f("recgenmtd"), f("recdatedmtd"), f("custrcptprior"), f("cashsalemtd"), f("priorfwd"), f("fwddated"), "customer.total|Balance|1", f("variance")},
                       "insert into Customer (CustCode, Name, OpenBal, Total) values ('XKC1', 'Recon One', 100, 120), ('XKC2', 'Recon Two', 0, 45); " &
                       "insert into Pbstrans (ID, TrnType, CustCode, BillTo, PmtMethod, Date, DueDate, Total, Received) values " &
                       "('XKCI1', 'IE', 'XKC1', 'XKC1', '9', '2024-03-05 00:00:00', '2024-03-05 00:00:00', 50, 0), ('XKCR1', 'CR', 'XKC1', 'XKC1', '1', '2024-03-06 00:00:00', '2024-03-06 00:00:00', 0, 30), " &
                       "('XKCI2', 'IE', 'XKC2', 'XKC2', '9', '2024-03-07 00:00:00', '2024-03-07 00:00:00', 40, 0);",
                       "where customer.custcode like 'XKC*'", order:="CustCode_|Ascending")
        Has(t, "XKC1", "XKC2", ">90<", ">30<", ">165<", ">-5<")
    End Sub

    <Fact>
    Public Sub SupplierReconciliation()
        Dim f = Function(n As String) "@" & n & "|" & n & "|1|0"
        Dim t = Report("S|XK Supplier Reconciliation|", {"supplier.suppcode|Code", "supplier.openbal|Open|1", f("invgenmtd"), f("invdatedmtd"), f("invfwdmtd"), f("invpriormtd"),
                       f("recgenmtd"), f("recdatedmtd"), f("recpriormtd"), f("priorfwd"), f("fwddated"), "supplier.total|Balance|1", f("variance")},
                       "insert into Supplier (SuppCode, Name, OpenBal, Total) values ('XKS1', 'Supp One', 200, 240), ('XKS2', 'Supp Two', 0, 12); " &
                       "insert into Pbstrans (ID, TrnType, SuppCode, BillTo, Date, DueDate, Total, Received) values " &
                       "('XKSG1', 'GI', 'XKS1', 'XKS1', '2024-03-05 00:00:00', '2024-03-05 00:00:00', 60, 0), ('XKSP1', 'SP', 'XKS1', 'XKS1', '2024-03-06 00:00:00', '2024-03-06 00:00:00', 0, 20), " &
                       "('XKSG2', 'GI', 'XKS2', 'XKS2', '2024-03-07 00:00:00', '2024-03-07 00:00:00', 10, 0);",
                       "where supplier.suppcode like 'XKS*'", order:="SuppCode_|Ascending")
        Has(t, "XKS1", "XKS2", ">70<", ">20<", ">252<", ">-2<")
    End Sub
    ' The GL reconciliations: one row per due date in the rptExtraOptions range, the ledger control account from GLInfo.
    Private Function GLRecon(kind As String, dateFld As String, cols As String, sql As String, month As String) As String
        Return Report("T|XK GL " & kind & " Reconciliation|", {dateFld & "|Date"}.Concat(cols.Split(" "c).Select(Function(n) "@" & n & "|" & n & "|1|0")).ToArray(),
                      "insert into GLInfo (CustCtrl, DepositCtrl, StockCtrl, CredCtrl) select '1200', '1210', '1300', '2100' where not exists (select * from GLInfo); " & sql,
                      "where " & dateFld & " >= #01/" & month & "# and " & dateFld & " <= #28/" & month & "#", dateFld, True, "fromdate=01/" & month & ",todate=28/" & month)
    End Function

    <Fact>
    Public Sub GLCustomerReconciliation()
        Dim t = GLRecon("Customer", "pbstrans.duedate", "tsinvoices tsreceipts tsjournals tsnett GLInvoices GLReceipts GLJournals glnett glvariance",
                        "insert into Pbstrans (ID, TrnType, PmtMethod, DueDate, Total) values ('XKGC1', 'IE', '9', '2023-02-03 00:00:00', 100), ('XKGC2', 'IE', '9', '2023-02-04 00:00:00', 60); " &
                        "insert into GLTrn (GLCode, TrnType, Reference, DueDate, Debit) values ('1200', 'IE', 'Daily Sales', '2023-02-03 00:00:00', 100), ('1200', 'IE', 'Daily Sales', '2023-02-04 00:00:00', 50);", "Feb/2023")
        Has(t, ">3/02/2023", ">4/02/2023", ">160<", ">150<", ">10<")
    End Sub

    <Fact>
    Public Sub GLProductReconciliation()
        Dim t = GLRecon("Product", "stktrans.duedate", "tscogs tscogsns tsgi tsgins tsgisuspended glunposted tsst glcogs glcogsns glnegqtyvar glbi glgi glst gljnl tsnett glnetttrading glnettposting glvariance",
                        "insert into Product (Part, Descr) values ('XKG-A', 'GL Recon A'); insert into Pbstrans (ID, TrnType, DueDate) values ('XKGP1', 'IE', '2023-01-10 00:00:00'), ('XKGP2', 'GI', '2023-01-11 00:00:00'); " &
                        "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Nett) values ('XKGP1', 'IE', 'XKG-A', '2023-01-10 00:00:00', 5, 2, 0), ('XKGP2', 'GI', 'XKG-A', '2023-01-11 00:00:00', 3, 10, 30); " &
                        "insert into GLTrn (GLCode, TrnType, Reference, DueDate, Debit, Credit) values ('1300', 'GJ', 'Daily COGS', '2023-01-10 00:00:00', 0, 10), ('1300', 'CI', 'GI', '2023-01-11 00:00:00', 25, 0);", "Jan/2023")
        Has(t, ">10/01/2023", ">11/01/2023", ">20<", ">15<", ">5<")
    End Sub

    <Fact>
    Public Sub GLSupplierReconciliation()
        Dim t = GLRecon("Supplier", "pbstrans.duedate", "tsinvoices tsbatchinv tspayments glinvoices glpayments gljournals tsnett glnett glvariance",
                        "insert into Pbstrans (ID, TrnType, EnteredFrom, GLCode, DueDate, Total, Received) values ('XKGS1', 'GI', 'GI', '5000', '2022-12-05 00:00:00', 80, 0), ('XKGS2', 'SP', 'SP', '', '2022-12-06 00:00:00', 0, 30); " &
                        "insert into GLTrn (GLCode, TrnType, Reference, DueDate, Debit, Credit) values ('2100', 'CI', 'GI', '2022-12-05 00:00:00', 0, 80), ('2100', 'CP', 'SP', '2022-12-06 00:00:00', 25, 0);", "Dec/2022")
        Has(t, ">5/12/2022", ">6/12/2022", ">50<", ">55<", ">-5<")
    End Sub
    <Fact>
    Public Sub RebalanceCustomers()
        Dim t = Report("C|XK Customer Balances|", {"customer.custcode|Code", "customer.priorcurrent|Current|1", "customer.priorthirtydays|30 Days|1", "customer.priorsixtydays|60 Days|1",
                       "customer.priorninetydays|90 Days|1", "customer.priorpaid|Paid|1", "customer.priortotal|Total|1", "customer.priorinvoiced|Invoiced Since|1",
                       "@CustomerPriorApplied|Applied|1|0", "@CustomerSinceApplied|Applied Since|1|0"},
                       "insert into Customer (CustCode, Name) values ('XKB1', 'Bal One'), ('XKB2', 'Bal Two'); " &
                       "insert into Pbstrans (ID, TrnType, BillTo, PmtMethod, DueDate, Total, UnPaid) values ('IEXKB1', 'IE', 'XKB1', '9', '2024-01-10 00:00:00', 70, 70), " &
                       "('IEXKB2', 'IE', 'XKB2', '9', '2023-12-10 00:00:00', 40, 40), ('IEXKB3', 'IE', 'XKB2', '9', '2024-02-10 00:00:00', 33, 33); " &
                       "insert into InvPmt (Reference, CustSupp, TrnDate, ApplyDate, Amount) values ('CRXKB1', 'XKB1', '2024-02-05 00:00:00', '2024-01-20 00:00:00', 25);",
                       "where customer.custcode like 'XKB*'", opts:="asat=31/01/2024", order:="CustCode_|Ascending")
        Has(t, "XKB1", "XKB2", ">95<", ">40<", ">33<", ">25<", ">135<")
    End Sub

    <Fact>
    Public Sub RebalanceSuppliers()
        Dim t = Report("S|XK Supplier Balances|", {"supplier.suppcode|Code", "supplier.priorcurrent|Current|1", "supplier.priorthirtydays|30 Days|1", "supplier.priorsixtydays|60 Days|1",
                       "supplier.priorninetydays|90 Days|1", "supplier.priorpaid|Paid|1", "supplier.priortotal|Total|1", "supplier.priorinvoiced|Invoiced Since|1",
                       "@SupplierPriorApplied|Applied|1|0", "@SupplierSinceApplied|Applied Since|1|0"},
                       "insert into Supplier (SuppCode, Name) values ('XKT1', 'Bal Supp One'), ('XKT2', 'Bal Supp Two'); " &
                       "insert into Pbstrans (ID, TrnType, BillTo, DueDate, Total, UnPaid) values ('GIXKT1', 'GI', 'XKT1', '2024-01-05 00:00:00', 50, 50), " &
                       "('GIXKT2', 'GI', 'XKT2', '2023-11-05 00:00:00', 20, 20), ('GIXKT3', 'GI', 'XKT2', '2024-02-10 00:00:00', 44, 44); " &
                       "insert into InvPmt (Reference, CustSupp, TrnDate, ApplyDate, Amount) values ('SPXKT1', 'XKT1', '2024-02-03 00:00:00', '2024-01-15 00:00:00', 10);",
                       "where supplier.suppcode like 'XKT*'", opts:="asat=31/01/2024", order:="SuppCode_|Ascending")
        Has(t, "XKT1", "XKT2", ">60<", ">20<", ">44<", ">10<", ">80<")
    End Sub

    <Fact>
    Public Sub RebalanceProducts()
        Dim t = Report("P|XK Stock Balances|", {"product.part|Part", "product.instkqty|In Stock|1", "product.avecost|Ave Cost", "product.fwdieqty|Sold Since|1", "product.fwdieval|Sold Value|1",
                       "product.fwdgiqty|Received Since|1", "product.fwdgival|Received Value|1", "product.closingqty|Qty as at|1", "product.closingval|Value as at|1"},
                       "insert into Product (Part, Descr, InStkQty, AveCost) values ('XKP-A', 'Bal A', 10, 5), ('XKP-B', 'Bal B', 6, 2); " &
                       "insert into Stktrans (ID, TrnType, Part, DueDate, Supp, Cost, Price) values ('XKPI1', 'IE', 'XKP-A', '2024-03-20 00:00:00', 2, 5, 9), ('XKPG1', 'GI', 'XKP-B', '2024-03-21 00:00:00', 4, 3, 3);",
                       "where product.part like 'XKP*'", opts:="asat=29/02/2024", order:="Part_|Ascending")
        Has(t, "XKP-A", "XKP-B", ">12<", ">60<", ">14<")
    End Sub
End Class
