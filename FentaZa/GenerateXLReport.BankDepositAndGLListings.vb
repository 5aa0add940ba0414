' Builds the extra summary rows and reshapes the DataTables for the bank deposit and GL report
' layouts of GenerateXLReport. Option Compare Text makes every plain "=" string test here
' case-insensitive, including "WI", "true" and "G:Report Total". AddBankDepositSummary queries
' pbstrans, either through NetObj locally or through a server request, totals the rows by payment
' method and appends label/value rows to the caller's table. GLDetailedListing turns a GL listing
' into running balances per account, calling ChangeDataTableColumnDataType first so that a Boolean
' column can hold " DR"/" CR" text. GLBankRecView inserts reconciliation rows before each
' account's total row and then rebuilds the shared per-column arrays from colArray.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Web
Imports BITS = PBSBankReconcile

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Splits a comma-separated list of key=value pairs and returns the value of the first key
    ''' equal to fldKey, ignoring case. For example, "a=1,B=2" with "b" gives "2". A key without "="
    ''' or a key that is absent gives "". Keys are not trimmed, and anything after a second "=" is
    ''' dropped.
    ''' </summary>
    Public Function getReportParam(rptExtraOptions As String, fldKey As String) As String
        ' A Nothing string also equals "" in VB, so a missing options string returns "" here as
        ' well.
        If rptExtraOptions = "" Then Return ""

        Dim aryRptOptions As String()
        Dim optionKey As String
        Dim optionValue As String
        Dim options As String()
        Dim j As Integer

        aryRptOptions = rptExtraOptions.Split(",")

        For j = 0 To aryRptOptions.Length - 1
            options = aryRptOptions(j).Split("=")
            optionKey = options(0)
            If options.Length > 1 Then optionValue = options(1) Else optionValue = ""
            If LCase(optionKey) = LCase(fldKey) Then Return optionValue
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Appends a blank row and three summary rows to dt. Label/value pairs go in columns 1–2 and
    ''' 3–4, so dt needs at least five columns and no existing "Comments" column, because
    ''' Columns.Add throws on a duplicate name. A nonzero numeric rptOptions replaces the computed
    ''' cash total.
    ''' </summary>
    Public Function AddBankDepositSummary(ByVal dt As DataTable, ByVal WhereSQL As String, _
                                          ByVal rptOptions As String, ByVal DBLocation As String, _
                                          ByVal FromTable As String, ByVal serverIP As String) As Object
        Dim sqlSummary As String 'SQL string fro summary data retrieving
        Dim pmtmethod As Object
        Dim cashDtls As Double 'Cash Data in details section
        Dim gcAmt As Double 'Gift voucher amount
        Dim cheqAmt As Double 'Amount on all checks
        Dim eftposAmt As Double
        Dim sqlQry As String
        Dim dsBankDeposit As DataSet
        Dim mcAmt As Double, amexAmt As Double, visaAmt As Double, dinAmt As Double, directAmt As Double
        Dim cardTot As Double, entFrom As String
        Dim DRrow As DataRow
        Dim i As Integer
        Dim cRow As Integer, dCol As Integer
        Dim DeftparamVal As Double

        dsBankDeposit = New DataSet
        sqlSummary = ""
        ' Only IE and CR transactions are summed, one row per status, source, type and payment
        ' method. The "ten" column is the tendered amount minus the change given.
        sqlSummary = "select pbstrans.status, pbstrans.enteredfrom, pbstrans.trntype,"
        sqlSummary = sqlSummary & "pbstrans.pmtmethod, sum(pbstrans.total) as tot, "
        sqlSummary = sqlSummary & "sum(pbstrans.received) as rec, sum(pbstrans.priorpayments) as pri, "
        sqlSummary = sqlSummary & "count(pbstrans.uid) as cnt, sum(pbstrans.tendered) - sum(pbstrans.change) as ten "
        sqlSummary = sqlSummary & "from pbstrans "
        ' The customer table is joined only when the caller's filter mentions it, so filters on
        ' customer columns can resolve.
        If InStr(LCase(WhereSQL), "customer", CompareMethod.Text) > 0 Then
            sqlSummary = sqlSummary & "inner join customer on pbstrans.custcode = customer.custcode "
        End If
        sqlSummary = sqlSummary & "where " & WhereSQL & " and "
        sqlSummary = sqlSummary & "(pbstrans.trntype = 'IE' or pbstrans.trntype= 'CR') "
        sqlSummary = sqlSummary & "group by  pbstrans.status, pbstrans.enteredfrom, pbstrans.trntype, pbstrans.pmtmethod "
        sqlSummary = sqlSummary & "order by  pbstrans.enteredfrom, pbstrans.trntype, pbstrans.pmtmethod "
        If serverIP = "" Then
            dsBankDeposit = NetObj.GetPBSData(sqlSummary, FromTable, DBLocation, "", 0, False, "", "", False, "")
        Else
            ' In the remote path the SQL is sent inside a query string. A raw "&" would end the
            ' sql parameter there, so "&" and "<" are substituted before sending.
            sqlSummary = sqlSummary.Replace("<", "`").Replace("&", "^")
            sqlQry = "f=getpbsdatadx&sql=" & sqlSummary & "&lcn=" & DBLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
            dsBankDeposit = NetObj.GetServerData(serverIP, sqlQry)
        End If
        ' A DataSetName starting with "!" is the error signal from either data path, and its text
        ' becomes the exception message.
        If Mid(dsBankDeposit.DataSetName, 1, 1) = "!" Then
            Throw New System.Exception(dsBankDeposit.DataSetName)
        End If
        cashDtls = 0 : eftposAmt = 0 : mcAmt = 0 : visaAmt = 0 : amexAmt = 0 : dinAmt = 0
        directAmt = 0 : cheqAmt = 0 : gcAmt = 0

        'cash sum calc
        If dsBankDeposit.Tables.Count > 0 Then
            If dsBankDeposit.Tables(0).Rows.Count > 0 Then
                For i = 0 To dsBankDeposit.Tables(0).Rows.Count - 1
                    DRrow = dsBankDeposit.Tables(0).Rows(i)
                    ' For rows entered from WI with a payment method below 9, a blank received
                    ' amount is filled from the total, so those rows count in full in the method
                    ' sums below.
                    entFrom = xTrim(DRrow("enteredfrom"))
                    If entFrom = "WI" Then
                        If xVal(DRrow("pmtmethod")) < 9 Then
                            If xTrim(DRrow("rec")) = "" Then
                                DRrow("rec") = xVal(DRrow("tot"))
                            End If
                        End If
                    End If
                    pmtmethod = DRrow("pmtmethod")
                    ' Cash takes the net tendered amount from any row where it is nonzero,
                    ' whatever the method. Method 1 rows with no tendered amount add their
                    ' received amount instead.
                    If Val(DRrow("ten") & "") <> 0 Then
                        cashDtls = cashDtls + Val(DRrow("ten") & "")
                    Else
                        If Val(DRrow("pmtmethod") & "") = 1 Then cashDtls = cashDtls + Val(DRrow("rec") & "")
                    End If
                    ' Methods 2–8 each add the received amount less the tendered cash and prior
                    ' payments. For example, a method 3 row with rec=100, ten=20 and pri=10 adds
                    ' 70 to Mastercard and 20 to cash.
                    If Val(DRrow("pmtmethod") & "") = 2 Then eftposAmt = eftposAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 3 Then mcAmt = mcAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 4 Then visaAmt = visaAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 5 Then amexAmt = amexAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 6 Then dinAmt = dinAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 7 Then directAmt = directAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 8 Then cheqAmt = cheqAmt + Val(DRrow("rec") & "") - Val(DRrow("ten") & "") - Val(DRrow("pri") & "")
                    If Val(DRrow("pmtmethod") & "") = 9 Then gcAmt = gcAmt + Val(DRrow("tot") & "")
                Next
            End If
        End If
        ' cRow is the label column of the left pair and dCol the label column of the right pair.
        ' Each value sits in the column just after its label.
        cRow = 1 : dCol = 3
        dt.Columns.Add("Comments", System.Type.GetType("System.String"))
        DRrow = dt.NewRow()
        DRrow(cRow) = ""
        dt.Rows.Add(DRrow)
        ' The card total covers methods 3–6 only; EFTPOS and direct payments get their own rows.
        cardTot = mcAmt + visaAmt + amexAmt + dinAmt
        DRrow = dt.NewRow()
        DRrow(cRow) = "Total Cards "
        DRrow(cRow + 1) = Format(cardTot, "c2")
        DRrow(dCol) = "Total Cheques "
        DRrow(dCol + 1) = Format(cheqAmt, "c2")
        DRrow("Comments") = "B:"
        dt.Rows.Add(DRrow)
        DRrow = dt.NewRow()
        DRrow(cRow) = "Total EFTPos "
        DRrow(cRow + 1) = Format(eftposAmt, "c2")
        ' Val returns 0 for non-numeric text, so the computed cash stays unless rptOptions holds a
        ' nonzero number such as "250". Total Banking below uses whichever cash value is in
        ' effect.
        DeftparamVal = Val(rptOptions)
        If DeftparamVal <> 0 Then
            cashDtls = DeftparamVal
        End If
        DRrow(dCol) = "Total Cash "
        DRrow(dCol + 1) = Format(cashDtls, "c2")
        DRrow("Comments") = "B:"
        dt.Rows.Add(DRrow)
        DRrow = dt.NewRow()
        DRrow(cRow) = "Total Direct Pmts "
        DRrow(cRow + 1) = Format(directAmt, "c2")
        DRrow(dCol) = "Total Banking "
        DRrow(dCol + 1) = Format(cashDtls + cheqAmt, "c2")
        DRrow("Comments") = "B:"
        dt.Rows.Add(DRrow)

        Return dt

    End Function

    ''' <summary>
    ''' Walks the rows in order, keeping a running balance per GL code. Rows with a blank GL code,
    ''' such as subtotal rows, reuse the balance and debit/credit type of the last account row. When
    ''' summaryOnly is set, the table is returned untouched.
    ''' </summary>
    Private Function GLDetailedListing(ByVal dt As DataTable) As DataTable
        Dim dr As DataRow
        Dim srcstring As String
        Dim accno As String
        Dim preaccno As String
        Dim openamt As Double
        Dim balance As Double
        Dim totamt As Double
        Dim i As Integer
        Dim GLTypeDebit As Boolean

        If summaryOnly = True Then Return dt
        i = 0 : srcstring = "" : accno = "" : preaccno = "" : openamt = 0 : totamt = 0 : balance = 0 : GLTypeDebit = False

        ' The Boolean debit flag column becomes a string column so the " DR"/" CR" labels can be
        ' stored in it. Each row's flag is read before it is overwritten.
        ChangeDataTableColumnDataType(dt, "gltypedebit", GetType(System.String))
        For i = 0 To dt.Rows.Count - 1
            dr = dt.Rows(i)
            accno = xTrim(dr("GLedgerGLCode"))
            If accno <> "" Then
                ' The balance restarts at zero whenever the GL code differs from the previous
                ' account row.
                If accno <> preaccno Then balance = 0
                ' Opening rows, whose GLTrnID starts with "BTOpen", take their amount from the
                ' reference text. For example, "Opening Balance: $1,234.50" is stripped to
                ' 1234.50, which seeds the balance. The row's own debit/credit is then added like
                ' any other row.
                If Mid(xTrim(dr("GLTrnID")), 1, 6) = "BTOpen" Then
                    openamt = Format(xVal(xTrim(dr("GLTrnReference")).Replace("Opening Balance:", "").Replace("$", "").Replace(",", "")), "#.00")
                    balance = openamt
                    dr("formula_Balance") = openamt
                    dr("GLTrnReference") = "Opening Balance"
                End If
                GLTypeDebit = xTrue(dr("GLTypeDebit"))
                ' Debit-type accounts grow by debit minus credit, and credit-type accounts by
                ' credit minus debit. For example, a debit account at 100 with debit 50 and credit
                ' 20 reaches 130.
                If GLTypeDebit = True Then
                    totamt = xVal(dr("GLTrnDebit")) - xVal(dr("GLTrnCredit"))
                    dr("GLTypeDebit") = " DR"
                Else
                    totamt = xVal(dr("GLTrnCredit")) - xVal(dr("GLTrnDebit"))
                    dr("GLTypeDebit") = " CR"
                End If
                dr("formula_Balance") = Format(balance + totamt, "#.00")
                ' The balance is read back from the two-decimal text, so the rounding carries into
                ' the next row.
                balance = xVal(dr("formula_Balance"))
                preaccno = accno
            End If
            srcstring = LCase(xTrim(dr("Comments")))
            ' GL code subtotal and total rows get a net amount from their own debit and credit,
            ' using the last account's type. Their balance column shows the running balance
            ' reached so far.
            If InStr(srcstring, "s:glcode", CompareMethod.Text) > 0 Or InStr(srcstring, "t:glcode", CompareMethod.Text) > 0 Then
                If GLTypeDebit = True Then
                    dr("Formula_Nett") = xVal(dr("GLTrnDebit")) - xVal(dr("GLTrnCredit"))
                Else
                    dr("Formula_Nett") = xVal(dr("GLTrnCredit")) - xVal(dr("GLTrnDebit"))
                End If
                dr("formula_Balance") = Format(balance, "#.00")
            End If
            ' The grand total row has its debit, credit, net and balance zeroed.
            If srcstring = "g:report total" Then
                dr("GLTrnDebit") = 0
                dr("GLTrnCredit") = 0
                dr("Formula_Nett") = 0
                dr("formula_Balance") = 0
            End If
        Next

        Return dt

    End Function

    ''' <summary>
    ''' Runs the reconciliation only for detailed reports grouped by glcode with rptExtraOptions
    ''' equal to "true". The helper-column removal and the column-array rebuild below always run.
    ''' </summary>
    Private Function GLBankRecView(ByVal dt As DataTable, ByVal GrpByFld As String, ByVal rptExtraOptions As String) As DataTable
        Dim i As Integer = 0
        Dim stmtbalance As Double '   statement balance
        Dim balancecalc As Double '  calculated account balance
        Dim glbalDrow As DataRow
        Dim DRow As DataRow
        Dim balytd As Double
        Dim variance As Double
        Dim unpresentedcheques As Double
        Dim unpresentdeps As Double
        Dim stmtdate As String
        Dim GLtype As Boolean '     GL account is a debtors account (requires variance grid to be adjusted for this account type)

        If summaryOnly = False And LCase(GrpByFld) = "glcode" And rptExtraOptions = "true" Then
            balytd = 0 : unpresentedcheques = 0 : unpresentdeps = 0
            stmtbalance = 0 : balancecalc = 0 : variance = 0
            GLtype = False
            stmtdate = ""
            ' Count is re-read on each pass, so inserted rows extend the loop. The last row is
            ' never examined.
            While i < dt.Rows.Count - 1
                DRow = dt.Rows(i)
                If i > 0 Then
                    ' The row right after an "H:" header carries that account's YTD balance,
                    ' statement balance, date and type. These values stay in effect until the next
                    ' header. A blank type keeps the previous account's type.
                    If Mid(xTrim(dt.Rows(i - 1)("Comments")), 1, 2) = "H:" Then
                        glbalDrow = dt.Rows(i)
                        balytd = xVal(glbalDrow("formula_balytd"))
                        stmtbalance = xVal(glbalDrow("formula_stmtbalance"))
                        stmtdate = xTrim(glbalDrow("formula_stmtdate"))
                        If xTrim(glbalDrow("formula_gltype")) > "" Then
                            GLtype = CBool(glbalDrow("formula_gltype"))
                        End If
                    End If
                End If

                ' At an account's "T:" total row, the row just above it supplies the unpresented
                ' cheques (credit) and unpresented deposits (debit).
                If xTrim(DRow("Comments")) = "T:" Then
                    Dim zDrow As DataRow = dt.Rows(i - 1)
                    unpresentedcheques = xVal(zDrow("formula_credit"))
                    unpresentdeps = xVal(zDrow("formula_debit"))

                    'Calculate balancecalc based on balance type (debit or credit).
                    If GLtype = False Then
                        balancecalc = balytd - unpresentedcheques + unpresentdeps
                    Else
                        balancecalc = balytd + unpresentedcheques - unpresentdeps
                    End If

                    variance = stmtbalance - balancecalc

                    DRow = dt.NewRow

                    DRow("formula_glname") = "GL Balance: "
                    DRow("Formula_Credit") = Format(balytd, "#.00")
                    DRow("Comments") = "B:"
                    DRow("formula_reference") = "Statement Date: "
                    DRow("Formula_glcode") = stmtdate
                    ' Each insert at i pushes the T: row down one place, and each i += 1 keeps i
                    ' on it. The six rows therefore appear above the total, and the i += 1 after
                    ' the If steps past it.
                    dt.Rows.InsertAt(DRow, i)
                    i += 1

                    DRow = dt.NewRow
                    DRow("formula_glname") = "Unpresented Cheques: "
                    DRow("Formula_Credit") = Format(unpresentedcheques, "#.00")
                    DRow("Comments") = "B:"
                    dt.Rows.InsertAt(DRow, i)
                    i += 1
                    DRow = dt.NewRow
                    DRow("formula_glname") = "Unpresented Deposits: "
                    DRow("Formula_Credit") = Format(unpresentdeps, "#.00")
                    DRow("Comments") = "B:"
                    dt.Rows.InsertAt(DRow, i)
                    i += 1
                    DRow = dt.NewRow
                    DRow("formula_glname") = "Bank Statement Balance: "
                    DRow("Formula_Credit") = Format(stmtbalance, "#.00")
                    DRow("Comments") = "B:"
                    dt.Rows.InsertAt(DRow, i)
                    i += 1
                    DRow = dt.NewRow
                    DRow("formula_glname") = "Calculated Balance: "
                    DRow("Formula_Credit") = Format(balancecalc, "#.00")
                    DRow("Comments") = "B:"
                    dt.Rows.InsertAt(DRow, i)
                    i += 1
                    DRow = dt.NewRow
                    DRow("formula_glname") = "Variance: "
                    DRow("Formula_Credit") = Format(variance, "#.00")
                    DRow("Comments") = "B:"
                    dt.Rows.InsertAt(DRow, i)
                    i += 1
                End If
                i += 1
            End While
        End If
        ' These helper columns were only needed for the reconciliation values and are dropped
        ' before output.
        If dt.Columns.Contains("formula_stmtdate") Then
            dt.Columns.Remove("formula_stmtdate")
        End If
        If dt.Columns.Contains("formula_stmtbalance") Then
            dt.Columns.Remove("formula_stmtbalance")
        End If
        If dt.Columns.Contains("formula_BalYTD") Then
            dt.Columns.Remove("formula_BalYTD")
        End If
        ' Records the colArray positions whose field starts with "@" and whose text is "N/A".
        Dim tmplst As New System.Collections.Generic.List(Of Integer)
        i = 0
        For i = 0 To colArray.Count - 1
            If Mid(colArray(i).field, 1, 1) = "@" Then
                If colArray(i).text = "N/A" Then
                    tmplst.Add(i)
                End If
            End If
        Next
        ' Removing from the highest index first keeps the remaining recorded indexes valid. For
        ' example, positions 2 and 5 are removed as 5 and then 2.
        tmplst.Reverse()
        i = 0
        For i = 0 To tmplst.Count - 1
            colArray.RemoveAt(tmplst(i))
        Next

        ' The shared per-column arrays are resized and refilled from the trimmed colArray, with
        ' all running totals reset to zero. ReDim to colCount leaves one spare element at the top.
        colCount = colArray.Count
        ReDim TotalValue(colCount)
        ReDim SubTotalValue(colCount)
        ReDim SubGroupTotalValue(colCount)
        ReDim colText(colCount)
        ReDim colField(colCount)
        ReDim colTotal(colCount)
        ReDim colFormat(colCount)
        ReDim colWidth(colCount)
        ReDim colBorder(colCount)
        ReDim colFormula(colCount)
        ReDim colRowNumber(colCount)
        ReDim colOrgFormula(colCount)
        For i = 0 To colArray.Count - 1
            colText(i) = colArray(i).Text
            colField(i) = colArray(i).field
            colTotal(i) = colArray(i).total
            colFormat(i) = colArray(i).format
            colWidth(i) = colArray(i).width
            colBorder(i) = colArray(i).border
            colFormula(i) = colArray(i).formula
            colRowNumber(i) = colArray(i).rownumber
            colOrgFormula(i) = colArray(i).orgformula
            TotalValue(i) = 0 : SubTotalValue(i) = 0 : SubGroupTotalValue(i) = 0
        Next
        ' When the last row is the report total, the cells of totalled columns are zeroed. This
        ' relies on dt's column order matching colTotal's order.
        If dt.Rows(dt.Rows.Count - 1)("Comments") = "G:Report Total" Then
            For i = 0 To colTotal.Count - 1
                If colTotal(i) = True Then dt.Rows(dt.Rows.Count - 1)(i) = 0
            Next
        End If
        Return dt

    End Function

    ''' <summary>
    ''' Replaces a column with a same-named column of the new type at the same position. Returns
    ''' False if the column is missing or the swap fails, and True otherwise.
    ''' </summary>
    Public Function ChangeDataTableColumnDataType(ByVal i_dtTable As DataTable, _
                                              ByVal i_sColumnName As String, _
                                              ByVal i_oNewType As Type) As Boolean
        ' Check if the column name exists in the DataTable...
        If Not i_dtTable.Columns.Contains(i_sColumnName) Then
            Return False
        End If

        ' Grab the DataColumn with the specified column name from the DataTable
        Dim oOldDataColumn As DataColumn = i_dtTable.Columns(i_sColumnName)

        ' Check if the current type and the requested new type are the same...
        If oOldDataColumn.DataType Is i_oNewType Then
            Return True
        End If

        Try

            ' Create a temporary column that will be used to join the column data into the new data type...
            Dim oTemporaryColumn As DataColumn = New DataColumn("$temporary^", i_oNewType)

            ' Add the temporary column to the DataTable...
            i_dtTable.Columns.Add(oTemporaryColumn)

            ' Set the temporary column to the same ordinal as the original...
            oTemporaryColumn.SetOrdinal(i_dtTable.Columns.IndexOf(oOldDataColumn))

            ' Loop through each row and try to convert the current data in the original column 
            ' to the requested new data type...
            For Each oRow As DataRow In i_dtTable.Rows
                Try
                    ' A value that cannot be converted is skipped without error and stays empty in
                    ' the new column; the rest of the rows still convert.
                    oRow.Item("$temporary^") = Convert.ChangeType(oRow.Item(i_sColumnName), i_oNewType)
                Catch
                End Try
            Next

            ' Remove the original column
            i_dtTable.Columns.Remove(i_sColumnName)

            ' Rename the temporary column to the original column's name
            oTemporaryColumn.ColumnName = i_sColumnName

        Catch ex As Exception
            ' Some other error occurred...
            Return False
        End Try

        ' Successfully changed the DataType of the DataColumn and repopulated the rows in the DataTable
        Return True

    End Function

End Class
