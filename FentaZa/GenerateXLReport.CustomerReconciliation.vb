Option Compare Text

Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport

   ''' <summary>
   ''' Fills the caller's dtCustomer with per-key totals and returns that same table. In summary
   ''' mode the key column is the grouping field with its dots removed, so dtCustomer must already
   ''' hold that column plus every total column written below. On any exception the table is still
   ''' returned, with its TableName set to "!" followed by the message, so callers must check the
   ''' name.
   ''' </summary>
   Public Function CustomerReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal dbLocation As String, ByVal dtCustomer As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable

      Dim dtTransactions As New DataTable
      Args.Data = ""
      Args.DataFunction = "Generating Report..."
      Args.DataDuration = 0
      Args.DataSuccess = True
      Args.FormName = formName
      ' Announces the start of the report before any data is read.
      RaiseEvent Report_Progress("FentaZa", Args)
      Try
         Dim i, recno As Integer
         Dim dtInfo As DataTable
         Dim dbRecord As Date
         Dim mthStartDate, sql, da As String
         Dim keyCust As String
         Dim grpid As Double
         Dim recid As Integer
         Dim custData As String
         Dim tCustfld As String

         ' Only the first Info row is used, and its PbsDate fixes the reporting month.
         sql = "Select Name, PbsDate from Info"
         ' An empty serverIP reads the local database directly. Otherwise the same SQL is passed
         ' to the server inside a query string.
         If serverIP = "" Then
            dtInfo = NetObj.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
         Else
            da = "f=getpbsdatadx&sql=" + sql + "&lcn=" + dbLocation + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
            dtInfo = NetObj.GetServerData(serverIP, da).Tables(0)
         End If
         ' With no period date nothing can be put into month buckets, so this drops into the catch
         ' below.
         If dtInfo.Rows.Count = 0 Then
            Throw New ArgumentException("Info Data Not found...")
         End If

         Dim arrKey(1) As DataColumn
         ' tCustfld names the dtCustomer column that each transaction is matched against.
         If summaryOnly = False Then ''customer pk
            tCustfld = "customercustcode"
         Else
            tCustfld = grpbyfld.Replace(".", "") ''join grouping
         End If
         Dim crow As Integer
         Dim grpbyval As String
         crow = dtCustomer.Rows.Count

         ' Normalises blank keys before the primary key is set, so empty codes share one marker
         ' value instead of failing as null keys.
         For i = 0 To crow - 1

            If xTrim(dtCustomer.Rows(i).Item(tCustfld)) = "" Then dtCustomer.Rows(i).Item(tCustfld) = Chr(31)
            ' A key that starts with a space collapses to a single space, the same mapping the
            ' transaction loop applies.
            If Asc(dtCustomer.Rows(i).Item(tCustfld) & "") = 32 Then
               dtCustomer.Rows(i).Item(tCustfld) = " "c ''blank grouping.
            End If

         Next

         ''remove formula prefix
         For i = 0 To dtCustomer.Columns.Count - 1
            ' Strips the "formula_" prefix so columns can be addressed by plain names, e.g.
            ' "formula_variance" becomes "variance".
            dtCustomer.Columns.Item(i).ColumnName = dtCustomer.Columns.Item(i).ColumnName.Replace("formula_", "")
         Next

         arrKey(0) = dtCustomer.Columns.Item(tCustfld)

         ' Rows.Find below needs this key. Two rows with the same key value make this throw, which
         ' ends in the catch.
         dtCustomer.PrimaryKey = arrKey
         grpid = 0
         ' Month start: a PbsDate on day 17 of a month becomes day 1 of the same month.
         dbRecord = CDate(Format(dtInfo.Rows(0).Item("PbsDate"), "01/MMM/yyyy"))
         mthStartDate = dbRecord.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
         Dim dtbDate As Date
         dtbDate = dtInfo.Rows(0).Item("PbsDate")
         ' Month end is one month after the start, less one day, so a 30-day month ends on day 30.
         dtbDate = DateAdd(DateInterval.Month, 1, dbRecord)
         dtbDate = DateAdd(DateInterval.Day, -1, dtbDate)
         Dim enddate As String = dtbDate.ToString("dd/MMM/yyyy")

         sql = "Select pbstrans.uid, pbstrans.duedate,pbstrans.date,pbstrans.custcode,pbstrans.billto, pbstrans.trntype, pbstrans.area, pbstrans.toarea, pbstrans.orderno, pbstrans.enteredfrom"
         sql &= " ,pbstrans.cogs, pbstrans.total,pbstrans.unpaid, pbstrans.received, pbstrans.discount, pbstrans.pmtmethod"

         If grpbyfld > "" Then
            ' Only word characters joined by dots are accepted, because the field name is placed
            ' directly into the SQL text.
            If Not Regex.IsMatch(grpbyfld, "^\w+(\.\w+)*$") Then
               Throw New ArgumentException("Invalid grouping field...")
            End If
            ' The alias drops the dots so the result column has the same name as tCustfld in
            ' dtCustomer.
            sql &= " ," & grpbyfld & " as " & grpbyfld.Replace(".", "") ''allow no dots in custdiff tables.
         End If
         sql &= " from Pbs.Pbstrans left join customer on customer.custcode = pbstrans.billto"
         ' Rows that are dated or due on or after the month start are fetched. This brings in
         ' items dated before the month but due inside or after it, which priorfwd needs.
         sql += " where (pbstrans.Date >= #" & mthStartDate & "# Or pbstrans.DueDate >= #" & mthStartDate & "#)"

         ' Below, IE, TI and JN add their total as invoice-like amounts, and CR adds received plus
         ' discount as receipts.
         sql &= " And (trntype='IE' or trntype = 'JN' or trntype = 'TI' or trntype ='CR')"

         sql &= " order by pbstrans.date"

         If serverIP = "" Then
            dtTransactions = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
         Else
            da = "f=getpbsdatadx&sql=" + sql + "&lcn=" + dbLocation + "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
            dtTransactions = NetObj.GetServerData(serverIP, da).Tables(0)
         End If

         ''go through each customer
         For i = 0 To dtTransactions.Rows.Count - 1
            ' Progress fires on rows 0, 100, 200 and so on, not on every row.
            If i Mod 100 = 0 Then
               Args.Data = i
               If i = 0 Then
                  Args.DataFunction = "Scanning Transactions..."
               Else
                  Args.DataFunction = "Scanning Transactions: " + Str(i)
               End If
               Args.DataDuration = 0
               Args.DataSuccess = True
               Args.FormName = formName
               RaiseEvent Report_Progress("FentaZa", Args)
            End If

            ''Get the transaction data...do calculations on this record
            If summaryOnly = False Then ''customer pk
               ' In customer mode the bill-to code is the key, not custcode.
               If xTrim(dtTransactions.Rows(i).Item("billto")) > "" Then
                  grpbyval = RTrim(dtTransactions.Rows(i).Item("billto") & "")
               Else
                  grpbyval = Chr(31) ''group less customer items last.
               End If
            Else
               If xTrim(dtTransactions.Rows(i).Item(tCustfld)) > "" Then
                  grpbyval = dtTransactions.Rows(i).Item(tCustfld)
               Else
                  grpbyval = Chr(31) ''group less items last.
               End If

            End If
            ' Control characters below 31, and a key starting with a space, map to a single space
            ' as the customer keys do. Chr(31) stays as the marker for no key.
            If Asc(grpbyval) < 31 Or Asc(grpbyval) = 32 Then grpbyval = " "
            If AscW(grpbyval) > 30 Then
               ''Customer PK!
               Dim dr As DataRow
               If summaryOnly = False Then ''customer pk
                  dr = dtCustomer.Rows.Find(grpbyval)

               Else
                  dr = dtCustomer.Rows.Find(grpbyval)
               End If
               ' A transaction whose key has no row in dtCustomer adds to no total.
               If Not IsNothing(dr) Then

                  If dtTransactions.Rows(i).Item("Trntype") = "IE" Or dtTransactions.Rows(i).Item("Trntype") = "TI" Or dtTransactions.Rows(i).Item("Trntype") = "JN" Then ''increments values are: credit as invoice creates receipt. 
                     ' A total of 100, dated inside the month and due after month end, adds 100 to
                     ' invgenmtd and invfwdmtd. If it were due before month start it would add to
                     ' invgenmtd and invpriormtd instead.
                     If dtTransactions.Rows(i).Item("Date") >= dbRecord And dtTransactions.Rows(i).Item("Date") <= dtbDate Then
                        dr.Item("invgenmtd") = Val(dr.Item("invgenmtd") & "") + Val(dtTransactions.Rows(i).Item("total") & "")
                     End If
                     If dtTransactions.Rows(i).Item("DueDate") >= dbRecord And dtTransactions.Rows(i).Item("DueDate") <= dtbDate Then
                        dr.Item("invdatedmtd") = Val(dr.Item("invdatedmtd") & "") + Val(dtTransactions.Rows(i).Item("total") & "")
                     End If
                     ' The prior and forward buckets need Date on or after month start, with no
                     ' upper limit on Date.
                     If dtTransactions.Rows(i).Item("Date") >= dbRecord And dtTransactions.Rows(i).Item("DueDate") < dbRecord Then
                        dr.Item("invpriormtd") = Val(dr.Item("invpriormtd") & "") + Val(dtTransactions.Rows(i).Item("total") & "")

                     End If
                     If dtTransactions.Rows(i).Item("Date") >= dbRecord And dtTransactions.Rows(i).Item("DueDate") > dtbDate Then
                        dr.Item("invfwdmtd") = Val(dr.Item("invfwdmtd") & "") + Val(dtTransactions.Rows(i).Item("total") & "")
                     End If


                  End If

                  If dtTransactions.Rows(i).Item("Trntype") = "CR" Then
                     If dtTransactions.Rows(i).Item("Date") >= dbRecord And dtTransactions.Rows(i).Item("Date") <= dtbDate Then
                        ' Receipts count received plus discount, so 95 received with a 5 discount
                        ' adds 100.
                        dr.Item("recgenmtd") = Val(dr.Item("recgenmtd") & "") + Val(dtTransactions.Rows(i).Item("received") & "") + Val(dtTransactions.Rows(i).Item("discount") & "")

                     End If

                     If dtTransactions.Rows(i).Item("DueDate") >= dbRecord And dtTransactions.Rows(i).Item("DueDate") <= dtbDate Then
                        dr.Item("recdatedmtd") = Val(dr.Item("recdatedmtd") & "") + Val(dtTransactions.Rows(i).Item("received") & "") + Val(dtTransactions.Rows(i).Item("discount") & "")
                     End If
                     If dtTransactions.Rows(i).Item("Date") >= dbRecord And dtTransactions.Rows(i).Item("DueDate") < dbRecord Then
                        dr.Item("custrcptprior") = Val(dr.Item("custrcptprior") & "") + Val(dtTransactions.Rows(i).Item("received") & "") + Val(dtTransactions.Rows(i).Item("discount") & "")

                     End If

                  End If

                  '*custdiffcs30
                  If (dtTransactions.Rows(i).Item("Trntype") = "IE" Or dtTransactions.Rows(i).Item("Trntype") = "TI") And Val(dtTransactions.Rows(i).Item("PmtMethod") & "") < 9 Then
                     ' IE or TI with a PmtMethod below 9 counts as a cash sale. A blank method
                     ' gives Val 0, so it counts too.
                     If dtTransactions.Rows(i).Item("Date") >= dbRecord And dtTransactions.Rows(i).Item("Date") <= dtbDate Then
                        dr.Item("cashsalemtd") = Val(dr.Item("cashsalemtd") & "") + Val(dtTransactions.Rows(i).Item("total") & "")

                     End If

                  End If

                  If dtTransactions.Rows(i).Item("Trntype") = "IE" Or dtTransactions.Rows(i).Item("Trntype") = "TI" Or dtTransactions.Rows(i).Item("Trntype") = "JN" Then ''variance
                     ' Dated before the month but due on or after its start: this amount carries
                     ' into the month for the variance.
                     If dtTransactions.Rows(i).Item("Date") < dbRecord And dtTransactions.Rows(i).Item("DueDate") >= dbRecord Then
                        dr.Item("priorfwd") = Val(dr.Item("priorfwd") & "") + Val(dtTransactions.Rows(i).Item("total") & "")
                     End If
                     ' Any item due after month end counts here, whatever its Date.
                     If dtTransactions.Rows(i).Item("DueDate") > dtbDate Then
                        dr.Item("fwddated") = Val(dr.Item("fwddated") & "") + Val(dtTransactions.Rows(i).Item("total") & "")

                     End If
                  End If

               End If

            Else
               Dim err As String = "dummy"
            End If

         Next i

         ''Add variance value!
         For i = 0 To dtCustomer.Rows.Count - 1
            With dtCustomer.Rows(i)
               ' Example: open balance 1000 + priorfwd 200 + invgenmtd 500 − recgenmtd 300 −
               ' cashsalemtd 100 − customertotal 1200 − fwddated 100 gives 0, the value when the
               ' movements agree with the balances.
               .Item("variance") = Val(.Item("customeropenbal") & "") + Val(.Item("priorfwd") & "") + Val(.Item("invgenmtd") & "") - Val(.Item("recgenmtd") & "") - Val(.Item("cashsalemtd") & "") - Val(.Item("customertotal") & "") - Val(.Item("fwddated") & "")

            End With

         Next

         ''sort and save.
         dtCustomer.PrimaryKey = Nothing
         ' The key column is cleared of its primary key and made nullable, so the returned table
         ' carries no key constraint.
         dtCustomer.Columns.Item(tCustfld).AllowDBNull = True
         Return dtCustomer

      Catch ex As Exception

         ' A "!" prefix on TableName is the error signal. The rows may hold partial totals from
         ' before the failure.
         dtCustomer.TableName = "!" & ex.Message
         Return dtCustomer
      End Try

   End Function

End Class
