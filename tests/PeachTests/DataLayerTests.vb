' The data jobs through the running sites: PeachAPI's settings and setup-data calls, the same company reached
' through the remote-server stand-in, FentaZa's prs_updatereportdx, and the error paths. They run on companies of their
' own (codes starting DL), since the warehouse setting they need changes what other jobs do.
<Collection("sites")>
Public Class DataLayerTests
    ''' <summary>
    ''' DeadKey ends up naming the same folder as RemoteKey but with an address where nothing
    ''' answers, so only the route to the data differs between them.
    ''' </summary>
    Private Const Key As String = "TESTDL", RemoteKey As String = "TESTDLR", DeadKey As String = "TESTDLX"
    ''' <summary>
    ''' This maps each fixture folder to the company folder made for it. xUnit builds a new instance
    ''' for every test, so the dictionary is shared and locked, and the companies are added and
    ''' seeded only once per folder.
    ''' </summary>
    Private Shared ReadOnly Made As New Dictionary(Of String, String)
    Private ReadOnly co As TestCompany
    Private ReadOnly dir As String

    Public Sub New(co As TestCompany)
        Me.co = co
        SyncLock Made
            If Not Made.TryGetValue(co.Folder, dir) Then
                dir = co.AddCompany(Key)
                ' CsgnWH DLW2 is what GetBusInfo reports as PrimaryWH and GetWarehouseList marks
                ' isprimary. DLW3 (transfer only) and DLW4 (excluded) are the rows that list must
                ' leave out.
                TestCompany.Sql(Path.Combine(dir, "pbs.mdb"),
                    "insert into Info (Name, PbsDate) values ('DL Company', '2024-06-30 00:00:00');" &
                    "insert into PbsInfo (CsgnYN, CsgnWH) values (1, 'DLW2');" &
                    "insert into BusInfo (LastMthUID) values (0);" &
                    "insert into GLInfo (GLYN) values (0);" &
                    "insert into CsgnArea (Area, Name, BranchName, TransferOnly, [Exclude]) values ('DLW1', 'North', 'North branch', 0, 0)," &
                    "('DLW2', 'South', 'South branch', 0, 0), ('DLW3', 'Transit', '', 1, 0), ('DLW4', 'Old', '', 0, 1);" &
                    "insert into Pbstrans (ID, TrnType, OrderNo, DueDate, Total) values ('IE7001', 'IE', 'DLORD1', '2024-06-15 00:00:00', 1234.5);" &
                    "insert into UserList (UID, UserName, Field, Value) values (7001, 'DLUSER', 'option_dltest', 'before');")
                Dim remote = co.AddCompany(RemoteKey, If(Environment.GetEnvironmentVariable("PEACH_REMOTE"), "127.0.0.1:8081"))
                TestCompany.Sql(Path.Combine(remote, "pbs.mdb"),
                    "insert into Info (Name, PbsDate) values ('DL Remote', '2024-07-15 00:00:00');" &
                    "insert into PbsInfo (CsgnYN) values (0); insert into BusInfo (LastMthUID) values (0); insert into GLInfo (GLYN) values (0);")
                File.AppendAllText(co.ConnFile, DeadKey & "|" & remote & "|127.0.0.1:9" & vbLf)
                Made(co.Folder) = dir
            End If
        End SyncLock
    End Sub

    ' Page_Load reads only positions: each value goes after a "name=".
    Private Function Body(ParamArray values() As String) As String
        ' For example, Body("getbusinfo", "TESTDL") gives "a=getbusinfo&b=TESTDL". Values are
        ' escaped so that an "&" or "=" inside one does not split the fields.
        Return String.Join("&", values.Select(Function(v, i) ChrW(AscW("a"c) + i) & "=" & Uri.EscapeDataString(v)))
    End Function

    Private Function Api(ParamArray values() As String) As String
        Return co.Fetch("/peachapi/PeachAPI.aspx", Body(values)).Item2
    End Function

    ' The "#@!" form as encData (PeachAPI.aspx.vb:439) reads it: the server reverses the text and takes 1 from every
    ' odd position, so a request adds 1 there and then reverses; a reply was reversed first, so it is read the other way.
    Private Shared Function Encode(s As String) As String
        ' For example, Encode("ab") shifts index 1 to give "ac", then reverses it, so the request
        ' is "#@!ca".
        Return "#@!" & New String(Shift(s, 1).Reverse().ToArray())
    End Function

    Private Shared Function Decode(s As String) As String
        ' Decode shifts first and reverses afterwards. A reply "#@!bb" loses 1 at index 1 to give
        ' "ba", and reversing that gives "ab".
        Return New String(Shift(s.Substring(3), -1).Reverse().ToArray())
    End Function

    Private Shared Function Shift(s As String, d As Integer) As Char()
        ' Only odd indexes are shifted, and only for characters at or below 127; every other
        ' character passes through unchanged.
        Return s.Select(Function(c, i) If(i Mod 2 = 1 AndAlso AscW(c) <= 127, ChrW(AscW(c) + d), c)).ToArray()
    End Function

    <Fact>
    Public Sub GetBusInfo()
        ' PbsDate 2024-06-30 comes back as 30/06/2024. The anchors make any extra field, or any
        ' other APIVersion, fail the test.
        Assert.Matches("^\{""Company"":\[\{""Name"":""DL Company"",""SysDate"":""30/06/2024"",""PrimaryWH"":""DLW2"",""APIVersion"":""2\.18\.0\.0""\}\]\}$",
                       Api("getbusinfo", Key))
    End Sub

    ' The same folder named with a server that doesn't answer shows the data came through the server.
    <Fact>
    Public Sub GetBusInfoThroughRemoteServer()
        ' No closing anchor is used, so the version only has to begin with a digit. PrimaryWH is
        ' absent because the remote company seeds no CsgnWH.
        Assert.Matches("^\{""Company"":\[\{""Name"":""DL Remote"",""SysDate"":""15/07/2024"",""APIVersion"":""\d", Api("getbusinfo", RemoteKey))
        Assert.Equal("!Cannot get info settings", Api("getbusinfo", DeadKey))
    End Sub

    <Fact>
    Public Sub GetWarehouseList()
        Dim r = Api("getwarehouselist", Key)
        Assert.StartsWith("{""Warehouse"":[{""Area"":""DLW1"",""Name"":""North"",""BranchName"":""North branch"",", r)
        Assert.Contains("""Area"":""DLW2""", r)
        ' The pattern expects the primary warehouse to be the last entry, with a non-primary one
        ' just before it.
        Assert.Matches("""isprimary"":""False""\},\{[^}]*""isprimary"":""True""\}\]\}$", r)
        Assert.DoesNotContain("DLW3", r)
        Assert.DoesNotContain("DLW4", r)
    End Sub

    <Fact>
    Public Sub GetPbsDataJson()
        ' Descending order with top 1 picks DLW4, and the boolean TransferOnly column arrives as
        ' the string "False".
        Assert.Equal("{""Data"":[{""Area"":""DLW4"",""Name"":""Old"",""TransferOnly"":""False""}]}",
                     Api("getpbsdatajson", Key, "select top 1 Area, Name, TransferOnly from CsgnArea where Area like 'DLW*' order by Area desc"))
    End Sub

    <Fact>
    Public Sub GetPbsDataJsonMulti()
        ' The "~~" separator runs two queries, and each one's rows come back as their own nested
        ' array.
        Assert.Equal("{""Data"":[[{""Name"":""DL Company""}],[{""Area"":""DLW3""}]]}",
                     Api("getpbsdatajsonmulti", Key, "select Name from Info~~select Area from CsgnArea where TransferOnly = true"))
    End Sub

    <Fact>
    Public Sub UpdatePbsDataJson()
        ' The reply "1" alone does not prove the write, so the row matched by UID 7001 is read
        ' straight from the database.
        Assert.Equal("1", Api("updatepbsdatajson", Key, "{""UserList"":[{""UID"":""7001"",""Value"":""after""}]}"))
        Assert.Equal("after", TestCompany.Sql(Path.Combine(dir, "pbs.mdb"), "select Value from UserList where UID = 7001;").Trim())
    End Sub

    <Fact>
    Public Sub ValidateTransaction()
        ' A found order's total is written with two decimals (1234.5 becomes 1234.50). An
        ' unmatched request keeps its ReqID, with "Not Found" and empty date and total.
        Assert.Equal("{""ValidateTransaction"":[{""ReqID"":""DLORD1"",""PBS_ID"":""IE7001"",""PBS_Date"":""15/06/2024"",""PBS_Total"":""1234.50""}," &
                     "{""ReqID"":""DLNONE"",""PBS_ID"":""Not Found"",""PBS_Date"":"""",""PBS_Total"":""""}]}",
                     Api("validatetransaction", Key, "DLORD1,DLNONE"))
    End Sub

    <Fact>
    Public Sub CheckConnection()
        ' This call is a GET with the function and key in the query string rather than a posted
        ' body.
        Assert.Equal("Connection: Success", co.Fetch("/peachapi/PeachAPI.aspx?checkconnection&" & Key).Item2)
    End Sub

    ' Its clients post the folder that holds the report database (the company's reports folder) and the file's name.
    <Fact>
    Public Sub PrsUpdateReportDx()
        Dim reports = Path.Combine(dir, "reports")
        ' The SQL names the table through the database file (PeachRpt.Store), while the check
        ' afterwards opens that file and reads Store directly.
        Dim r = co.Fetch("/peachonline/PeachReportService.aspx",
                         Body("prs_updatereportdx", reports, "insert into PeachRpt.Store (ReportText) values ('DL report')", "", "PeachRpt.mdb"))
        Assert.Equal("1", r.Item2)
        Assert.Equal("DL report", TestCompany.Sql(Path.Combine(reports, "peachrpt.mdb"), "select ReportText from Store;").Trim())
    End Sub

    <Fact>
    Public Sub UnknownKeyFailsValidation()
        Assert.Equal("!Validation failed", Api("getbusinfo", "DLNOSUCHKEY"))
    End Sub

    <Fact>
    Public Sub ShortCallSaysSo()
        ' Leaving out the key gives the parameter-count message before any key validation.
        Assert.Equal("!Not enough parameters detected for this function", Api("getbusinfo"))
    End Sub

    <Fact>
    Public Sub EncodedRequestGetsEncodedReply()
        ' The whole "a=...&b=..." body is encoded as one string and then URL-escaped, so it is not
        ' posted as separate fields.
        Dim r = co.Fetch("/peachapi/PeachAPI.aspx", Uri.EscapeDataString(Encode(Body("getbusinfo", Key)))).Item2
        Assert.StartsWith("#@!", r)
        ' The decoded reply must match the plain reply to the same call exactly.
        Assert.Equal(Api("getbusinfo", Key), Decode(r))
    End Sub

    <Fact>
    Public Sub RefusedSqlComesBackAsMessage()
        Dim r = co.Fetch("/peachapi/PeachAPI.aspx", Body("getpbsdatajson", Key, "select NoSuchColumn from CsgnArea"))
        ' A failing query still returns status 200, and the message names the offending column.
        Assert.Equal(200, r.Item1)
        Assert.StartsWith("!", r.Item2)
        Assert.Contains("NoSuchColumn", r.Item2)
    End Sub
End Class
