' Renders several summary reports to PDF and writes them into the current page response. Each prs_
' method loads an RDL definition from the Reports folder, asks a matching get method for a
' DataSet, binds every table as a report data source under its table name, renders, and writes the
' bytes with PDF headers. Most get methods read the newest PeachRpt.Store row, delete all Store
' rows, and parse its ReportText into tables, either locally or through a request to serverIP. The
' collections diary instead queries customer and collect data for a date range. Errors travel as
' strings: a get method marks failure with a DataSetName starting with "!", and a prs_ method
' returns "!" plus a message, or "Success". Option Compare Text makes the = comparisons here, such
' as serverIP = "" and the "!" test, case-insensitive.
Option Compare Text

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Microsoft.Reporting.WebForms
Imports System.IO
Imports System.Data
Imports System.Xml
Imports System.Drawing.Printing
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Resolves rdlFile under the Reports folder beneath pagesPath and throws for any result
    ''' outside it. Both paths go through Path.GetFullPath, so "..\" segments collapse before the
    ''' prefix test. With pagesPath "X:\app\", the name "..\x.rdl" becomes "X:\app\x.rdl" and fails.
    ''' A sibling such as "X:\app\Reports2\x.rdl" also fails, because reportsDir keeps its trailing
    ''' backslash.
    ''' </summary>
    Private Function prs_reportFilePath(ByVal pagesPath As String, ByVal rdlFile As String) As String
        Dim reportsDir As String = Path.GetFullPath(pagesPath & "Reports\")
        Dim fullPath As String = Path.GetFullPath(pagesPath & "Reports\" & rdlFile)
        ' The prefix test ignores case. A rejected name throws, and the caller's outer Catch turns
        ' that into "!" plus the message.
        If Not fullPath.StartsWith(reportsDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("Invalid report file...")
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Builds the trading summary PDF on the response and returns "Success" or "!" followed by
    ''' error text. chartTitle is passed through to getTradingSummaryDS, which writes it into the
    ''' chart table.
    ''' </summary>
    Private Function prs_printTradingSummary(ByVal serverIP As String, ByVal chartTitle As String, ByVal rdlFile As String) As String
        Try
            ' These locals receive the ByRef outputs of LocalReport.Render; only PDFbytes is used
            ' afterwards.
            Dim Warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim extension As String = Nothing
            Dim rptEncoding As String = Nothing
            Dim deviceInfo As String = Nothing
            Dim PDFbytes As Byte() = Nothing

            ' Report definitions are located relative to the application's base directory, not the
            ' request path.
            Dim pagesPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim rptTS As New LocalReport()
            Dim rptXML As New XmlDocument
            ' The RDL is parsed as XML and re-serialized to UTF-8 bytes so it can be passed to
            ' LoadReportDefinition as a stream. A missing or malformed file throws here and ends
            ' in the outer Catch.
            rptXML.Load(prs_reportFilePath(pagesPath, rdlFile))
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As New MemoryStream(byteArray)

            Dim rptData As String = ""

            ' With ReportPath empty, the definition comes only from the stream loaded below.
            rptTS.ReportPath = String.Empty
            rptTS.DisplayName = "Trading Summary"

            rptTS.LoadReportDefinition(stream)
            rptTS.Refresh()
            Dim ds As New DataSet
            ds = getTradingSummaryDS(serverIP, chartTitle)
            ' A "!" DataSetName is rethrown, and the outer Catch adds another "!". A missing Store
            ' row therefore comes back as "!!Cannot find all information to generate report...".
            If (Mid(ds.DataSetName, 1, 1) = "!") Then
                Throw New Exception(ds.DataSetName)
            Else
                For i As Integer = 0 To ds.Tables.Count - 1
                    ' Each table is registered under its own name, so the names set in
                    ' getTradingSummaryDS (info, AllStats, GraphStats) have to match the dataset
                    ' names inside the RDL.
                    rptTS.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next
                deviceInfo = Nothing
                PDFbytes = rptTS.Render( _
                    "PDF", deviceInfo, mimeType, extension, rptEncoding, streamids, Warnings)
                Try
                    ' Clearing content and headers first discards anything the page had already
                    ' buffered, so the response carries only the PDF. Content-Length is the exact
                    ' byte count.
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=TradingSummary.pdf")
                    Response.AddHeader("Content-Length", PDFbytes.Length)
                    Response.BinaryWrite(PDFbytes)
                Catch ex As Exception
                    Return "!" & ex.Message.ToString
                End Try
            End If
        Catch ex1 As Exception
            Return "!" & ex1.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Takes the newest stored report text, removes it from the store, and parses it into three
    ''' tables for the trading summary. On failure inside the Try it does not throw. It returns an
    ''' empty or partial DataSet whose DataSetName is "!" plus the message.
    ''' </summary>
    Public Function getTradingSummaryDS(ByVal serverIP As String, ByVal chartTitle As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Try
            Dim sql As String
            ' Only the row with the highest uid is read. Older queued rows are never used and are
            ' wiped by the delete below.
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"
            ' With an empty serverIP, the local peachrpt.mdb is read through NetObj.GetPBSData.
            ' Otherwise the same SQL is sent as an f=getpbsdatadx request to serverIP, and the
            ' first table of the reply is used.
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim requestData As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & "./reports" & "&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, requestData).Tables(0)
            End If
            If dt.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            ' All Store rows are deleted before the text is parsed, so each stored report prints
            ' once. If parsing below fails, the row is already gone, and a retry stops at the
            ' empty-row check above.
            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store", "./reports", "peachrpt.mdb", "", False, "")
            Else
                Dim sData As String = "f=updatesql&sql=" & "Delete * from PeachRpt.Store" & "&lcn=" & "./reports" & "&db=peachrpt.mdb"
                Dim sResult As String = NetObj.GetServerDataDX(serverIP, sData)
            End If

            ' ReportText is escaped before parsing: "_" and "|" each get a "~" in front, and "!"
            ' becomes "~~~". For example, a_b|c! turns into a~_b~|c~~~. No replacement introduces
            ' a character that a later one handles, so their order does not change the result.
            Dim str As String = dt.Rows(0)("ReportText")
            str = str.Replace("_", "~_")
            str = str.Replace("|", "~|")
            str = str.Replace("!", "~~~")


            ' Tables are addressed by position before renaming. At least three must exist, table 0
            ' needs a ReportTxt column with a row, and table 2 needs at least one row; otherwise
            ' control lands in the Catch.
            ds = NetObj.CreateDataSetFromDX(str)

            ChangeDataTableColumnDataType(ds.Tables(2), "dtemth", GetType(Integer))
            ChangeDataTableColumnDataType(ds.Tables(2), "dteyr", GetType(Integer))
            ChangeDataTableColumnDataType(ds.Tables(2), "value", GetType(Integer))

            ' Every "?" is stripped from the first info row's ReportTxt. The Replace call is
            ' late-bound on the field value, so a DBNull there throws into the Catch.
            ds.Tables(0).Rows(0)("ReportTxt") = ds.Tables(0).Rows(0)("ReportTxt").replace("?", "")

            ' The title column is added to table 2 but set only on its first row; other rows keep
            ' a null title.
            ds.Tables(2).Columns.Add("title")
            ds.Tables(2).Rows(0)("title") = chartTitle
            ' Renaming comes after all positional access. These are the names under which the
            ' print method binds the tables.
            ds.Tables(0).TableName = "info"
            ds.Tables(1).TableName = "AllStats"
            ds.Tables(2).TableName = "GraphStats"



            Return ds
        Catch ex As Exception
            ' ds may already be partly built; callers must test the first character of its name
            ' before using any table.
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function

    'Till Summary
    Private Function prs_printPOSSummary(ByVal serverIP As String, ByVal rdlFile As String) As String
        ' Runs the same load, bind, render and stream sequence as the trading summary, using
        ' getPOSSummaryDS and the file name POSTillSummary.pdf. It returns "Success" or a "!"
        ' message.
        Try
            Dim Warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim extension As String = Nothing
            Dim rptEncoding As String = Nothing
            Dim deviceInfo As String = Nothing
            Dim PDFbytes As Byte() = Nothing

            Dim pagesPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim rptRpt As New LocalReport()
            Dim rptXML As New XmlDocument
            rptXML.Load(prs_reportFilePath(pagesPath, rdlFile))
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As New MemoryStream(byteArray)

            Dim rptData As String = ""

            rptRpt.ReportPath = String.Empty
            rptRpt.DisplayName = "POS Till Summary"

            rptRpt.LoadReportDefinition(stream)
            rptRpt.Refresh()
            Dim ds As New DataSet
            ds = getPOSSummaryDS(serverIP)
            If (Mid(ds.DataSetName, 1, 1) = "!") Then
                Throw New Exception(ds.DataSetName)
            Else
                For i As Integer = 0 To ds.Tables.Count - 1
                    ' The tables are bound as info and allstats, the names getPOSSummaryDS
                    ' assigns.
                    rptRpt.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next
                deviceInfo = Nothing
                PDFbytes = rptRpt.Render( _
                    "PDF", deviceInfo, mimeType, extension, rptEncoding, streamids, Warnings)
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=POSTillSummary.pdf")
                    Response.AddHeader("Content-Length", PDFbytes.Length)
                    Response.BinaryWrite(PDFbytes)
                Catch ex As Exception
                    Return "!" & ex.Message.ToString
                End Try
            End If
        Catch ex1 As Exception
            Return "!" & ex1.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Reads and deletes the newest PeachRpt.Store row exactly as getTradingSummaryDS does, then
    ''' parses the escaped ReportText into two tables. Failures come back as a DataSetName beginning
    ''' with "!".
    ''' </summary>
    Public Function getPOSSummaryDS(ByVal serverIP As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Try
            Dim sql As String
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim requestData As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & "./reports" & "&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, requestData).Tables(0)
            End If
            If dt.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store", "./reports", "peachrpt.mdb", "", False, "")
            Else
                Dim sData As String = "f=updatesql&sql=" & "Delete * from PeachRpt.Store" & "&lcn=" & "./reports" & "&db=peachrpt.mdb"
                Dim sResult As String = NetObj.GetServerDataDX(serverIP, sData)
            End If

            Dim str As String = dt.Rows(0)("ReportText")
            str = str.Replace("_", "~_")
            str = str.Replace("|", "~|")
            str = str.Replace("!", "~~~")


            ds = NetObj.CreateDataSetFromDX(str)

            ' Every column of table 1, whatever its name, is passed to
            ' ChangeDataTableColumnDataType with type Double. VB fixes the loop's upper bound when
            ' the loop starts.
            For i As Integer = 0 To ds.Tables(1).Columns.Count - 1
                ChangeDataTableColumnDataType(ds.Tables(1), ds.Tables(1).Columns(i).ColumnName, GetType(Double))
            Next

            ds.Tables(0).Rows(0)("ReportTxt") = ds.Tables(0).Rows(0)("ReportTxt").replace("?", "")

            ' Only two tables are renamed. Any further parsed tables keep their parsed names and
            ' are still bound by the caller's loop.
            ds.Tables(0).TableName = "info"
            ds.Tables(1).TableName = "allstats"


            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Renders the DKT till summary from getDKTSummaryDS into DKTTillSummary.pdf on the response,
    ''' with the same "!" and "Success" results as the other print methods.
    ''' </summary>
    Private Function prs_printDKTSummary(ByVal serverIP As String, ByVal rdlFile As String) As String
        Try
            Dim Warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim extension As String = Nothing
            Dim rptEncoding As String = Nothing
            Dim deviceInfo As String = Nothing
            Dim PDFbytes As Byte() = Nothing

            Dim pagesPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim rptRpt As New LocalReport()
            Dim rptXML As New XmlDocument
            rptXML.Load(prs_reportFilePath(pagesPath, rdlFile))
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As New MemoryStream(byteArray)

            Dim rptData As String = ""

            rptRpt.ReportPath = String.Empty
            rptRpt.DisplayName = "DKT Till Summary"

            rptRpt.LoadReportDefinition(stream)
            rptRpt.Refresh()
            Dim ds As New DataSet
            ds = getDKTSummaryDS(serverIP)
            If (Mid(ds.DataSetName, 1, 1) = "!") Then
                Throw New Exception(ds.DataSetName)
            Else
                For i As Integer = 0 To ds.Tables.Count - 1
                    rptRpt.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next
                deviceInfo = Nothing
                PDFbytes = rptRpt.Render( _
                    "PDF", deviceInfo, mimeType, extension, rptEncoding, streamids, Warnings)
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=DKTTillSummary.pdf")
                    Response.AddHeader("Content-Length", PDFbytes.Length)
                    Response.BinaryWrite(PDFbytes)
                Catch ex As Exception
                    Return "!" & ex.Message.ToString
                End Try
            End If
        Catch ex1 As Exception
            Return "!" & ex1.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Consumes the newest Store row like the other summary readers, but without column retyping or
    ''' "?" stripping. Only table 0 is renamed, to allstats, and it must exist or the rename throws
    ''' into the Catch.
    ''' </summary>
    Public Function getDKTSummaryDS(ByVal serverIP As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Try
            Dim sql As String
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim requestData As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & "./reports" & "&db=peachrpt.mdb&maxrec=&typData=true&serverIP="
                dt = NetObj.GetServerData(serverIP, requestData).Tables(0)
            End If
            If dt.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store", "./reports", "peachrpt.mdb", "", False, "")
            Else
                Dim sData As String = "f=updatesql&sql=" & "Delete * from PeachRpt.Store" & "&lcn=" & "./reports" & "&db=peachrpt.mdb"
                Dim sResult As String = NetObj.GetServerDataDX(serverIP, sData)
            End If

            Dim str As String = dt.Rows(0)("ReportText")
            str = str.Replace("_", "~_")
            str = str.Replace("|", "~|")
            str = str.Replace("!", "~~~")


            ds = NetObj.CreateDataSetFromDX(str)


            ds.Tables(0).TableName = "allstats"


            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Runs the same load, bind, render and stream sequence with the data from getOpenCashDrawer
    ''' and the display name Cash Drawer.
    ''' </summary>
    Private Function prs_openCashDrawer(ByVal serverIP As String, ByVal rdlFile As String) As String
        Try
            Dim Warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim extension As String = Nothing
            Dim rptEncoding As String = Nothing
            Dim deviceInfo As String = Nothing
            Dim PDFbytes As Byte() = Nothing

            Dim pagesPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim rptRpt As New LocalReport()
            Dim rptXML As New XmlDocument
            rptXML.Load(prs_reportFilePath(pagesPath, rdlFile))
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As New MemoryStream(byteArray)

            Dim rptData As String = ""

            rptRpt.ReportPath = String.Empty
            rptRpt.DisplayName = "Cash Drawer"

            rptRpt.LoadReportDefinition(stream)
            rptRpt.Refresh()
            Dim ds As New DataSet
            ds = getOpenCashDrawer(serverIP)
            If (Mid(ds.DataSetName, 1, 1) = "!") Then
                Throw New Exception(ds.DataSetName)
            Else
                For i As Integer = 0 To ds.Tables.Count - 1
                    rptRpt.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next
                deviceInfo = Nothing
                PDFbytes = rptRpt.Render( _
                    "PDF", deviceInfo, mimeType, extension, rptEncoding, streamids, Warnings)
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=DKTTillSummary.pdf")
                    Response.AddHeader("Content-Length", PDFbytes.Length)
                    Response.BinaryWrite(PDFbytes)
                Catch ex As Exception
                    Return "!" & ex.Message.ToString
                End Try
            End If
        Catch ex1 As Exception
            Return "!" & ex1.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Behaves the same as getDKTSummaryDS: it reads and deletes the newest Store row, parses the
    ''' escaped ReportText, and renames table 0 to allstats.
    ''' </summary>
    Public Function getOpenCashDrawer(ByVal serverIP As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable
        Try
            Dim sql As String
            sql = "Select top 1 * from PeachRpt.Store "
            sql &= " order by uid desc"
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "RptDetail", "./reports/peachrpt.mdb", "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim requestData As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & "./reports" & "&db=peachrpt.mdb&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, requestData).Tables(0)
            End If
            If dt.Rows.Count = 0 Then
                Throw New Exception("Cannot find all information to generate report...")
            End If

            If serverIP = "" Then
                NetObj.UpdateSQL("Delete * from PeachRpt.Store", "./reports", "peachrpt.mdb", "", False, "")
            Else
                Dim sData As String = "f=updatesql&sql=" & "Delete * from PeachRpt.Store" & "&lcn=" & "./reports" & "&db=peachrpt.mdb"
                Dim sResult As String = NetObj.GetServerDataDX(serverIP, sData)
            End If

            Dim str As String = dt.Rows(0)("ReportText")
            str = str.Replace("_", "~_")
            str = str.Replace("|", "~|")
            str = str.Replace("!", "~~~")


            ds = NetObj.CreateDataSetFromDX(str)


            ds.Tables(0).TableName = "allstats"


            Return ds
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Renders the collections diary from the fixed definition colldiary.rdl and passes params
    ''' unchanged to getCollectDiaryDS. The file name is fixed here, so no caller value reaches the
    ''' path.
    ''' </summary>
    Private Function prs_openCollectionsDiary(ByVal params As String) As String
        Try
            Dim Warnings() As Warning = Nothing
            Dim streamids() As String = Nothing
            Dim mimeType As String = Nothing
            Dim extension As String = Nothing
            Dim rptEncoding As String = Nothing
            Dim deviceInfo As String = Nothing
            Dim PDFbytes As Byte() = Nothing

            Dim pagesPath As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim rptColl As New LocalReport()
            Dim rptXML As New XmlDocument
            Dim rdlFile As String = "colldiary.rdl"
            rptXML.Load(pagesPath & "Reports\" & rdlFile)
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(rptXML.OuterXml)
            Dim stream As New MemoryStream(byteArray)

            Dim rptData As String = ""

            rptColl.ReportPath = String.Empty
            rptColl.DisplayName = "Collections Diary"

            rptColl.LoadReportDefinition(stream)
            rptColl.Refresh()
            '**************** 102205 - data source assign before running report*******
            Dim ds As New DataSet
            ' Malformed params, such as Nothing or fewer than five "~"-separated parts, throw in
            ' getCollectDiaryDS before its Try. They reach the outer Catch here with a single "!"
            ' instead of the double "!" of the DataSetName route.
            ds = getCollectDiaryDS(params)
            If (Mid(ds.DataSetName, 1, 1) = "!") Then
                Throw New Exception(ds.DataSetName)
            Else
                For i As Integer = 0 To ds.Tables.Count - 1
                    rptColl.DataSources.Add(New ReportDataSource(ds.Tables(i).TableName, ds.Tables(i)))
                Next
                deviceInfo = Nothing
                PDFbytes = rptColl.Render( _
                    "PDF", deviceInfo, mimeType, extension, rptEncoding, streamids, Warnings)
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=CollectionsDiary.pdf")
                    Response.AddHeader("Content-Length", PDFbytes.Length)
                    Response.BinaryWrite(PDFbytes)
                Catch ex As Exception
                    Return "!" & ex.Message.ToString
                End Try
            End If
        Catch ex1 As Exception
            Return "!" & ex1.Message.ToString
        End Try
        Return "Success"
    End Function

    ''' <summary>
    ''' Builds the diary data from params of the form dtefrom~dteto~reporttext~maindir~serverIP and
    ''' returns the tables info and customer. Errors inside the Try come back as a "!"-prefixed
    ''' DataSetName.
    ''' </summary>
    Public Function getCollectDiaryDS(ByVal params As String) As DataSet
        Dim ds As New DataSet
        ' A "~" inside reporttext shifts the later fields. For example, "a~b~x~y~dir~" yields
        ' maindir "y" and serverIP "dir". Parts beyond the fifth are ignored.
        Dim ar() As String = params.Split("~")
        Dim dtefrom As String = ar(0)
        Dim dteto As String = ar(1)
        Dim reporttext As String = ar(2)
        Dim maindir As String = ar(3)
        Dim serverIP As String = ar(4)


        Try
            ' Each date may be empty or contain only letters, digits, underscore, slash, hyphen,
            ' dot, colon, comma and space, because both are placed between # delimiters inside the
            ' SQL text below.
            If Not Regex.IsMatch(dtefrom, "^[\w/\-.:, ]*$") OrElse Not Regex.IsMatch(dteto, "^[\w/\-.:, ]*$") Then
                Throw New Exception("Invalid date range...")
            End If
            Dim sql As String = ""
            Dim dt As DataTable
            sql = ""
            ' The company row comes back with an empty reporttxt column, which is filled with the
            ' caller's text on row 0 only.
            sql = "select name, pbsdate, '' as reporttxt from info"
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "info", maindir, "", 0, False, "", "", False, "").Tables(0)
            Else
                ' Remotely, maindir travels as lcn with the database fixed to pbs.mdb.
                Dim requestData As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & maindir & "&db=pbs.mdb" & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, requestData).Tables(0)
            End If
            If dt.Rows.Count = 0 Then
                Throw New Exception("Fail getting Company info...")
            Else
                dt.Rows(0)("reporttxt") = reporttext
            End If
            Dim ds1 As New DataSet
            sql = "select customer.custcode, customer.name, customer.phone, customer.fax, customer.contact1, customer.contact2, "
            sql &= "collect.colldate, collect.collnote, collect.collaction "
            sql &= "from customer left join collect on customer.custcode = collect.collcust "
            ' Because the WHERE filters on collect columns, only customers with an open collection
            ' (colldone false) are returned. Their collaction must lie in the inclusive range from
            ' dtefrom to dteto, so customers without a collect row are not returned.
            sql &= "where collect.collcust > '.' and collect.colldone = false "
            sql &= "and (collect.collaction >= #" & dtefrom & "# and collect.collaction <= #" & dteto & "#) "
            sql &= "order by customer.custcode, collect.collaction asc"

            If serverIP = "" Then
                ds1 = NetObj.GetPBSData(sql, "customer", maindir, "", 0, False, "", "", False, "")
            Else
                Dim requestData As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & maindir & "&db=pbs.mdb" & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds1 = NetObj.GetServerData(serverIP, requestData)
            End If
            ' Only an empty table list counts as failure; a customer table with zero rows still
            ' produces a diary.
            If ds1.Tables.Count = 0 Then
                Throw New Exception("Failed getting Collection notes...")
            Else
                ' Copies are added because a DataTable can belong to only one DataSet, and both
                ' source tables already belong to the sets they were read into. Renaming by
                ' position right after each Add maps them to info and customer.
                ds.Tables.Add(dt.Copy)
                ds.Tables(0).TableName = "info"
                ds.Tables.Add(ds1.Tables(0).Copy)
                ds.Tables(1).TableName = "customer"
            End If
            Return ds
        Catch ex As Exception
            ' ds may already hold the info table here; callers rely only on the "!" in its name.
            ds.DataSetName = "!" & ex.Message.ToString
            Return ds
        End Try
    End Function


End Class
