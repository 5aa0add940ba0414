' Page_Load reads a request either from a form-encoded posted body or from the request parameters,
' optionally passing the latter through alphaX. It stores the values by position in tArray, so
' tArray(0) names the handler and later slots hold its arguments. Each matching prs_ handler
' returns a string that is written back as text/plain with a wildcard Access-Control-Allow-Origin
' header, and errors travel as text starting with "!". The two count functions first have
' GenerateXLData or GenerateReportData build query text, then run it through NetObj.GetPBSData and
' return a row count or a first cell. The upload functions write a Base64 payload into the Upload
' folder, and uploadFilePath resolves and checks that location.
Option Compare Text

Imports System.IO
Imports System.Web
Imports System.Data
Imports System.Object
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Collections.Generic
Imports System.Web.Services
Imports PeachOnlineServer.Cyvanex.BusinessLayer
Imports PeachOnlineServer.Cyvanex
Imports System.IO.Stream

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page
    Dim errorMessage As String = ""
    Dim dbPwd As String = "DB_PASSWORD_PLACEHOLDER" 'string for password
    ''' <summary>
    ''' Both generator objects are created once per page instance and shared by every handler in the
    ''' request.
    ''' </summary>
    Dim GenRpt As New GenerateReport
    Dim GenXLRpt As New GenerateXLReport
    Dim ErrorMsgFromGenStmt As String = ""
    Dim CSVAttachmentFileName As String = ""
    ''' <summary>
    ''' Setting the thread culture to en-AU makes CDate and the implicit conversions in this page
    ''' use day-first dates and that culture's number format.
    ''' </summary>
    Public Sub New()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-AU")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Every handler that writes a result switches this to text/plain after clearing the
        ' response.
        Response.ContentType = "text/xml"
        'Put user code to initialize the page here
        Dim rqp = Request.Params
        Try
            ' A request with no parameters at all gets an empty text/plain response from the Else
            ' branch below.
            If Request.Params.Count > 0 Then
                ' Eleven slots, 0 to 10, are used by the parameter path. The body path replaces
                ' this array with one sized to the number of pairs.
                Dim tArray(10) As String
                If Request.InputStream.Length > 0 Then
                    Request.InputStream.Seek(0, SeekOrigin.Begin)
                    Dim req As New StreamReader(Request.InputStream)
                    Dim tRequest As String = req.ReadToEnd()
                    ' "+" is escaped before UrlDecode so a literal plus sign survives instead of
                    ' decoding to a space. For example, "x=1+2" decodes to "1+2".
                    tRequest = tRequest.Replace("+", "%2B")
                    Dim qString As String = tRequest
                    Dim dtL() As String = qString.Split("&")
                    ' Key names are dropped and only position counts. For example,
                    ' "f=prs_sendemail&r=abc" gives tArray = {"prs_sendemail", "abc"}.
                    tArray = qString.Split("&")
                    Dim p As Integer
                    For i = 0 To dtL.Length - 1
                        ' An item with no "=" gives p = 0, so the whole item is decoded as its
                        ' value.
                        p = InStr(dtL(i), "=")
                        tArray(i) = HttpUtility.UrlDecode(Mid(dtL(i), p + 1, Len(dtL(i)) - p))
                    Next
                Else
                    Dim encrypted As Boolean = False
                    ' A first parameter whose opening 200 characters are numeric is passed through
                    ' alphaX, and the result must contain "&". The part before it is the handler
                    ' name and the part after is the data. A result without "&" throws, and the
                    ' outer Catch returns it as "!" plus the message.
                    If IsNumeric(Mid(Request.Params(0), 1, 200)) Then
                        Dim plaintext As String = GenRpt.alphaX(Request.Params(0))
                        Dim qrypr As String = plaintext.Split("&")(0)
                        Dim qrydta As String = plaintext.Split("&")(1)
                        tArray(0) = qrypr
                        tArray(1) = qrydta
                        encrypted = True
                    End If

                    If encrypted = False Then
                        For i = 0 To Request.Params.Count - 1
                            ' At most nine parameters, indices 0 to 8, are copied. Request.Params
                            ' lists query string values before form values, cookies and server
                            ' variables, so their order decides the positions.
                            If i >= 9 Then
                                Exit For
                            End If
                            tArray(i) = Request.Params(i)
                        Next
                    End If

                End If

                ' The branches below are separate Ifs rather than ElseIf, but the handler names
                ' all differ, so at most one matches.
                Dim fnParam As String = LCase(tArray(0))

                If fnParam = "prs_uploadfile" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_uploadFile(rq)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_saveandconvertxlsfiletodx" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_saveAndConvertXLSFileToDX(rq)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_sendemail" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_sendEmail(rq)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_processemaildx" Then
                    Dim oRet As String = prs_processEmailDX(tArray)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                ' This branch and several below write only when the result starts with "!"; on
                ' success they write nothing here.
                If fnParam = "prs_custgenorderpdf" Then
                    Dim oRet As String = prs_CustGenerateOrderPDF(tArray)
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_createtransactionpdffile" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = createTransactionPDFFile(rq)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_getreportcountdx" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_GetReportCountDX(rq)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                'generate rdl count
                If fnParam = "prs_getrdlreportcountdx" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_GetRDLReportCountDX(rq)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_updatereportdx" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_updatereportdx(tArray)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If
                ' A "preview" result leaves the response untouched.
                If LCase(fnParam) = "prs_emailstatement" Then
                    Dim rq As String = tArray(1)
                    Dim oRet As String = prs_emailStatement(rq)
                    If LCase(oRet) = "preview" Then
                        'only reason to show the preview is for opening it programmatically
                    Else
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_printtradingsummary" Then
                    Dim oRet As String = prs_printTradingSummary(tArray(1), tArray(2), tArray(3))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_printpossummary" Then
                    Dim oRet As String = prs_printPOSSummary(tArray(1), tArray(2))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_printdktsummary" Then
                    Dim oRet As String = prs_printDKTSummary(tArray(1), tArray(2))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_opencashdrawer" Then
                    Dim oRet As String = prs_openCashDrawer(tArray(1), tArray(2))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_opencollectionsdiary" Then
                    Dim oRet As String = prs_openCollectionsDiary(tArray(1))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_opencollectionsreport" Then
                    Dim oRet As String = prs_openCollectionsReport(tArray(1))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_opencalendarreport" Then
                    Dim oRet As String = prs_openCalendarReport(tArray)
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If
                If fnParam = "prs_emailsupportdesk" Then
                    Dim oRet As String = prs_EmailSupportDesk(tArray(1))
                    If Mid(oRet, 1, 1) = "!" Then
                        Response.ContentType = "text/plain"
                        Response.AddHeader("Access-Control-Allow-Origin", "*")
                        Response.Clear()
                        Response.Write(oRet)
                    End If
                End If

                If fnParam = "prs_netowebservice" Then
                    Dim oRet As String = prs_NetoWebService(tArray(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_smswebservice" Then
                    Dim oRet As String = prs_SMSWebService(tArray(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_addmessagetologfile" Then
                    Dim oRet As String = prs_addMessageToLogFile(tArray(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If
                If fnParam = "prs_addtoemaillogfile" Then
                    Dim oRet As String = prs_addToEmailLogFile(tArray(1))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_generateabaexport" Then
                    Dim oRet As String = prs_generateABAExport(tArray, "")
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                If fnParam = "prs_generatepassword" Then
                    ' CBool throws on text that is not a Boolean, and the outer Catch reports it.
                    Dim oRet As String = prs_generatePassword(tArray(1), CBool(tArray(2)))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)
                End If

                ' Rebuilds a query string for prs_getWebData. The first value is passed unnamed,
                ' and each later value is prefixed with the key at the same index in the form
                ' keys, or in the query-string keys when there is no form. For example, tArray
                ' {"prs_getwebdata", "x", "5"} with keys {"f", "q", "n"} gives "x&n=5". Values at
                ' indices beyond the key list are dropped.
                If fnParam = "prs_getwebdata" Then
                    Dim additionalparameters As New List(Of String)
                    Dim updatedparameters As String = ""
                    'first item is function name
                    Dim webKeys() As String = If(Request.Form.AllKeys.Length > 0, Request.Form.AllKeys, Request.QueryString.AllKeys)
                    For i = 1 To tArray.Length - 1
                        If i = 1 Then
                            additionalparameters.Add(tArray(i))
                        ElseIf i < webKeys.Length Then
                            additionalparameters.Add(webKeys(i) & "=" & tArray(i))
                        End If
                    Next
                    updatedparameters = String.Join("&", additionalparameters)
                    Dim oRet As String = CStr(prs_getWebData(updatedparameters))
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Access-Control-Allow-Origin", "*")
                    Response.Clear()
                    Response.Write(oRet)

                End If


            Else
                Dim oRet As String = ""
                Response.ContentType = "text/plain"
                Response.AddHeader("Access-Control-Allow-Origin", "*")
                Response.Clear()
                Response.Write(oRet)
            End If


        Catch ex As Exception
            ' Any exception in dispatch or in a handler becomes "!" plus its message, written as
            ' plain text.
            Dim oRet As String = "!" & ex.Message
            Response.ContentType = "text/plain"
            Response.AddHeader("Access-Control-Allow-Origin", "*")
            Response.Clear()
            Response.Write(oRet)

        End Try

    End Sub

    'tries to generate the report count using query
    Private Function prs_GetReportCountDX(ByVal rqs As String) As String
        ' The request passes through alphaX and is then split on "~" into positional fields.
        Dim plainText As String = GenXLRpt.alphaX(rqs) ' decrypt the paramters
        Dim sbody() As String = plainText.Split("~")
        Dim usever As Boolean
        Dim lcn As String = ""
        Dim pbsdata As DataSet
        Dim rCmd As String = ""
        Dim dbs As String
        Dim rxParam As Integer = 2
        Dim mdlpth As String = ""
        Dim spf As String = ""
        Dim wipefx As String = ""
        Dim memtype As String = ""
        Dim usefilterdata As Boolean = False
        Dim useortbl As Boolean = False
        Dim filterlock As Boolean = False
        Dim loadeddata As String = ""
        Dim usestock As Boolean = False
        Dim stockcriteria As String = ""
        Dim ownerlock As Boolean = False
        Dim usereports As Boolean = False
        Dim usedoclen As Boolean = False
        Dim usedocYrSort As Boolean = False
        Dim wherefilter As String = ""

        usever = sbody.GetValue(0)
        mdlpth = sbody.GetValue(1)
        spf = sbody.GetValue(2)
        spf = spf.Replace("`", "<").Replace("^", "&")
        lcn = sbody.GetValue(3)
        ' The implicit Integer conversion throws when field 4 is not numeric.
        rxParam = sbody.GetValue(4)
        wipefx = sbody.GetValue(5)
        memtype = sbody.GetValue(6)
        usefilterdata = xTrue(sbody.GetValue(7))
        ' useortbl is always False here, and field 8 is never read.
        useortbl = False
        stockcriteria = sbody.GetValue(9)
        usestock = xTrue(sbody.GetValue(10))
        ownerlock = xTrue(sbody.GetValue(11))
        usereports = xTrue(sbody.GetValue(12))
        usedoclen = xTrue(sbody.GetValue(13))
        usedocYrSort = xTrue(sbody.GetValue(14))
        usedocYrSort = xTrue(sbody.GetValue(14))
        loadeddata = sbody.GetValue(15)
        ' rCmd is optional, but field 16 is read without a length check, so a request with fewer
        ' than 17 fields throws.
        If sbody.Length > 17 Then rCmd = sbody.GetValue(17)
        wherefilter = sbody.GetValue(16)


        If usefilterdata = True Then filterlock = True
        lcn = sbody.GetValue(3)
        ' A filter containing "@" is cut down to its second and third "@" segments. For example,
        ' "x@a@b@c" becomes "@a@b". A filter with only one "@" throws here.
        If wherefilter > "" Then
            If InStr(wherefilter, "@") > 0 Then
                wherefilter = "@" & wherefilter.Split("@")(1) & "@" & wherefilter.Split("@")(2)
            End If
        End If

        Dim dwstring As String = ""
        ' The xResult text of GenerateXLData is the query that is run below, not report data.
        dwstring = GenXLRpt.GenerateXLData(usever, mdlpth, spf, lcn, rxParam, wipefx, memtype, usefilterdata, useortbl, stockcriteria, usestock,
        ownerlock, usereports, usedoclen, usedocYrSort, loadeddata, wherefilter, rCmd).xResult

        If Mid(dwstring, 1, 1) = "!" Or dwstring = "" Then
            Return dwstring
        End If

        Dim n As Integer = 0
        Dim nstr As String = ""
        dbs = "pbs.mdb"

        ' For a non-SQL-Server location, lcn is normalised to a folder path ending in "\". "."
        ' becomes the base directory, and "./sub/dir" becomes the base directory plus "sub\dir". A
        ' value with no backslash has its dots turned into backslashes, so "a.b" becomes "a\b\",
        ' and gets a leading "\" when it has no dot, so "abc" becomes "\abc\". An empty value
        ' falls back to c:\pbsvb.
        If InStr(LCase(lcn), "sqlserver") = 0 Then
            If lcn = "." Then
                lcn = System.AppDomain.CurrentDomain.BaseDirectory()
            End If
            If Left(lcn, 2) = "./" Then
                lcn = System.AppDomain.CurrentDomain.BaseDirectory() & Mid(lcn, 3, Len(lcn) - 2)
                lcn = lcn.Replace("/", "\")
            End If
            If lcn > "" And InStr(lcn, "\") = 0 Then
                If InStr(lcn, ".") = 0 Then lcn = "\" & lcn
                lcn = lcn.Replace(".", "\")
            End If
            If lcn = "" Then lcn = "c:\pbsvb"
            If Right(lcn, 1) <> "\" Then lcn = lcn & "\"
        End If


        ' This holds either the count or an error message, which is why it is a String even though
        ' it is set from numbers.
        Dim priorYear As String = 0
        pbsdata = New DataSet
        pbsdata = NetObj.GetPBSData(dwstring, "", lcn, "", 0, False, "", "", False, "")
        If Not Mid(pbsdata.DataSetName, 1, 1) = "!" Then
            ' The prior-year lookup applies only when mdlpth starts with "T|" and the query
            ' filters on pbstrans.duedate.
            If InStr(mdlpth, "T|") = 1 Then
                ' udIp is empty here, so the Info lookup goes through GetPBSData on lcn.
                Dim udIp As String = ""
                Dim searchstring As String = "pbstrans.duedate >= datevalue(#"
                If InStr(dwstring, searchstring) > 0 Then
                    Dim pbsinfo As New DataTable
                    Dim strSqlI As String = "Select PbsDate from Info"
                    If udIp = "" Then
                        pbsinfo = NetObj.GetPBSData(strSqlI, "Info", lcn, "", 0, False, "", "", False, "").Tables(0)
                    Else
                        pbsinfo = NetObj.GetServerData(udIp, "f=getpbsdatadx&sql=" & strSqlI & "&lcn=" & lcn & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false").Tables(0)
                    End If


                    ' Chr(160) serves as a one-character marker so Split can cut at the
                    ' multi-character search text. Element 1 is the text after it, and the date
                    ' runs up to the next "#".
                    Dim datestringWork As String = dwstring.Replace(searchstring, Chr(160)).Split(Chr(160))(1)
                    Dim txtdate As String = datestringWork.Split("#")(0)
                    Dim dateConverted As Date = CDate(txtdate)
                    Dim dfile As Date = CDate(pbsinfo.Rows(0).Item("Pbsdate"))
                    ' For example, when the file's PbsDate is 30 months after the filter date, 30
                    ' >= 24 and the dataset is replaced with the getPriorDBSQL result.
                    If DateDiff(DateInterval.Month, dateConverted, dfile) >= 24 Then
                        pbsdata = GenXLRpt.getPriorDBSQL(True, pbsdata, dwstring, CStr(dfile), CStr(dateConverted), "Data", lcn, udIp)
                    End If
                End If
            End If
        End If
        If Mid(pbsdata.DataSetName, 1, 1) = "!" Then
            priorYear = pbsdata.DataSetName
        Else
            ' A query without "count(*)" is counted by its returned rows; a count query returns
            ' its total in the first cell.
            If InStr(dwstring, "count(*)") = 0 Then
                priorYear = pbsdata.Tables.Item(0).Rows.Count
            Else
                priorYear = pbsdata.Tables.Item(0).Rows(0).Item(0)
            End If

        End If
        If IsNumeric(priorYear) Then
            ' Str puts a leading space before non-negative numbers, and Trim removes it.
            nstr = Trim(Str(priorYear))
        Else
            nstr = Trim(priorYear)
        End If

        Return nstr

    End Function

    'tries to generate the RDL report count using query
    Private Function prs_GetRDLReportCountDX(ByVal rqs As String) As String
        ' Fields 0 to 8 go positionally to GenerateReportData, with backtick and caret in field 1
        ' turned back into "<" and "&". Its DataSetName carries either the query text or a "!"
        ' error.
        Dim sbody() As String = GenRpt.alphaX(rqs).Split("~") ' decrypt the paramters
        Dim lcn As String = sbody.GetValue(2)
        Dim pbsdata As DataSet
        Dim nstr As String = ""

        pbsdata = GenRpt.GenerateReportData(True, sbody.GetValue(0), CStr(sbody.GetValue(1)).Replace("`", "<").Replace("^", "&"), lcn, sbody.GetValue(3),
        sbody.GetValue(4), sbody.GetValue(5), sbody.GetValue(6), sbody.GetValue(7), sbody.GetValue(8), "")
        Dim dwstring As String = pbsdata.DataSetName
        If Mid(dwstring, 1, 1) = "!" Or dwstring = "" Then
            Return dwstring
        End If

        ' Unlike prs_GetReportCountDX, lcn is passed as received, without folder normalisation or
        ' a prior-year lookup.
        pbsdata = NetObj.GetPBSData(dwstring, "", lcn, "", 0, False, "", "", False, "")
        If Mid(pbsdata.DataSetName, 1, 1) = "!" Then
            nstr = pbsdata.DataSetName
        ElseIf InStr(dwstring, "count(*)") = 0 Then
            nstr = Trim(Str(pbsdata.Tables.Item(0).Rows.Count))
        Else
            nstr = Trim(pbsdata.Tables.Item(0).Rows(0).Item(0))
        End If

        Return nstr

    End Function

    Function prs_uploadFile(ByVal rqs As String) As String
        Dim path As String = System.AppDomain.CurrentDomain.BaseDirectory()

        ' The file name is the text before the first ";" and the Base64 payload is the text after
        ' the first ",". Invalid Base64 throws before the Try, so the caller's handler reports it.
        Dim filename As String = rqs.Split(";")(0)
        Dim rt As Byte() = Nothing
        rt = Convert.FromBase64String(rqs.Split(",")(1))
        Try
            Dim newUploadFile As String = uploadFilePath(filename)
            ' An existing file with the same name in the Upload folder is overwritten.
            File.WriteAllBytes(newUploadFile, rt)
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    Function prs_saveAndConvertXLSFileToDX(ByVal rqs As String) As String
        ' The upload runs first; its "!" result is rethrown so the Catch returns it. The same path
        ' is then rebuilt from the file name and handed to convertXLSToDx.
        Dim rtMessage As String = prs_uploadFile(rqs)
        Try
            If Mid(rtMessage, 1, 1) = "!" Then
                Throw New Exception(rtMessage)
            End If
            Dim path As String = System.AppDomain.CurrentDomain.BaseDirectory()
            Dim filename As String = rqs.Split(";")(0)
            Dim newUploadFile As String = uploadFilePath(filename)
            Dim rtData As String = Me.GenXLRpt.convertXLSToDx(newUploadFile)
            Return rtData
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' GetFullPath resolves ".." segments before the prefix test. A name such as "..\x.txt"
    ''' therefore resolves outside the Upload folder and is refused with "Invalid file name". Names
    ''' whose extension is in the listed set are refused with "Invalid file type". Both exceptions
    ''' reach the callers' Catch blocks as "!" plus the message.
    ''' </summary>
    Private Function uploadFilePath(ByVal filename As String) As String
        Dim uploadDir As String = System.IO.Path.GetFullPath(System.AppDomain.CurrentDomain.BaseDirectory() & "\Upload\")
        Dim fullName As String = System.IO.Path.GetFullPath(uploadDir & filename)
        If Not fullName.StartsWith(uploadDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("Invalid file name")
        End If
        If Regex.IsMatch(System.IO.Path.GetExtension(fullName), "^\.(aspx?|as[hmc]x|asax|axd|cshtml|vbhtml|master|svc|config|dll|exe)$", RegexOptions.IgnoreCase) Then Throw New Exception("Invalid file type")
        Return fullName
    End Function

End Class
