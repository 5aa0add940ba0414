' RDL report jobs: PeachReportServer.aspx (viewer, PDF, Excel, transaction document, default report) and the PDF and count
' jobs of PeachReportService.aspx, requested as their clients request them, on rows added to the test company (codes starting RD).
<Collection("sites")>
Public Class RdlReportTests
    ''' <summary>
    ''' The shared company fixture, whose Folder holds pbs.mdb and whose Root is the repository root
    ''' used for report files.
    ''' </summary>
    Private ReadOnly co As TestCompany
    ''' <summary>
    ''' Folders seeded by any instance, so the RD rows go in once per company folder even though
    ''' xUnit builds an instance per test.
    ''' </summary>
    Private Shared ReadOnly Seeded As New HashSet(Of String)

    ''' <summary>
    ''' Seeding runs under a lock so parallel tests on one folder don't insert twice. The Info row
    ''' sets a report date of 30 June 2024 in period 6 of 2024.
    ''' </summary>
    Public Sub New(co As TestCompany)
        Me.co = co
        SyncLock Seeded
            If Seeded.Add(co.Folder) Then
                ' Values the tests depend on: RDC1 (area RDN) has OpenBal 40, IE8101 (110 unpaid,
                ' due 10 Jan, order PO-81) and IE8102 (30, paid 20 June, due 5 July). RDC3 has one
                ' note with action date 5 July. IE8103's lines are kits RDK1 and RDK2, made of
                ' RDP1 and RDP2. RDC1 pays its own 15 for RDP2.
                TestCompany.Run("sqlite3", """" & Path.Combine(co.Folder, "pbs.mdb") & """",
                    "insert into Info (Name, PbsDate, PeriodNo, YearNo) select 'Test Company', '2024-06-30 00:00:00', 6, 2024 where not exists (select 1 from Info);" &
                    "insert into PbsInfo (TaxRateG) select 10 where not exists (select 1 from PbsInfo);" &
                    "insert into Areas (Code, Name) values ('RDN', 'Rd North'), ('RDS', 'Rd South');" &
                    "insert into Customer (CustCode, Name, Area, Phone, Total, [Current], ThirtyDays, OpenBal) values ('RDC1', 'Rd Alpha', 'RDN', '555-01', 110, 60, 50, 40)," &
                    "('RDC2', 'Rd Beta', 'RDS', '555-02', 220, 220, 0, 0), ('RDC3', 'Rd Gamma', 'RDN', '555-03', 33, 0, 0, 33);" &
                    "insert into Collect (CollCust, CollNote, CollDate, CollAction, CollDone) values ('RDC1', 'Rd call about June', '2024-06-01 00:00:00', '2024-06-20 00:00:00', 0)," &
                    "('RDC3', 'Rd sixty days', '2024-06-02 00:00:00', '2024-07-05 00:00:00', 0);" &
                    "insert into Pbstrans (ID, TrnType, CustCode, BillTo, Name, DueDate, InvNo, OrderNo, Total, Paid, UnPaid) values ('IE8101', 'IE', 'RDC1', 'RDC1', 'Rd Alpha', '2024-01-10 00:00:00', '8101', 'PO-81', 110, 0, 110);" &
                    "insert into Pbstrans (ID, TrnType, CustCode, BillTo, Name, DueDate, LastPaid, InvNo, Total, Paid, UnPaid) values ('IE8102', 'IE', 'RDC1', 'RDC1', 'Rd Alpha', '2024-07-05 00:00:00', '2024-06-20 00:00:00', '8102', 30, 30, 0);" &
                    "insert into Stktrans (ID, Lne, Part, [Desc], Ord, Supp, Price, Nett) values ('IE8101', 1, 'RDP1', 'Rd widget', 2, 2, 50, 100), ('IE8101', 2, 'RDP2', 'Rd gadget', 1, 1, 10, 10)," &
                    "('IE8103', 1, 'RDK1', 'Rd kit one', 0, 1, 0, 0), ('IE8103', 2, 'RDK2', 'Rd kit two', 0, 1, 0, 0); insert into Kit (KitCode, KitPart) values ('RDK1', 'RDP1'), ('RDK2', 'RDP2');" &
                    "insert into Product (Part, Descr, InStkQty, Price1, Price2) values ('RDP1', 'Rd widget', 7, 10, 9), ('RDP2', 'Rd gadget', 3, 20, 18);" &
                    "insert into CustPrce (CustCode, Part, Price) values ('RDC1', 'RDP2', 15);")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Encodes the ~-separated fields with NumericX into x and fetches the page. With postBack it
    ''' copies the first page's __VIEWSTATE and posts it to the same URL, then returns that second
    ''' body. Tests use this for PDF, Excel and transaction documents.
    ''' </summary>
    Private Function Report(fields As String, Optional postBack As Boolean = False) As String
        Dim page = "/peachonline/PeachReportServer.aspx?x=" & TestCompany.NumericX(fields)
        Dim r = co.Fetch(page).Item2
        If Not postBack Then Return r
        ' If the page has no __VIEWSTATE the match value is empty and the post still goes.
        Dim vs = RegularExpressions.Regex.Match(r, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
        Return co.Fetch(page, "__VIEWSTATE=" & Uri.EscapeDataString(vs)).Item2
    End Function

    ''' <summary>
    ''' Values are not escaped here, so callers pass text already encoded, such as NumericX output
    ''' or R%26D4.
    ''' </summary>
    Private Function Service(ParamArray values() As String) As String
        Return co.Fetch("/peachonline/PeachReportService.aspx", String.Join("&", values.Select(Function(v, i) "p" & i & "=" & v))).Item2
    End Function

    ''' <summary>
    ''' Creates peachrpt.mdb from PeachOnlineServer/peachrpt.sql only if it is missing, then adds
    ''' one Store row and returns the database path. The text goes inside single quotes unescaped,
    ''' so it must hold no quote.
    ''' </summary>
    Private Function Store(text As String) As String
        Dim db = Path.Combine(co.Root, "FentaZa", "reports", "peachrpt.mdb")
        If Not File.Exists(db) Then
            Directory.CreateDirectory(Path.GetDirectoryName(db))
            TestCompany.Run("sqlite3", """" & db & """", File.ReadAllText(Path.Combine(co.Root, "PeachOnlineServer", "peachrpt.sql")))
        End If
        TestCompany.Run("sqlite3", """" & db & """", "insert into Store (ReportText) values ('" & text & "');")
        Return db
    End Function

    ''' <summary>
    ''' Nine fields: report, where clause (with * as wildcard), company folder, format, group field
    ''' customer.area, a blank and two falses. Format 0 is the viewer, 1 PDF and 2 Excel, and any
    ''' format above 0 posts back.
    ''' </summary>
    Private Function Customers(format As Integer) As String
        Return Report("c_custlist~where customer.custcode like 'RD*'~" & co.Folder & "~" & format & "~customer.area~~false~false~", format > 0)
    End Function

    <Fact>
    Public Sub GroupedReportInViewer()
        ' Viewer format renders the grouped report as an HTML table.
        Dim r = Customers(0)
        Assert.Contains("Group By: CUSTOMER.AREA", r)
        ' grp1 and its header come from the join the grouping adds; fndgst from the report's own Code, compiled at run time.
        Assert.Contains("<td>RDN</td><td>Rd North</td><td></td><td></td><td></td><td>RDC1</td><td>Rd Alpha</td><td>RDN</td><td>110</td><td>10</td>", r)
        ' RDC2 is the only customer in RDS, so its group row holds just that customer.
        Assert.Contains("<td>RDS</td><td>Rd South</td><td></td><td></td><td></td><td>RDC2</td><td>Rd Beta</td><td>RDS</td><td>220</td><td>20</td>", r)
    End Sub

    <Fact>
    Public Sub GroupedReportAsPdf()
        ' PDF text draws each table row as a parenthesised string; RDC3 shares RDN with RDC1.
        Dim r = Customers(1)
        Assert.StartsWith("%PDF", r)
        ' " +" allows any run of spaces between the group header and the row.
        Assert.Matches("\(RDN Rd North +RDC3 Rd Gamma RDN 33 3\)", r)
        ' The email variant (subject, two body parts and a file name after the nine fields) renders the same report.
        r = Report("c_custlist~where customer.custcode like 'RD*'~" & co.Folder & "~1~customer.area~~false~false~~~Your list~Hello~Thanks~custlist", True)
        ' The email variant gives the same row text as the plain PDF.
        Assert.Matches("\(RDN Rd North +RDC3 Rd Gamma RDN 33 3\)", r)
    End Sub

    <Fact>
    Public Sub GroupedReportAsExcel()
        ' Format 2 answers with SpreadsheetML XML, so cell text can be matched directly.
        Dim r = Customers(2)
        Assert.Contains("urn:schemas-microsoft-com:office:spreadsheet", r)
        Assert.Contains("<Data ss:Type=""String"">Rd Beta</Data>", r)
        ' Total 220 is written as a Number cell, not a String.
        Assert.Contains("<Data ss:Type=""Number"">220</Data>", r)
    End Sub

    <Fact>
    Public Sub RdlReportCount()
        ' The count job takes the same nine fields as the viewer; the argument extends the where
        ' clause.
        Dim count = Function(where As String) Service("prs_getrdlreportcountdx", TestCompany.NumericX("c_custlist~where customer.custcode like 'RD*'" & where & "~" & co.Folder & "~0~~~false~false~"))
        ' RDC1 and RDC3 are in RDN.
        Assert.Equal("2", count(" and customer.area = 'RDN'"))
        ' All three RD customers.
        Assert.Equal("3", count(""))
    End Sub

    ' calc_<field>_wtd/ytd_ty columns add up the rows due in the week (Monday to Sunday) and the year of the report date,
    ' Sunday 30 June 2024 here; the year starts in January (YearEndMth 0 or 12). 8102 falls due on Friday 5 July.
    <Fact>
    Public Sub WeekAndYearToDate()
        ' A temporary report copied from PBSDefault.rdl, with one more dataset whose calc_ columns
        ' start at 0 and are filled by the server.
        Dim rdl = Path.Combine(co.Root, "FentaZa", "Reports", "zz_todate.rdl")
        File.WriteAllText(rdl, File.ReadAllText(Path.Combine(co.Root, "FentaZa", "Reports", "PBSDefault.rdl")).Replace("</DataSets>",
            "<DataSet Name=""pbstrans""><Query><DataSourceName>pbs</DataSourceName><CommandText>select pbstrans.id, pbstrans.duedate, pbstrans.total, 0 as calc_total_wtd_ty, 0 as calc_total_ytd_ty from pbstrans</CommandText></Query>" &
            "<Fields><Field Name=""id""><DataField>id</DataField></Field><Field Name=""wtd""><DataField>calc_total_wtd_ty</DataField></Field><Field Name=""ytd""><DataField>calc_total_ytd_ty</DataField></Field></Fields></DataSet></DataSets>"))
        ' Finally deletes the report even when an assertion fails, so no other test sees it.
        Try
            ' The report date is Sunday 30 June 2024, so the week runs from 24 to 30 June.
            Dim r = Report("zz_todate~where pbstrans.id like 'IE810*'~" & co.Folder & "~0~~~false~false~")
            ' IE8101 fell due on 10 January, outside the week (0) but inside the year (110).
            Assert.Contains("<td>IE8101</td><td>0</td><td>110</td>", r)
            ' IE8102's due date of 5 July lies after the week ending 30 June, so wtd is 0, yet the
            ' year total holds its 30.
            Assert.Contains("<td>IE8102</td><td>0</td><td>30</td>", r)
            ' A calc_ column whose name lacks a part is reported, not left unfilled.
            File.WriteAllText(rdl, File.ReadAllText(rdl).Replace("calc_total_wtd_ty", "calc_total_wtd"))
            ' calc_total_wtd lacks the _ty part.
            Assert.StartsWith("!Error in Report: ", Report("zz_todate~where pbstrans.id like 'IE810*'~" & co.Folder & "~0~~~false~false~"))
        Finally
            File.Delete(rdl)
        End Try
    End Sub

    ' p_splist's extra options are customer@price level (n: none)@stock shown; the customer's own price beside it.
    <Fact>
    Public Sub ProductPriceList()
        ' The ninth field carries p_splist's options; this report name keeps its .rdl extension.
        Dim list = Function(options As String) Report("p_splist.rdl~where product.part like 'RDP*'~" & co.Folder & "~0~~~false~false~" & options)
        ' Level 2 gives Price2 18 and 3 is InStkQty; RDC1's own 15 fills the last column.
        Assert.Contains("<td>RDP2</td><td>Rd gadget</td><td>3</td><td>18</td><td>15</td>", list("RDC1@2@true"))
        ' Level n leaves the price column empty while the customer's 15 stays.
        Assert.Contains("<td>RDP2</td><td>Rd gadget</td><td>3</td><td></td><td>15</td>", list("RDC1@n@true"))
    End Sub

    ' A layout whose lines read the kit part: each kit line keeps its own row and gets a kit row after it.
    <Fact>
    Public Sub TransactionKitLines()
        ' A copy of taxinvoice.rdl whose line query also returns kit.kitpart through a left join.
        ' Lines that are not kits get no kit part.
        Dim rdl = Path.Combine(co.Root, "FentaZa", "Reports", "zz_kitlines.rdl")
        File.WriteAllText(rdl, File.ReadAllText(Path.Combine(co.Root, "FentaZa", "Reports", "taxinvoice.rdl")).Replace(
            "stktrans.nett from stktrans", "stktrans.nett, kit.kitpart from stktrans left join kit on stktrans.part = kit.kitcode"))
        Try
            ' Transaction document fields are layout, transaction ID, customer, 1 and folder. The
            ' call posts back to get the PDF.
            Dim r = Report("zz_kitlines~IE8103~RDC1~1~" & co.Folder, True)
            ' Each kit line keeps its own values 0 1 0 0 in its own row.
            Assert.Contains("(1 RDK1 Rd kit one 0 1 0 0)", r)
            Assert.Contains("(2 RDK2 Rd kit two 0 1 0 0)", r)
            ' The row added after RDK2 names its component RDP2.
            Assert.Contains(" - RDP2", r)
        Finally
            File.Delete(rdl)
        End Try
    End Sub

    <Fact>
    Public Sub TransactionDocumentAsPdf()
        Dim r = Report("taxinvoice~IE8101~RDC1~1~" & co.Folder, True)
        Assert.StartsWith("%PDF", r)
        Assert.Contains("(IE8101 RDC1 Rd Alpha", r)
        Assert.Contains("(1 RDP1 Rd widget 2 2 50 100)", r)
    End Sub

    ' With no query string the page shows PBSDefault from C:\Pbsvb, which on this host is that path under the server's
    ' working folder (the repository root): the test company is linked there for the request.
    <Fact>
    Public Sub DefaultReportWithoutQueryString()
        ' The folder named "C:" under the repository root stands for the drive. The symlink within
        ' it is removed by rm -rf without touching the company folder it points to.
        Dim drive = Path.Combine(co.Root, "C:")
        Directory.CreateDirectory(drive)
        Try
            ' ln -s links Pbsvb to the company folder instead of copying it.
            TestCompany.Run("ln", "-s """ & co.Folder & """ """ & Path.Combine(drive, "Pbsvb") & """")
            Dim r = co.Fetch("/peachonline/PeachReportServer.aspx").Item2
            ' PBSDefault lists the Info columns name, pbsdate and reporttxt.
            Assert.Contains("<th>name</th><th>pbsdate</th><th>reporttxt</th>", r)
            Assert.DoesNotContain("!Error", r)
        Finally
            TestCompany.Run("rm", "-rf """ & drive & """")
        End Try
    End Sub

    <Fact>
    Public Sub TransactionPdfFileWritten()
        ' Fields are pc1, layout, transaction ID, customer, folder, an empty value and the output
        ' folder. The reply ends with the name of the file written.
        Dim r = Service("prs_createtransactionpdffile", "pc1~taxinvoice.rdl~IE8101~RDC1~" & co.Folder & "~~" & co.Folder)
        Assert.EndsWith("IE8101.pdf", r)
        ' Reading the file as text is enough for checking only its %PDF header.
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(co.Folder, "IE8101.pdf")))
    End Sub

    ' Each Store job reads the newest row, empties the Store and streams the PDF; a second call finds nothing.
    Private Sub StoreJob(text As String, expect As String, ParamArray request() As String)
        ' Store returns the database path, which these jobs don't need.
        Store(text)
        ' The request is the job name, an empty second value and the layout, with a title before
        ' the layout for the trading summary.
        Dim r = Service(request)
        Assert.StartsWith("%PDF", r)
        Assert.Contains(expect, r)
        ' The first call emptied Store, so the same request now ends with the missing-information
        ' message.
        Assert.EndsWith("!Cannot find all information to generate report...", Service(request))
    End Sub

    <Fact>
    Public Sub TradingSummary()
        ' "Sales by month" is passed as a title ahead of the layout and appears with the 5 2024 90
        ' row.
        StoreJob("1_Name_ReportTxt|1_Test Company_Trading June?!2_Descr_ThisMonth_LastMonth_ThisYear_LastYear|1_Sales_100_90_1000_900|2_Costs_60_50_600_500!2_dtemth_dteyr_value|1_5_2024_90|2_6_2024_100",
                 "(Sales by month 5 2024 90)", "prs_printtradingsummary", "", "Sales by month", "tradingsummary.rdl")
    End Sub

    <Fact>
    Public Sub PosSummary()
        ' One Store table; the expected text is its single data row.
        StoreJob("1_Name_ReportTxt|1_Test Company_Till 1!1_Cash_Cheque_Card_Total|1_100_20_80_200", "(100 20 80 200)", "prs_printpossummary", "", "possummary.rdl")
    End Sub

    <Fact>
    Public Sub DocketSummary()
        ' The expected text is the last of the two data rows.
        StoreJob("2_Docket_Customer_Total|1_D1_RDC1_10|2_D2_RDC2_20", "(D2 RDC2 20)", "prs_printdktsummary", "", "dktsummary.rdl")
    End Sub

    <Fact>
    Public Sub CashDrawer()
        ' A single drawer row, checked as printed.
        StoreJob("1_Drawer_Float_Cash_Total|1_1_200_350_550", "(1 200 350 550)", "prs_opencashdrawer", "", "cashdrawer.rdl")
    End Sub

    <Fact>
    Public Sub CollectionsDiary()
        ' Fields are a month/day/year range, a title, folder and an empty remote server. RDC1's
        ' action date of 20 June is in range; RDC3's 5 July is not.
        Dim r = Service("prs_opencollectionsdiary", "06/01/2024~06/30/2024~June diary~" & co.Folder & "~")
        Assert.StartsWith("%PDF", r)
        Assert.Contains("June diary", r)
        Assert.Contains("RDC1 Rd Alpha 555-01", r)
        Assert.DoesNotContain("Rd sixty days", r)
    End Sub

    <Fact>
    Public Sub CollectionsReport()
        ' "custcode:RDC3" picks one customer in place of a date range.
        Dim r = Service("prs_opencollectionsreport", "custcode:RDC3~Overdue accounts~" & co.Folder & "~")
        Assert.StartsWith("%PDF", r)
        Assert.Contains("Rd sixty days", r)
        Assert.DoesNotContain("Rd call about June", r)
    End Sub

    ' A day as a user types it, day first.
    <Fact>
    Public Sub CollectionsReportForADay()
        ' Read day first, 05/07/2024 is 5 July, RDC3's action date. Read month first it would be 7
        ' May, which matches no note.
        Dim r = Service("prs_opencollectionsreport", "05/07/2024~Calls due~" & co.Folder & "~")
        Assert.Contains("Rd sixty days", r)
        Assert.DoesNotContain("Rd call about June", r)
    End Sub

    <Fact>
    Public Sub CollectionsReportThroughRemoteServer()
        Dim db = Path.Combine(co.Folder, "pbs.mdb")
        ' A code holding & checks that it survives the trip to the remote server.
        TestCompany.Sql(db, "insert into Customer (CustCode, Name, Total) values ('R&D4', 'Rd Delta', 5); insert into Collect (CollCust, CollNote, CollDate, CollAction, CollDone) values ('R&D4', 'Rd delta call', '2024-06-03 00:00:00', '2024-07-06 00:00:00', 0);")
        Try
            ' %26 is the encoded &, since Service does not escape. The last field is the remote
            ' server address.
            Dim r = Service("prs_opencollectionsreport", "custcode:R%26D4~Overdue accounts~" & co.Folder & "~" & If(Environment.GetEnvironmentVariable("PEACH_REMOTE"), "127.0.0.1:8081"))
            Assert.Contains("Rd delta call", r)
        Finally
            ' Removes the rows so other tests on this company see only the seeded customers.
            TestCompany.Sql(db, "delete from Collect where CollCust = 'R&D4'; delete from Customer where CustCode = 'R&D4';")
        End Try
    End Sub

    <Fact>
    Public Sub StatementPreview()
        ' NumericX-encoded fields are layout, customer, email, folder and a run of flags. This set
        ' returns the statement PDF in the reply.
        Dim r = Service("prs_emailstatement", TestCompany.NumericX("statement~RDC1~rdc1@example.com~" & co.Folder & "~false~true~true~true~~~~~~~~~~~~~false~~~false~~true"))
        Assert.StartsWith("%PDF", r)
        ' 40 is RDC1's OpenBal.
        Assert.Contains("(Opening Balance    40.00)", r)
        ' The date may print as "Jan" or "Jan."; the order number sits in escaped parentheses, as
        ' PDF strings escape them.
        Assert.Matches("\(10 Jan\.? 2024 8101 \\\(O/N: PO-81\\\)", r)
    End Sub
    ' A preview whose statement can't be made (no such layout) answers with the error, not an empty reply.
    <Fact>
    Public Sub StatementPreviewWithoutLayoutGivesError()
        ' The same fields as StatementPreview with a layout name that doesn't exist.
        Assert.StartsWith("!", Service("prs_emailstatement", TestCompany.NumericX("nosuchstatement~RDC1~rdc1@example.com~" & co.Folder & "~false~true~true~true~~~~~~~~~~~~~false~~~false~~true")))
    End Sub

    ' Paid this month lists invoices both due and paid in June; 8102, paid in June, falls due in July.
    <Fact>
    Public Sub StatementPaidThisMonth()
        ' Unlike StatementPreview, the first flag is true and the second false.
        Dim r = Service("prs_emailstatement", TestCompany.NumericX("statement~RDC1~rdc1@example.com~" & co.Folder & "~true~false~true~true~~~~~~~~~~~~~false~~~false~~true"))
        Assert.Contains("(Opening Balance    40.00)", r)
        ' 8102 was paid in June but falls due in July, so it is left out.
        Assert.DoesNotContain("8102", r)
    End Sub

    <Fact>
    Public Sub ReportFileOutsideReportsIsRefused()
        ' The viewer refuses a name that leaves the reports folder and wraps the refusal in its
        ' error prefix.
        Assert.StartsWith("!Error in Report: !Invalid report file name.", Report("../web.config~~" & co.Folder & "~0~~~false~false~"))
        ' The Store jobs refuse the same name with their own message.
        Assert.Equal("!Invalid report file...", Service("prs_printpossummary", "", "../web.config"))
        ' The transaction route, with a backslash path, reports it under a different prefix.
        Assert.StartsWith("!..Error in Report: Invalid report file name.", Report("..\web.config~IE8101~RDC1~1~" & co.Folder, True))
    End Sub
    ' The error page shows a name holding markup as text.
    <Fact>
    Public Sub ErrorPageShowsMarkupAsText()
        ' Both the viewer route and the transaction route are checked.
        For Each r In {Report("zz<i>x~~" & co.Folder & "~0~~~false~false~"), Report("zz<i>x~IE8101~RDC1~1~" & co.Folder, True)}
            Assert.Contains("zz&lt;i&gt;x", r)
            ' The raw tag must not survive anywhere in the page.
            Assert.DoesNotContain("<i>", r)
        Next
    End Sub

    ' A product table with a picfilename column links each part's picture in the site's pics folder, or nopic.jpg.
    <Fact>
    Public Sub ProductPictures()
        ' A copy of PBSDefault.rdl with a product dataset whose picfilename starts empty and is
        ' filled by the server.
        Dim rdl = Path.Combine(co.Root, "FentaZa", "Reports", "zz_pics.rdl")
        Dim pic = Path.Combine(co.Root, "FentaZa", "pics", "RDP1.jpg")
        File.WriteAllText(rdl, File.ReadAllText(Path.Combine(co.Root, "FentaZa", "Reports", "PBSDefault.rdl")).Replace("</DataSets>",
            "<DataSet Name=""product""><Query><DataSourceName>pbs</DataSourceName><CommandText>select product.part, '' as picfilename from product</CommandText></Query>" &
            "<Fields><Field Name=""part""><DataField>part</DataField></Field><Field Name=""picfilename""><DataField>picfilename</DataField></Field></Fields></DataSet></DataSets>"))
        Directory.CreateDirectory(Path.GetDirectoryName(pic))
        ' A tiny file is enough, since only whether the picture exists decides the link.
        File.WriteAllBytes(pic, {255, 216, 255, 217})
        Try
            ' The ninth field, shop.test, is the host placed in the picture links.
            Dim r = Report("zz_pics~where product.part like 'RDP*'~" & co.Folder & "~0~~~false~false~shop.test")
            Assert.Contains("<td>RDP1</td><td>http://shop.test/peachonline/pics/RDP1.jpg</td>", r)
            ' RDP2 has no picture file, so it links nopic.jpg.
            Assert.Contains("<td>RDP2</td><td>http://shop.test/peachonline/pics/nopic.jpg</td>", r)
        Finally
            File.Delete(rdl)
            File.Delete(pic)
        End Try
    End Sub

    <Fact>
    Public Sub SqlErrorInCommandText()
        Dim rdl = Path.Combine(co.Root, "FentaZa", "Reports", "zz_badsql.rdl")
        ' Putting nosuchcolumn in place of pbsdate makes the report's query fail.
        File.WriteAllText(rdl, File.ReadAllText(Path.Combine(co.Root, "FentaZa", "Reports", "PBSDefault.rdl")).Replace("pbsdate, ", "nosuchcolumn, "))
        Try
            Dim r = Report("zz_badsql~~" & co.Folder & "~0~~~false~false~")
            Assert.StartsWith("!Error in Report: ", r)
            ' The database's error text, naming the bad column, reaches the reply.
            Assert.Contains("nosuchcolumn", r)
        Finally
            File.Delete(rdl)
        End Try
    End Sub
End Class
