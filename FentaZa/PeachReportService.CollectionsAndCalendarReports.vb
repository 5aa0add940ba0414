' Builds two reports and writes them straight into the page's HTTP response. The collections
' report is a PDF rendered by a local RDL report. The calendar report is an Excel workbook that
' GenXLRpt builds with GemBox. Each open function first calls its matching DataSet builder, which
' queries either locally through GetPBSData or remotely through GetServerData, depending on
' whether a connection string was passed. Failures travel as strings that start with "!": builders
' store them in DataSetName, openers return them, and a finished response returns "Success".
' Option Compare Text makes the string comparisons in this file, such as Trim(x) > "",
' case-insensitive.
Option Compare Text

Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Linq
Imports System.Data
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols.SoapHttpClientProtocol
Imports System.IO
Imports System.Web.UI
Imports Microsoft.Reporting
Imports Microsoft.Reporting.WebForms
Imports PeachOnlineServer.NetObj
Imports System.Text
Imports System.Globalization
Imports System.Data.OleDb

Imports PeachOnlineServer.GTaskManager
Imports PeachOnlineServer
Imports GemBox.Spreadsheet

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

#Region "Handler/Report Name"

    ''' <summary>
    ''' Loads collreport.rdl from the Reports folder under the application base directory, binds the
    ''' tables from getCollectReportDS, renders a PDF and sends it inline. It returns "Success", or
    ''' "!" plus an error message.
    ''' </summary>
    Private Function prs_openCollectionsReport(params As String) As String
        Try
            Dim ExportLocation, LocStr, MimeType, FileNameExt As String
            Dim warnings As Warning() = Nothing
            Dim streamids As String() = Nothing
            Dim bytes As Byte()

            MimeType = Nothing
            LocStr = Nothing
            FileNameExt = Nothing
            ExportLocation = Nothing
            bytes = Nothing

            Dim appPath As String = AppDomain.CurrentDomain.BaseDirectory

            Dim report As New LocalReport()
            Dim rptDefinition As New XmlDocument
            Dim rdlc As String = "collreport.rdl"
            rptDefinition.Load(appPath & "Reports\" & rdlc)

            ' The XML is re-encoded as UTF-8 bytes so that LoadReportDefinition can read it from a
            ' stream rather than from a file path, which is why ReportPath is left empty.
            Dim byteReportDefinition As Byte() = System.Text.Encoding.UTF8.GetBytes(rptDefinition.OuterXml)
            Dim rptData As MemoryStream = New System.IO.MemoryStream(byteReportDefinition)

            Dim subRptPath As String = ""

            report.ReportPath = String.Empty
            report.DisplayName = "Collections Report"

            report.LoadReportDefinition(rptData)
            report.Refresh()

            Dim reportData As New DataSet
            reportData = getCollectReportDS(params)
            ' The builder never throws on its own failures; it marks them in DataSetName.
            ' Rethrowing here lets the outer Catch return the text, and because that text already
            ' starts with "!", the caller receives it with a doubled "!!" prefix.
            If Mid(reportData.DataSetName, 1, 1) = "!" Then
                Throw New Exception(reportData.DataSetName)
            End If

            '****** Report Sources
            Dim j As Integer
            ' Each ReportDataSource is named after its table, so the datasets in the RDL are
            ' matched by the names "info" and "customer" that getCollectReportDS assigns.
            For j = 0 To reportData.Tables.Count - 1
                report.DataSources.Add(New ReportDataSource(reportData.Tables(j).TableName, reportData.Tables(j)))
            Next

            ExportLocation = Nothing
            ' ExportLocation fills the deviceInfo slot and is Nothing, so PDF rendering uses
            ' default settings. MimeType, LocStr, FileNameExt, streamids and warnings are output
            ' values that Render fills in.
            bytes = report.Render("PDF", ExportLocation, MimeType, _
                                        LocStr, FileNameExt, streamids, _
                                        warnings)

            Try
                '*** PDF output
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/pdf"
                Response.AddHeader("Content-Disposition", "inline; filename=" + "CollectionsReport.pdf")
                Response.AddHeader("Content-Length", bytes.Length)
                Response.BinaryWrite(bytes)

            Catch ex As Exception
                Return "!" + ex.Message.ToString
            End Try

        Catch ex As Exception
            Return "!" + ex.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Expects params as "title~message~lcn~connstr". For example, "all~Please call~data~" gives
    ''' reportTitle "all" and an empty dbConnstr, which selects local queries. These indexes are
    ''' read before the Try, so a string with fewer than three "~" throws out of this function
    ''' instead of setting DataSetName; prs_openCollectionsReport's Try then catches it.
    ''' </summary>
    Public Function getCollectReportDS(params As String) As DataSet
        Dim CurrDS As New DataSet
        Dim ps() As String = params.Split("~")
        '0: is the InfoID
        Dim reportTitle As String = LCase(ps(0))
        '1: is the Message Text
        Dim rptMessage As String = ps(1)
        '2: is the Database LCN
        Dim LCN As String = ps(2)
        '3: is the dbConnstr (785.33c is where we have to query it from the server (vb Version)
        '   vvv.www.vvv is the connection string
        Dim dbConnstr As String = ps(3)

        Try
            Dim SQLStr As String
            SQLStr = ""

            Dim infoDT As DataTable
            SQLStr = "select name, pbsdate, '' as reporttxt from info"
            ' An empty connection string reads through GetPBSData against the LCN. Otherwise the
            ' SQL is wrapped in a getpbsdatadx query string and sent to GetServerData at that
            ' address.
            If dbConnstr = "" Then
                infoDT = GetPBSData(SQLStr, "info", LCN).Tables(0)
            Else
                Dim sqlData As String = "f=getpbsdatadx&sql=" & SQLStr & "&lcn=" & LCN & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                infoDT = GetServerData(dbConnstr, sqlData).Tables(0)
            End If
            If infoDT.Rows.Count = 0 Then
                Throw New Exception("Fail getting Company info...")
            End If
            ' The query selects reporttxt as an empty literal so the column exists and can carry
            ' the caller's message in the first info row to the report.
            infoDT.Rows(0).Item("reporttxt") = rptMessage

            '*** Get Customer's data
            Dim dbDS As New DataSet
            '*** for collection report
            Dim FilterStr As String = ""
            ' The title picks one filter: an aging bucket above zero, one collection-action date,
            ' or one customer code. The checks run in sequence and each overwrites FilterStr, so
            ' the custcode test wins when it matches. A title that matches none leaves the filter
            ' empty and returns every open collection note.
            If reportTitle = "all" Then
                FilterStr = " and customer.total > 0 "
            End If
            If reportTitle = "60" Then
                FilterStr = " and customer.sixtydays > 0 "
            End If
            If reportTitle = "90" Then
                FilterStr = " and customer.ninetydays > 0 "
            End If
            If reportTitle = "120" Then
                FilterStr = " and customer.[120days] > 0 "
            End If
            If IsDate(reportTitle) Then
                ' The date is written in invariant yyyy-MM-dd form inside #...#, the Access
                ' date-literal syntax, so the query does not depend on the server's culture.
                FilterStr = " and collect.collaction =#" & CDate(reportTitle).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "# "
            End If
            If InStr(LCase(reportTitle), "custcode:", vbTextCompare) > 0 Then
                ' For example, "custcode:ab1" becomes " and customer.custcode = 'ab1' ". Single
                ' quotes are doubled so a code containing one stays inside the SQL string literal.
                ' Because reportTitle was lowercased, the code is matched in lowercase.
                FilterStr = " and customer.custcode = '" & LCase(reportTitle).Replace("custcode:", "").Replace("'", "''") & "' "
            End If

            SQLStr = "select customer.custcode, customer.name, customer.phone, customer.fax, customer.contact1, customer.contact2, "
            SQLStr += "collect.colldate, collect.collnote, collect.collaction, customer.address1, customer.address2, customer.address3, "
            SQLStr += "customer.pcode, customer.internet, customer.salesman, customer.terms, customer.crdlmt, customer.lsale, "
            SQLStr += "customer.lastpdamt, customer.lastpddate, customer.recytd, customer.recmtd, customer.openbal, "
            SQLStr += "customer.current, customer.thirtydays, customer.sixtydays, customer.ninetydays, customer.total  "
            SQLStr += "from customer left join collect on customer.custcode = collect.collcust "
            ' These conditions test collect columns, so customers with no matching collect row
            ' have a null collcust, fail the test and drop out. Only customers with at least one
            ' unfinished collection note remain, despite the left join.
            SQLStr += "where collect.collcust > '.' and collect.colldone = false "
            SQLStr = SQLStr & " " & FilterStr
            SQLStr += " order by customer.custcode, collect.collaction asc"
            If dbConnstr = "" Then
                dbDS = GetPBSData(SQLStr, "customer", LCN)
            Else
                ' Ampersands in the SQL are replaced with "^" so they are not read as field
                ' separators of this query string.
                Dim sqlData As String = "f=getpbsdatadx&sql=" & SQLStr.Replace("&", "^") & "&lcn=" & LCN & "&db=pbs.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dbDS = GetServerData(dbConnstr, sqlData)
            End If
            ' Only a missing table counts as failure. An empty customer table passes and produces
            ' a report with no customer rows.
            If dbDS.Tables.Count = 0 Then
                Throw New Exception("Failed getting Collection notes...")
            End If

            ' Tables are copied because a DataTable can belong to only one DataSet. They are then
            ' given the fixed names the report binds to.
            CurrDS.Tables.Add(infoDT.Copy)
            CurrDS.Tables(0).TableName = "info"
            CurrDS.Tables.Add(dbDS.Tables(0).Copy)
            CurrDS.Tables(1).TableName = "customer"

            Return CurrDS

        Catch ex As Exception
            ' Failure is returned rather than thrown: the message goes into DataSetName with a "!"
            ' prefix, and any tables added before the error stay in CurrDS.
            CurrDS.DataSetName = "!" + ex.Message.ToString
            Return CurrDS
        End Try
    End Function

    ''' <summary>
    ''' Fetches calendar data, passes the single Info row and the EventData table to
    ''' GenXLRpt.exportDStoXLS, then saves the resulting workbook as xlsx and streams it to the
    ''' client. Builder and exporter errors are returned unchanged, with their existing "!" prefix.
    ''' </summary>
    Private Function prs_openCalendarReport(params As String()) As String
        Try
            '*** Event, Marketing and JobCard calendar report
            Dim dbDS As New DataSet

            dbDS = getCalendarReportDS(params)
            If Mid(dbDS.DataSetName, 1, 1) = "!" Then
                Return dbDS.DataSetName
            End If

            Dim eventsDT As New DataTable
            Dim infoDT As New DataTable
            eventsDT = dbDS.Tables("EventData")
            infoDT = dbDS.Tables("Info")


            Dim rptName, coname, pbsdate, rptFilter As String

            ' Info always holds exactly one row, built by getCalendarReportDS from the stored
            ' report header.
            rptName = xTrim(infoDT.Rows(0).Item("rptName"))
            coname = xTrim(infoDT.Rows(0).Item("name"))
            pbsdate = xTrim(infoDT.Rows(0).Item("pbsDate"))
            rptFilter = xTrim(infoDT.Rows(0).Item("rptFilter"))

            Dim XLFile As Boolean = False

            Dim XL As New Xitem
            XL = GenXLRpt.exportDStoXLS(eventsDT, rptName, coname, pbsdate, rptFilter, 2)
            Dim reply As String = ""
            reply = XL.xResult
            ' The exporter reports failure through xResult, not an exception, so its "!" text is
            ' passed back to the caller as is.
            If Mid(reply, 1, 1) = "!" Then
                Return reply
            End If
            If XLFile Then
            Else
                Dim xlBytes As Byte(), lineStr() As String = Nothing

                xlBytes = Nothing
                Using _xlStream As New MemoryStream
                    ' The workbook is saved into memory so that its byte array, and therefore
                    ' Content-Length, is known before anything is written to the response.
                    XL.xEF.Save(_xlStream, GemBox.Spreadsheet.SaveOptions.XlsxDefault)
                    xlBytes = _xlStream.ToArray
                    _xlStream.Flush()
                    _xlStream.Close()
                End Using

                lineStr = Nothing
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.ms-excel"
                Response.AddHeader("Content-Disposition", "inline; filename=Document.xlsx")
                Response.AddHeader("Content-Length", xlBytes.Length)
                Response.BinaryWrite(xlBytes)
                ' Flush sends the file, and Close then ends the connection to the client, so
                ' nothing after this point, including the returned "Success", reaches the client.
                Response.Flush()
                Response.Close()
            End If

        Catch ex As Exception
            Return "!" + ex.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' params(1) works as the server address: empty means the local peachrpt.mdb and pbs data,
    ''' otherwise every query goes through GetServerData. params(2) is the LCN. These indexes are
    ''' read before the Try, so an array with fewer than three items throws out of this function.
    ''' </summary>
    Public Function getCalendarReportDS(params As String()) As DataSet
        Dim CurrDS As New DataSet
        '0: is the reportBase64Txt
        Dim reportTitle As String = LCase(params(0))
        '1: is the Message Text
        Dim rptMessage As String = params(1)
        '2: is the Database LCN
        Dim LCN As String = params(2)

        Try
            Dim sqlTxt, reportText, reportTextBase64, sqlData As String
            Dim eventType, MktSQL, JCSQL As String
            Dim oneRec, infoRec As DataRow


            '*** Get the Last Report object from the Local database 
            sqlTxt = "Select top 1 * from PeachRpt.Store "
            ' Ordering by uid descending and taking the top row selects the most recently stored
            ' report request.
            sqlTxt += " order by uid desc"

            Dim dsInfo, dbLTDS, dbMktDS, dbJCDS, eventsDT, infoDT As DataTable
            If rptMessage = "" Then
                dsInfo = GetPBSData(sqlTxt, "RptDetail", "./reports/peachrpt.mdb").Tables(0)
            Else
                sqlData = "f=getpbsdatadx&sql=" & sqlTxt & "&lcn=./reports&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dsInfo = GetServerData(rptMessage, sqlData).Tables(0)
            End If

            If dsInfo.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            '*** We need to delete all records
            sqlTxt = "Delete * from PeachRpt.Store"
            ' Every Store row is deleted after reading, so each stored request is used once. A
            ' second call with no new request finds no row and fails the count check above.
            If rptMessage = "" Then
                NetObj.UpdateSQL(sqlTxt, "./reports", "peachrpt.mdb")
            Else
                sqlData = "f=updatesql&sql=" & sqlTxt & "&lcn=./reports&db=peachrpt.mdb"
                Dim sqlResp As String = GetServerDataDX(rptMessage, sqlData)
            End If


            '****** open the reportBase64Txt
            reportText = dsInfo.Rows(0).Item("ReportText")
            ' Convert.FromBase64String throws on text that is not valid Base64. The Catch then
            ' turns that into a "!" DataSetName.
            reportTextBase64 = reportText
            '****** convert from Base64 to Bytes
            Dim btyeArr() As Byte = Convert.FromBase64String(reportTextBase64)
            '****** Convert bytes to String
            reportText = System.Text.Encoding.UTF8.GetString(btyeArr)

            '*** get report's info/params
            Dim dlmt As String = Chr(149)
            ' "~~~" is replaced before "~~" so that a triple becomes one delimiter. In the reverse
            ' order, "A~~~B" would become a delimiter followed by a stray "~" in front of B.
            reportText = reportText.Replace("~~~", dlmt)
            reportText = reportText.Replace("~~", dlmt)


            ' The decoded text must yield at least eight fields, in this order: name, company,
            ' date, filter, IE flag, event SQL, marketing SQL and job-card SQL. With fewer fields,
            ' the index reads throw and the Catch reports the error.
            Dim rptInfo() As String = reportText.Split(dlmt)
            Dim rptName, coname, pbsdate, rptIE, rptFilter As String
            rptName = rptInfo(0)
            coname = rptInfo(1)
            pbsdate = rptInfo(2)
            rptFilter = rptInfo(3)
            rptIE = rptInfo(4)

            '*** Get datatables

            eventType = rptInfo(5)
            MktSQL = rptInfo(6)
            JCSQL = rptInfo(7)


            ' Each source starts as an empty table, so when its SQL field is blank the query is
            ' skipped and its copy loop below runs zero times.
            dbLTDS = New DataTable
            dbMktDS = New DataTable
            dbJCDS = New DataTable

            '*** Build the report's info table
            infoDT = New DataTable
            infoDT.Columns.Add("rptName")
            infoDT.Columns.Add("name")
            infoDT.Columns.Add("pbsDate")
            infoDT.Columns.Add("rptFilter")
            infoDT.Columns.Add("isIE")

            infoRec = infoDT.NewRow
            infoRec.Item("rptName") = rptName
            infoRec.Item("name") = coname
            infoRec.Item("pbsDate") = pbsdate
            infoRec.Item("rptFilter") = rptFilter
            infoRec.Item("isIE") = rptIE
            infoDT.Rows.Add(infoRec)

            '*** Getting Ladytchs data
            If Trim(eventType) > "" Then
                ' An empty rptMessage queries pbs.mdb locally under the LCN. Otherwise the stored
                ' SQL is sent unchanged in a getpbsdatadx query string.
                If rptMessage = "" Then
                    '*** We only process the SQL on connection is OpenAccess 
                    dbLTDS = GetPBSData(eventType, "tblEvents", LCN).Tables(0)
                Else
                    '*** We process the SQL at Server 
                    sqlData = "f=getpbsdatadx&sql=" & eventType & "&lcn=" & LCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dbLTDS = GetServerData(rptMessage, sqlData).Tables(0)
                End If

            End If


            '*** Getting Mkt data
            If Trim(MktSQL) > "" Then
                If rptMessage = "" Then
                    '*** We only process the SQL on connection is OpenAccess 
                    dbMktDS = GetPBSData(MktSQL, "tblMkt", LCN).Tables(0)
                Else
                    '*** We process the SQL at Server 
                    sqlData = "f=getpbsdatadx&sql=" & MktSQL & "&lcn=" & LCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dbMktDS = GetServerData(rptMessage, sqlData).Tables(0)
                End If
            End If

            '*** Getting JC data
            If Trim(JCSQL) > "" Then
                If rptMessage = "" Then
                    '*** We only process the SQL on connection is OpenAccess 
                    dbJCDS = GetPBSData(JCSQL, "tblJC", LCN).Tables(0)
                Else
                    '*** We process the SQL at Server 
                    sqlData = "f=getpbsdatadx&sql=" & JCSQL & "&lcn=" & LCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    dbJCDS = GetServerData(rptMessage, sqlData).Tables(0)
                End If
            End If

            '*** Now we need to build our data from these tables
            '*** Build eventsDT
            eventsDT = New DataTable
            ' EventDate is typed DateTime, so a taskdate value that cannot convert to a date
            ' throws when it is assigned, and the whole builder fails.
            eventsDT.Columns.Add("EventDate", GetType(DateTime))
            eventsDT.Columns.Add("Summary", GetType(String))
            eventsDT.Columns.Add("Detail", GetType(String))
            eventsDT.Columns.Add("CustCode", GetType(String))
            eventsDT.Columns.Add("Username", GetType(String))
            eventsDT.Columns.Add("EventType", GetType(String))

            ' Each source query must return taskdate, tasksumm, taskdetail and username. Marketing
            ' rows also need custcode, and job-card rows need rego, which fills CustCode. A
            ' missing column throws and is reported through DataSetName.
            For j As Integer = 0 To dbLTDS.Rows.Count - 1

                oneRec = eventsDT.NewRow

                oneRec.Item("EventDate") = xTrim(dbLTDS.Rows(j).Item("taskdate"))
                oneRec.Item("Summary") = xTrim(dbLTDS.Rows(j).Item("tasksumm"))
                oneRec.Item("Detail") = xTrim(dbLTDS.Rows(j).Item("taskdetail"))
                oneRec.Item("CustCode") = ""
                oneRec.Item("Username") = xTrim(dbLTDS.Rows(j).Item("username"))
                oneRec.Item("EventType") = "Event"

                eventsDT.Rows.Add(oneRec)

            Next

            '****** Add the Mkt events from the marketing table
            For j As Integer = 0 To dbMktDS.Rows.Count - 1

                oneRec = eventsDT.NewRow

                oneRec.Item("EventDate") = xTrim(dbMktDS.Rows(j).Item("taskdate"))
                oneRec.Item("Summary") = xTrim(dbMktDS.Rows(j).Item("tasksumm"))
                oneRec.Item("Detail") = xTrim(dbMktDS.Rows(j).Item("taskdetail"))
                oneRec.Item("CustCode") = xTrim(dbMktDS.Rows(j).Item("custcode"))
                oneRec.Item("Username") = xTrim(dbMktDS.Rows(j).Item("username"))
                oneRec.Item("EventType") = "Marketing"

                eventsDT.Rows.Add(oneRec)

            Next

            '****** Add the JobCard Events
            'rego,,date,,,note,,done,source,custcode,,,,stage,,,,,lupdate,user,supplier,id,
            For j As Integer = 0 To dbJCDS.Rows.Count - 1

                oneRec = eventsDT.NewRow

                oneRec.Item("EventDate") = xTrim(dbJCDS.Rows(j).Item("taskdate"))
                oneRec.Item("Summary") = xTrim(dbJCDS.Rows(j).Item("tasksumm"))
                oneRec.Item("Detail") = xTrim(dbJCDS.Rows(j).Item("taskdetail"))

                oneRec.Item("CustCode") = xTrim(dbJCDS.Rows(j).Item("rego"))
                oneRec.Item("Username") = ""
                oneRec.Item("EventType") = "JobCard"

                eventsDT.Rows.Add(oneRec)

            Next


            ' prs_openCalendarReport looks these tables up by the names EventData and Info, so the
            ' names must stay in step with that lookup.
            CurrDS.Tables.Add(eventsDT.Copy)
            CurrDS.Tables(0).TableName = "EventData"

            CurrDS.Tables.Add(infoDT.Copy)
            CurrDS.Tables(1).TableName = "Info"
            Return CurrDS

        Catch ex As Exception
            ' Failure is returned rather than thrown, with the message in DataSetName prefixed by
            ' "!", which prs_openCalendarReport checks before reading any tables.
            CurrDS.DataSetName = "!" + ex.Message.ToString
            Return CurrDS
        End Try
    End Function

#End Region 'Handler/Report Name

End Class
