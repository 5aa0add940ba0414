' XLReport.aspx default request: a column report defined in the site's reports/peachrpt.mdb (RptCols), grouped, as XLSX.
<Collection("sites")>
Public Class XLReportTests
    ''' <summary>
    ''' Shared company fixture from the "sites" collection. It supplies the company Folder, the site
    ''' Root and the site Url that every request and database path below is built from.
    ''' </summary>
    Private ReadOnly co As TestCompany

    ''' <summary>
    ''' xUnit passes in the collection's fixture, so each test in this class works against the same
    ''' company database and site.
    ''' </summary>
    Public Sub New(co As TestCompany)
        Me.co = co
    End Sub

    ''' <summary>
    ''' The output is trimmed so that scalar results such as counts can be compared directly with
    ''' strings like "0".
    ''' </summary>
    Private Shared Function Sqlite(db As String, sql As String) As String
        Return TestCompany.Sql(db, sql).Trim()
    End Function

    <Fact>
    Public Sub ColumnReportWithGroupTotalsAsXlsx()
        ' The company's transactions live in pbs.mdb. Report column layouts live in a separate
        ' reports database under the site root, which is the same file the Rpt property gives.
        Dim pbs = Path.Combine(co.Folder, "pbs.mdb")
        Dim rpt = Path.Combine(co.Root, "FentaZa", "reports", "peachrpt.mdb")
        ' On a fresh site the reports database is missing, so it is built from the peachrpt.sql
        ' script before any RptCols rows are written.
        If Not File.Exists(rpt) Then
            Directory.CreateDirectory(Path.GetDirectoryName(rpt))
            Sqlite(rpt, File.ReadAllText(Path.Combine(co.Root, "PeachOnlineServer", "peachrpt.sql")))
        End If
        ' Deleting the report's rows before inserting them keeps the test rerunnable. Only the
        ' Balance column has Total set to 1, so it is the one that gets group and report totals.
        Sqlite(rpt, "delete from RptCols where RptName = 'XL Test Balances'; insert into RptCols (RptName, ColOrder, Field, Text, Format, Total) values " &
               "('XL Test Balances', 1, 'customer.custcode', 'Code', '', 0), ('XL Test Balances', 2, 'customer.name', 'Name', '', 0), ('XL Test Balances', 3, 'customer.total', 'Balance', '0.00', 1);")
        ' The "where not exists" guards leave any existing Info row and pin alone, so the key read
        ' back on the next step matches whatever the company already holds.
        Sqlite(pbs, "insert into Info (Name, PbsDate) select 'Test Company', '2024-03-15 00:00:00' where not exists (select * from Info); " &
               "insert into UserList (Field, Value) select 'option_reportpincode', '1234' where not exists (select * from UserList where Field = 'option_reportpincode'); " &
               "insert into Customer (CustCode, Name, Area, Total) values ('XLT1', 'Alpha', 'XN', 100.5), ('XLT2', 'Beta', 'XN', 200), ('XLT3', 'Gamma', 'XS', 75.25);")
        ' The key is "@" plus at most 20 characters of the company name, then "@" and the report
        ' pin. Company() below builds the same key.
        Dim key = "@" & Left(Sqlite(pbs, "select Name from Info limit 1"), 20) & "@" & Sqlite(pbs, "select Value from UserList where Field = 'option_reportpincode' limit 1")

        ' The fields are joined with "~". Field 0 "False" asks for the report rather than its SQL,
        ' field 5 groups by customer.area, field 16 is the key and the last field sorts by code.
        Dim q = String.Join("~", {"False", "C|XL Test Balances|", "where customer.custcode like 'XLT*'", co.Folder, "2", "customer.area", "", "false", "false", "",
                                  "false", "false", "false", "false", "false", "", key, "CustCode_|Ascending"})
        ' The whole request travels as the single NumericX-encoded x parameter.
        Dim xlsx = New WebClient().DownloadData(co.Url & "/peachonline/XLReport.aspx?x=" & TestCompany.NumericX(q))
        Dim text = TestCompany.XlsxText(xlsx)
        ' Worked totals: XN is 100.5 + 200 = 300.5 and the report total adds 75.25 for XS, giving
        ' 375.75. The ">" and "<" around the numbers anchor them as whole cell values.
        For Each s In {"Area: XN", "Total XN", "Total XS", "Report Total", ">300.5<", ">375.75<"}
            Assert.Contains(s, text)
        Next
    End Sub
    ' The other jobs of XLReport.aspx and PeachReportService.aspx, on customers XLQ1-3 (areas QN, QS), products XLP-A/B,
    ' invoices XLI1-2 and a branch transfer in March 2024.
    Private Shared ReadOnly Remote As String = If(Environment.GetEnvironmentVariable("PEACH_REMOTE"), "127.0.0.1:8081")
    ''' <summary>
    ''' Path of the company's pbs.mdb database. Company() seeds it and most tests read from it.
    ''' </summary>
    Private ReadOnly Property Pbs As String
        Get
            Return Path.Combine(co.Folder, "pbs.mdb")
        End Get
    End Property
    ''' <summary>
    ''' The same reports database the first test may create. The guard in that test is not repeated
    ''' here, so the file must already exist.
    ''' </summary>
    Private ReadOnly Property Rpt As String
        Get
            Return Path.Combine(co.Root, "FentaZa", "reports", "peachrpt.mdb")
        End Get
    End Property

    ' Adds the rows once; returns the `@key@pin` the company holds.
    Private Function Company() As String
        ' Seeding is keyed on customer XLQ1 being present. The rows are therefore added only once
        ' per company database, however many tests call this or in whatever order.
        If Sqlite(Pbs, "select count(*) from Customer where CustCode = 'XLQ1'") = "0" Then
            Sqlite(Pbs, "insert into Info (Name, PbsDate) select 'Test Company', '2024-03-15 00:00:00' where not exists (select * from Info); " &
                   "insert into UserList (Field, Value) select 'option_reportpincode', '1234' where not exists (select * from UserList where Field = 'option_reportpincode'); " &
                   "insert into UserList (Field, Value) values ('MinMax Fast', 'txtCycle:4_txtMinStk:2_chkUsePrefSuppSettings:true'); " &
                   "insert into Customer (CustCode, Name, Area, Total) values ('XLQ1', 'Alpha Q', 'QN', 10), ('XLQ2', 'Beta Q', 'QN', 20), ('XLQ3', 'Gamma Q', 'QS', 5); " &
                   "insert into Product (Part, Descr, InStkQty) values ('XLP-A', 'Widget A', 10), ('XLP-B', 'Widget B', 5); " &
                   "insert into Pbstrans (ID, TrnType, CustCode, Name, Salesman, Area, PmtMethod, DueDate, SubTotal, Total, COGS, Profit) values " &
                   "('XLI1', 'IE', 'XLQ1', 'Alpha Q', 'SAM', 'QN', '1', '2024-03-10 00:00:00', 20, 22, 12, 8), ('XLI2', 'IE', 'XLQ2', 'Beta Q', 'SAM', 'QN', '9', '2024-03-11 00:00:00', 30, 33, 18, 12); " &
                   "insert into Stktrans (ID, TrnType, Part, [Desc], Reference, FromArea, ToArea, Status, DueDate, Supp) values " &
                   "('XLI1', 'IE', 'XLP-A', 'Widget A', 'XLQ1', 'QN', '', 'F', '2024-03-10 00:00:00', 2), ('XLI2', 'IE', 'XLP-B', 'Widget B', 'XLQ2', 'QN', '', 'F', '2024-03-11 00:00:00', 3), " &
                   "('BTX1', 'BT', 'XLP-A', 'Widget A', '', 'QN', 'QS', 'F', '2024-03-12 00:00:00', 4);")
            ' The 'XL Q Balances' layout is written inside the same guard, so it is set up only on
            ' the run that also seeds pbs.mdb.
            Sqlite(Rpt, "delete from RptCols where RptName = 'XL Q Balances'; insert into RptCols (RptName, ColOrder, Field, Text, Format, Total) values " &
                   "('XL Q Balances', 1, 'customer.custcode', 'Code', '', 0), ('XL Q Balances', 2, 'customer.name', 'Name', '', 0), ('XL Q Balances', 3, 'customer.total', 'Balance', '0.00', 1);")
        End If
        ' Read back rather than assumed, so the key matches any Info name or pin that was already
        ' present before seeding.
        Return "@" & Left(Sqlite(Pbs, "select Name from Info limit 1"), 20) & "@" & Sqlite(Pbs, "select Value from UserList where Field = 'option_reportpincode' limit 1")
    End Function

    ' The request's transport encoding (numericX): each character as two digits, its code less 30.
    Private Shared Function Enc(ParamArray fields As String()) As String
        ' The fields are joined with "~" before encoding. Field order, not names, tells the page
        ' what each value is.
        Return TestCompany.NumericX(String.Join("~", fields))
    End Function

    ''' <summary>
    ''' Builds the default column request for 'XL Q Balances', grouped by area and sorted by code.
    ''' Only the output format, the filter, the key and the SQL-only flag vary between callers.
    ''' </summary>
    Private Function Column(format As String, where As String, key As String, Optional sqlOnly As String = "False") As String
        Return Enc(sqlOnly, "C|XL Q Balances|", where, co.Folder, format, "customer.area", "", "false", "false", "", "false", "false", "false", "false", "false", "", key, "CustCode_|Ascending")
    End Function

    Private Shared Function Latin1(b As Byte()) As String
        ' Code page 28591 maps every byte to exactly one character. PDF bytes and short text
        ' replies can therefore be searched and compared without decoding errors.
        Return Encoding.GetEncoding(28591).GetString(b)
    End Function

    ' A one-sheet XLSX with inline-string cells, row by row.
    Private Shared Function MakeXlsx(ParamArray rows As String()()) As Byte()
        ' The SpreadsheetML main namespace, the officeDocument relationships namespace and the
        ' package relationships namespace needed by the minimal workbook parts below.
        Const main = "http://schemas.openxmlformats.org/spreadsheetml/2006/main", rel = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Const pkg = "http://schemas.openxmlformats.org/package/2006/relationships"
        ' Row r and column c give cell references such as "B3". The letter comes from ChrW(65 +
        ' c), so this suits only rows of up to 26 cells, and each value is placed as given inside
        ' the t element.
        Dim sheet = String.Concat(rows.Select(Function(r, i) "<row r=""" & (i + 1) & """>" & String.Concat(r.Select(Function(v, c) "<c r=""" & ChrW(65 + c) & (i + 1) & """ t=""inlineStr""><is><t>" & v & "</t></is></c>")) & "</row>"))
        ' Five parts make the smallest valid package: content types, the root relationship to the
        ' workbook, a workbook with one sheet named "Upload", its relationship to the sheet, and
        ' the sheet data.
        Dim parts As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/>" &
                "<Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<Relationships xmlns=""" & pkg & """><Relationship Id=""rId1"" Type=""" & rel & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<workbook xmlns=""" & main & """ xmlns:r=""" & rel & """><sheets><sheet name=""Upload"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""" & pkg & """><Relationship Id=""rId1"" Type=""" & rel & "/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", "<worksheet xmlns=""" & main & """><sheetData>" & sheet & "</sheetData></worksheet>"}}
        ' The assembly-qualified suffix lets Type.GetType find the ZipArchive types by name, so
        ' the archive is created and used through late binding.
        Dim asm = ", System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        Dim ms As New MemoryStream
        ' The arguments are the target stream, mode Create and leaveOpen True. The last one keeps
        ' ms usable after the archive is disposed.
        Using zip As IDisposable = Activator.CreateInstance(Type.GetType("System.IO.Compression.ZipArchive" & asm), ms, [Enum].Parse(Type.GetType("System.IO.Compression.ZipArchiveMode" & asm), "Create"), True)
            For Each p In parts
                ' CObj makes CreateEntry a late-bound call. Each entry's stream is closed by the
                ' inner Using before the next entry is created.
                Using w As New StreamWriter(CType(CObj(zip).CreateEntry(p.Key).Open(), Stream))
                    w.Write(p.Value)
                End Using
            Next
        End Using
        ' Read only after the outer Using, because disposing the archive is what writes its
        ' central directory into ms.
        Return ms.ToArray()
    End Function

    <Fact>
    Public Sub ColumnReportAsPdf()
        ' Format "1" asks for a PDF, where the other tests use "2" for a workbook. The reply tuple
        ' holds the status, the content type and the body bytes.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Column("1", "where customer.custcode like 'XLQ*'", Company()))
        Dim pdf = Latin1(r.Item3)
        Assert.Equal("application/pdf", r.Item2)
        Assert.StartsWith("%PDF", pdf)
        For Each s In {"Area: QN", "Gamma Q", "Report Total"}
            Assert.Contains(s, pdf)
        Next
    End Sub

    ' Email mode (fields 17-32 give the message and the SMTP profile): the workbook is mailed; the reply starts "Success".
    <Fact>
    Public Sub ColumnReportEmailed()
        ' A fresh GUID in the subject lets exactly one message in the mail folder be matched to
        ' this run.
        Dim key = Company(), subj = "XL Balances " & Guid.NewGuid().ToString("N")
        ' After the key come the recipient, sender and SMTP settings, the body, the attachment
        ' name and the subject. The SMTP port is taken as two above the site's port.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("False", "C|XL Q Balances|", "where customer.custcode like 'XLQ*'", co.Folder, "2", "customer.area", "", "false", "false", "", "false", "false", "false", "false", "false", "", key,
                                                          "jo@example.test", "", "", "shop@example.test", "The Shop", "127.0.0.1", "", "", "False", "Balances attached", "Balances.xlsx", subj, CStr(New Uri(co.Url).Port + 2), "False", "", ""))
        Assert.StartsWith("Success", Latin1(r.Item3))
        ' Messages are read from the mail folder's "new" directory under PEACH_RUN, or the default
        ' path. Single fails the test if no message, or more than one, carries this subject.
        Dim m = Directory.GetFiles(Path.Combine(If(Environment.GetEnvironmentVariable("PEACH_RUN"), "/tmp/peach-run"), "mail", "new")).Select(Function(f) File.ReadAllText(f)).Single(Function(t) t.Contains(subj))
        Assert.Contains("To: jo@example.test", m)
        ' The attachment is cut out of the raw message: start from its filename header, skip to
        ' the blank line ending the part headers, then take the base64 body up to the next "--"
        ' boundary.
        Dim part = m.Substring(m.IndexOf("filename=Balances.xlsx"))
        part = part.Substring(part.IndexOf(vbLf & vbLf) + 2)
        Dim text = TestCompany.XlsxText(Convert.FromBase64String(part.Substring(0, part.IndexOf("--"))))
        For Each s In {"Area: QN", "Gamma Q", "Report Total"}
            Assert.Contains(s, text)
        Next
    End Sub

    ' Formula columns' group and report totals: a ratio of two @ columns is the ratio of their totals; the rest
    ' (a "/" by a number, a date) are sums. QN: gp 22 of 30 (73.33%), half 15, dated 90; all: 23 of 35 (65.71%), 17.5, 105.
    <Fact>
    Public Sub FormulaColumnTotals()
        Dim key = Company()
        ' Formula columns name themselves with an "@" field, and a formula may refer to other "@"
        ' columns, as '@pct' does. The date comparison in '@dated' is always true, so that column
        ' is three times the balance.
        Sqlite(Rpt, "delete from RptCols where RptName = 'XL Q Margins'; insert into RptCols (RptName, ColOrder, Field, Text, Total, Formula) values " &
               "('XL Q Margins', 1, 'customer.custcode', 'Code', 0, ''), ('XL Q Margins', 2, '@bal', 'Balance', 1, 'customer.total'), ('XL Q Margins', 3, '@gp', 'GP', 1, 'customer.total - 4'), " &
               "('XL Q Margins', 4, '@pct', 'GP %', 1, '@gp / @bal * 100'), ('XL Q Margins', 5, '@half', 'Half', 1, 'customer.total / 2'), " &
               "('XL Q Margins', 6, '@dated', 'Dated', 1, 'iif(#20/Jun/2025# > #01/Jan/2025#, customer.total * 3, 0)');")
        Dim text = TestCompany.XlsxText(co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("False", "C|XL Q Margins|", "where customer.custcode like 'XLQ*'", co.Folder, "2", "customer.area", "", "false", "false", "",
                                                                                            "false", "false", "false", "false", "false", "", key, "CustCode_|Ascending")).Item3)
        ' With ">" in front, "73.33" and "65.71" match cells whose text starts with the rounded
        ' ratio. The sums are matched as whole cell values.
        For Each s In {">73.33", ">65.71", ">15<", ">17.5<", ">90<", ">105<"}
            Assert.Contains(s, text)
        Next
    End Sub

    ' A format with a thousands separator: 1000 is written as 1000 ("1,000.00"), not 1.
    <Fact>
    Public Sub ThousandsFormatKeepsValue()
        Dim key = Company()
        ' XLQ1's total is 10, so '@big' is 10 * 100 = 1000, shown under a "#,##0.00" format.
        Sqlite(Rpt, "delete from RptCols where RptName = 'XL Q Thousands'; insert into RptCols (RptName, ColOrder, Field, Text, Format, Total, Formula) values " &
               "('XL Q Thousands', 1, 'customer.custcode', 'Code', '', 0, ''), ('XL Q Thousands', 2, '@big', 'Big', '#,##0.00', 0, 'customer.total * 100');")
        Dim text = TestCompany.XlsxText(co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("False", "C|XL Q Thousands|", "where customer.custcode = 'XLQ1'", co.Folder, "2", "", "", "false", "false", "",
                                                                                            "false", "false", "false", "false", "false", "", key, "")).Item3)
        ' ">1000<" requires the cell to hold the plain value 1000, not a separator-formatted or
        ' scaled value.
        Assert.Contains(">1000<", text)
    End Sub

    ' Customer report with a product column before a stktrans column: stktrans is joined once.
    <Fact>
    Public Sub ProductBeforeStktransColumns()
        Dim key = Company()
        ' XLQ1's seeded stock line XLI1 has reference XLQ1 and part XLP-A. Joining through
        ' stktrans to product therefore yields "Widget A".
        Sqlite(Rpt, "delete from RptCols where RptName = 'XL Q Parts'; insert into RptCols (RptName, ColOrder, Field, Text, Format, Total) values " &
               "('XL Q Parts', 1, 'customer.custcode', 'Code', '', 0), ('XL Q Parts', 2, 'product.descr', 'Description', '', 0), ('XL Q Parts', 3, 'stktrans.supp', 'Qty', '', 0);")
        Dim text = TestCompany.XlsxText(co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("False", "C|XL Q Parts|", "where customer.custcode = 'XLQ1'", co.Folder, "2", "", "", "false", "false", "",
                                                                                            "false", "false", "false", "false", "false", "", key, "")).Item3)
        Assert.Contains("Widget A", text)
    End Sub

    <Fact>
    Public Sub FilterMatchingNothingGivesNoDataPage()
        ' A filter that matches no customers gives an HTML page saying there is no data, not a
        ' workbook.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Column("2", "where customer.custcode like 'NONE*'", Company()))
        Assert.Contains("No Data to View", Latin1(r.Item3))
        Assert.Contains("<html", Latin1(r.Item3))
    End Sub

    <Theory>
    <InlineData(True, "!Validation failed")>
    <InlineData(False, "!Validation Pin failed")>
    Public Sub WrongKeyOrPinIsRefused(wrongKey As Boolean, message As String)
        ' Splitting "@name@pin" on "@" gives an empty first element, then the name at index 1 and
        ' the pin at index 2.
        Dim key = Company().Split("@"c)
        ' One case keeps the real pin under a wrong company name, the other keeps the real name
        ' with pin 9999. The refusal messages differ between the two.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Column("2", "where customer.custcode like 'XLQ*'", If(wrongKey, "@Other Company@" & key(2), "@" & key(1) & "@9999")))
        Assert.Equal(message, Latin1(r.Item3))
    End Sub

    <Fact>
    Public Sub SqlOutputAsXlsx()
        ' SQL_OUTPUT uses its own field layout: mode, sheet title, the SELECT, folder, "false",
        ' "2" and the key.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("SQL_OUTPUT", "Customer List", "select custcode, name, total from customer where custcode like 'XLQ*' order by custcode", co.Folder, "false", "2", Company()))
        Dim text = TestCompany.XlsxText(r.Item3)
        For Each s In {"Customer List", "Alpha Q", "Beta Q", "Gamma Q"}
            Assert.Contains(s, text)
        Next
    End Sub

    <Fact>
    Public Sub StringOutputMinMaxProfiles()
        ' STRING_OUTPUT picks its routine by the heading in field 1. Here it reads the 'MinMax
        ' Fast' profile that Company() seeds in UserList.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("STRING_OUTPUT", "Min / Max Profiles", "select field, value from userlist where field like 'MinMax*'", co.Folder, "false", "", Company()))
        Dim text = TestCompany.XlsxText(r.Item3)
        For Each s In {"MinMax Fast", "Min Weeks", ">Yes<"}
            Assert.Contains(s, text)
        Next
    End Sub

    <Fact>
    Public Sub StringOutputBulkEmailReadsAndEmptiesStore()
        Dim key = Company()
        ' The stored text uses "~|" between rows and "~_" between cells, the same layout the
        ' upload test receives back. It is kept base64-encoded in Store.ReportText.
        Dim dx = Convert.ToBase64String(Encoding.ASCII.GetBytes("2~_Mobile~_Sent~|1~_0400111222~_Yes~|2~_0400333444~_No"))
        Sqlite(Rpt, "insert into Store (ReportText) values ('" & dx & "');")
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("STRING_OUTPUT", "Bulk Email Results", "Bulk Email", co.Folder, "false", "", key))
        Dim text = TestCompany.XlsxText(r.Item3)
        Assert.Contains("0400111222", text)
        Assert.Contains("0400333444", text)
        ' The routine deletes what it read, so Store must hold no other rows for the count to
        ' reach 0.
        Assert.Equal("0", Sqlite(Rpt, "select count(*) from Store"))
    End Sub

    ' A refused pin leaves the stored report in place.
    <Fact>
    Public Sub StringOutputBulkEmailWrongPinKeepsStore()
        Dim key = Company().Split("@"c)
        Dim dx = Convert.ToBase64String(Encoding.ASCII.GetBytes("2~_Mobile~_Sent~|1~_0400555666~_Yes"))
        Sqlite(Rpt, "insert into Store (ReportText) values ('" & dx & "');")
        ' The wrong pin is refused before the Store is read.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("STRING_OUTPUT", "Bulk Email Results", "Bulk Email", co.Folder, "false", "", "@" & key(1) & "@9999"))
        Assert.Equal("!Validation Pin failed", Latin1(r.Item3))
        Assert.Equal("1", Sqlite(Rpt, "select count(*) from Store where ReportText = '" & dx & "'"))
        ' The leftover row is removed so later Store-based tests start with an empty Store.
        Sqlite(Rpt, "delete from Store where ReportText = '" & dx & "'")
    End Sub

    <Fact>
    Public Sub StringOutputUnknownHeading()
        ' A heading with no matching routine gets a plain "!" error reply instead of a workbook.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("STRING_OUTPUT", "Nothing Known", "x", co.Folder, "false", "", Company()))
        Assert.Equal("!No Routine detected", Latin1(r.Item3))
    End Sub

    <Theory>
    <InlineData(1, "Customer Invoices Parts Sold", "XLP-A")>
    <InlineData(2, "Product Movement", "XLP-B")>
    <InlineData(3, "Sales By Payment Method", "XLI2")>
    <InlineData(4, "Total Sales Summary", "Daily Summary")>
    <InlineData(5, "Branch Transfers", "From: QN")>
    Public Sub MobileReportThroughRemoteServer(n As Integer, title As String, value As String)
        Company()
        ' MOBILEREPORT fields: report number, date range, area filter (empty for all), a flag, the
        ' remote server, the folder and a flag. Remote comes from PEACH_REMOTE when set.
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("MOBILEREPORT", n.ToString(), "2024-03-01", "2024-03-31", "", "false", Remote, co.Folder, "false"))
        Dim text = TestCompany.XlsxText(r.Item3)
        Assert.Contains(title, text)
        Assert.Contains(value, text)
    End Sub

    ' Product movement in area QM to 10/03: the opening stock (10 now) also takes back the transfer after the range
    ' (4 on 12/03), less the goods in within it (3): 11, closing 14.
    <Fact>
    Public Sub MobileProductMovementOpening()
        Company()
        ' The guard keeps reruns from adding a second stock row and second movements, which would
        ' change the expected opening and closing figures.
        If Sqlite(Pbs, "select count(*) from ProdCsgn where Part = 'XLM-A'") = "0" Then
            Sqlite(Pbs, "insert into ProdCsgn (Part, Area, InStkQty) values ('XLM-A', 'QM', 10); insert into Stktrans (ID, TrnType, Part, FromArea, ToArea, Status, DueDate, Supp) values " &
                   "('GIM1', 'GI', 'XLM-A', 'QM', '', 'F', '2024-03-05 00:00:00', 3), ('BTM1', 'BT', 'XLM-A', 'QM', 'QS', 'F', '2024-03-12 00:00:00', 4);")
        End If
        Dim text = TestCompany.XlsxText(co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("MOBILEREPORT", "2", "2024-03-01", "2024-03-10", "QM", "false", Remote, co.Folder, "false")).Item3)
        ' number cells (a shared string's cell, t="s", holds its index)
        Assert.Matches("(?<!t=""s"")><v>11</v>", text)
        Assert.Matches("(?<!t=""s"")><v>14</v>", text)
        Assert.DoesNotMatch("(?<!t=""s"")><v>7</v>", text)
    End Sub

    <Fact>
    Public Sub MobileReportUnknownNumber()
        Company()
        Dim r = co.FetchBytes("/peachonline/XLReport.aspx?x=" & Enc("MOBILEREPORT", "9", "2024-03-01", "2024-03-31", "", "false", Remote, co.Folder, "false"))
        ' A report number with no matching report ends in an HTTP 500 status, not an error text.
        Assert.Equal(500, r.Item1)
    End Sub

    ' SQL-only (field 0 True): the page streams the workbook, which holds the report's SELECT.
    <Fact>
    Public Sub SqlOnlyGivesTheSelect()
        ' Field 0 "True" makes the page return the generated SELECT in the workbook instead of
        ' running it.
        Dim text = TestCompany.XlsxText(co.FetchBytes("/peachonline/XLReport.aspx?x=" & Column("2", "where customer.custcode like 'XLQ*'", Company(), "True")).Item3)
        Assert.Contains("customer.total as customertotal", text)
    End Sub

    <Fact>
    Public Sub ReportCountMatchesRows()
        Dim q = Enc("True", "C|XL Q Balances|", "where customer.custcode like 'XLQ*'", co.Folder, "2", "customer.area", "", "false", "false", "", "false", "false", "false", "false", "false", "", Company())
        ' PeachReportService takes a form-style body with the function name in f and the encoded
        ' request in q. This q stops after the key, with no sort field.
        Dim r = co.FetchBytes("/peachonline/PeachReportService.aspx", "f=prs_getreportcountdx&q=" & q)
        ' Three rows are expected because the filter matches the seeded customers XLQ1 to XLQ3.
        Assert.Equal("3", Latin1(r.Item3))
    End Sub

    <Fact>
    Public Sub CustomerOrderPdf()
        Company()
        ' The encoded fields are a period label, the folder, "S", the SELECT giving each part and
        ' quantity, and the report title.
        Dim q = Enc("3 Months", co.Folder, "S", "select part, 6 as qty from product where part like 'XLP*' order by part", "Reorder Test")
        Dim r = co.FetchBytes("/peachonline/PeachReportService.aspx", "f=prs_custgenorderpdf&q=" & q)
        Dim pdf = Latin1(r.Item3)
        Assert.StartsWith("%PDF", pdf)
        For Each s In {"Generate Stock Re-Order", "Reorder Test", "XLP-A", "Widget B"}
            Assert.Contains(s, pdf)
        Next
    End Sub

    <Fact>
    Public Sub UploadedXlsxComesBackAsDx()
        Dim xlsx = MakeXlsx({"Part", "Qty"}, {"XLP-A", "6"}, {"XLP-B", "7"})
        ' The file is sent as "name;data URL", with the whole value URL-escaped because base64 can
        ' contain "+" and "/".
        Dim body = "f=prs_saveandconvertxlsfiletodx&d=" & Uri.EscapeDataString("xltest.xlsx;data:application/vnd.openxmlformats-officedocument.spreadsheetml.sheet;base64," & Convert.ToBase64String(xlsx))
        Dim dx = Latin1(co.FetchBytes("/peachonline/PeachReportService.aspx", body).Item3)
        ' Each row is numbered from 1 after a header led by 2, which is the same layout as the
        ' Store text in the bulk email tests.
        Assert.Equal("2~_Part~_Qty~|1~_XLP-A~_6~|2~_XLP-B~_7", dx)
    End Sub

    <Fact>
    Public Sub CalendarReportFromStore()
        Company()
        ' Fields are separated by "~~". The SELECT's aliases supply the date, summary, detail and
        ' user of each calendar entry from the seeded invoices.
        Dim text = "Calendar Test~~Test Company~~15/03/2024~~All events~~false~~select duedate as taskdate, name as tasksumm, id as taskdetail, salesman as username from pbstrans where id like 'XLI*'~~ ~~ "
        Sqlite(Rpt, "insert into Store (ReportText) values ('" & Convert.ToBase64String(Encoding.ASCII.GetBytes(text)) & "');")
        Dim r = co.FetchBytes("/peachonline/PeachReportService.aspx", "f=prs_opencalendarreport&s=&l=" & Uri.EscapeDataString(co.Folder))
        Dim xlsx = TestCompany.XlsxText(r.Item3)
        For Each s In {"Calendar Test", "Alpha Q", "XLI2"}
            Assert.Contains(s, xlsx)
        Next
        ' Opening the calendar report consumes the Store row, leaving the table empty.
        Assert.Equal("0", Sqlite(Rpt, "select count(*) from Store"))
    End Sub
End Class
