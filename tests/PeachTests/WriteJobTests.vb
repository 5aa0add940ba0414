' PeachAPI's write jobs, posted as its clients post them, on a company of their own (key WJCO, branch system on,
' areas WH1 and WH2, one part per job) and the rows they write; WJOFF has the branch system off. Mailed orders and
' transfers use the company's email profile and the layouts copied from FentaZa/PeachReports to peachonline/reports.
<Collection("sites")>
Public Class WriteJobTests
    ''' <summary>
    ''' Key is always the second value posted (p1), after the job name, so every job in this class
    ''' writes to this one company.
    ''' </summary>
    Private Const Key As String = "WJCO"
    ''' <summary>
    ''' Shared so that the seeding runs once per TestCompany folder, even though xUnit builds a new
    ''' instance of the class for each test.
    ''' </summary>
    Private Shared CoDir As String
    Private ReadOnly co As TestCompany

    Public Sub New(co As TestCompany)
        Me.co = co
        ' The lock makes the CoDir check and the seeding one step, so two instances cannot both
        ' see CoDir unset and seed the same company twice.
        SyncLock GetType(WriteJobTests)
            ' Leaving the SyncLock by Return releases the lock. Setup is skipped only when the
            ' stored folder lies under this fixture's folder; a fixture with a different folder
            ' seeds a fresh company.
            If CoDir IsNot Nothing AndAlso CoDir.StartsWith(co.Folder) Then Return
            CoDir = co.AddCompany(Key)
            File.AppendAllText(co.ConnFile, "WJREMOTE|" & CoDir & "|" & If(Environment.GetEnvironmentVariable("PEACH_REMOTE"), "127.0.0.1:8081") & vbLf)
            ' WJOFF gets only the minimum rows and no CsgnYN flag, which gives WriteErrors its
            ' "Branch System not activated" reply.
            TestCompany.Sql(Path.Combine(co.AddCompany("WJOFF"), "pbs.mdb"), "insert into Info (Name, PbsDate) values ('Off', '2024-06-30 00:00:00'); insert into PbsInfo (TaxRateG) values (10); insert into BusInfo (LastMthUID) values (0); insert into GLInfo (GLYN) values (0);")
            ' TaxRateG 10 gives the 10% tax the totals below expect. Every part starts at 10 in
            ' stock overall and 10 in WH1, and WH2 has no ProdCsgn row until a transfer creates
            ' one. WJC4 bills to WJC3, whose credit limit is 30. The supplier address carries this
            ' fixture's folder name so the mail search finds this run's message, and the mail port
            ' is the site's port plus 2.
            Q("pbs.mdb", "insert into Info (Name, PbsDate) values ('WJ Company', '2024-06-30 00:00:00'); insert into PbsInfo (TaxRateG, CsgnYN, CsgnWH) values (10, 1, 'WH1');" &
              "insert into BusInfo (LastMthUID) values (0); insert into GLInfo (GLYN) values (0); insert into CsgnArea (Area, Name) values ('WH1', 'Main'), ('WH2', 'Branch');" &
              "insert into Product (Part, Descr, TaxCode, Price1, CurrCost, InStkQty) values ('WJ1', 'One', 'G', 20, 8, 10), ('WJ2', 'Two', 'G', 20, 8, 10), ('WJ3', 'Three', 'G', 20, 8, 10), ('WJ4', 'Four', 'G', 20, 8, 10), ('WJ5', 'Five', 'G', 20, 8, 10), ('WJ7', 'Seven', 'G', 20, 8, 10);" &
              "insert into ProdCsgn (Part, Area, InStkQty) select Part, 'WH1', 10 from Product; insert into ProdLcn (Part, CustOrdQty) values ('WJ5', 0), ('WJ6', 1);" &
              "insert into Customer (CustCode, Name) values ('WJC1', 'Cust One'), ('WJC2', 'Cust Two'); insert into Customer (CustCode, Name, BillTo, CrdLmt) values ('WJC3', 'Three', '', 30), ('WJC4', 'Four', 'WJC3', 0);" &
              "insert into Supplier (SuppCode, Name, SalesEmail, EmailSupplierOrderYN) values ('WJS1', 'Supp One', 'supp-" & Path.GetFileName(co.Folder) & "@example.test', 1);" &
              "insert into UserList (UserName, Field, Value) values ('V12Global', 'option_genemail-displayname', 'WJ Company'), ('V12Global', 'option_genemail-replyemail', 'wj@example.test')," &
              "('V12Global', 'option_genemail-outgoingserver', '127.0.0.1'), ('V12Global', 'option_genemail-port', '" & (New Uri(co.Url).Port + 2) & "'), ('V12Global', 'option_genemail-allowpeachapi', 'True');")
            ' File.Copy does not create folders and throws when the target exists, so the reports
            ' folder is made first, and the CoDir guard keeps a second copy from running.
            Directory.CreateDirectory(Path.Combine(CoDir, "peachonline", "reports"))
            For Each f In {"SOLay.rdl", "BTLay.rdl"}
                File.Copy(Path.Combine(co.Root, "FentaZa", "PeachReports", f), Path.Combine(CoDir, "peachonline", "reports", f))
            Next
            Q("pbo.mdb", "insert into Pbstrans (ID, TrnType, SuppCode, Name, Area) values ('SO900', 'SO', 'WJS1', 'Supp One', 'WH1');" &
              "insert into Stktrans (ID, TrnType, Lne, Part, [Desc], Ord, Supp, Price, Nett) values ('SO900', 'SO', 1, 'WJ3', 'Three', 5, 5, 8, 40);")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each value becomes p0, p1, … in argument order, escaped with Uri.EscapeDataString and joined
    ''' with &amp;. For example, Api("updateorder", Key, …) posts p0=updateorder&amp;p1=WJCO&amp;….
    ''' Item2 of the Fetch result is what the asserts compare as the reply.
    ''' </summary>
    Private Function Api(ParamArray values() As String) As String
        Return co.Fetch("/peachapi/PeachAPI.aspx", String.Join("&", values.Select(Function(v, i) "p" & i & "=" & Uri.EscapeDataString(v)))).Item2
    End Function

    ''' <summary>
    ''' Runs sql against a database in the seeded company folder. The asserts read each row as
    ''' fields joined by "|", with rows separated by line feeds, once the text is trimmed.
    ''' </summary>
    Private Shared Function Q(db As String, sql As String) As String
        Return TestCompany.Sql(Path.Combine(CoDir, db), sql).Trim()
    End Function

    ''' <summary>
    ''' Wraps one or more JSON objects in {"r":[…]}, the shape every header, line and option
    ''' parameter is posted in here.
    ''' </summary>
    Private Shared Function Rows(json As String) As String
        Return "{""r"":[" & json & "]}"
    End Function

    <Fact>
    Public Sub UpdateCustomerDetails()
        ' The last parameter chooses create or update. With "false", existing WJC2 is renamed;
        ' with "true", WJNEW is added; with "false", unknown WJNONE gets an error and no row,
        ' which the query after these calls confirms by returning two rows.
        Assert.Equal("Customer Updated", Api("updatecustomerdetails", Key, "WJC2", Rows("{""Name"":""Renamed Two""}"), "false"))
        Assert.Equal("Customer Updated", Api("updatecustomerdetails", Key, "WJNEW", Rows("{""Name"":""Brand New""}"), "true"))
        Assert.Equal("!Customer Not Found", Api("updatecustomerdetails", Key, "WJNONE", Rows("{""Name"":""x""}"), "false"))
        Assert.Equal("WJC2|Renamed Two" & vbLf & "WJNEW|Brand New", Q("pbs.mdb", "select CustCode, Name from customer where CustCode in ('WJC2', 'WJNEW', 'WJNONE') order by CustCode"))
    End Sub

    <Fact>
    Public Sub UpdateInvoice()
        ' The values after the key are the header row, the line rows, the area, and "X". PmtMethod
        ' 1 is paid at once, so the final column read back (UnPaid) is 0.
        Dim r = Api("updateinvoice", Key, Rows("{""CustCode"":""WJC1"",""OrderNo"":""W1"",""PmtMethod"":""1""}"), Rows("{""Part"":""WJ1"",""Qty"":""2"",""Price"":""20""}"), "WH1", "X")
        Assert.Matches("^Invoice Created: IE\d+$", r)
        ' The reply ends with the new ID after its last space.
        Dim id = r.Split(" "c).Last()
        ' 2 × 20 = 40 subtotal, 10% tax gives 4, and the total is 44.
        Assert.Equal("IE|WJC1|W1|WH1|40.0|4.0|44.0|0.0", Q("pbs.mdb", "select TrnType, CustCode, OrderNo, Area, SubTotal, GST, Total, UnPaid from pbstrans where ID = '" & id & "'"))
        Assert.Equal("1.0|WJ1|2.0|20.0|40.0", Q("pbs.mdb", "select Lne, Part, Supp, Price, Nett from stktrans where ID = '" & id & "'"))
        ' Both the part's total stock and its WH1 area stock drop from 10 to 8, so an invoice
        ' moves stock at both levels.
        Assert.Equal("8.0|8.0", Q("pbs.mdb", "select p.InStkQty, c.InStkQty from product p, prodcsgn c where p.Part = 'WJ1' and c.Part = 'WJ1' and c.Area = 'WH1'"))
        ' Reading the invoice back through gettransactiondetails shows the written rows are
        ' visible to the read jobs.
        Assert.Contains("""ID"":""" & id & """", Api("gettransactiondetails", Key, "IE", id))
    End Sub

    ' On account (PmtMethod 9) the bill-to customer's balance grows by each invoice; a note line moves no stock.
    <Fact>
    Public Sub UpdateInvoiceOnAccount()
        ' The second line is a note: empty Part, zero quantity and price, Note "Memo".
        Dim lines = Rows("{""Part"":""WJ7"",""Qty"":""1"",""Price"":""20"",""Note"":""""},{""Part"":"""",""Qty"":""0"",""Price"":""0"",""Note"":""Memo""}")
        For Each o In {"A1", "A2"}
            ' Two invoices on account for WJC4. Its BillTo is WJC3, so the balance lands on WJC3.
            Assert.StartsWith("Invoice Created: IE", Api("updateinvoice", Key, Rows("{""CustCode"":""WJC4"",""OrderNo"":""" & o & """,""PmtMethod"":""9""}"), lines, "WH1", "X"))
        Next
        ' Each invoice is 20 plus 2 tax = 22, so WJC3 holds 44 in both Current and Total while
        ' WJC4 stays at 0.
        Assert.Equal("WJC3|44.0|44.0" & vbLf & "WJC4|0.0|0.0", Q("pbs.mdb", "select CustCode, [Current], Total from customer where CustCode in ('WJC3', 'WJC4') order by CustCode"))
        ' 44 is over WJC3's limit of 30, so asking about WJC4 reports the bill-to customer's
        ' limit.
        Assert.Equal("CREDITWARN=BillTo over credit limit...", Api("getcustomercreditstatus", Key, "WJC4"))
        ' The note line's empty Part created no area stock row.
        Assert.Equal("0", Q("pbs.mdb", "select count(*) from prodcsgn where Part = ''"))
    End Sub

    <Fact>
    Public Sub UpdateOrder()
        ' Same parameter order as updateinvoice: header, lines, area, "X".
        Dim r = Api("updateorder", Key, Rows("{""CustCode"":""WJC1"",""OrderNo"":""O1""}"), Rows("{""Part"":""WJ2"",""Qty"":""3"",""Price"":""20""}"), "WH1", "X")
        Assert.Matches("^Packslip Created: CO\d+$", r)
        Dim id = r.Split(" "c).Last()
        ' The packslip is written to pbo.mdb, not pbs.mdb. 3 × 20 = 60 plus 10% tax = 66.
        Assert.Equal("CO|O1|66.0|WJ2|3.0", Q("pbo.mdb", "select p.TrnType, p.OrderNo, p.Total, s.Part, s.Ord from pbstrans p, stktrans s where p.ID = '" & id & "' and s.ID = p.ID"))
        ' A customer order reserves stock rather than moving it: CustOrdQty rises by 3 on the part
        ' and in WH1, and InStkQty is left alone.
        Assert.Equal("3.0|3.0", Q("pbs.mdb", "select p.CustOrdQty, c.CustOrdQty from product p, prodcsgn c where p.Part = 'WJ2' and c.Part = 'WJ2' and c.Area = 'WH1'"))
        Assert.Contains("""ID"":""" & id & """", Api("gettransactiondetails", Key, "CO", id))
    End Sub

    <Fact>
    Public Sub UpdatePurchaseOrder()
        ' No line price is posted, so the part's CurrCost of 8 is used: 4 × 8 = 32 nett, plus 10%
        ' = 35.2. The empty fourth value asks for no mail, and the area is fifth.
        Dim r = Api("updatepurchaseorder", Key, Rows("{""SuppCode"":""WJS1"",""OrderNo"":""P1""}"), Rows("{""Part"":""WJ3"",""Qty"":""4""}"), "", "WH1")
        Assert.Matches("^Purchase Order: SO\d+;Email: Not Requested$", r)
        ' Splitting "Purchase Order: SO…;Email: …" on spaces and semicolons puts the ID at index
        ' 2.
        Dim id = r.Split(" "c, ";"c)(2)
        Assert.Equal("WJS1|P1|WH1|35.2|WJ3|4.0|32.0", Q("pbo.mdb", "select p.SuppCode, p.Reference, p.Area, p.Total, s.Part, s.Ord, s.Nett from pbstrans p, stktrans s where p.ID = '" & id & "' and s.ID = p.ID"))
        ' The ordered quantity is added to the part's SuppOrdQty.
        Assert.Equal("4.0", Q("pbs.mdb", "select SuppOrdQty from product where Part = 'WJ3'"))
    End Sub

    <Fact>
    Public Sub UpdatePurchaseOrderEmailed()
        ' The options row {"Send":"true"} makes the job mail the order to the supplier's
        ' SalesEmail, since EmailSupplierOrderYN is 1.
        Dim r = Api("updatepurchaseorder", Key, Rows("{""SuppCode"":""WJS1"",""OrderNo"":""P2""}"), Rows("{""Part"":""WJ7"",""Qty"":""2""}"), Rows("{""Send"":""true""}"), "WH1")
        Assert.Matches("^Purchase Order: SO\d+;Email: Success$", r)
        Dim id = r.Split(" "c, ";"c)(2)
        ' The message is found by its subject, which carries the ID, and by the folder-specific
        ' address. Its PDF attachment is named after the ID.
        Dim pdf = TestCompany.Attachment(TestCompany.Mail("Subject: Purchase Order: " & id, "To: supp-" & Path.GetFileName(co.Folder)), id & ".pdf")
        ' The asserts match text as it sits in the PDF's parenthesised strings: here the ID, the
        ' supplier code and the supplier name.
        Assert.Contains("(" & id & " WJS1 Supp One ", pdf)
        Assert.Contains("(1 WJ7 Seven 2 8 16)", pdf)
    End Sub

    <Fact>
    Public Sub CreateDelDktFromSuppOrd()
        ' The empty second value leaves the docket to take the order's lines as they are.
        Dim r = Api("createdeldktfromsuppord", Key, "SO900", "")
        Assert.Matches("^DELDKT: GI\d+$", r)
        Assert.Equal("WJS1|DEL DKT|1|WJ3|5.0|SO900::1|4.0", Q("pbs.mdb", "select p.SuppCode, p.InvNo, p.DelDocket, s.Part, s.Supp, s.IDLine, s.SalesTax from pbstrans p, stktrans s where p.ID = '" & r.Split(" "c)(1) & "' and s.ID = p.ID"))
    End Sub

    <Fact>
    Public Sub UpdateBranchTransfer()
        ' ToArea is posted in lower case on purpose: the stored row and the area stock show WH2 in
        ' upper case.
        Dim r = Api("updatebranchtransfer", Key, Rows("{""FromArea"":""WH1"",""ToArea"":""wh2""}"), Rows("{""Part"":""WJ4"",""Qty"":""3""}"), "")
        Assert.Matches("^Branch Transfer: BT\d+;Email: Not Requested$", r)
        ' The transfer row carries status R along with both areas.
        Assert.Equal("WH1|WH2|R|WJ4|3.0", Q("pbs.mdb", "select p.FromArea, p.ToArea, p.Status, s.Part, s.Qty from pbstrans p, stktrans s where p.ID = '" & r.Split(" "c, ";"c)(2) & "' and s.ID = p.ID"))
        ' 3 of WJ4 leave WH1 (10 − 3 = 7), and WH2 gets a new area row holding 3.
        Assert.Equal("WH1|7.0" & vbLf & "WH2|3.0", Q("pbs.mdb", "select Area, InStkQty from prodcsgn where Part = 'WJ4' order by Area"))
    End Sub

    <Fact>
    Public Sub UpdateBranchTransferEmailed()
        ' A fresh address each run, so the mail search can only match this transfer's message.
        Dim mailTo = "wh2-" & Guid.NewGuid().ToString("N") & "@example.test"
        ' The recipient comes from the header's EmailTo, not from the company or supplier.
        Dim r = Api("updatebranchtransfer", Key, Rows("{""FromArea"":""WH1"",""ToArea"":""WH2"",""EmailTo"":""" & mailTo & """}"), Rows("{""Part"":""WJ7"",""Qty"":""1""}"), Rows("{""Send"":""true""}"))
        Assert.Matches("^Branch Transfer: BT\d+;Email: Success$", r)
        Dim id = r.Split(" "c, ";"c)(2)
        Dim pdf = TestCompany.Attachment(TestCompany.Mail("Subject: Branch Transfer: " & id, "To: " & mailTo), id & ".pdf")
        Assert.Contains("(" & id & " WH1 WH2 ", pdf)
        Assert.Contains("(1 WJ7 Seven 1)", pdf)
    End Sub

    <Fact>
    Public Sub UpdateStocktake()
        ' The values are the header (area and user), counted parts, location rows to update, and
        ' two empty values. Location UID 1 gets CustOrdQty 2.
        Dim r = Api("updatestocktake", Key, Rows("{""CsgnArea"":""WH1"",""PBSUser"":""wj""}"), Rows("{""Part"":""WJ5"",""Qty"":""6""}"), Rows("{""UID"":""1"",""CustOrdQty"":""2""}"), "", "")
        ' The reply is "Stock:" with the stocktake ID, then "~Lcn:" with the count of location
        ' rows written (one here).
        Assert.Matches("^Stock:ST\d+~Lcn:1$", r)
        ' Splitting on ":" and "~" gives "Stock", the ST ID, "Lcn", then the count, so index 1 is
        ' the ID.
        Assert.Equal("WH1|wj|WJ5|6.0", Q("pbs.mdb", "select p.CsgnArea, p.PbsUser, s.Part, s.Qty from pbstrans p, stktrans s where p.ID = '" & r.Split(":"c, "~"c)(1) & "' and s.ID = p.ID"))
        ' The count of 6 replaces the stock of 10 on the part and in WH1 alike, and location UID
        ' 1's CustOrdQty becomes 2.
        Assert.Equal("6.0|6.0|2.0", Q("pbs.mdb", "select p.InStkQty, c.InStkQty, l.CustOrdQty from product p, prodcsgn c, prodlcn l where p.Part = 'WJ5' and c.Part = 'WJ5' and c.Area = 'WH1' and l.UID = 1"))
    End Sub

    ' Through the remote server: every location row gets the date, and an & (sent as ^) in its data arrives whole.
    <Fact>
    Public Sub UpdateStocktakeRemote()
        ' Two blank location rows with UIDs above 30 let the final query read back only this
        ' test's rows.
        Q("pbs.mdb", "insert into ProdLcn (UID, Part) values (31, ''), (32, '')")
        ' Posted under WJREMOTE, so the job goes through the remote server to the same company.
        ' "^" in "A^B" is how an ampersand is sent.
        Dim r = Api("updatestocktake", "WJREMOTE", Rows("{""CsgnArea"":""WH1"",""PBSUser"":""wj""}"), Rows("{""Part"":""WJ5"",""Qty"":""6""}"), Rows("{""UID"":""31"",""Part"":""A^B""},{""UID"":""32"",""Part"":""C""}"), "", "")
        Assert.Matches("^Stock:ST\d+~Lcn:2$", r)
        ' The third column is 1 when LastUpdated is set: both rows, not just the first, must get
        ' the date, and "A^B" must be stored as "A&B".
        Assert.Equal("31|A&B|1" & vbLf & "32|C|1", Q("pbs.mdb", "select UID, Part, LastUpdated is not null from prodlcn where UID > 30 order by UID"))
    End Sub

    <Fact>
    Public Sub UpdateLocationCOQty()
        ' The reply is "1" for the row written.
        Assert.Equal("1", Api("updatelocationcoqty", Key, Rows("{""UID"":""2"",""Qty"":""3""}")))
        ' 4.0 rather than 3.0 shows the posted quantity is added to what the row already held.
        Assert.Equal("4.0", Q("pbs.mdb", "select CustOrdQty from prodlcn where UID = 2"))
    End Sub

    <Fact>
    Public Sub UpdateRemoteFileData()
        ' The values are the folder, the file name, a header line, the data and an empty value.
        ' The data holds the literal text "vbcrlf", which the job turns into line breaks.
        Assert.Equal("Success", Api("updateremotefiledata", Key, "./db/wjfiles", "wj.txt", "H1", "a,bvbcrlfc,d", ""))
        ' "./db/wjfiles" resolves to a wjfiles folder inside the company folder. The file holds
        ' the header and each data line, each ending in CRLF.
        Assert.Equal("H1" & vbCrLf & "a,b" & vbCrLf & "c,d" & vbCrLf, File.ReadAllText(Path.Combine(CoDir, "wjfiles", "wj.txt")))
    End Sub

    ' The update stand-in serves PEACH_FILES; the zip's Update/wjupdate.txt lands in the site's bin.
    Private Sub WithUpdate(check As Action(Of String))
        ' served is the folder the update server hands out, and src is the PeachAPI site that
        ' applies the update.
        Dim served = Environment.GetEnvironmentVariable("PEACH_FILES"), src = Path.Combine(co.Root, "PeachAPI")
        Dim upd = Path.Combine(co.Folder, "wjzip", "Update")
        Directory.CreateDirectory(upd)
        Directory.CreateDirectory(Path.Combine(served, "api"))
        File.WriteAllText(Path.Combine(upd, "wjupdate.txt"), "v2")
        ' python3's zipfile module with -c builds apiupdate.zip holding the Update folder and its
        ' wjupdate.txt. That folder name decides where the file lands in the site.
        TestCompany.Run("python3", "-m zipfile -c """ & Path.Combine(served, "api", "apiupdate.zip") & """ """ & upd & """")
        Try
            ' The check gets the path where the update's file should appear in the site's bin.
            check(Path.Combine(src, "bin", "wjupdate.txt"))
        Finally
            ' The cleanup runs even when the check fails, removing the landed file, its .bak, the
            ' downloaded zip and any extracted Update folder, so the next update test starts with
            ' none of them. File.Delete does nothing for a missing file.
            For Each f In {"bin/wjupdate.txt", "bin/wjupdate.bak", "peachAPIUpdate.zip"}
                File.Delete(Path.Combine(src, f))
            Next
            If Directory.Exists(Path.Combine(src, "bin", "Update")) Then Directory.Delete(Path.Combine(src, "bin", "Update"), True)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateApiVersion()
        WithUpdate(Sub(f)
                       ' Applying the update reports success with the running version, and the
                       ' zip's file text "v2" is then in bin.
                       Assert.StartsWith("Success - Current Version: ", Api("updateapiversion"))
                       Assert.Equal("v2", File.ReadAllText(f))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CheckMinVersion()
        WithUpdate(Sub(f)
                       ' A minimum of 2.18 is met: the plain version comes back and nothing is
                       ' installed.
                       Assert.Equal("2.18.0.0", Api("checkminversion", "2.18"))
                       Assert.False(File.Exists(f))
                       ' A minimum of 2.19 is not met: the reply is a version ending in "*", and
                       ' the update has been installed by the time the check returns.
                       Assert.Matches("^[\d.]+\*$", Api("checkminversion", "2.19"))
                       Assert.True(File.Exists(f))
                   End Sub)
    End Sub

    <Fact>
    Public Sub WriteErrors()
        ' A valid one-line parts list, reused so that each call fails on one thing only.
        Dim parts = Rows("{""Part"":""WJ1"",""Qty"":""1"",""Price"":""1""}")
        ' An unknown part is named in the error.
        Assert.Equal("!Invalid Parts List: NOPART", Api("updateinvoice", Key, Rows("{""CustCode"":""WJC1"",""OrderNo"":""E1"",""PmtMethod"":""1""}"), Rows("{""Part"":""NOPART"",""Qty"":""1"",""Price"":""1""}"), "WH1", "X"))
        Assert.Equal("!PmtMethod missing", Api("updateinvoice", Key, Rows("{""CustCode"":""WJC1"",""OrderNo"":""E2""}"), parts, "WH1", "X"))
        Assert.Equal("!CustCode not valid - add customer to system first", Api("updateinvoice", Key, Rows("{""CustCode"":""NOCUST"",""OrderNo"":""E3"",""PmtMethod"":""1""}"), parts, "WH1", "X"))
        ' WJOFF has no branch system, so a transfer there is refused.
        Assert.Equal("!Branch System not activated in this system", Api("updatebranchtransfer", "WJOFF", Rows("{""FromArea"":""WH1"",""ToArea"":""WH2""}"), parts, ""))
        ' None of the failed invoices left a transaction row; all their OrderNo values start with
        ' E.
        Assert.Equal("0", Q("pbs.mdb", "select count(*) from pbstrans where OrderNo like 'E%'"))
    End Sub

End Class
