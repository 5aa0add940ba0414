' Turns an encoded query string into a spreadsheet report and sends it to the browser, emails it,
' or returns an error. PrepareReport decodes the first query value with alphaX, splits it on "~"
' and fills the page's fields. It then picks one of four generator functions from the first field
' and runs it on a worker thread. The worker reads those shared fields and leaves its Xitem in
' xlThreadResult, which PrepareReport reads only after Join. A result starting with "!" is an
' error; anything else is a GemBox workbook saved as XLSX, PDF or XPS.
Option Compare Text
Imports PeachOnlineServer
Imports System.Web
Imports System.Globalization
Imports GemBox.Spreadsheet
Imports System.IO
Imports System.Threading

Public Class XLReport
    Inherits System.Web.UI.Page
    Private getReportDataFromRemoteServerForDevelopmentUseOnly As Boolean = False
    '-------------------------------------------------------------------------------------------------------------------------
    '       QUERY END URL for XLS example 
    '       http://localhost:51887/XLReport.aspx?LH0Z0Z0Z0[0Z210Z220Z200Z1J0Z2K0X0`2F23262F26212L2N'2C4E3C4B4B3P4F3T2D3R592H2O4H4C4F2E4E '3D594835473A4B'3C4H294F3P4H4B2K1[0Z2N20210Y1T1Y1T2M5O3L4Q2]0Z380[1Z310Z311Z311Z311Z301Z2E0Z610Z710Z2E0Z0X360Z610Z320D0Z350C0Z340Z2C090Z0X36090Z0X36090Z0X360Z590Z1[0^0Z3A2M001K002E00_060Z1Z1[0Z3A2M001K002E00_062T002E00 8K310Z0^0Z3A2M001K002E00 8K32001K002E00_06100Z280Z0N
    '---------------------------------------------------------------------------------------------------------------------------
    '   CODE END URL for XLS report
    '   class file PeachReports = generateXLReport
    '-------------------------------------------------------------------------------------------------------------------------
    '       QUERY END URL for PDF example
    '       http://localhost:51887/XLReport.aspx?LH0Z0Z0Z0[0Z210Z220Z200Z1Y0Z2J0X0`2F23262F26212L2N'2C4E3C4B4B3P4F3T2D3R592H2O4H4C4F2E4E '3D594835473A4B'3C4H294F3P4H4B1[0Z2N20210Y1T1Y1T2M5O3L4Q2]0Z380[1Z310Z311Z311Z311Z301Z2E0Z610Z710Z2E0Z0X360Z610Z320D0Z350C0Z340Z2C090Z0X36090Z0X36090Z0X360Z590Z1[0^0Z3A2M001K002E00_060Z1Z1[0Z3A2M001K002E00_062T002E00 8K310Z0^0Z3A2M001K002E00 8K32001K002E00_06100Z280Z0N
    '---------------------------------------------------------------------------------------------------------------------------
    '   CODE END URL for PDF report
    '   class file PeachReports = generatePDFReport
    '-------------------------------------------------------------------------------------------------------------------------
    '       QUERY END URL for Tranfering of Mobile Report Parameters
    '       http://localhost:51887/XLReport.aspx?LH0Z0Z0Z0[0Z210Z220Z200Z1K0X0`0Z0Z0Z0_06220A24263001L1M4F4E48433948
    '---------------------------------------------------------------------------------------------------------------------------
    '   CODE END URL for Tranfering of Mobile Report Parameters
    '   class file PeachReports = getMobileReportParams
    '-------------------------------------------------------------------------------------------------------------------------
    '       QUERY END URL for returning an SQL Output as XSL Report
    '       http://localhost:51887/XLReport.aspx?LH0Z0Z0Z0[0Z210Z220Z200Z1S0X0`3$26272D37'64290A202D2F28212627264A34343327203424272627362D37214825403920264A34212B²
    '---------------------------------------------------------------------------------------------------------------------------
    '   CODE END URL for SQL Output as XSL Report
    '   class file PeachReports = generateSQLOutputToXLS
    '-------------------------------------------------------------------------------------------------------------------------
    Private SQLOnly As Boolean
    Private RptName As String = ""
    Private rpttype As String = ""
    Private WhereSQL As String = ""
    ''' <summary>
    ''' Stays 2 unless generateXLReport overwrites it from field 4, so the SQL output path always
    ''' passes 2.
    ''' </summary>
    Private RptFormat As Integer = 2
    Private DBLocation As String = ""
    Private GrpByFld As String = ""
    Private GrpFld2 As String = ""
    Private summ1 As Boolean = False
    Private summ2 As Boolean = False
    Private summaryonly As Boolean = False
    Private rptExtraOptions As String = ""
    Private Outline As Boolean = False
    Private showAverages As Boolean = False
    Private showPercOfTotal As Boolean = False
    Private PrintPreview As Boolean = False
    Private isIE As Boolean = False
    Private ServerIP As String = ""
    Private FormName As String = ""
    Private OrderBySQL As String = ""
    Private eEmailTo As String = ""
    Private eEmailCC As String = ""
    Private eEmailBcc As String = ""
    Private eReplyEmail As String = ""
    Private eDisplayName As String = ""
    Private eOutgoingMail As String = ""
    Private eUsername As String = ""
    Private ePassword As String = ""
    Private eReadReceipt As String = ""
    Private eBody As String = ""
    Private eRptName As String = ""
    Private eSubject As String = ""
    Private ePortNo As Integer = 0
    Private eTLSAuth As Boolean = False
    Private eTLSMode As String = ""
    Private stmtYN As Boolean = False
    Private EmailReportYN As Boolean = False
    Private sqlquery As String = ""
    Private MobileReportParams As String = ""
    ''' <summary>
    ''' Written by the worker thread and read by PrepareReport after Join returns, so it must not be
    ''' read before the thread is joined.
    ''' </summary>
    Private xlThreadResult As Xitem
    '-------------------------------------------------------------------------------------------------------------------------
    Private userIP As String = ""
    '-------------------------------------------------------------------------------------------------------------------------

    Sub New()
        ' Sets the culture only on the thread building the page; the worker gets its own culture
        ' when it is created.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-AU")
    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Unload
        Dim flt As String = ""
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Keeps at most 15 characters, the length of the longest dotted IPv4 address; the value is
        ' only used in the performance log line.
        userIP = Mid(Context.Request.UserHostAddress, 1, 15)
        PrepareReport()

    End Sub

    ''' <summary>
    ''' Parses the request, runs the chosen generator synchronously, then delivers the workbook, the
    ''' email result or the error text. Fields set here are the only input channel to the worker
    ''' functions.
    ''' </summary>
    Public Sub PrepareReport()
        Dim er As String = ""
        Dim rsSplit() As String
        Dim result As New Xitem
        Dim typeOfSaveAs As Integer = 0
        Dim rsRequest As String = ""
        Dim stringRequest As String
        EmailReportYN = False
        '------------------------------------
        Dim emailSessionFile As String = ""
        ' Only the first query value is read, whatever its key; without one, no fields are set and
        ' the fixed sample string below is used.
        If (Request.QueryString.Count > 0) Then
            rsSplit = alphaX(Request.QueryString(0)).Split("~")
            rsRequest = rsSplit.GetValue(0)
            ' The first decoded field selects the request kind; anything other than the three tags
            ' is treated as a full report request whose field 0 is the SQLOnly flag.
            If UCase(rsRequest) = "SQL_OUTPUT" Then
                RptName = rsSplit.GetValue(1)
                sqlquery = rsSplit.GetValue(2)
                DBLocation = rsSplit.GetValue(3)
                isIE = xTrue(rsSplit.GetValue(4))
                typeOfSaveAs = 2
                ' Fields 5 and 6 are optional, e.g. five fields give XLS output with no server,
                ' and seven fields set both save type and server.
                If rsSplit.Length >= 6 Then
                    typeOfSaveAs = Val(rsSplit(5))
                    If rsSplit.Length >= 7 Then ServerIP = rsSplit(6)
                End If
            ElseIf UCase(rsRequest) = "MOBILEREPORT" Then
                ' The mobile generator receives the whole decoded string rather than the split
                ' fields; field 8 must exist for the browser flag.
                MobileReportParams = alphaX(Request.QueryString(0))
                typeOfSaveAs = 2
                isIE = xTrue(rsSplit.GetValue(8))
            ElseIf UCase(rsRequest) = "STRING_OUTPUT" Then
                ' The worker does not read this value; generateStringDataToXLS rebuilds its input
                ' from the split fields instead.
                stringRequest = alphaX(Request.QueryString(0))
                typeOfSaveAs = 2
                isIE = xTrue(rsSplit.GetValue(4))
                ServerIP = rsSplit(6)
            Else
                SQLOnly = rsSplit.GetValue(0)
                RptName = rsSplit.GetValue(1)
                WhereSQL = rsSplit.GetValue(2)
                WhereSQL = WhereSQL.Replace("`", "<").Replace("^", "&")

                DBLocation = rsSplit.GetValue(3)
                ' Field 4 sets both the output format here and, in generateXLReport, the report
                ' format.
                typeOfSaveAs = rsSplit.GetValue(4)
                GrpByFld = rsSplit.GetValue(5)
                GrpFld2 = rsSplit.GetValue(6)

                summ1 = xTrue(rsSplit.GetValue(7))
                summ2 = False
                rptExtraOptions = rsSplit.GetValue(9)
                Outline = xTrue(rsSplit.GetValue(10))
                showAverages = xTrue(rsSplit.GetValue(11))
                showPercOfTotal = xTrue(rsSplit.GetValue(12))
                PrintPreview = xTrue(rsSplit.GetValue(13))

                isIE = xTrue(rsSplit.GetValue(14))
                FormName = rsSplit.GetValue(15)
                ServerIP = rsSplit.GetValue(16)

                ' With 18 or fewer fields, field 17 is the ORDER BY text; with more, fields 17 to
                ' 32 are email settings, so a request can carry one or the other but not both.
                If rsSplit.Count <= 18 Then OrderBySQL = rsSplit.GetValue(17)
                ' A first-level summary request always implies summary-only output.
                If summ1 Then summaryonly = True

                ' Email mode needs 33 fields (indexes 0 to 32); setting EmailReportYN sends the
                ' workbook by email instead of to the browser and keeps the raw query out of the
                ' log.
                If rsSplit.Count > 18 Then
                    eEmailTo = rsSplit.GetValue(17)
                    eEmailCC = rsSplit.GetValue(18)
                    eEmailBcc = rsSplit.GetValue(19)
                    eReplyEmail = rsSplit.GetValue(20)
                    eDisplayName = rsSplit.GetValue(21)
                    eOutgoingMail = rsSplit.GetValue(22)
                    eUsername = rsSplit.GetValue(23)
                    ePassword = rsSplit.GetValue(24)
                    eReadReceipt = rsSplit.GetValue(25)
                    eBody = rsSplit.GetValue(26)
                    eRptName = rsSplit.GetValue(27)
                    eSubject = rsSplit.GetValue(28)
                    ePortNo = Val(rsSplit.GetValue(29))
                    ' Relies on implicit conversion of the field text to Boolean, e.g. "true" or
                    ' "false".
                    eTLSAuth = rsSplit.GetValue(30)
                    emailSessionFile = rsSplit.GetValue(31)
                    eTLSMode = rsSplit.GetValue(32)
                    stmtYN = False
                    EmailReportYN = True
                End If
            End If
        End If

        ' Other HTTP verbs fall through and this method writes nothing.
        If Request.HttpMethod = "GET" Or Request.HttpMethod = "POST" Then


            Dim rsQuery As String
            If Request.QueryString.Count > 0 Then
                rsQuery = Request.QueryString(0)
                ' Decodes and splits again so the worker gets the same array the parsing step saw.
                rsSplit = alphaX(rsQuery).Split("~")
            Else
                rsQuery = "false~product performance~where (product.instkqty > 1000) ~c:\pbsvb~0~~~false~false~~false~false~false~false~false"
                rsQuery = "false~product performance~where (product.instkqty > 1000) ~c:\pbsvb~0~~~false~false~~false~false~false~false~false~reports@vendor.example~~~reports@vendor.example~Sam Sample~mail.iinet.net.au~~~false~Hi - Please find document attached... {crlf}{crlf}{crlf}Regards, {crlf}{crlf}Sam Sample~Product Performance.pdf"
                ' The fallback literal is split without alphaX, since it is already plain text.
                rsSplit = rsQuery.Split("~")
            End If

            Dim t As Thread
            If UCase(rsRequest) = "SQL_OUTPUT" Then
                t = New System.Threading.Thread(AddressOf generateSQLOutputToXLS)
            ElseIf UCase(rsRequest) = "MOBILEREPORT" Then
                t = New System.Threading.Thread(AddressOf generateMobileReportToXLS)
            ElseIf UCase(rsRequest) = "STRING_OUTPUT" Then
                t = New System.Threading.Thread(AddressOf generateStringDataToXLS)
            Else
                t = New System.Threading.Thread(AddressOf generateXLReport)
            End If
            ' Join blocks until the worker ends, so the request is still handled in order; the
            ' extra thread supplies a single-threaded apartment and the en-AU culture to the
            ' generator.
            t.SetApartmentState(ApartmentState.STA)
            t.CurrentCulture = New CultureInfo("en-AU")
            Dim stpWatch As New Stopwatch
            stpWatch.Start()
            ' The array is passed as the thread's start object; each generator's String return
            ' value is discarded and only xlThreadResult carries the result.
            t.Start(rsSplit)
            t.Join()
            result = xlThreadResult

            stpWatch.Stop()
            ' Logging is on only while PbsPerf.Log already exists in the application folder. Each
            ' line holds time, elapsed seconds (e.g. 2350 ms logs as 2.35), client IP, "xlreport:"
            ' plus field 1, any error text, and the raw query for non-email failures.
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log") Then
                Dim pbsErrorMessage As String = ""
                Dim pbsErrorLogDX As String = ""
                Dim dxData As String
                ' Generators report failure by returning text that starts with "!".
                If Mid(result.xResult, 1, 1) = "!" Then
                    pbsErrorMessage = result.xResult
                    If Not EmailReportYN Then pbsErrorLogDX = Request.QueryString(0)
                End If

                dxData = Now.ToString("dd/MMM/yyyy HH:mm:ss") & ", " & stpWatch.ElapsedMilliseconds / 1000 & ", " & userIP & ", " & "xlreport:" & rsSplit.GetValue(1) & ", " & pbsErrorMessage & ", " & pbsErrorLogDX
                updatePBSPerfLog(AppDomain.CurrentDomain.BaseDirectory & "PbsPerf.Log", dxData)

            End If

            If Mid(result.xResult, 1, 1) <> "!" Then
                '-----------------------------------------------
                'Selecting Save format type, default is XLS
                '-----------------------------------------------
                Dim typeOfSaveAsXXX As String = "XLS"
                ' Save type 0 gives XPS, 1 PDF, 2 or any other value XLS, e.g. 5 still produces
                ' XLS.
                If typeOfSaveAs = 0 Then typeOfSaveAsXXX = "XPS"
                If typeOfSaveAs = 1 Then typeOfSaveAsXXX = "PDF"
                If typeOfSaveAs = 2 Then typeOfSaveAsXXX = "XLS"

                '-----------------------------------------------
                'Format RptName as XXX|XXX format only
                '-----------------------------------------------
                If InStr(RptName, "|") > 0 Then     ' Extra check to avoid rptName like "File/Exit|File/Exit|File/Exit" (* SNO95 *)
                    ' A name like "Sales|Monthly" yields "Monthly" as the report name; parts after
                    ' the second are ignored.
                    rsRequest = RptName.Split("|")(0)
                    RptName = RptName.Split("|")(1)
                End If
                '-----------------------------------------------
                'Providing Report name if it is blanck
                '-----------------------------------------------


                If RptName = "" Then RptName = result.xEF.Worksheets.ActiveWorksheet.Name
                ' When neither the request nor the active worksheet supplies a name, the current
                ' tick count becomes the file name.
                If RptName = "" Then
                    RptName = Now.Ticks
                End If

                If Not EmailReportYN Then
                    Response.ClearContent()
                    Response.ClearHeaders()

                    If UCase(typeOfSaveAsXXX) = "PDF" Then
                        ' Internet Explorer gets a direct GemBox save into the response; other
                        ' browsers get the PDF buffered first so Content-Length can be sent. The
                        ' header keeps spaces in the name, while the direct save strips them.
                        If isIE Then
                            '--------------------------------------------------------------------------------
                            Response.ContentType = "application/pdf"
                            If isIE Then Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".pdf")
                            result.xEF.Save(Response, Trim(RptName).Replace(" ", "") & ".pdf")
                        Else
                            Dim [oF] As String = Nothing
                            Dim mF As Byte() = Nothing
                            Dim mS As MemoryStream = New MemoryStream()
                            Try
                                ' Rendering to memory before touching the response lets the exact
                                ' byte count go into Content-Length.
                                result.xEF.Save(mS, SaveOptions.PdfDefault)
                                mF = mS.ToArray()
                                mS.Flush()
                                mS.Close()
                                '=========================for Firefox=========================
                            Finally
                                If (mS IsNot Nothing) Then
                                    mS.Dispose()
                                End If
                            End Try
                            [oF] = Nothing
                            Response.ClearContent()
                            Response.ClearHeaders()
                            Response.ContentType = "application/pdf"
                            Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".pdf")
                            Response.AddHeader("Content-Length", mF.Length)

                            Response.BinaryWrite(mF)
                            Response.Flush()
                            ' Closing after Flush ends the connection, so nothing later in the
                            ' page lifecycle reaches the client.
                            Response.Close()
                            '=======================for Firefox Ends======================
                        End If
                    End If

                    If UCase(typeOfSaveAsXXX) = "XLS" Then
                        ' Same split as the PDF path: a direct save for Internet Explorer, a
                        ' buffered byte array with Content-Length for others.
                        If isIE Then
                            Response.ContentType = "application/vnd.ms-excel"
                            If isIE Then Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".xlsx")
                            result.xEF.Save(Response, Trim(RptName).Replace(" ", "") & ".xlsx", SaveOptions.XlsxDefault)
                        Else
                            Dim ofX As String = Nothing
                            Dim mFX As Byte() = Nothing
                            Dim mSX As MemoryStream = New MemoryStream()
                            Try
                                result.xEF.Save(mSX, SaveOptions.XlsxDefault)
                                mFX = mSX.ToArray()
                                mSX.Flush()
                                mSX.Close()
                                '=========================for Firefox=========================
                            Finally
                                If (mSX IsNot Nothing) Then
                                    mSX.Dispose()
                                End If
                            End Try
                            ofX = Nothing
                            Response.ClearContent()
                            Response.ClearHeaders()
                            Response.ContentType = "application/vnd.ms-excel"
                            Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".xlsx")
                            Response.AddHeader("Content-Length", mFX.Length)
                            Response.BinaryWrite(mFX)
                            Response.Flush()
                            Response.Close()
                            '=======================for Firefox Ends======================
                        End If
                    End If
                    ' XPS is always saved straight into the response; only Internet Explorer gets
                    ' the Content-Disposition header.
                    If typeOfSaveAsXXX = "XPS" Then
                        Response.ContentType = "application/vnd.ms-xpsdocument"
                        If isIE Then Response.AddHeader("Content-Disposition", "inline; filename=" & RptName & ".xps")
                        result.xEF.Save(Response, Trim(RptName).Replace(" ", "") & ".xps")
                    End If
                Else
                    ' Email mode renders PDF or XLSX into a byte array and hands it to the report
                    ' service as a one-item list; the service's returned text becomes the whole
                    ' response body.
                    Dim bfr As Byte() = Nothing
                    Dim msx As MemoryStream = New MemoryStream()
                    Try
                        If UCase(typeOfSaveAsXXX) = "PDF" Then
                            result.xEF.Save(msx, SaveOptions.PdfDefault)
                            bfr = msx.ToArray()
                        ElseIf UCase(typeOfSaveAsXXX) = "XLS" Then
                            result.xEF.Save(msx, SaveOptions.XlsxDefault)
                            bfr = msx.ToArray()
                        End If
                    Finally
                        If (msx IsNot Nothing) Then
                            msx.Dispose()
                        End If
                    End Try
                    Dim PeachReport As PeachReportService = New PeachReportService
                    Dim bfrBytesList As List(Of Byte()) = New List(Of Byte())
                    bfrBytesList.Add(bfr)
                    er = PeachReport.emailReportBytes(bfrBytesList, eEmailTo, eEmailCC, eEmailBcc, eReplyEmail, eDisplayName, eOutgoingMail, eUsername, ePassword, eReadReceipt, eBody, eRptName, eSubject, typeOfSaveAs, ePortNo, eTLSAuth, eTLSMode, False, emailSessionFile, ServerIP)
                    Response.Write(er)
                End If

            Else
                '-----------------------------------------------
                'No Results Found, show error message
                '-----------------------------------------------
                er = result.xResult
                Response.ClearContent()
                Response.ClearHeaders()
                ' Only this exact message shows the empty-report page; any other "!" error is sent
                ' as plain text. Both replies allow any origin to read them, and Response.End
                ' stops the rest of the page from running.
                If er = "!No Data to View..." Then
                    crerateEmptyReportASPX() 'before you call response.write, you usually check if the file named "reportEmpty.aspx" exists
                    Response.ContentType = "text/html"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.WriteFile(".\reportEmpty.aspx")
                    divXLS.Visible = False
                    Response.End()
                Else
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(er)
                    Response.End()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread for full report requests and stores the generator's Xitem in
    ''' xlThreadResult for PrepareReport. FormName is cleared before the call, so the generator
    ''' always gets an empty form name.
    ''' </summary>
    Function generateXLReport(ByVal rsSplit() As String) As String
        Dim x As New GenerateXLReport
        If Not getReportDataFromRemoteServerForDevelopmentUseOnly Then
            If ServerIP > "" Then
                If InStr(ServerIP, "@") > 0 Then
                    ServerIP = "@" & ServerIP.Split("@")(1) & "@" & ServerIP.Split("@")(2)
                End If
            End If
        End If
        FormName = ""

        ' Val reads the leading number of field 4 and Int drops any fraction, e.g. "1" gives 1 and
        ' "2.7" gives 2.
        RptFormat = Int(Val(rsSplit(4)))
        xlThreadResult = x.GenerateXLData(SQLOnly, RptName, WhereSQL, DBLocation, RptFormat, GrpByFld, GrpFld2, summ1, summ2, rptExtraOptions, Outline, showAverages, showPercOfTotal, PrintPreview, isIE, FormName, ServerIP, OrderBySQL)
        Return xlThreadResult.xResult
    End Function
    ''' <summary>
    ''' Runs a raw SQL query into a workbook on the worker thread, always naming "pbs.mdb" as the
    ''' database file; the passed array is not read.
    ''' </summary>
    Function generateSQLOutputToXLS(ByVal rsSplit() As String) As String
        Dim x As New GenerateXLReport
        If Not getReportDataFromRemoteServerForDevelopmentUseOnly Then
            If ServerIP > "" Then
                If InStr(ServerIP, "@") > 0 Then
                    ServerIP = "@" & ServerIP.Split("@")(1) & "@" & ServerIP.Split("@")(2)
                End If
            End If
        End If
        FormName = ""
        xlThreadResult = x.GenerateSQLOutput(RptName, sqlquery, DBLocation, isIE, RptFormat, ServerIP, "pbs.mdb", "", False)
        Return xlThreadResult.xResult
    End Function
    ''' <summary>
    ''' Clears ServerIP so the mobile generator never uses a server override, and passes only the
    ''' decoded parameter string.
    ''' </summary>
    Function generateMobileReportToXLS(ByVal rsSplit() As String) As String
        Dim x As New GenerateXLReport
        ServerIP = ""
        FormName = ""
        xlThreadResult = x.generateMobileReport(MobileReportParams)
        Return xlThreadResult.xResult
    End Function
    Function generateStringDataToXLS(ByVal rsSplit() As String) As String
        Dim x As New GenerateXLReport
        If Not getReportDataFromRemoteServerForDevelopmentUseOnly Then
            If ServerIP > "" Then
                If InStr(ServerIP, "@") > 0 Then
                    ServerIP = "@" & ServerIP.Split("@")(1) & "@" & ServerIP.Split("@")(2)
                End If
            End If
        End If
        FormName = ""
        ' Each tilde field becomes one line, tag included, e.g. {"STRING_OUTPUT","a","b"} becomes
        ' "STRING_OUTPUT", "a" and "b" separated by carriage returns.
        Dim data As String = String.Join(Chr(13), rsSplit)
        xlThreadResult = x.buildStringDataIntoDS(data)
        Return xlThreadResult.xResult
    End Function
    ''' <summary>
    ''' Decodes two characters at a time: a "1" is prefixed, Val reads the leading number, and 70 is
    ''' subtracted to give a character code, e.g. "31" gives 131 - 70 = 61, which is "=". An odd
    ''' length leaves a final one-character chunk.
    ''' </summary>
    Function alphaX(ByVal s As String) As String
        Dim n As Integer
        Dim res As String = ""
        For n = 1 To Len(s) Step 2
            Dim a As Integer = Val("1" & Mid(s, n, 2)) - 70 ' convert s into integer 3 digits at a time
            res = res & Chr(a)
        Next
        Return res
    End Function
    ''' <summary>
    ''' Treats only blank, "0", "no" and "false" (any case, trimmed) as False; everything else,
    ''' including "n" or "off", is True. Appending "" turns Nothing into an empty string first.
    ''' </summary>
    Public Function xTrue(ByVal s) As Boolean
        s = Trim(s & "")
        s = LCase(s)
        If s = "" Then Return False
        If s = "0" Then Return False
        If s = "no" Then Return False
        If s = "false" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Appending "" makes Nothing trim to an empty string; any conversion failure also returns "".
    ''' </summary>
    Public Function xTrim(ByVal s) As String
        Try
            s = Trim(s & "")
            Return s
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Val reads only the leading number, e.g. "12abc" gives 12 and "abc" gives 0; a conversion
    ''' failure returns 0.
    ''' </summary>
    Public Function xVal(ByVal s) As Double
        Try
            s = Val(s & "")
            Return s
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Appends one line, retrying up to 20 times with a 50 ms pause after each failed try, so it
    ''' waits at most about one second. FileShare.Read lets readers open the log but makes a second
    ''' writer fail and retry. The result is True even if every attempt fails.
    ''' </summary>
    Private Function updatePBSPerfLog(logFile As String, ByVal dxData As String) As Boolean
        Dim i As Integer = 0
        Do
            i = i + 1
            If i > 20 Then Exit Do
            Try
                Using fileStream As FileStream = New FileStream(logFile, FileMode.Append, FileAccess.Write, FileShare.Read)
                    Dim streamWriter As StreamWriter = New StreamWriter(fileStream)
                    streamWriter.WriteLine(dxData)
                    streamWriter.Flush()
                    streamWriter.Close()
                End Using
                Exit Do
            Catch ex As Exception
                System.Threading.Thread.Sleep(50)
            End Try
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Writes the empty-report page once into the application folder; later calls see the file and
    ''' return True at once. FileMode.Create would overwrite a partial file, and any write failure
    ''' returns False without stopping the caller.
    ''' </summary>
    Private Function crerateEmptyReportASPX() As Boolean
        Dim filePath As String = AppDomain.CurrentDomain.BaseDirectory & "reportEmpty.aspx"
        If File.Exists(filePath) Then
            Return True
        End If

        '------------------------------------------------------------------
        Dim lss = New List(Of String)
        lss.Add("<!DOCTYPE html>")
        lss.Add("<html xmlns='http://www.w3.org/1999/xhtml'>")
        lss.Add("<head id='hdrReportEmpty' runat='server'>")
        lss.Add("<meta http-equiv='X-UA-Compatible' content='IE=edge' />")
        lss.Add("<title>No Data to View</title>")
        lss.Add("<link type='text/css' href='peachonlinestyle.css' rel='StyleSheet' />")
        lss.Add("</head>")
        lss.Add("<body style='background-color: transparent;'>")
        lss.Add("<form id='fraNoData' runat='server' autocomplete='off' autocapitalize='off'")
        lss.Add("autocorrect='off' spellcheck='false'>")
        lss.Add("<div id='divPage' style='position: absolute; width: 799px; height: 579px; border: 1px solid silver; background-color: transparent;")
        lss.Add("left: 25%; top: 14%; margin-left: -100px; margin-top: -50px;'>")
        lss.Add("<div style='position: absolute; width: 774px; height: 10px; top: 48px; left: 20px; border-radius: 4px; font-size: 40pt; font-family: Arial;")
        lss.Add("z-index: 1; color: #878686;'>")
        lss.Add("No Data to View")
        lss.Add("</div>")
        lss.Add("<div style='position: absolute; background-color: #878686; width: 720px; height: 2px; top: 108px; left: 23px; z-index: 1;'>")
        lss.Add("</div>")
        lss.Add("<img alt='picture' src='images/ReportsMenu.png' style='position: absolute; height: 549px; width: 770px; top: 17px; left: 13px;' />")
        lss.Add("</div>")
        lss.Add("</form>")
        lss.Add("</body>")
        lss.Add("</html>")

        '------------------------------------------------------------------

        Try
            Using fileStream As FileStream = New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim sw As StreamWriter = New StreamWriter(fileStream)
                For i As Integer = 0 To lss.Count - 1
                    sw.WriteLine(lss(i))
                Next
                sw.Flush()
                sw.Close()
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
End Class
