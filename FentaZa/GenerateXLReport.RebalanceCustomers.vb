Option Compare Text
Imports System.Drawing.Color
Imports FentaZa.GLOB2Module
Imports GemBox.Spreadsheet
Partial Public Class GenerateXLReport


    ''' <summary>
    ''' dtCustomer is changed in place and must already hold CustomerCustCode, the Prior columns and
    ''' the formula_ applied columns. dxDate is converted on the next line, before the Try, so a
    ''' string that cannot become a Date throws to the caller instead of being reported through
    ''' TableName.
    ''' </summary>
    Function RebalanceCustomers(ByVal dxDate As String, ByVal dbLocation As String,
                                ByVal dtCustomer As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable
        Dim dteDxDate As Date = dxDate
        Dim I As Integer
        Dim sql As String
        'This will rebalance customer at DxDate
        Dim thisCust As String = ""


        Try
            Args.Data = ""
            Args.DataFunction = "Generating Prior Balances..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            ' The key on CustomerCustCode lets Rows.Find look customers up by BillTo or CustSupp.
            ' Duplicate codes make setting the key throw, which lands in the Catch.
            Dim pk(1) As DataColumn

            pk(0) = dtCustomer.Columns("CustomerCustCode")
            dtCustomer.PrimaryKey = pk

            ' These columns are zeroed so that running the method again on the same table does not
            ' add to the earlier results.
            For I = 0 To dtCustomer.Rows.Count - 1
                dtCustomer.Rows(I).Item("CustomerPriorCurrent") = 0
                dtCustomer.Rows(I).Item("CustomerPriorThirtyDays") = 0
                dtCustomer.Rows(I).Item("CustomerPriorSixtyDays") = 0
                dtCustomer.Rows(I).Item("CustomerPriorNinetyDays") = 0
                dtCustomer.Rows(I).Item("CustomerPriorPaid") = 0
                dtCustomer.Rows(I).Item("CustomerPriorTotal") = 0
                dtCustomer.Rows(I).Item("CustomerPriorInvoiced") = 0
            Next

            'create historic balance here
            Dim dt As New DataTable
            sql = "Select id,custcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans "
            ' Only invoice-type IDs with a nonzero unpaid amount due on or before the cut-off are
            ' read. The date is written between # marks, with the month as an abbreviation.
            sql &= " where (ID like 'IE*' or ID Like 'TI*' or ID Like 'JN*') and (UnPaid is not null and Unpaid<>0) and DueDate <=#" & Format(dteDxDate, "dd/MMM/yyyy") & "#"

            ' An empty serverIP selects the local database path. Any other value sends the same
            ' SQL to that server.
            If serverIP = "" Then
                'no server so its local network
                dt = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim res As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt = NetObj.GetServerData(serverIP, res).Tables(0)
            End If

            ' Months are counted as Year*12+Month, so month gaps work across a year end. A January
            ' cut-off in year Y gives Y*12+1, and a December due date in Y-1 gives Y*12, one less,
            ' so it lands in Thirty.
            Dim CurentMonth = Year(dteDxDate) * 12 + Month(dteDxDate)
            For I = 0 To dt.Rows.Count - 1
                ' Progress is reported on rows 0, 100, 200 and so on, and only the first message
                ' has no count.
                If I Mod 100 = 0 Then
                    Args.Data = CStr(I)
                    If I = 0 Then
                        Args.DataFunction = "Scanning Invoices..."
                    Else
                        Args.DataFunction = "Scanning Invoices: " & Str(I)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                ' Rows flagged DontPost or Suspended are skipped entirely.
                If dt.Rows(I).Item("DontPost") = False And dt.Rows(I).Item("Suspended") = False Then
                    Dim invoicedate = Year(dt.Rows(I).Item("DueDate")) * 12 + Month(dt.Rows(I).Item("DueDate"))
                    ' Customers are matched on BillTo, not CustCode. Appending "" turns a DBNull
                    ' into an empty string, and invoices whose customer is not in the table are
                    ' ignored.
                    thisCust = dt.Rows(I).Item("BillTo") & ""
                    Dim r As DataRow = dtCustomer.Rows.Find(thisCust)
                    If IsNothing(r) = False Then
                        ' Ageing is by calendar month, not by day count. The query limits DueDate
                        ' to the cut-off or earlier, so exactly one of the four bucket tests
                        ' matches each row.
                        If invoicedate = CurentMonth Then
                            r.Item("CustomerPriorCurrent") = Val(r.Item("CustomerPriorCurrent") & "") + Val(dt.Rows(I).Item("UnPaid") & "")
                        End If
                        If invoicedate = CurentMonth - 1 Then
                            r.Item("CustomerPriorThirtyDays") = Val(r.Item("CustomerPriorThirtyDays") & "") + Val(dt.Rows(I).Item("UnPaid") & "")
                        End If
                        If invoicedate = CurentMonth - 2 Then
                            r.Item("CustomerPriorSixtyDays") = Val(r.Item("CustomerPriorSixtyDays") & "") + Val(dt.Rows(I).Item("UnPaid") & "")
                        End If
                        If invoicedate <= CurentMonth - 3 Then
                            r.Item("CustomerPriorNinetyDays") = Val(r.Item("CustomerPriorNinetyDays") & "") + Val(dt.Rows(I).Item("UnPaid") & "")
                        End If

                        ' The total is rebuilt from the four buckets after each invoice. Val
                        ' treats an empty value as 0.
                        r.Item("CustomerPriorTotal") = Val(r.Item("CustomerPriorCurrent") & "") + Val(r.Item("CustomerPriorThirtyDays") & "") + Val(r.Item("CustomerPriorSixtyDays") & "") + Val(r.Item("CustomerPriorNinetyDays") & "")
                    End If
                End If
            Next

            'do invoiced since here
            sql = "Select id,custcode,billto,duedate,total,dontpost,suspended from Pbstrans "
            ' Only transactions with PmtMethod '9' are read here, and only those due strictly
            ' after the cut-off.
            sql &= " where (ID like 'IE*' or ID Like 'TI*' or ID Like 'JN*') and (Total is not null and Total<>0) and PmtMethod='9' "
            sql &= " and DueDate >#" & Format(dteDxDate, "dd/MMM/yyyy") & "#"


            Dim dt3 As New DataTable
            If serverIP = "" Then
                'no server so its local network
                dt3 = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim res As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt3 = NetObj.GetServerData(serverIP, res).Tables(0)
            End If


            For I = 0 To dt3.Rows.Count - 1
                If I Mod 100 = 0 Then
                    Args.Data = CStr(I)
                    If I = 0 Then
                        Args.DataFunction = "Scanning Invoiced Since..."
                    Else
                        Args.DataFunction = "Scanning Invoiced Since: " & Str(I)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                If dt3.Rows(I).Item("DontPost") = False And dt3.Rows(I).Item("Suspended") = False Then
                    Dim invoicedate = Year(dt3.Rows(I).Item("DueDate")) * 12 + Month(dt3.Rows(I).Item("DueDate"))

                    thisCust = dt3.Rows(I).Item("BillTo") & ""
                    Dim r As DataRow = dtCustomer.Rows.Find(thisCust)
                    If IsNothing(r) = False Then
                        ' The full Total is summed whatever the month, so this column is not aged.
                        r.Item("CustomerPriorInvoiced") = Val(r.Item("CustomerPriorInvoiced") & "") + Val(dt3.Rows(I).Item("Total") & "")
                    End If
                End If
            Next

            ' Receipts are selected by TrnDate after the cut-off but are bucketed below by
            ' ApplyDate. The TrnDate ordering has no effect on the sums.
            sql = "Select * from InvPmt where Reference Like 'CR*' "
            sql &= " and TrnDate >#" & Format(dteDxDate, "dd/MMM/yyyy") & "#"
            sql &= " order by TrnDate"

            Dim dt2 As New DataTable
            Dim dt1 As New DataTable


            If serverIP = "" Then
                'no server so its local network
                dt2 = NetObj.GetPBSData(sql, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim res As String = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dt2 = NetObj.GetServerData(serverIP, res).Tables(0)
            End If

            For I = 0 To dt2.Rows.Count - 1
                If I Mod 100 = 0 Then
                    Args.Data = CStr(I)
                    If I = 0 Then
                        Args.DataFunction = "Scanning Payments..."
                    Else
                        Args.DataFunction = "Scanning Payments: " & Str(I)
                    End If
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
                ' When a receipt's ApplyDate falls in a month after the cut-off month, none of the
                ' four bucket tests match. It still reaches SinceApplied and PriorPaid.
                Dim paymentdate = Year(dt2.Rows(I).Item("ApplyDate")) * 12 + Month(dt2.Rows(I).Item("ApplyDate"))
                ' This gives the same value as the earlier calculation, because dteDxDate never
                ' changes.
                CurentMonth = Year(dteDxDate) * 12 + Month(dteDxDate)
                thisCust = dt2.Rows(I).Item("CustSupp") & ""
                Dim r2 As DataRow = dtCustomer.Rows.Find(thisCust)
                If IsNothing(r2) = False Then
                    If paymentdate = CurentMonth Then
                        r2.Item("CustomerPriorCurrent") = Val(r2.Item("CustomerPriorCurrent") & "") + Val(dt2.Rows(I).Item("Amount") & "")
                    End If
                    If paymentdate = CurentMonth - 1 Then
                        r2.Item("CustomerPriorThirtyDays") = Val(r2.Item("CustomerPriorThirtyDays") & "") + Val(dt2.Rows(I).Item("Amount") & "")
                    End If
                    If paymentdate = CurentMonth - 2 Then
                        r2.Item("CustomerPriorSixtyDays") = Val(r2.Item("CustomerPriorSixtyDays") & "") + Val(dt2.Rows(I).Item("Amount") & "")
                    End If
                    If paymentdate <= CurentMonth - 3 Then
                        r2.Item("CustomerPriorNinetyDays") = Val(r2.Item("CustomerPriorNinetyDays") & "") + Val(dt2.Rows(I).Item("Amount") & "")
                    End If
                    ' Applied amounts are split by ApplyDate month. A month up to and including
                    ' the cut-off month counts as prior, and a later month counts as since.
                    If paymentdate <= CurentMonth Then
                        r2.Item("formula_CustomerPriorApplied") = Val(r2.Item("formula_CustomerPriorApplied") & "") + Val(dt2.Rows(I).Item("Amount") & "")
                    Else
                        r2.Item("formula_CustomerSinceApplied") = Val(r2.Item("formula_CustomerSinceApplied") & "") + Val(dt2.Rows(I).Item("Amount") & "")
                    End If
                    r2.Item("CustomerPriorPaid") = Val(r2.Item("CustomerPriorPaid") & "") + Val(dt2.Rows(I).Item("Amount") & "")

                    ' The total is rebuilt so that it stays equal to the sum of the four buckets
                    ' after receipts are added.
                    r2.Item("CustomerPriorTotal") = Val(r2.Item("CustomerPriorCurrent") & "") + Val(r2.Item("CustomerPriorThirtyDays") & "") + Val(r2.Item("CustomerPriorSixtyDays") & "") + Val(r2.Item("CustomerPriorNinetyDays") & "")
                End If
            Next
            ' The key is removed and nulls are allowed again so the caller can go on adding or
            ' editing rows without those constraints.
            dtCustomer.PrimaryKey = Nothing
            dtCustomer.Columns("customercustcode").AllowDBNull = True
            RebalanceCustomers = dtCustomer
        Catch ex As Exception
            ' The error is signalled by a table name starting with "!", so callers must check
            ' TableName. Columns already updated before the failure keep their partial values.
            dtCustomer.TableName = "!" & ex.Message
            RebalanceCustomers = dtCustomer
        End Try

        Exit Function


    End Function
End Class
