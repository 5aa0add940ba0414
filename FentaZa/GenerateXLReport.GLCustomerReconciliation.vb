Option Compare Text

Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.Reporting.WebForms
Imports GemBox.Spreadsheet
Imports System.Data.OleDb
Imports PeachOnlineServer
Imports System.Drawing
Imports System.Exception
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports Peach = PeachOnlineServer.NetObj


Partial Public Class GenerateXLReport

#Region "Events"

#End Region

#Region "Methods"

#Region "GL"


    ''' <summary>
    ''' Fills the caller's dtGLPost in place, one row per due date, then returns a sorted copy. The
    ''' table must have a pbstransduedate column plus tsinvoices, tsreceipts, tsjournals,
    ''' GLInvoices, GLReceipts, GLJournals, tsnett, glnett and glvariance, with or without a
    ''' "formula_" prefix. Errors are not thrown to the caller; see the Catch block.
    ''' </summary>
    Public Function GLCustomerReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String,
                                             ByVal dbLocation As String, ByVal dtGLPost As DataTable,
                                           ByVal formName As String,
                                             ByVal serverIP As String, ByVal fromReconDate As String, ByVal toReconDate As String) As System.Data.DataTable

        Dim dtTrans As New DataTable
        ' Resets the shared payload so the first progress event carries no leftover count or text
        ' from an earlier run.
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName

        Dim i As Integer

        Dim dview As DataView
        Dim strSQL As String
        Dim rowGLpost As DataRow
        Dim dtInfo, dtGLInfo As DataTable
        Dim reconDate As DateTime
        Dim FieldName As String
        Dim keys(1) As DataColumn

        Dim fromDateString, toDateString As String

        Dim transdueDate As DateTime
        Dim acctDueDate As DateTime

        Dim rowtotal As DataRow
        Dim qryStr As String

        RaiseEvent Report_Progress("FentaZa", Args)

        Try
            strSQL = "Select Name, PbsDate from Info"
            ' An empty serverIP reads the local database through GetPBSData. Any other value sends
            ' the same SQL to that server as a query string, and that result is used instead.
            ' Every query below follows this pattern.
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(strSQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                qryStr = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation &
                        "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, qryStr).Tables(0)
            End If
            ' Throwing here jumps to the Catch block, so a missing Info row comes back as an
            ' error-named table, not an exception.
            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")

            strSQL = "Select CustCtrl,DepositCtrl from GLInfo"
            If serverIP = "" Then
                dtGLInfo = NetObj.GetPBSData(strSQL, "GLInfo", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                qryStr = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation &
                        "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtGLInfo = NetObj.GetServerData(serverIP, qryStr).Tables(0)
            End If
            ' Only row 0 of GLInfo is used. CustCtrl picks the ledger account scanned later, and
            ' DepositCtrl decides whether POS receipts count.
            If dtGLInfo.Rows.Count = 0 Then Throw New ArgumentException("GLInfo Data not found...")

            FieldName = "pbstransduedate"
            ' The key must be set before any Rows.Find call, because Find searches by primary key.
            ' It also makes a second row for the same due date a constraint error.
            keys(0) = dtGLPost.Columns(FieldName)
            dtGLPost.PrimaryKey = keys
            ' Strips the "formula_" prefix so the code below can use plain names; for example
            ' "formula_tsinvoices" becomes "tsinvoices".
            For i = 0 To dtGLPost.Columns.Count - 1
                dtGLPost.Columns(i).ColumnName = dtGLPost.Columns(i).ColumnName.Replace("formula_", "")

            Next


            ' The text dates are converted to DateTime here, then written as dd/MMM/yyyy inside #
            ' delimiters, the Access date-literal form used by both queries.
            reconDate = fromReconDate
            fromDateString = reconDate.ToString("dd/MMM/yyyy")
            reconDate = toReconDate
            toDateString = reconDate.ToString("dd/MMM/yyyy")
            strSQL = "Select pbstrans.uid,pbstrans.duedate,pbstrans.id,pbstrans.trntype,pbstrans.total,pbstrans.internal,pbstrans.received"
            strSQL = strSQL & ",pbstrans.reference,pbstrans.enteredfrom,pbstrans.pmtmethod"
            strSQL = strSQL & " from (pbs.pbstrans left join pbs.Customer on pbstrans.custcode=customer.custcode)"
            ' Only customer invoices (IE), receipts (CR) and journals (JN) in the inclusive
            ' due-date range are fetched.
            strSQL = strSQL & " where pbstrans.DueDate >= #" & fromDateString & "# and pbstrans.DueDate <= #" & toDateString & "#"
            strSQL = strSQL & " and (pbstrans.trntype='IE'  or pbstrans.trntype = 'CR' or pbstrans.trntype = 'JN' )"
            strSQL = strSQL & " order by pbstrans.uid"

            If serverIP = "" Then
                dtTrans = NetObj.GetPBSData(strSQL, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                qryStr = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation &
                     "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtTrans = NetObj.GetServerData(serverIP, qryStr).Tables(0)
            End If


            For i = 0 To dtTrans.Rows.Count - 1
                ' Reports at rows 0, 100, 200 and so on, so long scans show progress without an
                ' event for every row.
                If i Mod 100 = 0 Then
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

                transdueDate = dtTrans.Rows(i)("DueDate")
                If IsDate(transdueDate) Then
                    rowGLpost = dtGLPost.Rows.Find(transdueDate)
                    ' A due date with no row yet gets a new row. Its totals start as DBNull, and
                    ' Val(x & "") treats those as 0.
                    If IsNothing(rowGLpost) Then
                        'adding the record if the due date does not exist
                        rowGLpost = dtGLPost.NewRow
                        rowGLpost("pbstransduedate") = transdueDate
                        dtGLPost.Rows.Add(rowGLpost)
                        rowGLpost = dtGLPost.Rows.Find(transdueDate)
                    End If

                    ' Option Compare Text makes these string tests case-insensitive. Internal
                    ' invoices are left out of the invoice total.
                    If dtTrans.Rows(i)("trntype") = "IE" And dtTrans.Rows(i)("internal") = False Then
                        rowGLpost("tsinvoices") = Val(rowGLpost("tsinvoices") & "") + Val(dtTrans.Rows(i)("total") & "")
                    End If
                    If dtTrans.Rows(i)("trntype") = "CR" And dtTrans.Rows(i)("internal") = False Then
                        If Trim(dtTrans.Rows(i)("Reference") & "") <> "Cash Out" _
                                And Trim(dtTrans.Rows(i)("Reference") & "") <> "CashChq" _
                                And Trim(dtTrans.Rows(i)("Reference") & "") <> "CashEftPos" Then
                            ' The empty Then branch skips a POS receipt only when DepositCtrl and
                            ' CustCtrl differ. For example, with DepositCtrl "1200" and CustCtrl
                            ' "1100" a POS receipt is ignored, but with both "1100" it is added.
                            If Trim(dtTrans.Rows(i)("Enteredfrom") & "") = "POS" _
                            And Trim(dtGLInfo.Rows(0)("DepositCtrl") & "") <> Trim(dtGLInfo.Rows(0)("CustCtrl") & "") Then
                            Else
                                rowGLpost("tsreceipts") = Val(rowGLpost("tsreceipts") & "") + Val(dtTrans.Rows(i)("received") & "")
                            End If
                        End If
                    End If
                    ' An invoice also counts as a receipt when its PmtMethod is not 9 and it was
                    ' not entered from CR. The internal flag is not checked here, so an internal
                    ' invoice can add to receipts even though it was left out of invoices.
                    If Trim(dtTrans.Rows(i)("trntype") & "") = "IE" _
                    And Val(dtTrans.Rows(i)("PmtMethod") & "") <> 9 _
                    And Trim(dtTrans.Rows(i)("Enteredfrom") & "") <> "CR" Then
                        rowGLpost("tsreceipts") = Val(rowGLpost("tsreceipts") & "") + Val(dtTrans.Rows(i)("total") & "")
                    End If


                    ' Journals are summed by their signed total, with no internal or reference
                    ' filter.
                    If dtTrans.Rows(i)("Trntype") = "JN" Then
                        rowGLpost("tsjournals") = Val(rowGLpost("tsjournals") & "") + Val(dtTrans.Rows(i)("total") & "")
                    End If
                End If
            Next

            '=================GL balance ====================================
            strSQL = "Select * from GLtrn where GLCode = '" & Trim(dtGLInfo.Rows(0)("CustCtrl") & "").Replace("'", "''") & "'"
            ' The same date range is applied to the GL transactions of the customer control
            ' account. The result reuses dtTrans, so the earlier transaction rows are no longer
            ' available after this query.
            strSQL = strSQL & " and DueDate >=#" & fromDateString & "# And DueDate <=#" & toDateString & "#"
            If serverIP = "" Then
                dtTrans = NetObj.GetPBSData(strSQL, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                qryStr = "f=getpbsdatadx&sql=" & strSQL & "&lcn=" & dbLocation &
                    "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtTrans = NetObj.GetServerData(serverIP, qryStr).Tables(0)
            End If

            For i = 0 To dtTrans.Rows.Count - 1
                If i Mod 100 = 0 Then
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

                ' GL rows are merged into the same per-date rows, so a date found in only one
                ' source still gets a row with the other side's totals at 0.
                acctDueDate = dtTrans.Rows(i)("DueDate")
                If IsDate(acctDueDate) Then
                    rowGLpost = dtGLPost.Rows.Find(acctDueDate)
                    If IsNothing(rowGLpost) Then
                        'adding the record if the due date does not exist
                        rowGLpost = dtGLPost.NewRow
                        rowGLpost("pbstransduedate") = acctDueDate
                        dtGLPost.Rows.Add(rowGLpost)
                        rowGLpost = dtGLPost.Rows.Find(acctDueDate)
                    End If

                    ' Reference is compared without trimming, so a trailing space stops a match.
                    ' Only the debit side is counted as invoices.
                    If (dtTrans.Rows(i)("Reference") & "") = "Daily Sales" _
                   Or (dtTrans.Rows(i)("Reference") & "") = "Daily Transfers" Then
                        rowGLpost("GLInvoices") = Val(rowGLpost("GLInvoices") & "") + Val(dtTrans.Rows(i)("Debit") & "")
                    End If
                    If (dtTrans.Rows(i)("Reference") & "") = "Daily Jrnls" Then
                        rowGLpost("GLJournals") = Val(rowGLpost("GLJournals") & "") + Val(dtTrans.Rows(i)("Debit") & "") - Val(dtTrans.Rows(i)("Credit") & "")
                    End If
                    ' Receipts are stored as credit minus debit, so a credit of 300 adds 300 to
                    ' GLReceipts.
                    If Trim(dtTrans.Rows(i)("Trntype") & "") = "CR" Then
                        rowGLpost("GLReceipts") = Val(rowGLpost("GLReceipts") & "") - Val(dtTrans.Rows(i)("Debit") & "") + Val(dtTrans.Rows(i)("Credit") & "")
                    End If
                    ' GJ rows whose reference starts with "Daily" are skipped. This keeps a "Daily
                    ' Jrnls" GJ row from being counted both here and in the Daily Jrnls test
                    ' above.
                    If Trim(dtTrans.Rows(i)("Trntype") & "") = "GJ" And Left((dtTrans.Rows(i)("Reference") & ""), 5) <> "Daily" Then
                        rowGLpost("GLJournals") = Val(rowGLpost("GLJournals") & "") + Val(dtTrans.Rows(i)("Debit") & "") - Val(dtTrans.Rows(i)("Credit") & "")
                    End If
                End If
            Next

            For i = 0 To dtGLPost.Rows.Count - 1
                rowtotal = dtGLPost.Rows(i)
                ' Nett is invoices plus journals minus receipts. For example, tsinvoices 500,
                ' tsjournals 20 and tsreceipts 300 give tsnett 220; if glnett is 210, glvariance
                ' is 10.
                rowtotal("tsnett") = Val(rowtotal("tsinvoices") & "") + (Val(rowtotal("tsjournals") & "") - Val(rowtotal("tsreceipts") & ""))
                rowtotal("glnett") = Val(rowtotal("glinvoices") & "") + (Val(rowtotal("gljournals") & "") - Val(rowtotal("glreceipts") & ""))
                rowtotal("glvariance") = Val(rowtotal("tsnett") & "") - Val(rowtotal("glnett") & "")

            Next

            ' The key is removed and nulls allowed before the sorted copy is made. New dates were
            ' appended at the end, so the sort puts all due dates in ascending order.
            dtGLPost.PrimaryKey = Nothing
            dtGLPost.Columns(FieldName).AllowDBNull = True
            dview = New DataView
            dview.Table = dtGLPost
            dview.Sort = "pbstransduedate"
            dtGLPost = dview.ToTable
            Return dtGLPost
        Catch ex As Exception
            ' Failure is reported only through the table name, "!" plus the message. The table may
            ' already hold partly filled rows and renamed columns at that point.
            dtGLPost.TableName = "!" & ex.Message
            Return dtGLPost
        End Try
    End Function


#End Region


#End Region


End Class
