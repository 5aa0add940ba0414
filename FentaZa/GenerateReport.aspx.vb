Option Compare Text
Imports System.Math
Imports System.Data.SqlClient
Partial Public Class GenerateReport


    Function ulCase(ByVal s) As String
        Dim i As Integer, bp As Boolean

        bp = False
        ' LCase gives a lower-case copy of the untyped argument, so each character can then be
        ' raised one at a time with the Mid$ statement, which overwrites characters in place.
        s = LCase(s)
        For i = 1 To Len(s)
            If i = 1 Then
                Mid$(s, i, 1) = UCase$(Mid$(s, i, 1))
            Else
                ' bp turns on at ": " or "/" and stays on, raising every later letter, until a
                ' space not directly after a colon; e.g. "a: bc de" becomes "A: BC De" and "n/a x"
                ' becomes "N/A X".
                If Mid$(s, i, 2) = ": " Or Mid$(s, i, 1) = "/" Then
                    bp = True
                End If
                If Mid$(s, i, 1) = " " And Mid$(s, i - 1, 1) <> ":" Then
                    bp = False
                End If
                ' Letters after a space or a full stop are always raised, so every word and every
                ' initial starts with a capital.
                If Mid$(s, i - 1, 1) = " " Or Mid$(s, i - 1, 1) = "." Or bp = True Then
                    Mid$(s, i, 1) = UCase$(Mid$(s, i, 1))
                End If
                ' The i > 2 guard keeps i - 2 at 1 or above, and Option Compare Text lets "Mc"
                ' match the lower-cased "mc", so "mcdonald" becomes "McDonald".
                If i > 2 Then
                    If Mid$(s, i - 2, 2) = "Mc" Then
                        Mid$(s, i, 1) = UCase$(Mid$(s, i, 1))
                    End If
                End If
            End If
        Next i
        ' Only captions containing "date from", in any case, lose every "#" character.
        If InStr(LCase(s), "date from", CompareMethod.Text) > 0 Then
            s = s.replace("#", "")
        End If
        Return s
    End Function
    ''' <summary>
    ''' Reads stock transactions dated after dxDate, zeroes four forward columns on each product,
    ''' then adds each transaction's quantity and value to the matching product row. dtProduct is
    ''' changed in place and returned; on error its TableName is set to "!" plus the message, so
    ''' callers must check the name.
    ''' </summary>
    Public Function RebalanceProducts(ByVal dxDate As String, ByVal dbLocation As String, ByVal dtProduct As DataTable) As DataTable

        Dim i As Integer
        Dim parts As DataTable = New DataTable
        ' CDate runs before the Try, so a date string that cannot be read throws to the caller
        ' instead of being reported through TableName.
        Dim dtTo As Date = CDate(dxDate)

        Try
            Dim cmd As String

            cmd = "Select id, trntype, part, reference,supp,cost,price,nett from stktrans"
            ' The date goes into the query as a #...# literal with the month as a name, and the
            ' strict ">" leaves out movements on dxDate itself.
            cmd = cmd & " where DueDate >#" & Format(dtTo, "dd/MMM/yyyy") & "#"
            cmd &= " order by Part"
            parts = NetObj.GetPBSData(cmd, "stktrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            Dim pKey(1) As DataColumn
            pKey(0) = dtProduct.Columns("Part")
            ' The key on Part lets Rows.Find look up products; duplicate Part values make this
            ' throw, which the Catch reports.
            dtProduct.PrimaryKey = pKey
            Dim Part As String
            Dim dtRow As DataRow
            ' Zeroing first means a repeated call replaces the forward totals instead of adding to
            ' them.
            For i = 0 To dtProduct.Rows.Count - 1
                dtProduct.Rows(i)("fwdieqty") = 0
                dtProduct.Rows(i)("fwdieval") = 0

                dtProduct.Rows(i)("fwdgiqty") = 0
                dtProduct.Rows(i)("fwdgival") = 0

            Next

            For i = 0 To parts.Rows.Count - 1

                Part = Trim(parts.Rows(i)("part") & "")

                ' Transactions with a blank part are skipped, as are parts with no product row,
                ' found through Find returning Nothing.
                If Part > "" Then

                    dtRow = dtProduct.Rows.Find(Part)
                    If Not IsNothing(dtRow) Then
                        ' handle Ins
                        If parts.Rows(i)("Trntype") = "IE" Or parts.Rows(i)("Trntype") = "TI" Or parts.Rows(i)("Trntype") = "CC" Then
                            ' Val of an empty string is 0, so null columns add nothing; e.g. supp
                            ' 5 at cost 2.5 adds 5 to fwdieqty and 12.5 to fwdieval.
                            dtRow("fwdieqty") = Val(dtRow("fwdieqty") & "") + Val((parts.Rows(i)("supp") & ""))
                            dtRow("fwdieval") = Val(dtRow("fwdieval") & "") + Val((parts.Rows(i)("supp") & "")) * Val((parts.Rows(i)("cost") & ""))
                        End If

                        'handle GI  Dispatch
                        If parts.Rows(i)("Trntype") = "GI" Then
                            dtRow("fwdgiqty") = Val(dtRow("fwdgiqty") & "") + Val((parts.Rows(i)("supp") & ""))
                            ' Dispatches are valued at selling price, not cost.
                            dtRow("fwdgival") = Val(dtRow("fwdgival") & "") + Val((parts.Rows(i)("supp") & "")) * Val((parts.Rows(i)("price") & ""))
                        End If

                        'handle Siv SalesReturns
                        If parts.Rows(i)("Trntype") = "ST" Then
                            dtRow("fwdgiqty") = Val(dtRow("fwdgiqty") & "") + Val((parts.Rows(i)("supp") & ""))
                            ' ST rows go into the same columns as GI, but nett is added as the
                            ' value itself rather than multiplied by supp.
                            dtRow("fwdgival") = Val(dtRow("fwdgival") & "") + Val((parts.Rows(i)("nett") & ""))

                        End If
                    End If
                End If

            Next

            Return dtProduct

        Catch ex As Exception

            dtProduct.TableName = "!" & ex.Message
            Return dtProduct
        End Try
    End Function
    ''' <summary>
    ''' Buckets each customer's unpaid invoices and journals due by dxDate into month-based ageing
    ''' columns, then adds back payments dated after dxDate but applied on or before it, so the
    ''' columns show what was owed on that date. Rows are updated in place; errors are reported
    ''' through TableName as in RebalanceProducts.
    ''' </summary>
    Public Function RebalanceCustomers(ByVal dxDate As String, ByVal dbLocation As String, ByVal dtCustomer As DataTable) As DataTable
        Dim dtTo As Date = CDate(dxDate)
        Try
            Dim i As Integer
            Dim Toyear As Integer
            Dim cmd As String
            Dim dtRow As DataRow
            Dim Custcode As String
            For i = 0 To dtCustomer.Rows.Count - 1
                dtCustomer.Rows(i)("PriorCurrent") = 0
                dtCustomer.Rows(i)("PriorThirtyDays") = 0
                dtCustomer.Rows(i)("PriorSixtyDays") = 0
                dtCustomer.Rows(i)("PriorNinetyDays") = 0
                dtCustomer.Rows(i)("PriorPaid") = 0
                dtCustomer.Rows(i)("PriorTotal") = 0
            Next
            Dim pKey(1) As DataColumn
            pKey(0) = dtCustomer.Columns("CustCode")
            ' Rows are found by CustCode, but invoices are matched on BillTo and payments on
            ' CustSupp.
            dtCustomer.PrimaryKey = pKey

            Dim dtPbsTrans As DataTable = New DataTable
            cmd = "Select id,custcode,billto,duedate,total,paid,unpaid,dontpost,suspended from Pbstrans "
            ' The "*" wildcard picks IDs starting with IE, TI or JN, and only rows with a non-zero
            ' UnPaid are fetched.
            cmd = cmd & " where (ID like 'IE*' or ID Like 'TI*' or ID Like 'JN*') and (UnPaid is not null and Unpaid<>0) and DueDate <=#" & Format(dtTo, "dd/MMM/yyyy") & "#"
            dtPbsTrans = NetObj.GetPBSData(cmd, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            ' Dates become a month count, year × 12 + month, so ageing is by calendar month: with
            ' dxDate 1 March, a 28 February due date is one month back and lands in
            ' PriorThirtyDays.
            Dim StartDate As Integer = (Year(dtTo) * 12) + Month(dtTo)

            For i = 0 To dtPbsTrans.Rows.Count - 1
                ' Rows flagged DontPost or Suspended are left out of the ageing.
                If dtPbsTrans.Rows(i)("DontPost") = False And dtPbsTrans.Rows(i)("Suspended") = False Then
                    'add into datatable
                    Toyear = (Year(CDate(dtPbsTrans.Rows(i)("DueDate"))) * 12) + Month(CDate(dtPbsTrans.Rows(i)("DueDate")))
                    Custcode = (dtPbsTrans.Rows(i)("BillTo") & "")
                    dtRow = dtCustomer.Rows.Find(Custcode)
                    If Not IsNothing(dtRow) Then
                        ' Due dates are never after dxDate, so exactly one of these four tests
                        ' matches, and anything three or more months back goes to PriorNinetyDays.
                        If Toyear = StartDate Then
                            dtRow("PriorCurrent") = Val(dtRow("PriorCurrent") & "") + Val(dtPbsTrans.Rows(i)("UnPaid") & "")
                        End If
                        If Toyear = StartDate - 1 Then
                            dtRow("PriorThirtyDays") = Val(dtRow("PriorThirtyDays") & "") + Val(dtPbsTrans.Rows(i)("UnPaid") & "")
                        End If
                        If Toyear = StartDate - 2 Then
                            dtRow("PriorSixtyDays") = Val(dtRow("PriorSixtyDays") & "") + Val(dtPbsTrans.Rows(i)("UnPaid") & "")
                        End If
                        If Toyear <= StartDate - 3 Then
                            dtRow("PriorNinetyDays") = Val(dtRow("PriorNinetyDays") & "") + Val(dtPbsTrans.Rows(i)("UnPaid") & "")
                        End If
                        ' PriorTotal is rebuilt from the four buckets after each addition rather
                        ' than incremented.
                        dtRow("PriorTotal") = Val(dtRow("PriorCurrent") & "") + Val(dtRow("PriorThirtyDays") & "") + Val(dtRow("PriorSixtyDays") & "") + Val(dtRow("PriorNinetyDays") & "")

                    End If
                End If
            Next

            ' Only CR references count, with TrnDate after dxDate and ApplyDate on or before it.
            cmd = "Select * from InvPmt where Reference Like 'CR*' "
            cmd = cmd & " and (TrnDate >#" & Format(dtTo, "dd/MMM/yyyy") & "#"
            cmd = cmd & " and ApplyDate <=#" & Format(dtTo, "dd/MMM/yyyy") & "#)"
            cmd &= " order by TrnDate"
            Dim dtMatchedPmt As DataTable = New DataTable
            Dim dtPmt As DataTable = New DataTable
            dtPmt = NetObj.GetPBSData(cmd, "invpmt", dbLocation, "", 0, False, "", "", False, "").Tables(0)

            For i = 0 To dtPmt.Rows.Count - 1

                ' Each payment is aged by its ApplyDate, using the same month count as the
                ' invoices.
                Toyear = (Year(CDate(dtPmt.Rows(i)("ApplyDate"))) * 12) + Month(CDate(dtPmt.Rows(i)("ApplyDate")))
                StartDate = (Year(dtTo) * 12) + Month(dtTo)
                Custcode = (dtPmt.Rows(i)("CustSupp") & "")
                dtRow = dtCustomer.Rows.Find(Custcode)
                If Not IsNothing(dtRow) Then

                    If Toyear = StartDate Then
                        dtRow("PriorCurrent") = Val(dtRow("PriorCurrent") & "") + Val(dtPmt.Rows(i)("Amount") & "")
                    End If
                    If Toyear = StartDate - 1 Then
                        dtRow("PriorThirtyDays") = Val(dtRow("PriorThirtyDays") & "") + Val(dtPmt.Rows(i)("Amount") & "")
                    End If
                    If Toyear = StartDate - 2 Then
                        dtRow("PriorSixtyDays") = Val(dtRow("PriorSixtyDays") & "") + Val(dtPmt.Rows(i)("Amount") & "")
                    End If
                    If Toyear <= StartDate - 3 Then
                        dtRow("PriorNinetyDays") = Val(dtRow("PriorNinetyDays") & "") + Val(dtPmt.Rows(i)("Amount") & "")
                    End If
                    ' PriorPaid keeps a separate sum of these amounts, which are also already
                    ' inside the buckets and PriorTotal.
                    dtRow("PriorPaid") = Val(dtRow("PriorPaid") & "") + Val(dtPmt.Rows(i)("Amount") & "")
                    dtRow("PriorTotal") = Val(dtRow("PriorCurrent") & "") + Val(dtRow("PriorThirtyDays") & "") + Val(dtRow("PriorSixtyDays") & "") + Val(dtRow("PriorNinetyDays") & "")

                End If
            Next

            Return dtCustomer

        Catch ex As Exception

            ' The "!" prefix on TableName is the only failure signal; the table comes back with
            ' whatever totals were built before the error.
            dtCustomer.TableName = "!" & ex.Message
            Return dtCustomer
        End Try
    End Function

End Class
