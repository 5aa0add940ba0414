' PeachReportService.aspx's mail, web store, SMS, file and log jobs, posted as its clients post them (alphaX digits
' where the code decodes them), checked in the stand-ins' keeping (mailbox, store and gateway data) or the files
' written. Company RSCO holds the email profile, a customer with an invoice, products and the ABA bank details;
' report RS Balances (the site's reports/peachrpt.mdb) lists customers for the xlsreport mail.
<Collection("sites")>
Public Class ReportServiceTests
    Private Shared CoDir As String
    Private ReadOnly co As TestCompany
    ''' <summary>
    ''' Run folder that holds the files the tests read and write besides the site: the web store's
    ''' JSON, the SMS gateway's JSON and, through TestCompany.Mail, the mailbox; PEACH_RUN overrides
    ''' the default.
    ''' </summary>
    Private ReadOnly RunDir As String = If(Environment.GetEnvironmentVariable("PEACH_RUN"), "/tmp/peach-run")
    ''' <summary>
    ''' Port of the site's URL; the tests reach other listeners at fixed offsets from it: +1 for the
    ''' ABA remote default, +2 for SMTP, +3 for the web store and +4 for the SMS gateway.
    ''' </summary>
    Private ReadOnly Port As Integer

    ''' <summary>
    ''' xUnit builds a new instance for every test, so the shared CoDir and the lock keep the RSCO
    ''' setup to one run per fixture.
    ''' </summary>
    Public Sub New(co As TestCompany)
        Me.co = co
        Port = New Uri(co.Url).Port
        SyncLock GetType(ReportServiceTests)
            ' CoDir is static and outlives a fixture, but each new TestCompany has a new random
            ' Folder, so a stale CoDir fails StartsWith and RSCO is made again for the current
            ' fixture; Return inside SyncLock still releases the lock.
            If CoDir IsNot Nothing AndAlso CoDir.StartsWith(co.Folder) Then Return
            CoDir = co.AddCompany("RSCO")
            ' Seeds RSCO with what the tests assert on: customer RSC1 with balance 110 and invoice
            ' IE1001, three products (P300 in group XX), the North stock of P100, the ABA bank
            ' details and the V12Global email profile; the profile's port is Port + 2, so jobs
            ' reading it mail the same SMTP listener the tests pass explicitly.
            TestCompany.Sql(Path.Combine(CoDir, "pbs.mdb"),
                "insert into Info (Name, PbsDate, PeriodNo, YearNo) values ('RS Company', '2026-05-20 00:00:00', 5, 2026); insert into PbsInfo (TaxRateG) values (10);" &
                "insert into Customer (CustCode, Name, Total) values ('RSC1', 'Acme Pty Ltd', 110); insert into UserList (Field, Value) values ('option_reportpincode', '1234');" &
                "insert into Pbstrans (ID, CustCode, Billto, DueDate, InvNo, Total, Paid, UnPaid) values ('IE1001', 'RSC1', 'RSC1', '2026-05-05 00:00:00', '1001', 110, 0, 110);" &
                "insert into Product (Part, Descr, GrpCode, InStkQty, CustOrdQty, Active) values ('P100', 'Widget', 'GW', 9, 2, 1), ('P200', 'Gadget', 'GW', 5, 0, 1), ('P300', 'Other', 'XX', 1, 0, 1);" &
                "insert into ProdCsgn (Part, Area, InStkQty, CustOrdQty) values ('P100', 'North', 4, 1);" &
                "insert into GLInfo (ABADescription, ABABankCode, ABABank, ABABranch, ABAUserID, ABAUserName, ABARemitter) values ('CREDITORS', 'CBA', '062-000', '12345678', '301500', 'THE SHOP PTY LTD', 'THE SHOP');" &
                "insert into UserList (UserName, Field, Value) values ('V12Global', 'option_genemail-displayname', 'The Shop'), ('V12Global', 'option_genemail-replyemail', 'shop@example.test')," &
                "('V12Global', 'option_genemail-outgoingserver', '127.0.0.1'), ('V12Global', 'option_genemail-port', '" & (Port + 2) & "'), ('V12Global', 'option_genemail-allowpeachonline', 'True')," &
                "('V12Global', 'option_genemail-signature', 'Regards, The Shop');")
            ' peachrpt.mdb sits under the site root rather than the fixture folder, so it survives
            ' between runs; deleting the RS Balances rows first keeps a rerun from doubling its
            ' columns, and Total = 1 on the balance column gives the report total.
            TestCompany.Sql(Path.Combine(co.Root, "FentaZa", "reports", "peachrpt.mdb"), "delete from RptCols where RptName = 'RS Balances';" &
                "insert into RptCols (RptName, ColOrder, Field, Text, Format, Total) values ('RS Balances', 1, 'customer.custcode', 'Code', '', 0)," &
                "('RS Balances', 2, 'customer.name', 'Name', '', 0), ('RS Balances', 3, 'customer.total', 'Balance', '0.00', 1);")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the form body f=fn&amp;p0=…&amp;p1=…, numbering the values from zero;
    ''' Uri.EscapeDataString keeps an ampersand or plus inside a value from splitting or changing
    ''' the field. Only the reply text is returned, so tests check the service's own success or '!'
    ''' error string, not the HTTP status.
    ''' </summary>
    Private Function Svc(fn As String, ParamArray values() As String) As String
        Dim body = "f=" & fn & String.Concat(values.Select(Function(v, i) "&p" & i & "=" & Uri.EscapeDataString(v)))
        Return co.Fetch("/peachonline/PeachReportService.aspx", body).Item2
    End Function

    Private Function Store() As String
        Return Path.Combine(RunDir, "webstore.json")
    End Function

    Private Function Gateway() As String
        Return Path.Combine(RunDir, "smsgateway.json")
    End Function

    ''' <summary>
    ''' Rewrites the store file before every call, so each Neto test starts from key K1, item P100
    ''' with zero stock in warehouse 1, orders N1001 (New) and N1002 (Dispatched), customers amy and
    ''' bob, and warehouses MAIN (primary) and NTH. Single quotes become double quotes to make the
    ''' JSON; the values go joined by ~ and NumericX-encoded as p0.
    ''' </summary>
    Private Function Neto(ParamArray values() As String) As String
        File.WriteAllText(Store(), ("{'key':'K1','Item':[{'SKU':'P100','Name':'Widget','WarehouseQuantity':[{'WarehouseID':'1','Quantity':'0'}]}]," &
            "'Order':[{'ID':'1','OrderID':'N1001','OrderStatus':'New','DatePlaced':'2026-05-01 10:00:00','Email':'amy@example.test','Username':'amy','ShipState':'VIC'," &
            "'GrandTotal':'55.00','OrderLine':[{'SKU':'P100','Quantity':'2','ProductName':'Widget','UnitPrice':'25.00'}]}," &
            "{'ID':'2','OrderID':'N1002','OrderStatus':'Dispatched','DatePlaced':'2026-05-02 10:00:00','Email':'bob@example.test','Username':'bob','ShipState':'NSW'}]," &
            "'Customer':[{'ID':'7','Username':'amy','EmailAddress':'amy@example.test'},{'ID':'8','Username':'bob','EmailAddress':'bob@example.test'}]," &
            "'Warehouse':[{'WarehouseID':'1','WarehouseReference':'MAIN','WarehouseName':'Main Store','IsPrimary':'True'}," &
            "{'WarehouseID':'2','WarehouseReference':'NTH','WarehouseName':'North','IsPrimary':'False'}]}").Replace("'", """"))
        Return Svc("prs_netowebservice", TestCompany.NumericX(String.Join("~", values)))
    End Function

    ''' <summary>
    ''' Resets the gateway file with the given balance, a price of 0.08 per message and no messages,
    ''' so the balance and totals in each SMS test start from known numbers.
    ''' </summary>
    Private Function Sms(balance As String, ParamArray values() As String) As String
        File.WriteAllText(Gateway(), "{""username"":""shop"",""key"":""S1"",""balance"":" & balance & ",""price"":0.08,""messages"":[]}")
        Return Svc("prs_smswebservice", TestCompany.NumericX(String.Join("~", values)))
    End Function

    <Fact>
    Public Sub SendEmailMessageOnly()
        ' The GUID makes the subject unique, so TestCompany.Mail's Single finds only this test's
        ' message even though the mailbox keeps every run's mail.
        Dim subj = "Hello " & Guid.NewGuid().ToString("N")
        Assert.Equal("Success", Svc("prs_sendemail", TestCompany.NumericX("msgonly~~jo@example.test~~~shop@example.test~The Shop~127.0.0.1~~~False~Line one{crlf}Line two~~" &
            subj & "~~" & (Port + 2) & "~False~~~")))
        Dim m = TestCompany.Mail(subj)
        Assert.Contains("To: jo@example.test", m)
        Assert.Contains("From: ""The Shop"" <shop@example.test>", m)
        ' The {crlf} placeholder in the body field comes out as an HTML line break.
        Assert.Contains("Line one<br>Line two", m)
    End Sub

    ' Transaction IE1001 through Reports/PBSDefault.rdl (company name and date) as a PDF attachment.
    <Fact>
    Public Sub SendEmailTransaction()
        Dim subj = "Invoice " & Guid.NewGuid().ToString("N")
        Assert.Equal("Success", Svc("prs_sendemail", TestCompany.NumericX("rdltrans~PBSDefault~IE1001~RSC1~1~" & CoDir & "~acme@example.test~~~shop@example.test~The Shop~127.0.0.1~~~False~" &
            "Your invoice~IE1001.pdf~" & subj & "~False~" & (Port + 2) & "~False~~~")))
        Dim pdf = TestCompany.Attachment(TestCompany.Mail(subj), "IE1001.pdf")
        Assert.StartsWith("%PDF", pdf)
        ' The PDF text must carry the company name and the Info row's period date, formatted
        ' day/month/year, from the seeded Info table.
        Assert.Contains("(RS Company 20/05/2026", pdf)
    End Sub

    <Fact>
    Public Sub SendEmailXLReport()
        Dim subj = "Balances " & Guid.NewGuid().ToString("N")
        ' The filter's wildcard 'RS*' selects customer RSC1; the @RS Company@1234 field ends with
        ' the pin the seed stores as option_reportpincode, and CustCode_|Ascending sets the sort.
        Assert.Equal("Success", Svc("prs_sendemail", TestCompany.NumericX("xlsreport~False~C|RS Balances|~where customer.custcode like 'RS*'~" & CoDir & "~1~~~false~false~~false~false~false~false~false~~" &
            "@RS Company@1234~CustCode_|Ascending~acme@example.test~~~shop@example.test~The Shop~127.0.0.1~~~False~Balances attached~Balances.pdf~" & subj & "~~" & (Port + 2) & "~False~~~")))
        Dim pdf = TestCompany.Attachment(TestCompany.Mail(subj), "Balances.pdf")
        ' Rows appear as PDF text strings: code, name and balance from the RS Balances columns,
        ' then the totals row summing the balance column (110 for the one customer).
        Assert.Contains("(RSC1 Acme Pty Ltd 110) '", pdf)
        Assert.Contains("(Report Total  110) '", pdf)
    End Sub

    ' Mode rdlreport opens the report named by field 0, Reports/rdlreport.rdl (a product list), and mails it as a PDF.
    <Fact>
    Public Sub SendEmailRdlReport()
        Dim subj = "Products " & Guid.NewGuid().ToString("N")
        Assert.Equal("Success", Svc("prs_sendemail", TestCompany.NumericX("rdlreport~where product.grpcode = 'GW'~" & CoDir & "~1~~~False~False~~acme@example.test~~~shop@example.test~The Shop~127.0.0.1~~~False~" &
            "Products attached~Products.pdf~" & subj & "~~" & (Port + 2) & "~False~~~")))
        Dim pdf = TestCompany.Attachment(TestCompany.Mail(subj), "Products.pdf")
        Assert.StartsWith("%PDF", pdf)
        ' The where clause keeps group GW, so P100 and P200 are listed with their stock of 9 and
        ' 5, and P300 in group XX is left out.
        Assert.Contains(" P100 Widget GW 9) ' (     P200 Gadget GW 5) ' ET", pdf)
    End Sub

    <Fact>
    Public Sub SendEmailInvalidAddress()
        ' An address without an @ is refused before any mail is sent, with the service's '!' error
        ' prefix.
        Assert.Equal("!Invalid Email Address", Svc("prs_sendemail", TestCompany.NumericX("msgonly~~nobody~~~shop@example.test~The Shop~127.0.0.1~~~False~Hi~~Hi~~" & (Port + 2) & "~False~~~")))
    End Sub

    ' Invoice IE1001 through PeachReports/POLInvoice.rdl, mailed with the userlist email profile.
    <Fact>
    Public Sub ProcessEmailDX()
        Dim subj = "Invoice " & Guid.NewGuid().ToString("N")
        ' No SMTP fields are passed here: server, port, sender and signature come from the
        ' V12Global userlist profile seeded in the constructor.
        Assert.Equal("Success", Svc("prs_processemaildx", "IE1001", "", CoDir, "amy@example.test", "", "Your invoice", subj))
        Dim m = TestCompany.Mail(subj)
        Assert.Contains("To: amy@example.test", m)
        ' The profile's signature follows the message after two HTML line breaks.
        Assert.Contains("Your invoice<br><br>Regards, The Shop", m)
        ' The attachment is named with an upper-case .PDF extension, and its text holds the
        ' invoice number followed by the customer code.
        Assert.Contains("(IE1001 RSC1 ", TestCompany.Attachment(m, "IE1001.PDF"))
    End Sub

    ' A subject with an ampersand stays one field of the posted body.
    <Fact>
    Public Sub ProcessEmailDXAmpersandSubject()
        Dim subj = "Invoice & statement " & Guid.NewGuid().ToString("N")
        Assert.Equal("Success", Svc("prs_processemaildx", "IE1001", "", CoDir, "amy@example.test", "", "Your invoice", subj))
        Assert.Contains("To: amy@example.test", TestCompany.Mail(subj))
    End Sub

    <Fact>
    Public Sub EmailStatement()
        Dim subj = "Statement " & Guid.NewGuid().ToString("N")
        ' Mails a statement for RSC1 as a PDF attached under the file name passed in the same
        ' call.
        Assert.Equal("Success", Svc("prs_emailstatement", TestCompany.NumericX("statement~RSC1~acme@example.test~" & CoDir & "~False~True~False~False~~~shop@example.test~The Shop~127.0.0.1~~~False~" &
            "Your statement~Stmt_RSC1.pdf~" & subj & "~" & (Port + 2) & "~False~~~False~~False")))
        Dim m = TestCompany.Mail(subj)
        Assert.Contains("To: acme@example.test", m)
        Assert.Contains("filename=Stmt_RSC1.pdf", m)
        Assert.StartsWith("%PDF", TestCompany.Attachment(m, "Stmt_RSC1.pdf"))
    End Sub

    <Fact>
    Public Sub EmailSupportDesk()
        Dim ini = Path.Combine(co.Root, "FentaZa", "bin", "emailSettings.ini")
        Dim subj = "Support " & Guid.NewGuid().ToString("N")
        ' The support desk job reads its SMTP settings line by line from emailSettings.ini in the
        ' site's bin folder, recipient first and the subject tenth, so this order matters.
        File.WriteAllLines(ini, {"help@example.test", "", "", "shop@example.test", "The Shop", "127.0.0.1", "", "", "False", subj, CStr(Port + 2), "False", ""})
        Try
            ' The job replies with an empty string on success; the Finally removes the ini even
            ' when the assertion fails, so later tests don't pick up these settings.
            Assert.Equal("", Svc("prs_emailsupportdesk", "Printer is jammed"))
        Finally
            File.Delete(ini)
        End Try
        Dim m = TestCompany.Mail(subj)
        Assert.Contains("To: help@example.test", m)
        Assert.Contains("Printer is jammed", m)
    End Sub

    <Fact>
    Public Sub NetoCheckConnection()
        Assert.Equal("Connection Successful ....", Neto("checkconnection", "127.0.0.1:" & (Port + 3), "K1"))
        ' A key other than the store's K1 is refused with a message rather than the '!' prefix
        ' that getorders uses.
        Assert.Equal("Invalid API Key", Neto("checkconnection", "127.0.0.1:" & (Port + 3), "WRONG"))
    End Sub

    <Fact>
    Public Sub NetoGetOrders()
        Dim r = Neto("getorders", "127.0.0.1:" & (Port + 3), "K1", "01/05/2026", "31/05/2026", "")
        ' Replies are tables: a row count, then the lower-cased header, then rows split by ~| with
        ' fields split by ~_, each row starting with its number.
        Assert.StartsWith("1~_id~_orderid~_dateplaced~_email~_username~_shipstate~_grandtotal~_sku~_quantity~_productname~_unitprice", r)
        ' Only N1001 comes back, with its placed date reduced to day/month/year and one row per
        ' order line.
        Assert.EndsWith("~|1~_1~_N1001~_01/05/2026~_amy@example.test~_amy~_VIC~_55.00~_P100~_2~_Widget~_25.00", r)
        Assert.Equal("!Invalid API Key", Neto("getorders", "127.0.0.1:" & (Port + 3), "WRONG", "", "", ""))
    End Sub

    <Fact>
    Public Sub NetoGetCustomer()
        Assert.Equal("2~_id~_username~_emailaddress~|1~_7~_amy~_amy@example.test~|2~_8~_bob~_bob@example.test",
                     Neto("getcustomer", "127.0.0.1:" & (Port + 3), "K1", "amy|bob"))
    End Sub

    <Fact>
    Public Sub NetoGetWarehouses()
        Assert.Equal("2~_warehouseid~_warehousereference~_warehousename~_isprimary~|1~_1~_MAIN~_Main Store~_True~|2~_2~_NTH~_North~_False",
                     Neto("getwarehouses", "127.0.0.1:" & (Port + 3), "K1"))
    End Sub

    <Fact>
    Public Sub NetoUpdateOrders()
        ' Each order is given as id_note; the note goes to the order's InternalOrderNotes and the
        ' status passed before it replaces OrderStatus.
        Assert.Equal("Success", Neto("updateorders", "127.0.0.1:" & (Port + 3), "K1", "Dispatched", "N1001_20-05-2026"))
        Assert.Contains("""OrderID"":""N1001"",""OrderStatus"":""Dispatched"",", File.ReadAllText(Store()))
        Assert.Contains("""InternalOrderNotes"":""20-05-2026""", File.ReadAllText(Store()))
    End Sub

    ' Stock of group GW goes to the store's items it has: P100 on hand less ordered (9 - 2) to the primary
    ' warehouse for plain StockOnHand, the North branch's (4 - 1) to the warehouse named North.
    <Fact>
    Public Sub NetoUpdateProducts()
        ' The map is a table like the replies but split by ^_ and ^|: 3 rows of site field, store
        ' field and a type code, with a trailing '(North)' naming the branch and its warehouse.
        Dim map = "3^_pbsfld^_netofld^_netotype^|1^_InStkQty^_StockOnHand^_4^|2^_InStkQty (North)^_StockOnHand (North)^_4^|3^_Descr^_Name^_10"
        ' The 13 filter names take one row with GW for GrpCode and 12 empty values after it.
        Dim filters = "1^_GrpCode^_SubGroup^_PrefSupp^_PrefSupp2^_Brand^_Category^_Active^_PriceList^_CodeField^_UIDRange^_AltSuppCode^_DontUpdateStockFlag^_CheckExclList^|1^_GW" &
            String.Concat(Enumerable.Repeat("^_", 12))
        ' With P100 on hand 9 and ordered 2, the primary warehouse gets 9 - 2 = 7; North holds 4
        ' with 1 ordered, so warehouse 2 gets 3. P200 is in GW but absent from the store, so only
        ' one item is updated (the ~1).
        Assert.Equal("Success~1", Neto("updateproducts", "127.0.0.1:" & (Port + 3), "K1", "", CoDir, map, filters))
        Assert.Contains("{""SKU"":""P100"",""Name"":""Widget"",""WarehouseQuantity"":[{""WarehouseID"":""1"",""Quantity"":""7""},{""WarehouseID"":""2"",""Quantity"":""3""}]}",
                        File.ReadAllText(Store()))
    End Sub

    ' With no filter values every product is read, and the branch stock still goes to its warehouse.
    <Fact>
    Public Sub NetoUpdateProductsWithoutFilter()
        Dim map = "2^_pbsfld^_netofld^_netotype^|1^_InStkQty^_StockOnHand^_4^|2^_InStkQty (North)^_StockOnHand (North)^_4"
        ' The row carries only its number and 13 empty values, so no filter is set.
        Dim filters = "1^_GrpCode^_SubGroup^_PrefSupp^_PrefSupp2^_Brand^_Category^_Active^_PriceList^_CodeField^_UIDRange^_AltSuppCode^_DontUpdateStockFlag^_CheckExclList^|1" &
            String.Concat(Enumerable.Repeat("^_", 13))
        Assert.Equal("Success~1", Neto("updateproducts", "127.0.0.1:" & (Port + 3), "K1", "", CoDir, map, filters))
        Assert.Contains("""WarehouseQuantity"":[{""WarehouseID"":""1"",""Quantity"":""7""},{""WarehouseID"":""2"",""Quantity"":""3""}]", File.ReadAllText(Store()))
    End Sub

    <Fact>
    Public Sub SmsSend()
        ' Recipients are comma-separated; 'abc' is not a number, so only 0400000001 is sent and
        ' charged.
        Dim r = Sms("1.0", "sendsms", "http://127.0.0.1:" & (Port + 4), "shop", "S1", "0400000001,abc", "", "REPLY-NUM", "Your order is ready", "", "", "RS")
        Assert.StartsWith("1~_httpcoderaw~_httpcodeclean~_respcoderaw~_respcodeclean~_defaultmsg~_carrierstatus~_totalprice~_accbalance~|1~_200~_", r)
        ' One message at 0.08 leaves the starting 1.0 at 0.92, and the status field pairs each
        ' recipient with its result, split by '|'.
        Assert.EndsWith("~_0400000001:SUCCESS|abc:INVALID_RECIPIENT~_0.08~_", r)
        Dim kept = File.ReadAllText(Gateway())
        Assert.Contains("""balance"":0.92,", kept)
        Assert.Contains("{""body"":""Your order is ready"",""to"":""0400000001"",""from"":"""",""custom_string"":""RS"",""status"":""SUCCESS""", kept)
    End Sub

    <Fact>
    Public Sub SmsSendQuotedText()
        Sms("1.0", "sendsms", "http://127.0.0.1:" & (Port + 4), "shop", "S1", "0400000001", "", "REPLY-NUM", "Say ""hi"" at 5", "", "", "RS")
        ' Quotes in the text reach the gateway intact, escaped only by JSON.
        Assert.Contains("{""body"":""Say \""hi\"" at 5"",""to"":""0400000001""", File.ReadAllText(Gateway()))
        ' Text sent URL-encoded in base64 ({SxH}:) keeps its accented letters.
        Sms("1.0", "sendsms", "http://127.0.0.1:" & (Port + 4), "shop", "S1", "0400000001", "", "REPLY-NUM", "{SxH}:" & Convert.ToBase64String(Encoding.ASCII.GetBytes("Caf%C3%A9 ready")), "", "", "RS")
        Assert.Contains("{""body"":""Caf\u00e9 ready"",""to"":""0400000001""", File.ReadAllText(Gateway()))
    End Sub

    <Fact>
    Public Sub SmsRefused()
        ' A balance of 0.05 is below the 0.08 price, so the message is refused, nothing is charged
        ' (0.0) and no message is kept.
        Dim r = Sms("0.05", "sendsms", "http://127.0.0.1:" & (Port + 4), "shop", "S1", "0400000001", "", "REPLY-NUM", "Hello", "", "", "RS")
        Assert.EndsWith("~_0400000001:INSUFFICIENT_CREDIT~_0.0~_", r)
        Assert.Contains("""messages"":[]", File.ReadAllText(Gateway()))
        Assert.Equal("!Invalid API Credentials...", Sms("1.0", "getbalance", "http://127.0.0.1:" & (Port + 4), "shop", "WRONG"))
    End Sub

    <Fact>
    Public Sub SmsGetPrice()
        ' Recipients split by ';' work too; getprice quotes 2 × 0.08 = 0.16 without sending, so
        ' the balance stays 1.0.
        Dim r = Sms("1.0", "getprice", "http://127.0.0.1:" & (Port + 4), "shop", "S1", "0400000001;0400000002", "", "REPLY-NUM", "Hello", "", "", "RS")
        Assert.EndsWith("~_0400000001:SUCCESS|0400000002:SUCCESS~_0.16~_", r)
        Assert.Contains("""balance"":1.0,", File.ReadAllText(Gateway()))
    End Sub

    <Fact>
    Public Sub SmsGetBalance()
        Assert.EndsWith("~_2.5", Sms("2.5", "getbalance", "http://127.0.0.1:" & (Port + 4), "shop", "S1"))
    End Sub

    <Fact>
    Public Sub SmsGetStats()
        ' Two messages are sent first, so the stats report total_count 2 and 2 × 0.08 = 0.16
        ' spent.
        Sms("1.0", "sendsms", "http://127.0.0.1:" & (Port + 4), "shop", "S1", "0400000001,0400000002", "", "REPLY-NUM", "Hi", "", "", "RS")
        Dim r = Svc("prs_smswebservice", TestCompany.NumericX("getstats~http://127.0.0.1:" & (Port + 4) & "~shop~S1"))
        Assert.StartsWith("1~_httpcoderaw~_httpcodeclean~_respcoderaw~_respcodeclean~_defaultmsg~_carrierstatus~_totalprice~_accbalance~|1~_200~_Completed Successfully.~_SUCCESS~_", r)
        Assert.Contains("""total_count"": 2", r)
        Assert.EndsWith("~_~_0.16~_", r)
    End Sub

    <Fact>
    Public Sub UploadFile()
        Dim name = "rs-" & Guid.NewGuid().ToString("N") & ".txt"
        ' The value is a file name, ';' and a base64 data URL; the file lands under the site's
        ' Upload folder with its bytes unchanged, so the plus must survive the trip.
        Assert.Equal("Success", Svc("prs_uploadfile", name & ";data:text/plain;base64," & Convert.ToBase64String(Encoding.ASCII.GetBytes("Hello+world"))))
        Dim saved = Path.Combine(co.Root, "FentaZa", "Upload", name)
        Assert.Equal("Hello+world", File.ReadAllText(saved))
        File.Delete(saved)
        ' A page the site would run is not written.
        Assert.Equal("!Invalid file type", Svc("prs_uploadfile", "rs-page.aspx;data:text/plain;base64," & Convert.ToBase64String(Encoding.ASCII.GetBytes("<%@ Page %>"))))
        Assert.False(File.Exists(Path.Combine(co.Root, "FentaZa", "Upload", "rs-page.aspx")))
    End Sub

    <Fact>
    Public Sub AddMessageToLogFile()
        ' Fields are the company folder, the number and the message, split by '^'.
        Assert.Equal("", Svc("prs_addmessagetologfile", TestCompany.NumericX(CoDir & "^0400000001^Hello, world")))
        ' Log lines are comma-separated, so the comma in the message is written as a hyphen; the
        ' line ends with a bare line feed.
        Assert.EndsWith(",0400000001,Hello- world" & vbLf, File.ReadAllText(Path.Combine(CoDir, "PBSv12Message.log")))
    End Sub

    <Fact>
    Public Sub AddToEmailLogFile()
        Dim details = "sent " & Guid.NewGuid().ToString("N")
        ' The category and details, split by '^', are written into a .txt log under EmailLogs
        ' after ' *** ' and joined by '--'.
        Assert.Equal("Success", Svc("prs_addtoemaillogfile", TestCompany.NumericX("Statement^" & details)))
        Dim logs = Directory.GetFiles(Path.Combine(co.Root, "FentaZa", "EmailLogs"), "*.txt").Select(Function(f) File.ReadAllText(f))
        Assert.Contains(logs, Function(t) t.Contains(" *** Statement--" & details))
    End Sub

    <Fact>
    Public Sub GenerateABAExport()
        Dim folder = Path.Combine(CoDir, "aba")
        Directory.CreateDirectory(folder)
        ' Payments come as a table of BSB, account, amount and payee; PEACH_REMOTE, if set,
        ' replaces the default remote address at Port + 1, and the file goes to the folder given
        ' last.
        Dim r = Svc("prs_generateabaexport", "1^_SuppBSB^_SuppBranch^_SuppAmount^_SuppPayee^_ChequeNo^|1^_063-001^_87654321^_150.50^_Acme Supplies^_",
                    "20/05/2026", "150.50", "True", "pay.aba", If(Environment.GetEnvironmentVariable("PEACH_REMOTE"), "127.0.0.1:" & (Port + 1)), CoDir, folder)
        Assert.StartsWith("Success~", r)
        ' The header carries the bank code, user name and ID, description and the payment date as
        ' day, month and two-digit year. 150.50 is written in cents as 0000015050 in the
        ' supplier's credit and in a balancing debit to the company's own account, so the trailer
        ' shows a net of zero, both totals at 15050 and two detail records.
        Assert.Equal({
            "0                 01CBA       THE SHOP PTY LTD          301500CREDITORS   200526                                        ",
            "1063-001 87654321 500000015050Acme Supplies                   THE SHOP          062-00012345678 THE SHOP        00000000",
            "1062-000 12345678 130000015050THE SHOP PTY LTD                DIRECT CREDIT     062-00012345678 THE SHOP PTY LTD00000000",
            "7999-999            000000000000000150500000015050                        000002                                        "},
            File.ReadAllLines(Path.Combine(folder, "pay.aba")))
    End Sub

    <Fact>
    Public Sub GeneratePassword()
        ' With the flag false the result is fixed for a given input; with true it is checked only
        ' to be all digits.
        Assert.Equal("210012", Svc("prs_generatepassword", "abcdef", "false"))
        Assert.Matches("^\d+$", Svc("prs_generatepassword", "abcdef", "true"))
    End Sub

    <Fact>
    Public Sub GetWebData()
        ' The page is fetched from the given URL, and its form action keeps the original query and
        ' adds p1 with the second value, with the ampersand HTML-escaped.
        Assert.Contains("<form method=""post"" action=""reportEmpty.aspx?a=1&amp;p1=2"" id=""form1"">",
                        Svc("prs_getwebdata", co.Url & "/peachonline/ReportEmpty.aspx?a=1", "2"))
    End Sub
End Class
