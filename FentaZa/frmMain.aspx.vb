' Adds three parts to PeachReportService: a CSV export of a transaction's stock lines, statement
' rendering through the ReportViewer LocalReport, and a pass-through for report updates.
' createCSVBytes first tries a layout from CSVDEF chosen by customer or supplier code, and falls
' back to a fixed layout built from the info, stktrans and pbstrans tables whenever that path
' finds nothing or throws. genStmt loads an RDL definition, binds the tables from
' GenRpt.GenerateStatement and renders PDF or Excel. Both methods write their bytes to the current
' Response and also return them. They share state through ErrorMsgFromGenStmt and
' CSVAttachmentFileName.
Option Compare Text
Imports System.Xml
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports Microsoft.Reporting.WebForms
Partial Public Class PeachReportService
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Create a CSV format of given dataset
    ''' </summary>
    Public Function createCSVBytes(ByVal ds As DataSet, ByVal TransID As String, ByVal custSupp As String, ByVal DBLocation As String, ByVal serverIP As String) As Byte()
        Dim bytData As Byte() = Nothing
        Dim dtt As DataTable
        Dim pt As String = ""
        Dim d As String = """"
        ' "@" is removed before the id is used in SQL or in the file name, so "@CO100" becomes
        ' "CO100".
        TransID = TransID.Replace("@", "")
        Dim sqlTransID As String = TransID.Replace("'", "''")
        Dim sqlCustSupp As String = Replace(custSupp, "'", "''")


        Try
            Dim dt As DataTable
            Dim custor As Boolean = False
            ' Fetches the layout rows with a non-empty layout, either for this code or for the
            ' default CSVDEF000 row.
            Dim sql As String = "Select * from CSVDEF where csvLayout > '' and (custcode ='" & sqlCustSupp & "' or custcode ='CSVDEF000')"
            ' SO and GI transactions look up the supplier code column; every other prefix uses the
            ' customer code.
            If Mid(TransID, 1, 2) = "SO" Or Mid(TransID, 1, 2) = "GI" Then
                custor = True
                sql = "Select * from CSVDEF where csvLayout > '' and (suppcode ='" & sqlCustSupp & "' or suppcode ='CSVDEF000')"
            End If
            dt = New DataTable
            ' An empty serverIP queries locally. Otherwise the SQL travels in the query string of
            ' a GetServerData request.
            If serverIP = "" Then
                dt = NetObj.GetPBSData(sql, "csvdef", DBLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                dt = NetObj.GetServerData(serverIP, ("f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false")).Tables(0)
            End If
            ' GoTo may leave a Try block, so an empty result goes straight to the fixed-layout
            ' fallback.
            If dt.Rows.Count = 0 Then GoTo nextlevel
            Dim rcnt As Integer
            Dim strw() As String
            Dim csvLayout As String = ""
            Dim csvHeader As String = ""
            Dim csvSep As String = ""
            Dim csvInclHeader As Boolean = True
            ' A single row is used as it is, even when it is the default row. With several rows,
            ' the one whose code equals custSupp wins. If none match, the layout stays empty and
            ' the fallback runs.
            If dt.Rows.Count = 1 Then
                csvLayout = xTrim(dt.Rows(0)("csvLayout"))
                csvHeader = xTrim(dt.Rows(0)("csvHeader"))
                csvSep = xTrim(dt.Rows(0)("csvSep"))
                csvInclHeader = xTrue(dt.Rows(0)("IncludeHeader"))
            Else
                Dim fsrch As String = "SuppCode"
                If custor = False Then fsrch = "CustCode"
                For rcnt = 0 To dt.Rows.Count - 1
                    If xTrim(dt.Rows(rcnt)(fsrch)) = custSupp Then
                        csvLayout = xTrim(dt.Rows(rcnt)("csvLayout"))
                        csvHeader = xTrim(dt.Rows(rcnt)("csvHeader"))
                        csvSep = xTrim(dt.Rows(rcnt)("csvSep"))
                        csvInclHeader = xTrue(dt.Rows(rcnt)("IncludeHeader"))
                        Exit For
                    End If
                Next
            End If
            If csvLayout = "" Then GoTo nextlevel
            ' The separator defaults to a comma.
            If csvSep = "" Then csvSep = ","
            sql = ""
            ' Each layout entry becomes a lowercase stktrans column. "part,barcode,refpart"
            ' becomes "stktrans.part, product.barcode, product.oem" after the two replacements
            ' that follow. Lowercasing first is what lets those replacements match.
            For Each ss As String In csvLayout.Split(CChar(","))
                If sql > "" Then sql &= ","
                sql &= " stktrans." & LCase(ss)
            Next
            sql = sql.Replace("stktrans.barcode", "product.barcode")
            sql = sql.Replace("stktrans.refpart", "product.oem")
            ' The left join keeps stock lines that have no product record, and the lines keep
            ' their lne order.
            sql = "Select " & sql & " from stktrans left join pbs.product on stktrans.part = product.part where stktrans.id = '" & sqlTransID & "' order by stktrans.lne"


            Dim pre As String = Mid(TransID, 1, 2)
            Dim po As Boolean = False
            ' CO, SO and QT transactions read from pbo.mdb; all others read from pbs.mdb.
            If pre = "CO" Or pre = "SO" Or pre = "QT" Then po = True

            Dim coa As String = "pbs.mdb"
            If po Then coa = "pbo.mdb"
            Dim dto As New DataTable
            If serverIP = "" Then
                dto = NetObj.GetPBSData(sql, "Parts", DBLocation, coa, 0, True, "", "", False, "").Tables(0)
            Else
                dto = NetObj.GetServerData(serverIP, ("f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=" & coa & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false")).Tables(0)
            End If
            If dto.Rows.Count = 0 Then GoTo nextlevel

            Dim buf As String = ""
            Dim pbuf As String = ""

            ' Each value is trimmed, and the separator and line breaks are replaced by spaces so
            ' that no field can split a row, since values are not quoted. With "," as separator,
            ' "Bolt, M6" becomes "Bolt  M6".
            For rcnt = 0 To dto.Rows.Count - 1
                buf = ""
                For ccnt As Integer = 0 To dto.Columns.Count - 1
                    If buf > "" Then buf &= csvSep
                    buf &= xTrim(dto.Rows(rcnt)(ccnt)).Replace(csvSep, " ").Replace(Chr(10), " ").Replace(Chr(13), " ")
                Next
                If pbuf > "" Then pbuf &= vbNewLine
                pbuf &= buf
            Next

            ' The stored header is split on commas and rejoined with the chosen separator, so
            ' "Code,Qty" with ";" becomes "Code;Qty".
            If csvInclHeader = True Then
                ' Get the header in order ...
                strw = csvHeader.Split(CChar(","))
                buf = ""
                For acnt As Integer = 0 To strw.Length - 1
                    If buf > "" Then buf &= csvSep
                    buf &= strw(acnt)
                Next
                pbuf = buf & vbNewLine & pbuf
            End If
            ' Encodes as ISO-8859-1, where characters outside Latin-1 become "?".
            bytData = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(pbuf)


            Try
                ' A failed Response write is ignored so the bytes are still returned to the
                ' caller.
                Response.Buffer = True
                Response.Clear()
                Response.AddHeader("content-disposition", "attachment; filename=report.csv")
                Response.ContentType = "text/csv"
                Response.BinaryWrite(bytData)
            Catch ex As Exception
            End Try

            ' Attachment Filename ...
            CSVAttachmentFileName = TransID & ".csv"
            Return bytData

        Catch ex As Exception
            ' Any exception in the layout path drops to the fixed-layout fallback.
            GoTo nextlevel
        End Try

' Fallback: uses the DataSet passed in, or builds one when ds is Nothing.
nextlevel:
        Try
            If IsNothing(ds) Then
                Dim ds1 As New DataSet
                Dim pre As String = Mid(TransID, 1, 2)
                Dim po As Boolean = False
                If pre = "CO" Or pre = "SO" Or pre = "QT" Then po = True

                Dim coa As String = "pbs.mdb"
                If po Then coa = "pbo.mdb"
                Dim xs As String
                Dim dt As DataTable

                xs = "select name from info"
                dt = New DataTable
                If serverIP = "" Then
                    dt = NetObj.GetPBSData(xs, "data", DBLocation, "pbs.mdb", 0, True, "", "", False, "").Tables(0)
                Else
                    dt = NetObj.GetServerData(serverIP, ("f=getpbsdatadx&sql=" & xs & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false")).Tables(0)
                End If
                dt.TableName = "info"
                ' A copy is added because a table that already belongs to the DataSet returned by
                ' the query cannot be added to a second DataSet.
                ds1.Tables.Add(dt.Copy)

                xs = "select id, part,supppart, ord, supp, price from stktrans where id = '" & sqlTransID & "' order by lne"
                dt.Reset()
                If serverIP = "" Then
                    dt = NetObj.GetPBSData(xs, "data", DBLocation, coa, 0, True, "", "", False, "").Tables(0)
                Else
                    dt = NetObj.GetServerData(serverIP, ("f=getpbsdatadx&sql=" & xs & "&lcn=" & DBLocation & "&db=" & coa & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false")).Tables(0)
                End If
                dt.TableName = "stktrans"
                ds1.Tables.Add(dt.Copy)

                xs = "select id, DelNme,name, DueDate, OrderNo from pbstrans where id = '" & sqlTransID & "'"
                dt.Reset()
                If serverIP = "" Then
                    dt = NetObj.GetPBSData(xs, "data", DBLocation, coa, 0, True, "", "", False, "").Tables(0)
                Else
                    dt = NetObj.GetServerData(serverIP, ("f=getpbsdatadx&sql=" & xs & "&lcn=" & DBLocation & "&db=" & coa & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false")).Tables(0)
                End If
                dt.TableName = "pbstrans"
                ds1.Tables.Add(dt.Copy)

                ds = ds1.Copy
            End If

            ' Without a stktrans table there is nothing to export, and the method returns Nothing.
            If ds.Tables.Contains("stktrans") Then
                dtt = ds.Tables("Stktrans").Copy

            Else
                Return Nothing
            End If

            ' Builds the title line from the first pbstrans row, with each value quoted and "|" as
            ' a temporary separator. SO uses the delivery name and order number, while other types
            ' use the name and transaction number. Name "Acme" and ID "IE12" with no DueDate
            ' column end as "*Acme","Trans No: IE12".
            If ds.Tables.Contains("pbstrans") Then
                If ds.Tables("pbstrans").Rows.Count > 0 Then
                    Dim tty As String = ""
                    If ds.Tables("pbstrans").Columns.Contains("ID") Then
                        tty = UCase(Mid(xTrim(ds.Tables("pbstrans").Rows(0)("ID")), 1, 2))
                        CSVAttachmentFileName = xTrim(ds.Tables("pbstrans").Rows(0)("ID")) & ".csv"
                    End If

                    pt = ""
                    If ds.Tables("pbstrans").Columns.Contains("DelNme") And tty = "SO" Then
                        pt &= d & "*" & xTrim(ds.Tables("pbstrans").Rows(0)("DelNme")) & d & "|"
                    Else
                        If ds.Tables("pbstrans").Columns.Contains("Name") Then
                            pt &= d & "*" & xTrim(ds.Tables("pbstrans").Rows(0)("Name")) & d & "|"

                        End If
                    End If

                    If ds.Tables("pbstrans").Columns.Contains("DueDate") Then
                        pt &= d & "Date: " & xTrim(ds.Tables("pbstrans").Rows(0)("DueDate")) & d & "|"
                    End If
                    If ds.Tables("pbstrans").Columns.Contains("OrderNo") And tty = "SO" Then
                        pt &= d & "Order No: " & xTrim(ds.Tables("pbstrans").Rows(0)("OrderNo")) & d
                    Else
                        If ds.Tables("pbstrans").Columns.Contains("ID") Then
                            pt &= d & "Trans No: " & xTrim(ds.Tables("pbstrans").Rows(0)("ID")) & d
                        End If
                    End If
                End If
            End If

            ' With no usable transaction header, the title falls back to "*" plus the company name
            ' from info, and then to "*CSV File".
            If pt = "" Then
                If ds.Tables.Contains("info") Then
                    If ds.Tables("info").Rows.Count > 0 Then
                        pt = "*"
                        If ds.Tables("info").Columns.Contains("Name") Then
                            pt &= xTrim(ds.Tables("Info").Rows(0)("Name"))
                        End If
                    End If
                End If
            End If
            If pt = "" Then pt = "*CSV File"

            ' Commas inside the values are blanked first so that only the "|" markers become
            ' separators.
            pt = pt.Replace(",", " ")
            pt = pt.Replace("|", ",")

            If dtt.Rows.Count > 0 Then
                Dim rncnt As Integer = 0
                Dim cncnt As Integer = 0
                Dim buf As String = ""
                Dim pbuf As String = ""
                Dim addit As Boolean = False
                For rncnt = 0 To dtt.Rows.Count - 1
                    buf = ""
                    Dim dxr As DataRow = dtt.Rows(rncnt)

                    Dim tty As String = ""
                    If dtt.Columns.Contains("ID") Then
                        tty = UCase(Mid(xTrim(dxr("ID")), 1, 2))
                        ' A file name already taken from pbstrans is kept; otherwise the first
                        ' row's id supplies it.
                        If CSVAttachmentFileName = "" Then CSVAttachmentFileName = xTrim(dxr("ID")) & ".csv"
                    End If
                    ' Part, price and barcode are always kept, supppart and ord only for SO, and
                    ' supp only for other types, all in table column order. For the fallback
                    ' query, SO yields part,supppart,ord,price and other types yield
                    ' part,supp,price.
                    For cncnt = 0 To dtt.Columns.Count - 1
                        addit = False
                        If (LCase(dtt.Columns(cncnt).ColumnName) = "part") Then addit = True
                        If (LCase(dtt.Columns(cncnt).ColumnName) = "supppart" And tty = "SO") Then addit = True
                        If (LCase(dtt.Columns(cncnt).ColumnName) = "ord" And tty = "SO") Then addit = True
                        If (LCase(dtt.Columns(cncnt).ColumnName) = "supp" And tty <> "SO") Then addit = True
                        If (LCase(dtt.Columns(cncnt).ColumnName) = "price") Then addit = True
                        If (LCase(dtt.Columns(cncnt).ColumnName) = "barcode") Then addit = True
                        If addit Then
                            ' Strings are trimmed, prices use "#.#0" (12.5 gives 12.50 and 0.5
                            ' gives .50), and other non-string values go through xVal and CStr.
                            If dtt.Columns(cncnt).DataType.Name = "String" Then
                                pbuf = xTrim(dxr(cncnt))
                            Else
                                If (LCase(dtt.Columns(cncnt).ColumnName) = "price") Then
                                    pbuf = Format(xVal(dxr(cncnt)), "#.#0")
                                Else
                                    pbuf = CStr(xVal(dxr(cncnt)))
                                End If

                            End If
                            pbuf = pbuf.Replace(",", " ")
                            pbuf = pbuf.Replace(Chr(10), " ")
                            pbuf = pbuf.Replace(Chr(13), " ")
                            ' Values are double-quoted and comma-separated, and each row follows
                            ' the title on a new line.
                            If Not xTrim(buf) = "" Then buf &= ","
                            buf &= d & pbuf & d
                        End If
                    Next
                    pt &= vbNewLine & buf
                Next
            End If

            bytData = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(pt)

            Try
                Response.Buffer = True
                Response.Clear()
                Response.AddHeader("content-disposition", "attachment; filename=report.csv")
                Response.ContentType = "text/csv"
                Response.BinaryWrite(bytData)
            Catch ex As Exception
                ' A failed Response write returns the bytes at once, the same result as falling
                ' through.
                Return bytData
            End Try

        Catch ex As Exception
            ' Any failure in the fallback returns Nothing, and no message is recorded.
            Return Nothing
        End Try
        Return bytData
    End Function

    ''' <summary>
    ''' Generate a Statement of account
    ''' </summary>
    ''' <param name="incPaidMtd">Indicate whether to include paid transactions for the period (incMtd) in the output</param>
    ''' <param name="incAllUnpaid">Indicate whether to include all unpaid transactions regardless of the period (incMtd) specified in the report</param>
    ''' <param name="incOrderNo">Indicate whether to include ordered no</param>
    Public Function genStmt(ByVal stmtFile As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal incPaidMtd As Boolean, _
                            ByVal incAllUnpaid As Boolean, ByVal incOrderNo As Boolean, ByVal openItem As Boolean, _
                            ByVal serverIP As String, ByVal xlsFormatYN As Boolean) As Byte()

        Dim logstr As New List(Of String)
        Dim exportContents As Warning() = Nothing
        Dim streams As String() = Nothing
        Dim mimeType As String = Nothing
        Dim fileNameExtension As String = Nothing
        Dim encoding As String = Nothing
        Dim renderedReport As String = Nothing

        Dim renderedBytes As Byte() = Nothing
        Try

            Dim xmlDoc As XmlDocument
            Dim report As LocalReport
            Dim rqbytes As Byte()

            Dim rdir As String

            rdir = System.AppDomain.CurrentDomain.BaseDirectory
            report = New LocalReport
            Dim RptData As New DataSet
            Dim totTimer As New Stopwatch
            totTimer.Start()
            ' A DataSetName that begins with "!" is copied to ErrorMsgFromGenStmt and the method
            ' returns Nothing, which prs_emailStatement then reports.
            RptData = GenRpt.GenerateStatement(stmtFile, CustCode, DBLocation, incPaidMtd, incAllUnpaid, incOrderNo, openItem, serverIP)


            If Mid(RptData.DataSetName, 1, 1) = "!" Then
                ErrorMsgFromGenStmt = RptData.DataSetName
                Return Nothing
            End If

            totTimer.Stop()
            logstr.Add("Dataset Created: " & vbTab & Format(totTimer.Elapsed.TotalSeconds, "0.000"))
            totTimer.Reset()
            totTimer.Start()

            xmlDoc = New XmlDocument
            ' With no resolver, Load does not fetch external DTDs or entities referenced by the
            ' definition.
            xmlDoc.XmlResolver = Nothing

            ' Adds the extension when it is missing, so "Stmt" becomes "Stmt.rdl".
            If InStr(LCase(stmtFile), ".rdl") = 0 Then stmtFile &= ".rdl"
            ' A name containing a backslash is used as a full path. Other names are looked up in
            ' Reports\ under the base directory, so "Stmt.rdl" becomes <base>Reports\Stmt.rdl, and
            ' a missing file gives a "!" message.
            If InStr(stmtFile, "\") > 0 Then
                If System.IO.File.Exists(stmtFile) Then
                    xmlDoc.Load(stmtFile)
                Else
                    ErrorMsgFromGenStmt = "!" & stmtFile & " - doesn't exist.."
                    Return Nothing
                End If
            Else
                If System.IO.File.Exists(rdir & "Reports\" & stmtFile) Then
                    xmlDoc.Load(rdir & "Reports\" & stmtFile)
                Else
                    ErrorMsgFromGenStmt = "!" & rdir & "Reports\" & stmtFile & " - doesn't exist.."
                    Return Nothing
                End If
            End If


            Dim xNodes As XmlNodeList
            ' Only the first InteractiveHeight element is changed, and only in memory, so the file
            ' on disk keeps its value.
            xNodes = xmlDoc.GetElementsByTagName("InteractiveHeight")
            If xNodes.Count > 0 Then
                xNodes.Item(0).ChildNodes(0).Value = "16.5cm"
            End If

            ' The edited XML is re-encoded and loaded from memory, which is why ReportPath is
            ' cleared before LoadReportDefinition.
            rqbytes = System.Text.Encoding.UTF8.GetBytes(xmlDoc.OuterXml)
            Dim st As New MemoryStream(rqbytes)

            report.ReportPath = String.Empty
            report.DisplayName = "Stmt_" & CustCode & ".pdf"
            If xlsFormatYN Then report.DisplayName = "Stmt_" & CustCode & ".xls"

            report.LoadReportDefinition(st)
            report.Refresh()

            For cnt As Integer = 0 To RptData.Tables.Count - 1
                ' Each table becomes a data source named by its lowercased table name, so the
                ' definition's dataset names must match those names.
                report.DataSources.Add(New ReportDataSource(LCase(RptData.Tables(cnt).TableName), RptData.Tables(cnt)))
            Next

            totTimer.Stop()
            logstr.Add("Prepare Report Options: " & vbTab & Format(totTimer.Elapsed.TotalSeconds, "0.000"))
            totTimer.Reset()
            totTimer.Start()

            renderedReport = Nothing

            If Not xlsFormatYN Then
                ' renderedReport is Nothing, so PDF rendering uses the default device settings.
                renderedBytes = report.Render(
                    "PDF", renderedReport, mimeType, fileNameExtension, encoding, streams, exportContents)

                ' Streams the PDF inline as stmt.pdf. Write failures are ignored and the bytes are
                ' still returned.
                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("Content-Disposition", "inline; filename=stmt.pdf")
                    Response.AddHeader("Content-Length", CStr(renderedBytes.Length))
                    Response.BinaryWrite(renderedBytes)
                Catch ex As Exception
                End Try
            Else
                ' "EXCEL" is the LocalReport format name for .xls output.
                renderedBytes = report.Render(
                    "EXCEL", renderedReport, mimeType, fileNameExtension, ".xls", streams, exportContents)

                Try
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.BinaryWrite(renderedBytes)
                Catch ex As Exception
                End Try
            End If
            totTimer.Stop()
            logstr.Add("Finished Render: " & vbTab & Format(totTimer.Elapsed.TotalSeconds, "0.000"))

            Return renderedBytes

        Catch ex As Exception
            ' Combines the outer and inner messages, giving for example "!Outer : Inner".
            ErrorMsgFromGenStmt = "!" & ex.Message
            If Not IsNothing(ex.InnerException) Then
                ErrorMsgFromGenStmt &= " : " & ex.InnerException.Message
            End If
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads rqs(1) as the source database, rqs(2) as the SQL, rqs(3) as rmod and rqs(4) as the
    ''' database name, and hands them to NetObj.prsupdatereportdx. Any exception, including a short
    ''' array, returns "!" plus its message.
    ''' </summary>
    Private Function prs_updatereportdx(ByVal rqs() As String) As String
        Dim mNote As String
        Dim rmod As String, sql As String
        Dim mdbname As String = ""
        Dim srcDB As String, tgtDB As String

        rmod = ""
        sql = ""
        mdbname = "PeachRpt.mdb"
        Try
            srcDB = rqs.GetValue(1)
            sql = rqs.GetValue(2)
            rmod = rqs.GetValue(3)
            mdbname = rqs.GetValue(4)
            mNote = NetObj.prsupdatereportdx(srcDB, sql, rmod, mdbname)
        Catch ex As Exception
            mNote = "!" & ex.Message
        End Try
        Return (mNote)
    End Function
End Class
