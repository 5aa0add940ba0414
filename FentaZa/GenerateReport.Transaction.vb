' Builds the data for a transaction report by loading an RDL report definition, taking each
' CommandText query from it, narrowing each query to the requested transaction, customer, supplier
' or vehicle, and running it either through a remote server call or a local database call on
' NetObj. Each result table is reshaped (kit rows expanded, rows shaded, product fields added) and
' added to the shared dsRpt field in the order the queries appear in the report. Area and BatchNo
' read from the pbstrans table feed the later csgnarea and invpmt filters, so they only apply to
' queries that come after pbstrans. Failures are not thrown to the caller; they come back as a
' DataSetName starting with "!". Option Compare Text makes the string comparisons and InStr
' searches below case-insensitive.
Option Compare Text

Imports System.Web.HttpContext
Imports System.Web
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Reporting.WebForms
Imports PeachOnlineServer.Utilities
Imports System.IO
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Security.Principal
Imports System.Xml
Imports System.Drawing.Printing

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Management
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports DOCpdf


Partial Public Class GenerateReport
    Public Function GenerateTransaction(rptFile As String, TransID As String, CustSupp As String, DBLocation As String, serverIP As String) As DataSet
        ' Debug logging is switched on only when this marker file exists in the application's base
        ' directory; empty-result logging further down happens regardless.
        Dim strLogFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "\_createLogForDebug.txt"
        Dim blnDebug As Boolean = False
        If File.Exists(strLogFile) Then
            blnDebug = True
            addToLogFile("Generate Trans - Log Detected")
        End If
        If blnDebug Then addToLogFile("Generate Trans - 1: " & TransID)


        ' Any "@" is removed from TransID before it is used in filters or in the two-letter type
        ' checks.
        TransID = TransID.Replace("@", "")
        Dim rptDataB As Byte() = Nothing


        ' dsRpt is a class-level DataSet, so each call clears the tables from any earlier call and
        ' returns the same instance.
        dsRpt.Reset()
        dsRpt.DataSetName = "NewDS"
        Dim sql As String = ""
        Dim qNo As String = ""
        Dim area As String = ""
        Dim batch As Integer = 0
        Dim localDB As String = DBLocation

        Try
            Dim baseDir As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim xmldoc As New System.Xml.XmlDocument()
            Dim reportPath As New Microsoft.Reporting.WebForms.LocalReport()
            ' A name containing a backslash is loaded as a full path; otherwise it is looked up
            ' under the Reports folder, with ".rdl" appended when missing, e.g. "Invoice" becomes
            ' BaseDirectory & "Reports\Invoice.rdl".
            If InStr(rptFile, "\") > 0 Then
                xmldoc.Load(rptFile)
            Else
                If InStr(LCase(rptFile), ".rdl") > 0 Then
                    xmldoc.Load(baseDir & "Reports\" & rptFile)
                Else
                    xmldoc.Load(baseDir & "Reports\" & rptFile & ".rdl")
                End If
            End If
            If blnDebug Then addToLogFile("Generate Trans - 2: " & rptFile)
            Dim xmlnode As XmlNodeList = xmldoc.GetElementsByTagName("CommandText")
            Dim xmlnode2 As XmlNodeList = xmldoc.GetElementsByTagName("DataSourceName")
            Dim xNodes As XmlNodeList = xmldoc.GetElementsByTagName("Code")


            Dim dt As New DataTable
            Dim tblStart As Integer = 0
            Dim J As Integer = 0
            Dim tblName As String = ""
            Dim blnIsWorkshop As Boolean = False

            ' A report counts as a workshop report when a Code element's whole text equals "dim
            ' workshop" in any case; that later stops its transaction tables being routed to
            ' pbo.mdb.
            For Each xNode As Object In xNodes
                Dim sLine As String = xNode.InnerText
                If LCase(sLine) = "dim workshop" Then
                    blnIsWorkshop = True
                End If
            Next
            For Each node As Object In xmlnode
                sql = node.innerText
                ' Line breaks are flattened to spaces so the " from " and " where " searches still
                ' match when the query spans lines.
                sql = sql.Replace(Chr(10), " ").Replace(Chr(13), " ")
                Dim Suffix As String = ""
                ' The order-by clause is cut off so the filter can be appended before it and
                ' re-attached afterwards, e.g. "select * from stktrans order by lne" leaves Suffix
                ' = "order by lne".
                If InStr(LCase(sql), "order by") > 0 Then
                    Suffix = Mid(sql, InStr(LCase(sql), "order by"))
                    sql = sql.Replace(Suffix, "")
                End If

                If InStr(LCase(sql), " from ") > 0 Then
                    ' InStr is 1-based, so adding 6 skips " from " and lands on the table name's
                    ' first character; the name runs up to the next space, e.g. "from pbo.stktrans
                    ' where" yields "pbo.stktrans", which the cleanup below reduces to "stktrans".
                    tblStart = InStr(LCase(sql), " from ") + 6
                    tblName = ""
                    For J = tblStart To Len(sql)
                        If Mid(sql, J, 1) = " " Then Exit For
                        tblName = tblName & Mid(sql, J, 1)
                    Next
                    tblName = tblName.Replace(Chr(10), "")
                    tblName = tblName.Replace(Chr(13), "")
                    tblName = tblName.Replace("(", "")
                    tblName = tblName.Replace(")", "")
                    tblName = tblName.Replace(",", "")
                    tblName = tblName.Replace("pbo.", "")
                    tblName = tblName.Replace("pbs.", "")
                    tblName = Trim(tblName)
                    ' For these three reports the table name is lower-cased, which becomes the
                    ' DataTable name the report binds to.
                    If InStr(LCase(rptFile), "polinvoice.rdl") > 0 Then
                        tblName = LCase(tblName)
                    End If
                    If InStr(LCase(rptFile), "poldeldkt.rdl") > 0 Then
                        tblName = LCase(tblName)
                    End If
                    If InStr(LCase(rptFile), "customerorders.rdl") > 0 Then
                        tblName = LCase(tblName)
                    End If

                    If tblName = "pbo.pbstrans" Then tblName = "pbstrans"
                    If tblName = "pbo.stktrans" Then tblName = "stktrans"
                    If tblName = "pbs.pbstrans" Then tblName = "pbstrans"
                    If tblName = "pbs.stktrans" Then tblName = "stktrans"

                    ' An empty table name ends the whole call early, returning only the tables
                    ' gathered so far.
                    If Trim(tblName) = "" Then Return dsRpt

                    ' Condition becomes " and " when the query already has a where clause, so the
                    ' extra filter is joined onto it instead of opening a second where.
                    Dim Condition As String = " where "
                    If InStr(LCase(Trim(sql)), " where ") > 0 Then
                        Condition = " and "
                    End If

                    ' Only the tables named here get a filter; any other table's query runs
                    ' unfiltered. Single quotes in the values are doubled before being embedded in
                    ' the SQL.
                    Select Case LCase(tblName)
                        Case "customer" : sql = sql & Condition & " customer.custcode = '" & CustSupp.Replace("'", "''") & "'"
                        Case "supplier" : sql = sql & Condition & "  supplier.suppcode = '" & CustSupp.Replace("'", "''") & "'"
                        Case "vehicle" : sql = sql & Condition & "  vehicle.rego = '" & CustSupp.Replace("'", "''") & "'"
                        Case "pbstrans"
                            ' An "SR" transaction reads its pbstrans header under the "SP" id,
                            ' e.g. "SR123" becomes "SP123"; stktrans still uses the id as given.
                            If Mid(TransID, 1, 2) = "SR" Then
                                sql = sql & Condition & "  pbstrans.id = '" & UCase(TransID).Replace("SR", "SP").Replace("'", "''") & "' "
                            Else
                                sql = sql & Condition & "  pbstrans.id = '" & TransID.Replace("'", "''") & "'"
                            End If
                        Case "stktrans"
                            If InStr(sql, LCase(" order by ")) > 0 Then 'for changing the " where " clause to "and" when required due to sorting combined with where.
                                If InStr(sql, LCase(" where ")) > 0 Then
                                    sql = sql.Replace(" order by", " and stktrans.id = '" & TransID.Replace("'", "''") & "' order by ")
                                Else
                                    sql = sql.Replace(" order by", Condition & " stktrans.id = '" & TransID.Replace("'", "''") & "' order by ")
                                End If
                            Else
                                sql = sql & Condition & " stktrans.id = '" & TransID.Replace("'", "''") & "'"
                            End If
                        Case "invpmt"
                            ' batch is set from an earlier pbstrans row; when it is 0 the payments
                            ' are matched by reference and customer/supplier code instead.
                            If batch > 0 Then
                                sql = sql & Condition & "  invpmt.batch = " & batch
                            Else
                                sql = sql & Condition & "  invpmt.reference = '" & TransID.Replace("'", "''") & "' and invpmt.custsupp = '" & CustSupp.Replace("'", "''") & "'"
                            End If
                        Case "csgnarea"
                            ' With no area from pbstrans, the query is replaced outright by the
                            ' first csgnarea row, though any order-by suffix is still appended.
                            If area > "" Then
                                sql = sql & Condition & "  area = '" & area.Replace("'", "''") & "'"
                            Else
                                sql = "select top 1 * from csgnarea"
                            End If
                    End Select
                    If Suffix > "" Then sql = sql & " " & Suffix

                    ' CO, SO and QT transactions read pbstrans and stktrans from pbo.mdb unless
                    ' the report is a workshop report; everything else defaults to pbs.mdb.
                    Dim TransType As String = Mid(TransID, 1, 2)
                    Dim livePBO As Boolean = False
                    If (TransType = "CO" Or TransType = "SO" Or TransType = "QT") And (LCase(tblName) = "pbstrans" Or LCase(tblName) = "stktrans") And (Not blnIsWorkshop) Then
                        livePBO = True
                    End If
                    Dim pbsData As New DataSet
                    Dim dbrec As String = "pbs.mdb"
                    If livePBO Then dbrec = "pbo.mdb"

                    ' When DBLocation names an .mdb file, its file name becomes the database and
                    ' the rest becomes the folder, e.g. "C:\Data\pbo.mdb" gives dbrec "pbo.mdb"
                    ' and DBLocation "C:\Data\". Tables other than pbstrans, stktrans and invpmt
                    ' are then forced to pbs.mdb, and this overrides the pbo/pbs choice above.
                    If InStr(LCase(localDB), ".mdb") > 0 Then
                        Dim dBitems() As String = localDB.Split("\")
                        dbrec = dBitems(dBitems.Length - 1)
                        DBLocation = localDB.Replace(dbrec, "")
                        If Not LCase(tblName) = "pbstrans" And Not LCase(tblName) = "stktrans" And Not LCase(tblName) = "invpmt" Then dbrec = "pbs.mdb"

                        ' Joins to csgnarea are qualified with pbs so the join still resolves
                        ' while the query runs against another .mdb.
                        If InStr(LCase(sql), "join csgnarea") > 0 Then
                            sql = sql.Replace("join csgnarea", "join pbs.csgnarea")
                        End If
                    End If
                    If blnDebug Then addToLogFile("Generate Trans - SQL: " & tblName & " - " & sql)
                    If serverIP > "" Then
                        ' The SQL is sent inside an "&"-separated parameter string, so "&" and "<"
                        ' are swapped for "^" and "`" before sending; a raw "&" would break the
                        ' string into extra parameters.
                        sql = sql.Replace("<", "`").Replace("&", "^")
                        Dim parms As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & DBLocation & "&db=" & dbrec & "&maxrec=&typData=true&serverIP=&pagefield=&ownerlock=false"
                        pbsData = NetObj.GetServerData(serverIP, parms)
                    Else
                        pbsData = NetObj.GetPBSDataDS(sql, DBLocation, dbrec, 0, True, "", "", False, "")
                    End If
                    ' The data call reports failure through a DataSetName starting with "!";
                    ' throwing here sends the message to the Catch, which passes it back to the
                    ' caller the same way.
                    If Mid(pbsData.DataSetName, 1, 1) = "!" Then Throw New Exception(pbsData.DataSetName)
                    dt = pbsData.Tables(0).Copy()
                    dt.TableName = tblName
                    If UCase(tblName) = "PBSTRANS" Or UCase(tblName) = "STKTRANS" Then
                        ' An empty transaction header or line table is always logged, with report,
                        ' table, id, location, database and SQL joined by "--" on one line.
                        If dt.Rows.Count = 0 Then
                            Dim strError As String = ""
                            strError = strError & "--" & System.IO.Path.GetFileName(rptFile)
                            strError = strError & "--" & tblName
                            strError = strError & "--" & TransID
                            strError = strError & "--" & DBLocation
                            strError = strError & "--" & dbrec
                            strError = strError & "--" & sql
                            strError = strError.Replace(Chr(13), " ").Replace(Chr(10), " ")
                            addToLogFile("Generate Trans - PBS/STK: " & strError)
                        End If
                    End If

                    If UCase(tblName) = "STKTRANS" Then
                        If dt.Columns.Contains("Part") Then
                            For R = 0 To dt.Rows.Count - 1
                                ' "??" in part codes is replaced by a non-breaking space,
                                ' Chr(160).
                                dt.Rows(R).Item("Part") = Trim(dt.Rows(R).Item("Part") & "").Replace("??", Chr(160))
                            Next
                        End If
                    End If

                    If UCase(tblName) = "STKTRANS" Then
                        ' Kit expansion runs in three passes: scale kit quantities, insert a
                        ' placeholder row under each kit line, then turn those placeholders into
                        ' display rows flagged "kit_child".
                        If dt.Columns.Contains("kitpart") Then
                            If Not dt.Columns.Contains("rw_kitline") Then dt.Columns.Add("rw_kitline", System.Type.GetType("System.String"))

                            ' A prodlcn column is renamed kitlcn so it is handled as the kit
                            ' location below.
                            If dt.Columns.Contains("prodlcn") Then dt.Columns("prodlcn").ColumnName = "kitlcn"

                            Dim colName As String = ""
                            Dim arrKit As New List(Of String)
                            Dim c As Integer = 0
                            For c = 0 To dt.Rows.Count - 1
                                If Trim(dt.Rows(c).Item("kitpart") & "") > "" Then
                                    If dt.Columns.Contains("kitqty") Then
                                        ' KitQty becomes a total for the line, e.g. Supp 3 and
                                        ' KitQty 2 give KitQty 6.
                                        dt.Rows(c).Item("KitQty") = Val(dt.Rows(c).Item("Supp") & "") * Val(dt.Rows(c).Item("KitQty") & "")
                                    End If
                                End If
                            Next
                            c = 0
                            ' A Do While loop is used because rows are inserted during the walk.
                            ' The inserted row has no Part, so it is passed over when reached. The
                            ' Part plus "Lne:" plus Lne key (e.g. "ABCLne:4") allows one inserted
                            ' row per part and line; a repeat row keeps its kitpart and is
                            ' converted itself in the next pass.
                            Do While c < dt.Rows.Count
                                If Trim(dt.Rows(c).Item("kitpart") & "") > "" And Trim(dt.Rows(c).Item("Part") & "") > "" Then
                                    If Not arrKit.Contains(Trim(dt.Rows(c).Item("Part") & "") & "Lne:" & Trim(dt.Rows(c).Item("Lne") & "")) Then
                                        Dim kitRow As DataRow = dt.NewRow
                                        kitRow("lne") = Val(dt.Rows(c).Item("lne") & "")
                                        kitRow("kitpart") = Trim(dt.Rows(c).Item("kitpart") & "")
                                        ' Clearing kitpart on the original line means only the new
                                        ' rows (and repeats) are treated as kit children in the
                                        ' next pass.
                                        dt.Rows(c).Item("kitpart") = ""
                                        If dt.Columns.Contains("kitqty") Then kitRow("KitQty") = Val(dt.Rows(c).Item("KitQty") & "")
                                        If dt.Columns.Contains("kitdescr") Then kitRow("kitdescr") = Trim(dt.Rows(c).Item("kitdescr") & "")
                                        If dt.Columns.Contains("kitlcn") Then kitRow("kitlcn") = Trim(dt.Rows(c).Item("kitlcn") & "")
                                        dt.Rows.InsertAt(kitRow, c + 1)
                                        arrKit.Add(Trim(dt.Rows(c).Item("Part") & "") & "Lne:" & Trim(dt.Rows(c).Item("Lne") & ""))
                                    End If
                                End If
                                c += 1
                            Loop
                            c = 0
                            ' Each kit child keeps only columns whose names contain "kit", "lne"
                            ' or "supp", with all others set to DBNull. Part is shown indented as
                            ' Chr(160) & " - " & kitpart, and Ord and Supp take KitQty.
                            For c = 0 To dt.Rows.Count - 1
                                If Trim(dt.Rows(c).Item("kitpart") & "") > "" Then
                                    For colIndex = 0 To dt.Columns.Count - 1
                                        colName = LCase(dt.Columns(colIndex).ColumnName)
                                        If InStr(colName, "kit", Microsoft.VisualBasic.CompareMethod.Text) = 0 And InStr(colName, "lne", Microsoft.VisualBasic.CompareMethod.Text) = 0 And InStr(colName, "Supp", Microsoft.VisualBasic.CompareMethod.Text) = 0 Then 'Supplier moved to be a component
                                            dt.Rows(c).Item(colName) = DBNull.Value
                                        End If
                                    Next
                                    dt.Rows(c).Item("Part") = Chr(160) & " - " & Trim(dt.Rows(c).Item("kitpart") & "")
                                    If dt.Columns.Contains("kitqty") Then
                                        dt.Rows(c).Item("Ord") = Val(dt.Rows(c).Item("KitQty") & "")
                                        dt.Rows(c).Item("Supp") = Val(dt.Rows(c).Item("KitQty") & "")
                                    End If
                                    If dt.Columns.Contains("kitdescr") Then dt.Rows(c).Item("Desc") = "**KIT: " & Trim(dt.Rows(c).Item("kitdescr") & "")
                                    If dt.Columns.Contains("kitlcn") Then dt.Rows(c).Item("Location") = Trim(dt.Rows(c).Item("kitlcn") & "")
                                    dt.Rows(c).Item("rw_kitline") = "kit_child"
                                End If
                            Next
                        End If
                    End If

                    If UCase(tblName) = "STKTRANS" Or UCase(tblName) = "INVPMT" Then
                        If Not dt.Columns.Contains("rw_shade") Then dt.Columns.Add("rw_shade", System.Type.GetType("System.String"))
                        For R = 0 To dt.Rows.Count - 1
                            ' The even-numbered rows get "Whitesmoke" and the odd rows "White", so
                            ' row 0 is Whitesmoke; for stktrans this runs after kit rows are
                            ' inserted, so children take part in the alternation.
                            If R Mod 2 <> 0 Then
                                dt.Rows(R).Item("rw_shade") = "White"
                            Else
                                dt.Rows(R).Item("rw_shade") = "Whitesmoke"
                            End If
                        Next
                    End If

                    If UCase(tblName) = "STKTRANS" Then
                        If dt.Columns.Contains("product_") Then
                            ' getProductFields may return a different table, which replaces dt
                            ' before it is stored.
                            dt = getProductFields(dt, serverIP, DBLocation)
                        End If
                    End If
                    ' A copy is stored, so later changes to dt in this loop do not alter the table
                    ' already in dsRpt.
                    dsRpt.Tables.Add(dt.Copy)
                    ' Area and BatchNo come from the first pbstrans row and drive the csgnarea and
                    ' invpmt filters for queries later in this loop.
                    If LCase(tblName) = "pbstrans" And dt.Rows.Count > 0 Then
                        If dt.Columns.Contains("Area") Then area = Trim(dt.Rows(0).Item("Area") & "")
                        If dt.Columns.Contains("BatchNo") Then batch = CInt(Val(dt.Rows(0).Item("BatchNo") & ""))
                    End If
                    If blnDebug Then addToLogFile("Generate Trans - Row Count: " & tblName & " -  Returned " & dt.Rows.Count & " Rows")
                End If
            Next
            If blnDebug Then addToLogFile("Generate Trans - Returned " & dsRpt.Tables.Count & " Tables")


            Return dsRpt
        Catch ex As Exception
            ' On any error the DataSet is still returned, keeping the tables added before the
            ' failure, with its name set to "!" plus the message.
            dsRpt.DataSetName = "!" & ex.Message
            If blnDebug Then addToLogFile("Generate Trans - Catch Error: !" & ex.Message)
            Return dsRpt
        End Try
    End Function

End Class
