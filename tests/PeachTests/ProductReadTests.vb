' PeachAPI's read jobs (products, customers, suppliers, transactions, mobile user, report links), posted as its
' clients post them, on rows added to the test company (codes starting PR).
<Collection("sites")>
Public Class ProductReadTests
    Private ReadOnly co As TestCompany
    ''' <summary>
    ''' Company folders already seeded, shared by every instance of this class because xUnit builds
    ''' a new instance for each test. The PR rows are plain inserts, so this set keeps them to one
    ''' run per folder.
    ''' </summary>
    Private Shared ReadOnly Seeded As New HashSet(Of String)

    ''' <summary>
    ''' Tests can run in parallel, so the seeding runs under a lock. HashSet.Add returns False for a
    ''' folder it already holds, and then Seed is skipped.
    ''' </summary>
    Public Sub New(co As TestCompany)
        Me.co = co
        SyncLock Seeded
            If Seeded.Add(co.Folder) Then Seed()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Seeds through the sqlite3 command line. pbs.mdb gets products, stock by area, customers,
    ''' suppliers and invoices; pbo.mdb gets the orders. The Info, PbsInfo, BusInfo, GLInfo and
    ''' global report-pin rows are guarded by "where not exists", so they can join rows already in
    ''' the company.
    ''' </summary>
    Private Sub Seed()
        ' Values the tests depend on: PRA100 has Price2 18 and a break of 10 at Price3 15, while
        ' PRA200 has no break. PRCUST1 is on price level 2 with its own 25 for PRA200. PRWARN owes
        ' 100 on an invoice due in 2000, and PRSTOP has ChkCredit 1. PRA100 has stock in PRW1 (3,
        ' A1) and PRW2 (6, B1), but PRA200 only in PRW1 (4, A2).
        TestCompany.Run("sqlite3", """" & Path.Combine(co.Folder, "pbs.mdb") & """",
            "insert into Info (Name, PbsDate) select 'Test Company', '2024-06-30 00:00:00' where not exists (select 1 from Info);" &
            "insert into PbsInfo (TaxRateG) select 10 where not exists (select 1 from PbsInfo);" &
            "insert into BusInfo (LastMthUID) select 0 where not exists (select 1 from BusInfo);" &
            "insert into GLInfo (GLYN) select 0 where not exists (select 1 from GLInfo);" &
            "update PbsInfo set WarnCustomerDays = 1, ObserveCreditLimit = 0;" &
            "insert into UserList (UserName, Field, Value) select 'global', 'option_reportpincode', '999' where not exists (select 1 from UserList where Field = 'option_reportpincode');" &
            "insert into UserList (UserName, Field, Value) values ('PRMOBILE', 'option_mobilepin', '4321'), ('PRMOBILE', 'option_homearea', 'PRW1');" &
            "insert into CsgnArea (Area, Name) values ('PRW1', 'PR warehouse'), ('PRW2', 'PR branch');" &
            "insert into Product (Part, Descr, GrpCode, SubGroup, TaxCode, Price1, Price2, Price3, PQty3, CurrCost, InStkQty, OEM, UnitQty, PackSize) values " &
            "('PRA100', 'Widget alpha', 'PRG', 'PRS1', 'G', 20, 18, 15, 10, 8, 5, 'OEMX1', 1, 6)," &
            "('PRA200', 'Widget beta', 'PRG', 'PRS2', 'G', 30, 27, 0, 0, 12, 7, 'OEMX2', 1, 1)," &
            "('PRB300', 'Gadget', 'PRH', '', 'G', 50, 45, 0, 0, 20, 1, '', 1, 1), ('PRD100', 'Dash" & ChrW(&H2014) & "and" & ChrW(&H2022) & "bullet', 'PRH', '', 'G', 5, 0, 0, 0, 2, 0, '', 1, 1);" &
            "insert into ProdCsgn (Part, Area, InStkQty, Location) values ('PRA100', 'PRW1', 3, 'A1'), ('PRA200', 'PRW1', 4, 'A2'), ('PRA100', 'PRW2', 6, 'B1');" &
            "insert into ProdAlt (SuppProd, SuppCode, SuppPart, SuppCost) values ('PRA100', 'PRSUP1', 'SA-100', 7.5), ('PRA200', 'PRSUP1', 'SA-200', 11);" &
            "insert into ProdGrph (Part, Year, Month, SalesQty) values ('PRA100', 2024, 5, 3), ('PRA100', 2024, 6, 4);" &
            "insert into ProdLcn (Part, CustOrdQty) values ('PRA100', 2); insert into ProdPack (Part) values ('PRA100'); insert into Kit (KitCode, KitPart) values ('PRA100', 'PRB300');" &
            "insert into Customer (CustCode, Name, PriceLvl, Days, Total, ChkCredit) values ('PRCUST1', 'PR Customer One', '2', 0, 0, 0)," &
            "('PRCUST2', 'PR Customer Two', '1', 0, 0, 0), ('PRGOOD', 'PR Good', '1', 30, 100, 0), ('PRWARN', 'PR Warn', '1', 30, 500, 0), ('PRSTOP', 'PR Stop', '1', 0, 0, 1);" &
            "insert into CustPrce (CustCode, Part, Price) values ('PRCUST1', 'PRA200', 25);" &
            "insert into Supplier (SuppCode, Name) values ('PRSUP1', 'PR Supplier One'), ('PRSUP2', 'PR Supplier Two');" &
            "insert into Pbstrans (ID, TrnType, CustCode, BillTo, Name, DueDate, Total, UnPaid) values ('IE9001', 'IE', 'PRWARN', 'PRWARN', 'PR Warn', '2000-01-01 00:00:00', 110, 100)," &
            "('IE9002', 'IE', 'PRCUST1', 'PRCUST1', 'PR Customer One', '2024-06-01 00:00:00', 77, 77), ('IE9003', 'IE', 'PRCUST1', 'PRCUST1', 'PR Customer One', '2024-06-02 00:00:00', 20, 20);" &
            "insert into Stktrans (ID, Lne, Part, [Desc], Ord, Supp, Price, Nett) values ('IE9002', 1, 'PRA100', 'Widget alpha', 2, 2, 20, 40), ('IE9002', 2, 'PRA200', 'Widget beta', 1, 1, 30, 30);")
        ' Orders go in the second database. CO9001's lines carry PRCUST1's prices, 18 and 25, and
        ' SO9001's lines carry the supplier part numbers SA-100 and SA-200.
        TestCompany.Run("sqlite3", """" & Path.Combine(co.Folder, "pbo.mdb") & """",
            "insert into Pbstrans (ID, TrnType, CustCode, SuppCode, Name, Total) values ('CO9001', 'CO', 'PRCUST1', '', 'PR Customer One', 58), ('SO9001', 'SO', '', 'PRSUP1', 'PR Supplier One', 30);" &
            "insert into Stktrans (ID, Lne, Part, [Desc], Ord, Supp, Price, Nett, SuppPart) values ('CO9001', 1, 'PRA100', 'Widget alpha', 1, 1, 18, 18, ''), ('CO9001', 2, 'PRA200', 'Widget beta', 1, 1, 25, 25, '')," &
            "('SO9001', 1, 'PRA100', 'Widget alpha', 2, 0, 7.5, 15, 'SA-100'), ('SO9001', 2, 'PRA200', 'Widget beta', 1, 0, 11, 11, 'SA-200');")
        ' The same company reached through the remote-server stand-in.
        File.AppendAllText(co.ConnFile, "PRREMOTE|" & co.Folder & "|" & If(Environment.GetEnvironmentVariable("PEACH_REMOTE"), "127.0.0.1:8081") & vbLf)
    End Sub

    ' Page_Load reads only positions: each value goes after a "name=".
    Private Function Api(ParamArray values() As String) As String
        ' Names are p0, p1, ... in argument order. Each value is escaped so that JSON, spaces and
        ' ampersands survive form decoding; for example, Api("a", "b c") posts "p0=a&p1=b%20c".
        Dim body = String.Join("&", values.Select(Function(v, i) "p" & i & "=" & Uri.EscapeDataString(v)))
        ' Item2 of the fetch result is the response body, returned as text.
        Return co.Fetch("/peachapi/PeachAPI.aspx", body).Item2
    End Function

    ''' <summary>
    ''' Counts case-insensitive regex matches, so a test can check how many rows a reply holds
    ''' without parsing its JSON.
    ''' </summary>
    Private Shared Function Count(text As String, pattern As String) As Integer
        Return RegularExpressions.Regex.Matches(text, pattern, RegularExpressions.RegexOptions.IgnoreCase).Count
    End Function

    <Fact>
    Public Sub GetProductDetails()
        ' Arguments are job, company key, field list {"f":[{"n":...}]}, filter {"x":[...]}, an
        ' empty area and a final "X". Only PRA100 and PRA200 are in group PRG.
        Dim r = Api("getproductdetails", TestCompany.Key, "{""f"":[{""n"":""Descr""},{""n"":""Price1""},{""n"":""LastModified""}]}", "{""x"":[{""GrpCode"":""PRG""}]}", "", "X")
        ' PRB300 and PRD100 are in group PRH, so the filter leaves exactly two parts.
        Assert.Equal(2, Count(r, """Part"":""PRA[12]00"""))
        ' Values come back as strings in the order of the field list. LastModified was never
        ' seeded and comes back as an empty string.
        Assert.Contains("""Descr"":""Widget beta"",""Price1"":""30"",""LastModified"":""""", r)
        ' NOAREA is not in CsgnArea, so the job answers with a "!" message instead of rows.
        Assert.StartsWith("!", Api("getproductdetails", TestCompany.Key, "{""f"":[{""n"":""Descr""}]}", "", "NOAREA", "X"))
    End Sub

    <Fact>
    Public Sub GetProductMultiSearch()
        ' Searches "PRA" with all three flags True, area PRW1, customer PRCUST1 and supplier
        ' PRSUP1.
        Dim r = Api("getproductmultisearch", TestCompany.Key, "PRA", "", "True", "True", "True", "PRW1", "PRCUST1", "PRSUP1")
        Assert.StartsWith("{""search"":{""product"":[", r)
        Assert.Equal(2, Count(r, """part"":""PRA[12]00"",""descr"""))
        ' PRA200's overall InStkQty is 7, so "4" shows that the area column reads its PRW1 row in
        ' ProdCsgn.
        Assert.Contains("""areainstkqty"":""4""", r)
        ' 25 is PRCUST1's CustPrce row for PRA200, shown in place of the 27 at its price level 2.
        Assert.Contains("""CustomerPrice"":""25""", r)
        ' With the flags False, True, False and no area, customer or supplier, "SA-" matches the
        ' ProdAlt supplier part numbers of both PRSUP1 rows.
        r = Api("getproductmultisearch", TestCompany.Key, "SA-", "", "False", "True", "False", "", "", "")
        Assert.Equal(2, Count(r, """supppart"":""SA-[12]00"""))
        ' An empty search string is refused with a message rather than matching everything.
        Assert.Equal("!Need Search String", Api("getproductmultisearch", TestCompany.Key, "", "", "True", "True", "True", "", "", ""))
        ' An em dash or a bullet in a value is text, not a DX delimiter.
        Assert.Contains("""Part"":""PRD100"",""Descr"":""Dash" & ChrW(&H2014) & "and" & ChrW(&H2022) & "bullet""", Api("getproductmultisearch", TestCompany.Key, "PRD1", "", "True", "False", "False", "", "", ""))
    End Sub

    <Fact>
    Public Sub GetProductDetailsList()
        ' Three parts with an unknown one in the middle, to check that order is kept and a missing
        ' part still gets its own row.
        Dim parts = "{""p"":[{""part"":""PRA100""},{""part"":""NOSUCH""},{""part"":""PRA200""}]}"
        ' The reply reports the picture file's write time, so the test writes an empty file and
        ' fixes that time.
        Dim pic = Path.Combine(co.Folder, "peachonline", "pics", "PRA100.jpg")
        Directory.CreateDirectory(Path.GetDirectoryName(pic))
        File.WriteAllText(pic, "")
        ' The time 2024-01-02 03:04:05 becomes the suffix v=20240102030405 after the file name in
        ' picturefilelist.
        File.SetLastWriteTime(pic, New Date(2024, 1, 2, 3, 4, 5))
        ' Arguments are parts, area PRW1, customer PRCUST1, an empty supplier and the remaining
        ' options.
        Dim r = Api("getproductdetailslist", TestCompany.Key, parts, "PRW1", "PRCUST1", "", "", "", "False", "")
        Assert.Contains("""picturefilelist"":""PRA100.jpg?v=20240102030405""", r)
        ' NOSUCH keeps its place between the two real parts and carries Descr "Not Found".
        Assert.Matches("""Part"":""PRA100"",""Descr"":""Widget alpha"".*""Part"":""NOSUCH"",""Descr"":""Not Found"".*""Part"":""PRA200""", r)
        ' 4 is PRA200's stock in PRW1, not its overall 7.
        Assert.Contains("""InStkQty"":""4""", r)
        Assert.Contains("""CustomerPrice"":""25""", r)
        ' PricingLevels pairs PQty3 with Price3, giving 10:15 for PRA100.
        Assert.Contains("""PricingLevels"":""10:15""", r)
        ' With a supplier in place of a customer, rows gain SuppPart and SuppCost from PRSUP1's
        ' ProdAlt rows.
        r = Api("getproductdetailslist", TestCompany.Key, parts, "", "", "PRSUP1", "", "", "False", "")
        Assert.Contains("""SuppPart"":""SA-200"",""SuppCost"":""11""", r)
        ' An unknown customer or supplier fails the whole request, not just one row.
        Assert.Equal("!Customer not found", Api("getproductdetailslist", TestCompany.Key, parts, "", "NOCUST", "", "", "", "False", ""))
        Assert.Equal("!Supplier not found", Api("getproductdetailslist", TestCompany.Key, parts, "", "", "NOSUPP", "", "", "False", ""))
    End Sub

    <Fact>
    Public Sub GetProductControlData()
        ' Reads a single part's control data, a reply with one section per related table.
        Dim r = Api("getproductcontroldata", TestCompany.Key, "", "PRA100", "")
        Assert.StartsWith("{""productcontrol"":{""product"":[{", r)
        Assert.Contains("""Descr"":""Widget alpha""", r)
        ' [^]]* keeps the match inside the prodalt array.
        Assert.Matches("""prodalt"":\[\{[^]]*""SuppPart"":""SA-100""", r)
        ' PRA100 has two ProdGrph rows, for months 5 and 6 of 2024.
        Assert.Equal(2, Count(r, """Part"":""PRA100"",""Year"":""2024"""))
        Assert.Matches("""prodlcn"":\[\{[^]]*""CustOrdQty"":""2""", r)
        ' prodpdf is an empty array because no rows of its own were seeded. The expected text
        ' fixes the order and closing of the last three sections.
        Assert.Contains("""prodpdf"":[],""prodpack"":[{""Part"":""PRA100""}],""prodkit"":[{""KitCode"":""PRA100"",""KitPart"":""PRB300""}]}}", r)
    End Sub

    <Fact>
    Public Sub GetStktransProdData()
        ' SO9001 is in pbo.mdb. PRW1 selects the area whose ProdCsgn rows fill AreaDetails.
        Dim r = Api("getstktransproddata", TestCompany.Key, "SO9001", "PRW1")
        Assert.Equal(2, Count(r, """ID"":""SO9001"",""Lne"""))
        Assert.Contains("""AreaDetails"":[{", r)
        ' A2 is PRA200's location in PRW1.
        Assert.Contains("""Location"":""A2""", r)
        ' PackSize 6 belongs to PRA100, the order's first line.
        Assert.Contains("""PackingDetails"":{""UnitQty"":""1"",""PackSize"":""6""", r)
        ' The error message names the ID that was asked for.
        Assert.Equal("!SO9999 not found", Api("getstktransproddata", TestCompany.Key, "SO9999", ""))
    End Sub

    <Fact>
    Public Sub GetCustomerSearch()
        ' Matches by code prefix, so PRCUST1 and PRCUST2 are found but PRGOOD, PRWARN and PRSTOP
        ' are not.
        Dim r = Api("getcustomersearch", TestCompany.Key, "PRCUST", "")
        Assert.Equal(2, Count(r, """custcode"":""PRCUST[12]"""))
        Assert.Equal("!Need Search String", Api("getcustomersearch", TestCompany.Key, "", ""))
    End Sub

    <Fact>
    Public Sub GetSupplierSearch()
        Dim r = Api("getsuppliersearch", TestCompany.Key, "PRSUP", "")
        Assert.Equal(2, Count(r, """suppcode"":""PRSUP[12]"""))
        ' A search with no match gives an empty supplier list, not an error.
        Assert.Equal("{""supplier"":[]}", Api("getsuppliersearch", TestCompany.Key, "NOSUPP", ""))
    End Sub

    <Fact>
    Public Sub GetProductPriceAvail()
        ' Arguments are parts, field list, area PRW1 and customer PRCUST1.
        Dim r = Api("getproductpriceavail", TestCompany.Key, "{""p"":[{""part"":""PRA100""},{""part"":""PRA200""}]}", "{""f"":[{""n"":""Descr""},{""n"":""InStkQty""}]}", "PRW1", "PRCUST1", "X")
        ' InStkQty 3 is PRA100's PRW1 row. CustomerPrice 18 is Price2 because PRCUST1's PriceLvl
        ' is 2, and QtyBreak 10:15 comes from PQty3 and Price3.
        Assert.Contains("""Part"":""PRA100"",""Descr"":""Widget alpha"",""InStkQty"":""3"",""ValidPart"":""True"",""QtyBreak"":""10:15"",""CustomerPrice"":""18""", r)
        ' PRA200's PQty3 is 0, so QtyBreak is empty. Its CustPrce 25 is shown rather than Price2
        ' 27.
        Assert.Contains("""Part"":""PRA200"",""Descr"":""Widget beta"",""InStkQty"":""4"",""ValidPart"":""True"",""QtyBreak"":"""",""CustomerPrice"":""25""", r)
        Assert.Equal("!Customer not found", Api("getproductpriceavail", TestCompany.Key, "{""p"":[{""part"":""PRA100""}]}", "{""f"":[{""n"":""Descr""}]}", "", "NOCUST", "X"))
        ' An area not in CsgnArea fails the request.
        Assert.StartsWith("!", Api("getproductpriceavail", TestCompany.Key, "{""p"":[{""part"":""PRA100""}]}", "{""f"":[{""n"":""Descr""}]}", "NOAREA", "", "X"))
    End Sub

    ' PRW2 holds a row for PRA100 only, after its PRW1 row: each part shows PRW2's own row or none, locally and remotely.
    <Fact>
    Public Sub GetProductPriceAvailOtherArea()
        ' The request after job and key, reused unchanged for both company keys.
        Dim req = {"{""p"":[{""part"":""PRA100""},{""part"":""PRA200""}]}", "{""f"":[{""n"":""InStkQty""},{""n"":""Location""}]}", "PRW2", "", "X"}
        Dim r = Api({"getproductpriceavail", TestCompany.Key}.Concat(req).ToArray())
        Assert.Contains("""Part"":""PRA100"",""InStkQty"":""6"",""Location"":""B1""", r)
        ' PRA200 has no PRW2 row, so both columns come back empty instead of taking its PRW1
        ' values.
        Assert.Contains("""Part"":""PRA200"",""InStkQty"":"""",""Location"":""""", r)
        ' PRREMOTE, written to ConnFile in Seed, reaches the same folder through the remote server
        ' address. The reply must match the local one exactly.
        Assert.Equal(r, Api({"getproductpriceavail", "PRREMOTE"}.Concat(req).ToArray()))
    End Sub

    <Fact>
    Public Sub GetCustomerDetails()
        ' Customer code plus field list; CustCode leads the row ahead of the requested fields.
        Dim r = Api("getcustomerdetails", TestCompany.Key, "PRCUST1", "{""f"":[{""n"":""Name""},{""n"":""PriceLvl""},{""n"":""LSale""}]}")
        Assert.Equal("{""Customer"":[{""CustCode"":""PRCUST1"",""Name"":""PR Customer One"",""PriceLvl"":""2"",""LSale"":""""}]}", r)
        ' An unknown code fails even with an empty field list.
        Assert.Equal("!Customer Not Found", Api("getcustomerdetails", TestCompany.Key, "NOCUST", ""))
    End Sub

    <Fact>
    Public Sub GetCustomerCreditStatus()
        ' PRGOOD has no invoices and ChkCredit 0, so the reply is empty.
        Assert.Equal("", Api("getcustomercreditstatus", TestCompany.Key, "PRGOOD"))
        ' PRWARN's IE9001 still has 100 unpaid and fell due in 2000. Seed sets WarnCustomerDays to
        ' 1.
        Assert.Equal("CREDITWARN=Unpaid Invoice(s) over 30 days...", Api("getcustomercreditstatus", TestCompany.Key, "PRWARN"))
        ' PRSTOP has no invoices, so its ChkCredit of 1 alone gives the stop message.
        Assert.Equal("CREDITSTOP=Customer on Stop Credit...", Api("getcustomercreditstatus", TestCompany.Key, "PRSTOP"))
        Assert.Equal("!CustCode not found", Api("getcustomercreditstatus", TestCompany.Key, "NOCUST"))
    End Sub

    <Fact>
    Public Sub GetTransactionDetails()
        ' Type IE with the number 9002 given without its prefix.
        Dim r = Api("gettransactiondetails", TestCompany.Key, "IE", "9002", "False")
        Assert.Equal(2, Count(r, """id"":""IE9002"""))
        Assert.Contains("""Price"":""20"",""Nett"":""40""", r)
        ' A full CO ID with True splits the reply into Header and Details arrays, read from
        ' pbo.mdb.
        r = Api("gettransactiondetails", TestCompany.Key, "CO", "CO9001", "True")
        Assert.Matches("(?i)^\{""Header"":\[\{""id"":""CO9001"".*\],""Details"":\[\{.*""part"":""PRA100"".*""part"":""PRA200""", r)
    End Sub

    <Fact>
    Public Sub FilterTransactionRange()
        ' Gives IE9002 a time and PRCUST1 an email, so TransTime and Internet have values to show.
        TestCompany.Sql(Path.Combine(co.Folder, "pbs.mdb"), "update Pbstrans set PbsTime = '10:15' where ID = 'IE9002'; update Customer set Internet = 'pr1@example.com' where CustCode = 'PRCUST1'")
        ' Arguments are type IE, empty, header fields, detail fields, a filter for PRCUST1 and
        ' True.
        Dim r = Api("filtertransactionrange", TestCompany.Key, "IE", "", "{""f"":[{""n"":""CustCode""},{""n"":""Total""},{""n"":""TransTime""},{""n"":""Internet""}]}", "{""f"":[{""n"":""Part""}]}", "{""x"":[{""CustCode"":""PRCUST1""}]}", "True")
        ' PRCUST1 owns IE9002 and IE9003.
        Assert.Equal(2, Count(r, """id"":""IE900[23]"""))
        ' In this layout each header carries its lines as a JSON string, which is why the quotes
        ' are escaped.
        Assert.Contains("""Details"":""[{\""Part\"":\""PRA100\""", r)
        Assert.Contains("""TransTime"":""10:15""", r)
        ' Internet is a customer field, filled for both invoices through their CustCode.
        Assert.Equal(2, Count(r, """internet"":""pr1@example.com"""))
        ' The joined layout: one row per stock line.
        r = Api("filtertransactionrange", TestCompany.Key, "IE", "", "{""f"":[{""n"":""Internet""}]}", "{""f"":[{""n"":""Part""}]}", "{""x"":[{""CustCode"":""PRCUST1""}]}", "False")
        ' IE9002's two stock lines give two rows; IE9003 has no lines and adds none.
        Assert.Equal(2, Count(r, """internet"":""pr1@example.com"""))
    End Sub

    <Fact>
    Public Sub GetMobileUser()
        ' logodate is the logo file's write time, so the file is created with a fixed time.
        Dim logo = Path.Combine(co.Folder, "peachonline", "logo.png")
        Directory.CreateDirectory(Path.GetDirectoryName(logo))
        File.WriteAllText(logo, "")
        File.SetLastWriteTime(logo, New Date(2024, 1, 2, 3, 4, 5))
        ' The pin 4321 matches PRMOBILE's option_mobilepin row in UserList.
        Dim r = Api("getmobileuser", TestCompany.Key, "PRMOBILE", "4321")
        ' Only option_homearea comes back; the pin row is not among the options.
        Assert.Equal("{""logodate"":""20240102030405"",""options"":[{""Field"":""option_homearea"",""Value"":""PRW1""}]}", r)
        ' A wrong pin gets the same message a wrong user name would.
        Assert.Equal("!Invalid Username and Password", Api("getmobileuser", TestCompany.Key, "PRMOBILE", "1111"))
    End Sub

    <Fact>
    Public Sub GetReportUrl()
        ' Arguments are report name, an empty where clause, type C, customer PRWARN and True. The
        ' record count of 1 is PRWARN's one invoice, IE9001.
        Dim r = Api("getreporturl", TestCompany.Key, "unpaid invoices", "", "C", "PRWARN", "True")
        ' Both links point at xlreport.aspx, each with a numeric x value.
        Assert.Matches("^\{""report"":\[\{""recordcount"":""1"",""pdf"":""/peachonline/xlreport.aspx\?x=\d+"",""xls"":""/peachonline/xlreport.aspx\?x=\d+""\}\]\}$", r)
    End Sub

    ' The price list's options go as getreporturl writes them, a plain list led by the customer: PRCUST1 pays Price2
    ' (18) for PRA100 and its own 25 for PRA200.
    <Fact>
    Public Sub GetReportUrlCustomerPriceList()
        ' Replaces this report's columns in the shared peachrpt.mdb with just the part and
        ' @custspecialprice. The spreadsheet then holds the two prices under test.
        TestCompany.Sql(Path.Combine(co.Root, "FentaZa", "reports", "peachrpt.mdb"), "delete from RptCols where RptName = 'Customer Price List'; insert into RptCols (RptName, ColOrder, Field, Text, Formula) " &
                        "values ('Customer Price List', 1, 'product.part', 'Part', ''), ('Customer Price List', 2, '@custspecialprice', 'Your Price', '');")
        ' The filter uses * as the wildcard, as in like 'PRA*'.
        Dim r = Api("getreporturl", TestCompany.Key, "customer price list", "where product.part like 'PRA*'", "P", "PRCUST1", "False")
        ' Takes the xls link from the reply, downloads it and reads the workbook's text; Item3 is
        ' the body as bytes.
        Dim t = TestCompany.XlsxText(co.FetchBytes(RegularExpressions.Regex.Match(r, """xls"":""([^""]+)").Groups(1).Value).Item3)
        ' 18 is PRA100's Price2 at level 2, and 25 is PRCUST1's own price for PRA200.
        Assert.Contains(">18<", t)
        Assert.Contains(">25<", t)
    End Sub
End Class
