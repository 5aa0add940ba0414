Option Compare Text

Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports GemBox.Spreadsheet
Imports System.Math
Imports System.Web
Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Expects dxDate to be parseable by CDate, and dtSupplier to hold unique, non-null
    ''' SupplierSuppCode values plus the bucket, paid, total, invoiced and applied columns used
    ''' below. Failures do not throw to the caller, so callers must check the returned table's name.
    ''' </summary>
    Public Function RebalanceSuppliers(ByVal dxDate As String, ByVal dbLocation As String, _
                                       ByVal dtSupplier As DataTable, ByVal formName As String, _
                                       ByVal serverIP As String) As DataTable

        Dim newleapsingle As DateTime = CDate(dxDate)
        Dim ctr As Integer = 0
        Dim suppNameStr As String = ""
        Dim entryTotalMonths As Integer
        Dim dvProjectView As DataTable
        Dim workDT As DataTable
        Dim primaryKeyColumn() As DataColumn
        Dim entryMonths As Integer
        Dim dxr As DataRow
        Dim dx As DataRow

        Try

            Args.Data = ""
            Args.DataFunction = "Generating Prior Balances..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            ' The key lets Rows.Find look suppliers up by code; setting it fails into the catch if
            ' codes repeat or are null.
            primaryKeyColumn = New DataColumn(1) {}
            primaryKeyColumn(0) = dtSupplier.Columns("SupplierSuppCode")
            dtSupplier.PrimaryKey = primaryKeyColumn

            ' The bucket, paid, total and invoiced columns are set to zero here; the applied
            ' columns are accumulated onto whatever they already hold.
            For ctr = 0 To dtSupplier.Rows.Count - 1

                dtSupplier.Rows(ctr)("SupplierPriorCurrent") = 0
                dtSupplier.Rows(ctr)("SupplierPriorThirtyDays") = 0
                dtSupplier.Rows(ctr)("SupplierPriorSixtyDays") = 0
                dtSupplier.Rows(ctr)("SupplierPriorNinetyDays") = 0
                dtSupplier.Rows(ctr)("SupplierPriorPaid") = 0
                dtSupplier.Rows(ctr)("SupplierPriorTotal") = 0
                dtSupplier.Rows(ctr)("SupplierPriorInvoiced") = 0

            Next

            workDT = New DataTable
            Dim sqlStr As String
            sqlStr = "Select id,suppcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans where (ID like 'GI*' ) "
            ' In Jet syntax, * is the wildcard and #...# delimits a date, so this picks IDs
            ' starting with GI that have a nonzero unpaid amount and are due on or before the
            ' as-of date.
            sqlStr = sqlStr & "and (UnPaid is not null and Unpaid<>0) and DueDate <=#" & Format(newleapsingle, "dd/MMM/yyyy") & "#"
            ' An empty serverIP reads the database at dbLocation directly; otherwise the same SQL
            ' is sent to the server inside a query string. Either way only the first table of the
            ' returned set is used.
            If serverIP = "" Then
                workDT = NetObj.GetPBSData(sqlStr, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim vceStr As String
                vceStr = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                workDT = NetObj.GetServerData(serverIP, vceStr).Tables(0)
            End If

            ' Months are counted as year*12+month so that consecutive months differ by one across
            ' a year end: December of year Y gives Y*12+12 and the next January gives Y*12+13.
            entryTotalMonths = (Year(newleapsingle) * 12) + Month(newleapsingle)

            For ctr = 0 To workDT.Rows.Count - 1
                ' Progress is reported at rows 0, 100, 200 and so on; Str puts a leading space
                ' before the count.
                If ctr Mod 100 = 0 Then
                    Args.Data = ctr
                    If ctr = 0 Then
                        Args.DataFunction = "Scanning Invoices..."
                    Else
                        Args.DataFunction = "Scanning Invoices: " & Str(ctr)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' Rows flagged DontPost or Suspended are skipped entirely.
                If workDT.Rows(ctr)("DontPost") = False And _
                   workDT.Rows(ctr)("Suspended") = False Then
                    entryMonths = (Year(CDate(workDT.Rows(ctr)("DueDate"))) * 12) + Month(CDate(workDT.Rows(ctr)("DueDate")))
                    suppNameStr = workDT.Rows(ctr)("BillTo") & ""
                    ' BillTo is looked up against the supplier code key; an invoice whose BillTo
                    ' matches no supplier is ignored.
                    dxr = dtSupplier.Rows.Find(suppNameStr)
                    ' With an as-of index of 100, an invoice due in month 100 goes to current, 99
                    ' to thirty, 98 to sixty, and 97 or earlier to ninety. Because the query keeps
                    ' only dues on or before the date, each unpaid amount lands in exactly one
                    ' bucket.
                    If Not IsNothing(dxr) Then
                        'current
                        If entryMonths = entryTotalMonths Then
                            dxr("SupplierPriorCurrent") = Val(dxr("SupplierPriorCurrent") & "") + Val(workDT.Rows(ctr)("UnPaid") & "")
                        End If
                        '30 days
                        If entryMonths = (entryTotalMonths - 1) Then
                            dxr("SupplierPriorThirtyDays") = Val(dxr("SupplierPriorThirtyDays") & "") + Val(workDT.Rows(ctr)("UnPaid") & "")
                        End If
                        '60 days
                        If entryMonths = (entryTotalMonths - 2) Then
                            dxr("SupplierPriorSixtyDays") = Val(dxr("SupplierPriorSixtyDays") & "") + Val(workDT.Rows(ctr)("UnPaid") & "")
                        End If
                        '90 days
                        If entryMonths <= (entryTotalMonths - 3) Then
                            dxr("SupplierPriorNinetyDays") = Val(dxr("SupplierPriorNinetyDays") & "") + Val(workDT.Rows(ctr)("UnPaid") & "")
                        End If
                        ' The total is rebuilt from the four age buckets after every row, so it
                        ' never includes the invoiced, paid or applied columns.
                        dxr("SupplierPriorTotal") = Val(dxr("SupplierPriorCurrent") & "") + _
                                                    Val(dxr("SupplierPriorThirtyDays") & "") + _
                                                    Val(dxr("SupplierPriorSixtyDays") & "") + _
                                                    Val(dxr("SupplierPriorNinetyDays") & "")
                    End If

                End If
            Next

            ' In the second pass, invoices due after the as-of date with a non-null Total are read
            ' whether paid or not. Their full Total is added to SupplierPriorInvoiced with no
            ' ageing.
            sqlStr = "Select id,suppcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans where ID like 'GI*' and Total is not null "
            sqlStr = sqlStr & " and DueDate >#" & Format(newleapsingle, "dd/MMM/yyyy") & "#"
            workDT = New DataTable
            If serverIP = "" Then
                workDT = NetObj.GetPBSData(sqlStr, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim vceStr As String
                vceStr = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                workDT = NetObj.GetServerData(serverIP, vceStr).Tables(0)
            End If

            For ctr = 0 To workDT.Rows.Count - 1
                If ctr Mod 100 = 0 Then
                    Args.Data = ctr
                    If ctr = 0 Then
                        Args.DataFunction = "Scanning Invoiced Since..."
                    Else
                        Args.DataFunction = "Scanning Invoiced Since: " & Str(ctr)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                If workDT.Rows(ctr)("DontPost") = False And _
                   workDT.Rows(ctr)("Suspended") = False Then

                    entryMonths = (Year(CDate(workDT.Rows(ctr)("DueDate"))) * 12) + Month(CDate(workDT.Rows(ctr)("DueDate")))
                    suppNameStr = workDT.Rows(ctr)("BillTo") & ""
                    dxr = dtSupplier.Rows.Find(suppNameStr)
                    If Not IsNothing(dxr) Then
                        dxr("SupplierPriorInvoiced") = Val(dxr("SupplierPriorInvoiced") & "") + Val(workDT.Rows(ctr)("Total") & "")
                    End If
                End If
            Next
            '*****************************************
            '*READ PAYMENTS
            '*****************************************
            sqlStr = "Select * from InvPmt where Reference Like 'SP*' "
            ' Payments are chosen by TrnDate after the as-of date but bucketed below by ApplyDate,
            ' so a payment dated later can still be applied to an earlier month. The TrnDate
            ' ordering does not change any of the sums.
            sqlStr = sqlStr & " and TrnDate >#" & Format(newleapsingle, "dd/MMM/yyyy") & "#"
            sqlStr = sqlStr & " order by TrnDate"
            workDT = New DataTable
            dvProjectView = New DataTable

            If serverIP = "" Then
                workDT = NetObj.GetPBSData(sqlStr, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim vceStr As String
                vceStr = "f=getpbsdatadx&sql=" & sqlStr & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                workDT = NetObj.GetServerData(serverIP, vceStr).Tables(0)
            End If

            For ctr = 0 To workDT.Rows.Count - 1
                If ctr Mod 100 = 0 Then
                    Args.Data = ctr
                    If ctr = 0 Then
                        Args.DataFunction = "Scanning Payments..."
                    Else
                        Args.DataFunction = "Scanning Payments :" & Str(ctr)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' ApplyDate drives the ageing here, using the same month index as the invoices.
                entryMonths = (Year(CDate(workDT.Rows(ctr)("ApplyDate"))) * 12) + Month(CDate(workDT.Rows(ctr)("ApplyDate")))
                entryTotalMonths = (Year(newleapsingle) * 12) + Month(newleapsingle)
                suppNameStr = workDT.Rows(ctr)("CustSupp") & ""
                dx = dtSupplier.Rows.Find(suppNameStr)
                ' Amount is added with its stored sign into the matching age bucket. An apply
                ' month after the as-of month matches no bucket and reaches only the since-applied
                ' and paid columns.
                If Not IsNothing(dx) Then
                    'current
                    If entryMonths = entryTotalMonths Then
                        dx("SupplierPriorCurrent") = Val(dx("SupplierPriorCurrent") & "") + Val(workDT.Rows(ctr)("Amount") & "")
                    End If
                    '30 days
                    If entryMonths = (entryTotalMonths - 1) Then
                        dx("SupplierPriorThirtyDays") = Val(dx("SupplierPriorThirtyDays") & "") + Val(workDT.Rows(ctr)("Amount") & "")
                    End If
                    '60 days
                    If entryMonths = (entryTotalMonths - 2) Then
                        dx("SupplierPriorSixtyDays") = Val(dx("SupplierPriorSixtyDays") & "") + Val(workDT.Rows(ctr)("Amount") & "")
                    End If
                    '90 days
                    If entryMonths <= (entryTotalMonths - 3) Then
                        dx("SupplierPriorNinetyDays") = Val(dx("SupplierPriorNinetyDays") & "") + Val(workDT.Rows(ctr)("Amount") & "")
                    End If
                    ' Apply months up to and including the as-of month count as prior-applied and
                    ' later ones as since-applied, while every matched payment also adds to
                    ' SupplierPriorPaid.
                    If entryMonths <= entryTotalMonths Then
                        dx("formula_SupplierPriorApplied") = Val(dx("formula_SupplierPriorApplied") & "") + Val(workDT.Rows(ctr)("Amount") & "")
                    Else
                        dx("formula_SupplierSinceApplied") = Val(dx("formula_SupplierSinceApplied") & "") + Val(workDT.Rows(ctr)("Amount") & "")
                    End If
                    dx("SupplierPriorPaid") = Val(dx("SupplierPriorPaid") & "") + Val(workDT.Rows(ctr)("Amount") & "")

                    ' As in the first pass, the total covers only the four buckets, so payments
                    ' reach it only through them.
                    dx("SupplierPriorTotal") = Val(dx("SupplierPriorCurrent") & "") + _
                                                Val(dx("SupplierPriorThirtyDays") & "") + _
                                                Val(dx("SupplierPriorSixtyDays") & "") + _
                                                Val(dx("SupplierPriorNinetyDays") & "")
                Else
                    ctr = ctr
                End If
            Next

            ' Dropping the key removes the uniqueness constraint. AllowDBNull is reset because
            ' setting a primary key forced it off, which leaves the caller free to add or edit
            ' rows.
            dtSupplier.PrimaryKey = Nothing
            dtSupplier.Columns("suppliersuppcode").AllowDBNull = True

            Return dtSupplier

        Catch ex As Exception
            ' The leading ! marks the returned table as failed. Its rows keep any partial updates,
            ' and the primary key may still be set.
            dtSupplier.TableName = "!" & ex.Message
            Return dtSupplier
        End Try
    End Function


End Class
