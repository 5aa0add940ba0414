Option Compare Text

Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports GemBox.Spreadsheet
Imports System.Data.OleDb

Partial Public Class GenerateXLReport

  
    ''' <summary>
    ''' Reads the company's Info and GLInfo rows and keys dtGLPost by due date. It then adds per-day
    ''' totals from pbstrans (GI and SP rows) and from GLtrn (creditors control account only), works
    ''' out the nett figures and variance for every row, and returns a copy sorted by date. On
    ''' failure it returns dtGLPost with its TableName set to "!" followed by the error message.
    ''' </summary>
    Public Function GLSupplierReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal dbLocation As String, ByVal dtGLPost As DataTable, ByVal formName As String, ByVal serverIP As String, ByVal fromReconDate As String, ByVal toReconDate As String) As DataTable
        Dim dt As DataTable = New DataTable
        ' This first progress raise sits outside the Try, so an exception here reaches the caller
        ' instead of the error table.
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName
        RaiseEvent Report_Progress("FentaZa", Args)
        Try
            Dim dtInfo As DataTable
            Dim dtGLInfo As DataTable
            Dim cols() As DataColumn
            Dim i As Integer
            Dim SQLStr As String

            SQLStr = "Select Name, PbsDate from Info"

            ' An empty serverIP means a direct local read; otherwise the same SQL goes to the
            ' server inside a request string of the same shape used for every remote read below.
            If serverIP = "" Then
                'data is in local db...save time, get it direct, 
                dtInfo = NetObj.GetPBSData(SQLStr, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sql As String = "f=getpbsdatadx&sql=" & SQLStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, sql).Tables(0)
            End If

            ' Only the presence of an Info row is checked; none of its columns are read later in
            ' this function.
            If dtInfo.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            End If

            SQLStr = "Select StockCtrl,CredCtrl from GLInfo"

            If serverIP = "" Then
                'data is in local db...save time, get it direct, 
                dtGLInfo = NetObj.GetPBSData(SQLStr, "GLInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sql As String = "f=getpbsdatadx&sql=" & SQLStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtGLInfo = NetObj.GetServerData(serverIP, sql).Tables(0)
            End If

            ' Row 0 of GLInfo supplies StockCtrl, whose GL code is excluded from GI totals, and
            ' CredCtrl, the only account read from GLtrn.
            If dtGLInfo.Rows.Count = 0 Then
                Throw New ArgumentException("GLInfo Data not found...")
            End If

            ' The due date column becomes the key so that Rows.Find can reach each day's row
            ' directly. If dtGLPost already holds duplicate dates, setting the key throws and the
            ' Catch returns the error table.
            ReDim cols(1)
            Dim DueDateCol As String = "pbstransduedate"
            cols(0) = dtGLPost.Columns(DueDateCol)
            dtGLPost.PrimaryKey = cols

            ' initial processing the source data - remove the tb formula field name
            For i = 0 To dtGLPost.Columns.Count - 1
                ' Removes the "formula_" prefix, so a column named formula_tsinvoices becomes
                ' tsinvoices. This must happen before the loops below, which write the columns by
                ' their short names.
                dtGLPost.Columns(i).ColumnName = dtGLPost.Columns(i).ColumnName.Replace("formula_", "")
            Next

            Dim startDate1 As DateTime = CDate(fromReconDate)
            ' The month is written as a name, so the date literals in the queries cannot be read
            ' with day and month swapped.
            Dim startDate As String = startDate1.ToString("dd/MMM/yyyy")

            Dim endDate1 As DateTime = CDate(toReconDate)
            Dim endDate As String = endDate1.ToString("dd/MMM/yyyy")

            Dim nStockDate As DateTime
            SQLStr = "Select pbstrans.uid,pbstrans.duedate,pbstrans.id,pbstrans.trntype,pbstrans.total,pbstrans.internal,pbstrans.received"
            SQLStr &= ",pbstrans.reference,pbstrans.dontpost,pbstrans.enteredfrom,pbstrans.pmtmethod,pbstrans.suspended,pbstrans.glcode"
            SQLStr &= " from (pbs.pbstrans left join pbs.supplier on pbstrans.suppcode=supplier.suppcode)"
            ' Both ends of the range are inclusive.
            SQLStr &= " where pbstrans.DueDate >= #" & startDate & "# and pbstrans.DueDate <= #" & endDate & "#"
            SQLStr &= " and (pbstrans.trntype='GI' or pbstrans.trntype = 'SP' )"
            SQLStr &= " order by pbstrans.uid"
            'select from pbstrans with GI and SP.
            If serverIP = "" Then
                'data is in local db...save time, get it direct, 
                dt = NetObj.GetPBSData(SQLStr, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sql As String = "f=getpbsdatadx&sql=" & SQLStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, sql).Tables(0)
            End If

            ' Progress is raised at i = 0, 100, 200 and so on, so a scan of 250 rows reports three
            ' times.
            For i = 0 To dt.Rows.Count - 1
                If (i Mod 100) = 0 Then
                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' CDate throws on a null DueDate; the Catch then returns the error table holding
                ' whatever totals were added so far.
                nStockDate = CDate(dt.Rows(i).Item("DueDate"))
                If IsDate(nStockDate) Then

                    Dim row As DataRow
                    ' Finds or creates the row for this day. A new row's total columns start as
                    ' DBNull, and Val(DBNull & "") gives 0, so the additions below start from
                    ' zero.
                    row = dtGLPost.Rows.Find(nStockDate) ' find the date record 
                    If Not IsNothing(row) Then

                    Else
                        row = dtGLPost.NewRow
                        row.Item("pbstransduedate") = nStockDate
                        dtGLPost.Rows.Add(row)
                        row = dtGLPost.Rows.Find(nStockDate)
                    End If

                    ' Option Compare Text makes these string tests case-insensitive. GI rows count
                    ' only when they are neither dontpost nor suspended and are not coded to the
                    ' stock control account. They go to tsinvoices if entered from GI, and
                    ' otherwise to tsbatchinv.
                    If dt.Rows(i).Item("trntype") = "GI" And dt.Rows(i).Item("dontpost") = False And dt.Rows(i).Item("suspended") = False Then
                        If Trim(dt.Rows(i).Item("GLCode") & "") <> Trim(dtGLInfo.Rows(0).Item("StockCtrl") & "") Then
                            If Trim(dt.Rows(i).Item("EnteredFrom") & "") = "GI" Then
                                row.Item("tsinvoices") = Val(row.Item("tsinvoices") & "") + Val(dt.Rows(i).Item("total") & "")
                            Else
                                row.Item("tsbatchinv") = Val(row.Item("tsbatchinv") & "") + Val(dt.Rows(i).Item("total") & "")
                            End If
                        End If
                    End If
                    ' Supplier payments add their received amount, not their total.
                    If dt.Rows(i).Item("Trntype") = "SP" Then
                        row.Item("tspayments") = Val(row.Item("tspayments") & "") + Val(dt.Rows(i).Item("received") & "")
                    End If
                End If
            Next

            'gljournals - gl.debit on DC' underC/S
            SQLStr = "Select * from GLtrn where GLCode = '" & Trim(dtGLInfo.Rows(0).Item("CredCtrl") & "") & "'"
            ' Uses the same inclusive date range as the pbstrans query, and dt is reused for the
            ' GLtrn rows.
            SQLStr &= " and DueDate >=#" & startDate & "# And DueDate <=#" & endDate & "#"

            If serverIP = "" Then
                'data is in local db...save time, get it direct, 
                dt = NetObj.GetPBSData(SQLStr, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sql As String = "f=getpbsdatadx&sql=" & SQLStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, sql).Tables(0)
            End If

            For i = 0 To dt.Rows.Count - 1
                If (i Mod 100) = 0 Then
                    Args.Data = i
                    If i = 0 Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions " & Str(i)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                nStockDate = CDate(dt.Rows(i).Item("DueDate"))
                If IsDate(nStockDate) Then

                    Dim row As DataRow
                    row = dtGLPost.Rows.Find(nStockDate) ' find the date record 
                    If Not IsNothing(row) Then

                    Else
                        row = dtGLPost.NewRow
                        row.Item("pbstransduedate") = nStockDate
                        dtGLPost.Rows.Add(row)
                        row = dtGLPost.Rows.Find(nStockDate)
                    End If

                    ' CI adds Credit to glinvoices, and CP adds Debit to glpayments.
                    If Trim(dt.Rows(i).Item("Trntype") & "") = "CI" Then
                        row.Item("glinvoices") = Val(row.Item("glinvoices") & "") + Val(dt.Rows(i).Item("Credit") & "")
                    End If
                    If Trim(dt.Rows(i).Item("Trntype") & "") = "CP" Then
                        row.Item("glpayments") = Val(row.Item("glpayments") & "") + Val(dt.Rows(i).Item("Debit") & "")
                    End If
                    ' GJ rows add Credit minus Debit, so a 50 credit journal adds 50. Journals
                    ' whose Reference begins with "Daily", in any letter case, are skipped.
                    If Trim(dt.Rows(i).Item("Trntype") & "") = "GJ" And Not Left(dt.Rows(i).Item("Reference") & "", 5) = "Daily" Then
                        row.Item("gljournals") = Val(row.Item("gljournals") & "") - Val(dt.Rows(i).Item("Debit") & "") + Val(dt.Rows(i).Item("Credit") & "")
                    End If
                End If
            Next

            ' Covers every row in dtGLPost, including rows that existed before this call, not only
            ' the days touched above.
            For i = 0 To dtGLPost.Rows.Count - 1
                Dim row As DataRow
                row = dtGLPost.Rows(i)

                ' Example: tsinvoices 500, tsbatchinv 200 and tspayments 300 give a tsnett of 400.
                ' glinvoices 700, glpayments 300 and gljournals 0 give a glnett of 400, so
                ' glvariance is 0. A 50 credit journal would lower glnett to 350 and raise the
                ' variance to 50.
                row.Item("tsnett") = Val(row.Item("tsinvoices") & "") + (Val(row.Item("tsbatchinv") & "") - Val(row.Item("tspayments") & ""))
                row.Item("glnett") = Val(row.Item("glinvoices") & "") - (Val(row.Item("glpayments") & "") + Val(row.Item("gljournals") & ""))
                row.Item("glvariance") = Val(row.Item("tsnett") & "") - Val(row.Item("glnett") & "")

            Next

            ' The returned copy carries no primary key, and its date column accepts nulls.
            dtGLPost.PrimaryKey = Nothing
            dtGLPost.Columns(DueDateCol).AllowDBNull = True
            Dim dv As New DataView
            dv.Table = dtGLPost
            dv.Sort = "pbstransduedate"
            ' ToTable builds a new table in ascending date order, so rows appended for new days
            ' fall into their place by date.
            dtGLPost = dv.ToTable

            Return dtGLPost

         
        Catch ex As Exception

            ' Errors are reported only through the "!" prefix on TableName, so callers must check
            ' it. The table returned is the caller's own dtGLPost, possibly partly updated and not
            ' sorted.
            dtGLPost.TableName = "!" & ex.Message
            Return dtGLPost

        End Try

    End Function

End Class
