Option Compare Text
Imports System.Data.Odbc
Imports System.IO
Imports System.Math
Imports System.Web.Mail
Imports System.Xml
Imports Microsoft.Reporting.WebForms
Partial Public Class GenerateReport

    ''' <summary>
    ''' Builds the printable data for one customer's statement from the queries stored in a report
    ''' definition file. It locates the .rdl file, either by the path given or in the application's
    ''' Reports folder, and finds the table each CommandText reads from, which is the word after "
    ''' from ". It runs only the pbsinfo, info and customer queries, locally through
    ''' NetObj.GetPBSData or, when serverIP is set, through NetObj.GetServerData. The info row
    ''' supplies the period, the year and the month's first and last day, so the receipt and invoice
    ''' queries that follow depend on it having been read. Receipts and invoices then fill a
    ''' StmtDetails table laid out as open-item or closed-item, with running unpaid totals and row
    ''' colours. On success the result is named NewDataSet and holds five tables; on any failure it
    ''' is an empty or partial set whose name starts with "!" followed by the reason.
    ''' </summary>
    Public Function GenerateStatement(ByVal stmtFile As String, ByVal CustCode As String, ByVal DBLocation As String, ByVal incPaidMtd As Boolean, ByVal incAllUnpaid As Boolean, ByVal incOrderNo As Boolean, ByVal openItem As Boolean, serverIP As String) As DataSet

        ' errDs is both the error carrier and the final result. Any name beginning with "!" means
        ' failure, and the name is set to NewDataSet only after every table has been added.
        Dim errDs As New DataSet
        errDs.DataSetName = "!GenerateStatement"
        Dim statementDs As DataSet
        Dim DLocation As String
        Dim trnsDs As DataSet
        Dim allUnpaidDs As DataSet
        Dim xmlDoc As XmlDocument
        Dim nodelist As XmlNodeList
        Dim dsList As XmlNodeList
        Dim mydircmd As String
        Dim rptLocal As LocalReport
        Dim rw As DataRow
        Dim invNo As String

        Dim stmntRw As DataRow
        Dim sqlCmd As String 'Will hold the sql command.
        Dim d1 As DateTime
        Dim rw1 As DataRow
        Dim cmpyExpiry As String
        Dim pmtRw As DataRow
        Dim pmtsDs As DataSet

        Dim ds As DataSet
        Dim StmtDetailsDS As DataTable
        Dim rws As DataRow
        Dim pStartDate As String
        Dim pEndDate As String
        Dim svrLogIn As Boolean
        Dim aTimer As System.Diagnostics.Stopwatch
        ' Holds elapsed seconds for each stage as text. The list is filled but not returned.
        Dim tmrList As New List(Of String)
        Dim cnt As Integer
        Dim y As Integer
        Dim j As Integer
        Dim pmtDate As DateTime
        Dim uw As DataRow
        Dim dueDate As DateTime
        Dim ty As String
        Dim valOpenItem As Boolean
        Dim warnings As Warning()

        Try
            tmrList.Clear()
            Erase warnings
            Dim tbls() As String = Nothing
            mydircmd = Nothing
            cmpyExpiry = Nothing
            pStartDate = Nothing
            pEndDate = Nothing
            invNo = ""
            valOpenItem = False
            StmtDetailsDS = New DataTable
            ' The relative report name is joined directly to this directory plus "Reports\" below.
            mydircmd = AppDomain.CurrentDomain.BaseDirectory
            xmlDoc = New XmlDocument()
            rptLocal = New LocalReport()
            statementDs = New DataSet
            ds = New DataSet
            trnsDs = New DataSet
            pmtsDs = New DataSet
            allUnpaidDs = New DataSet
            y = 0
            cnt = 0
            pEndDate = ""
            pStartDate = ""
            svrLogIn = False
            DLocation = DBLocation & "\pbs.mdb"
            ' The stopwatch is stopped, logged, reset and restarted around each stage, so every
            ' entry is the time of one stage alone.
            aTimer = New System.Diagnostics.Stopwatch

            '
            ' Get paid mtd and unpaid invoices
            '

            aTimer.Start()

            ' The check ignores case and matches ".rdl" anywhere in the name. "Monthly" becomes
            ' "Monthly.rdl", while "Monthly.RDL" is left unchanged.
            If (InStr(LCase(stmtFile), ".rdl", CompareMethod.Text)) = 0 Then
                stmtFile = stmtFile & ".rdl"
            End If

            ' A name containing a backslash is treated as a full path. Any other name is looked up
            ' under the Reports folder of the application base directory.
            If (InStr(stmtFile, "\", CompareMethod.Text)) > 0 Then
                If File.Exists(stmtFile) Then
                    xmlDoc.Load(stmtFile)
                Else
                    errDs.DataSetName = "!File: " & stmtFile & " - doesn't exist..."
                    Return errDs
                End If

            Else
                If File.Exists(mydircmd & "Reports\" & stmtFile) Then
                    xmlDoc.Load(mydircmd & "Reports\" & stmtFile)
                Else
                    errDs.DataSetName = "!File: " & stmtFile & " - doesn't exist..."
                    Return errDs
                End If
            End If
            ' In a report definition each dataset's SQL is held in a CommandText element, so each
            ' node here is one query.
            nodelist = xmlDoc.GetElementsByTagName("CommandText")
            dsList = xmlDoc.GetElementsByTagName("DataSourceName")
            Dim dl As New DataTable
            Dim pos As Integer
            Dim dsName As String = ""
            Dim qry As String = ""
            Dim row As Object

            ' Queries are handled in document order. The customer case reads note columns from
            ' statementDs, so the info query must come before the customer query in the file.
            For Each row In nodelist
                qry = row.innerText
                ' Line breaks become spaces so a FROM that starts a new line still matches " from
                ' ". For example, "select *" + CR + LF + "from Info" becomes "select *  from
                ' Info".
                qry = qry.Replace(Chr(10), " ")
                qry = qry.Replace(Chr(13), " ")

                pos = 0
                ' A query without " from " surrounded by spaces is skipped entirely and never run.
                If (InStr(LCase(qry), " from ", CompareMethod.Text)) > 0 Then
                    ' InStr returns the 1-based position of the space before "from", and adding 6
                    ' skips the six-character token. In "select * from info where", the match is
                    ' at 9, so pos is 15, the "i" of "info".
                    pos = InStr(LCase(qry), " from ", CompareMethod.Text) + 6
                    dsName = ""
                    j = 0
                    ' Copies characters up to the next space, and GoTo leaves the loop at once. If
                    ' the table name is the last word, the loop simply runs to the end of the
                    ' query.
                    For j = pos To Len(qry)
                        If Mid(qry, j, 1) = " " Then
                            GoTo fnd
                        Else
                            dsName = dsName & Mid(qry, j, 1)
                        End If
                    Next
fnd:
                    ' Strips brackets, commas and the lowercase prefixes "pbo." and "pbs.", so
                    ' "(pbs.Customer)," becomes "Customer". String.Replace is case-sensitive, so
                    ' only those exact lowercase prefixes are removed.
                    dsName = dsName.Replace(Chr(10), "")
                    dsName = dsName.Replace(Chr(13), "")
                    dsName = dsName.Replace("(", "")
                    dsName = dsName.Replace(")", "")
                    dsName = dsName.Replace(",", "")
                    dsName = dsName.Replace("pbo.", "")
                    dsName = dsName.Replace("pbs.", "")
                    dsName = Trim(dsName)

                    ' Reached when " from " ends the query or is followed by another space, which
                    ' leaves nothing to copy.
                    If (Trim(dsName)) = "" Then
                        errDs.DataSetName = "!No DatasetName: " & qry
                        Return errDs
                    End If

                    ' LCase makes the match case-insensitive. Datasets with any other name are
                    ' left for the report and get no data here.
                    Select Case (LCase(dsName))
                        Case "pbsinfo"
                            If serverIP = "" Then
                                ' ds keeps the pbsinfo table, which is returned second. If the
                                ' report has no pbsinfo query, ds stays empty, and indexing its
                                ' first table at the end raises an error that the Catch turns into
                                ' a "!" name.
                                ds = NetObj.GetPBSData(qry, dsName, DBLocation, "", 0, False, "", "", False, "")
                            Else
                                ' Builds the server request as one query string with the same SQL
                                ' and location as the local call. The database is fixed to
                                ' pbs.mdb, and the other values are passed exactly as written.
                                Dim parms() As String = {"f=getpbsdatadx&sql=", qry, "&lcn=", DBLocation, "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"}
                                Dim strParms As String = String.Concat(parms)

                                ds = NetObj.GetServerData(serverIP, strParms)
                                If ds.Tables.Count > 0 Then
                                    ' Renamed to the dataset name, which is the same name the
                                    ' local call receives.
                                    ds.Tables(0).TableName = dsName
                                End If
                            End If

                        Case "info"
                            If serverIP = "" Then
                                ' statementDs holds the info table. It provides the period here
                                ' and the overdue notes in the customer case, and it is returned
                                ' first.
                                statementDs = NetObj.GetPBSData(qry, dsName, DBLocation, "", 0, False, "", "", False, "")
                            Else
                                Dim parms() As String = {"f=getpbsdatadx&sql=", qry, "&lcn=", DBLocation, "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"}
                                Dim strParms As String = String.Concat(parms)

                                statementDs = NetObj.GetServerData(serverIP, strParms)
                                If statementDs.Tables.Count > 0 Then
                                    statementDs.Tables(0).TableName = dsName
                                End If
                            End If

                            If statementDs.Tables.Count > 0 Then
                                If statementDs.Tables(0).Rows.Count > 0 Then
                                    rw1 = statementDs.Tables(0).Rows(0)
                                    ' cnt is used as a calendar month and y as a year in the
                                    ' month() and year() filters below. If no info query runs,
                                    ' both stay 0.
                                    cnt = rw1("PeriodNo")
                                    y = rw1("YearNo")
                                    ' pbsdate is trimmed as text and then converted implicitly to
                                    ' DateTime, so it must be in a form the current culture can
                                    ' read as a date.
                                    d1 = Trim(rw1("pbsdate"))
                                    ' Example: for the 14th of a 29-day February, d1 formats as
                                    ' "14/Feb/yyyy". DaysInMonth gives 29 and Mid from position 3
                                    ' keeps "/Feb/yyyy", so pEndDate becomes "29/Feb/yyyy" and
                                    ' pStartDate "01/Feb/yyyy". This works because the "dd" day is
                                    ' always two characters.
                                    pEndDate = d1.ToString("dd/MMM/yyyy")
                                    pEndDate = Date.DaysInMonth(DateAndTime.Year(pEndDate), DateAndTime.Month(pEndDate)) & Mid(pEndDate, 3, 10)
                                    pStartDate = "01" & Mid(pEndDate, 3, 10)
                                Else
                                    ' Without an info row there is no period, so none of the date
                                    ' filters could be built.
                                    errDs.DataSetName = "!No Info Rows"
                                    Return errDs
                                End If
                            Else
                                errDs.DataSetName = "!No Info Table"
                                Return errDs
                            End If
                        Case "customer"
                            ' The customer filter is appended with a leading " where ", so the
                            ' report's customer query must not already contain a WHERE. Doubling
                            ' quotes keeps a code like AB'C inside the literal as 'AB''C'.
                            qry = qry & " where custcode = '" & Replace(CustCode, "'", "''") & "'"
                            If serverIP = "" Then
                                trnsDs = NetObj.GetPBSData(qry, dsName, DBLocation, "", 0, False, "", "", False, "")
                            Else
                                Dim parms() As String = {"f=getpbsdatadx&sql=", qry, "&lcn=", DBLocation, "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"}
                                Dim strParms As String = String.Concat(parms)

                                trnsDs = NetObj.GetServerData(serverIP, strParms)
                                If trnsDs.Tables.Count > 0 Then
                                    trnsDs.Tables(0).TableName = dsName
                                End If
                            End If

                            If trnsDs.Tables.Count > 0 Then
                                ' Overdue and OverDueNote are added when the query does not return
                                ' them, so the report can always bind to them.
                                If Not trnsDs.Tables(0).Columns.Contains("Overdue") Then
                                    trnsDs.Tables(0).Columns.Add("Overdue", System.Type.GetType("System.String"))
                                End If
                                If Not trnsDs.Tables(0).Columns.Contains("OverDueNote") Then
                                    trnsDs.Tables(0).Columns.Add("OverDueNote", System.Type.GetType("System.String"))
                                End If
                                If trnsDs.Tables(0).Rows.Count > 0 Then
                                    rw = trnsDs.Tables(0).Rows(0)

                                    ' Overdue is everything older than thirty days: Total minus
                                    ' Current minus ThirtyDays. Appending "" turns DBNull into an
                                    ' empty string, which Val reads as 0. For example, Total
                                    ' 1834.56, Current 500 and ThirtyDays 100 give "$1,234.56".
                                    rw.Item("Overdue") = (Val(rw.Item("Total") & "") - Val(rw.Item("Current") & "") - Val(rw.Item("ThirtyDays") & "")).ToString("$###,##0.#0")
                                    ' The note comes from the oldest non-zero aging bucket: 120
                                    ' days, then 90, then 60. With 120Days at 0 and NinetyDays at
                                    ' 50, the 90-day note is used. Balances only in the current or
                                    ' thirty-day buckets get no note.
                                    If Val(rw.Item("120Days") & "") > 0 Then
                                        ' The note column is accepted with or without square
                                        ' brackets in its name. If neither form exists,
                                        ' OverDueNote stays empty.
                                        If statementDs.Tables(0).Columns.Contains("[120DayNote]") Then
                                            rw.Item("OverDueNote") = statementDs.Tables(0).Rows(0).Item("[120DayNote]")
                                        Else
                                            If statementDs.Tables(0).Columns.Contains("120DayNote") Then
                                                rw.Item("OverDueNote") = statementDs.Tables(0).Rows(0).Item("120DayNote")
                                            End If
                                        End If
                                    Else
                                        If Val(rw.Item("NinetyDays") & "") > 0 Then
                                            If statementDs.Tables(0).Columns.Contains("[90DayNote]") Then
                                                rw.Item("OverDueNote") = statementDs.Tables(0).Rows(0).Item("[90DayNote]")
                                            Else
                                                If statementDs.Tables(0).Columns.Contains("90DayNote") Then
                                                    rw.Item("OverDueNote") = statementDs.Tables(0).Rows(0).Item("90DayNote")
                                                End If
                                            End If
                                        Else
                                            If Val(rw.Item("SixtyDays") & "") > 0 Then
                                                If statementDs.Tables(0).Columns.Contains("[60DayNote]") Then
                                                    rw.Item("OverDueNote") = statementDs.Tables(0).Rows(0).Item("[60DayNote]")
                                                Else
                                                    If statementDs.Tables(0).Columns.Contains("60DayNote") Then
                                                        rw.Item("OverDueNote") = statementDs.Tables(0).Rows(0).Item("60DayNote")
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A statement cannot be built without the customer row,
                                    ' because it supplies the opening and closing balances.
                                    errDs.DataSetName = "!No Customer Rows"
                                    Return errDs
                                End If
                            Else
                                errDs.DataSetName = "!No Customer Table"
                                Return errDs
                            End If
                        ' Queries for any other dataset are not run here.
                        Case Else 'Some Other DataSet
                    End Select
                End If
            Next
            aTimer.Stop()
            tmrList.Add("Finished 1st Loop:    " & Format(aTimer.Elapsed.TotalSeconds, "0.000"))
            aTimer.Reset()
            aTimer.Start()

            sqlCmd = ""
            ' Receipts are Pbstrans rows whose ID begins with CR, using the Access wildcard *.
            ' They are matched on Billto, not CustCode, and must have a DueDate in period cnt of
            ' year y.
            sqlCmd = "Select ID, Billto, DueDate, Reference, Received, Discount, PmtMethod, month(Duedate) as Period, year(Duedate) as Year, OrderNo, GST "
            sqlCmd &= "from Pbstrans where Billto ='" & Replace(CustCode, "'", "''") & "' and "
            sqlCmd &= "ID like 'CR*' and (month(Duedate) = " & cnt & " and year(Duedate) = " & y & ")"

            If serverIP = "" Then
                pmtsDs = NetObj.GetPBSData(sqlCmd, "Pbstrans", DBLocation, "", 0, False, "", "", False, "")
            Else
                Dim parms() As String = {"f=getpbsdatadx&sql=", sqlCmd, "&lcn=", DBLocation, "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"}
                Dim strParms As String = String.Concat(parms)

                pmtsDs = NetObj.GetServerData(serverIP, strParms)
                If pmtsDs.Tables.Count > 0 Then
                    pmtsDs.Tables(0).TableName = "Pbstrans"
                End If
            End If

            ' Only the table has to exist. A month with no receipts is valid and simply adds no
            ' payment lines.
            If pmtsDs.Tables.Count > 0 Then
                If pmtsDs.Tables(0).Rows.Count > 0 Then
                End If
            Else
                errDs.DataSetName = "!No Pbstrans table"
                Return errDs
            End If

            aTimer.Stop()
            tmrList.Add("Get Receipts:    " & Format(aTimer.Elapsed.TotalSeconds, "0.000"))
            aTimer.Reset()
            aTimer.Start()

            'Get Paid This Month and Unpaid Invoices For Selected Period
            sqlCmd = ""
            ' Invoices, journals and other charges are the rows whose ID begins with IE, JN or TI.
            ' Dates are embedded as Access #...# literals in the dd/MMM/yyyy form built above.
            sqlCmd = "Select ID, CustCode, Billto, DueDate, InvNo, Total, Paid, UnPaid, month(Duedate) as Period, "
            sqlCmd &= "year(Duedate) as Year, LastPaid, Reference, OrderNo from Pbstrans where Billto ='" & Replace(CustCode, "'", "''") & "' and "
            sqlCmd &= "(ID like 'IE*' or ID like 'JN*' or ID like 'TI*') and "
            ' When incAllUnpaid is set, every unpaid item due up to the end of the month is
            ' listed, including earlier months. Otherwise only unpaid items due within the month
            ' are listed.
            If incAllUnpaid Then
                sqlCmd &= "((duedate <= #" & pEndDate & "# and (UnPaid <> 0) ) "
            Else
                sqlCmd &= "((duedate >= #" & pStartDate & "# and duedate <= #" & pEndDate & "# and (UnPaid <> 0) ) "
            End If

            ' When incPaidMtd is set, the list also includes items that were both due and last
            ' paid within the month, even if they are now fully paid. This is joined to the unpaid
            ' clause with OR.
            If incPaidMtd Then
                sqlCmd &= " or (lastpaid >= #" & pStartDate & "# and lastpaid <= #" & pEndDate & "# "
                sqlCmd &= "AND duedate >= #" & pStartDate & "# and duedate <= #" & pEndDate & "# ) "
            End If
            ' The closing parenthesis ends the group opened by "((", which keeps the OR inside the
            ' Billto and ID conditions. The ordering by DueDate then InvNo sets the order of the
            ' running totals.
            sqlCmd &= ") order by DueDate, InvNo"

            If serverIP = "" Then
                allUnpaidDs = NetObj.GetPBSData(sqlCmd, "Pbstrans", DBLocation, "", 0, False, "", "", False, "")
            Else
                Dim parms() As String = {"f=getpbsdatadx&sql=", sqlCmd, "&lcn=", DBLocation, "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"}
                Dim strParms As String = String.Concat(parms)

                allUnpaidDs = NetObj.GetServerData(serverIP, strParms)
                If allUnpaidDs.Tables.Count > 0 Then
                    allUnpaidDs.Tables(0).TableName = "Pbstrans"
                End If
            End If

            If allUnpaidDs.Tables.Count > 0 Then
                ' This column receives each row's running unpaid total during layout, so the
                ' returned invoice table carries the same totals as the statement.
                allUnpaidDs.Tables(0).Columns.Add("Balance", System.Type.GetType("System.Double"))
                If allUnpaidDs.Tables(0).Rows.Count > 0 Then

                End If
            Else
                errDs.DataSetName = "!No Pbstrans table"
                Return errDs
            End If

            Dim i As Integer = 0
            Dim inv1Amt As Double = 0

            ' Sums Total for rows due within the statement month only; earlier items brought in by
            ' incAllUnpaid are excluded. For example, month totals of 100 and 250 plus an older 80
            ' give 350. This sum becomes the "Invoiced *" summary line.
            For i = 0 To allUnpaidDs.Tables(0).Rows.Count - 1
                If allUnpaidDs.Tables(0).Rows(i).Item("DueDate") >= pStartDate And allUnpaidDs.Tables(0).Rows(i).Item("DueDate") <= pEndDate Then
                    inv1Amt += Val(allUnpaidDs.Tables(0).Rows(i).Item("Total") & "")
                End If
            Next

            aTimer.Stop()
            tmrList.Add("Get Unpaid Invoices:    " & Format(aTimer.Elapsed.TotalSeconds, "0.000"))
            aTimer.Reset()
            aTimer.Start()

            ' The customer row supplies OpenBal for the opening balance and Total for the closing
            ' balance.
            stmntRw = trnsDs.Tables(0).Rows(0)

            ' Every column is text, so amounts are formatted here and printed exactly as stored.
            ' rw_shade and rw_fontcolour are filled by the colouring loop at the end.
            StmtDetailsDS = New DataTable
            StmtDetailsDS.TableName = "StmtDetails"
            StmtDetailsDS.Columns.Add("Date", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("Reference", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("Debit", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("Credit", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("Balance", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("InvNo", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("Unpaid", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("Total", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("rw_shade", System.Type.GetType("System.String"))
            StmtDetailsDS.Columns.Add("rw_fontcolour", System.Type.GetType("System.String"))
            '#############################################################################################################################            start

            If openItem Then
                '
                'OpenItem
                '
                rws = StmtDetailsDS.NewRow()
                ' The open-item layout has a month summary followed by a separate unpaid-invoice
                ' list. The summary order is: heading, opening balance, invoiced amount, receipts
                ' and discounts, closing balance. Then come a spacer, a list heading, column
                ' titles and the invoices.
                rws.Item("Date") = "SUMMARY FOR THE"
                rws.Item("Reference") = "MONTH"
                rws.Item("Debit") = ""
                rws.Item("Credit") = ""
                rws.Item("Balance") = ""
                rws.Item("InvNo") = ""
                rws.Item("Unpaid") = ""
                rws.Item("Total") = ""
                StmtDetailsDS.Rows.Add(rws)

                rws = StmtDetailsDS.NewRow()
                rws.Item("Date") = "Opening Balance"
                rws.Item("Reference") = ""
                rws.Item("Debit") = ""
                rws.Item("Credit") = ""
                ' The "###,##0.#0" format adds thousands separators and two decimals, for example
                ' 1234.56 becomes "1,234.56". Empty columns are set to "" so the printed cells are
                ' blank.
                rws.Item("Balance") = (Val(stmntRw.Item("OpenBal") & "")).ToString("###,##0.#0")
                rws.Item("InvNo") = ""
                rws.Item("Unpaid") = ""
                rws.Item("Total") = ""
                StmtDetailsDS.Rows.Add(rws)

                rws = StmtDetailsDS.NewRow()
                rws.Item("Date") = ""
                rws.Item("Reference") = "Invoiced *"
                rws.Item("Debit") = Val(inv1Amt).ToString("###,##0.#0")
                rws.Item("Credit") = ""
                rws.Item("Balance") = ""
                rws.Item("InvNo") = ""
                rws.Item("Unpaid") = ""
                rws.Item("Total") = ""
                StmtDetailsDS.Rows.Add(rws)

                ' One receipt can produce two credit lines, one for the amount received and one
                ' for the discount. A line is written only when its amount is non-zero.
                For i = 0 To pmtsDs.Tables(0).Rows.Count - 1

                    pmtRw = pmtsDs.Tables(0).Rows(i)
                    If Val(pmtRw.Item("Received") & "") <> 0 Then 'credit for customer
                        rws = StmtDetailsDS.NewRow()
                        rws.Item("Date") = ""
                        ' The reference shows at most the first four characters of Reference and
                        ' the dd/MM part of the date. Reference "123456" due on day 14 of month 2
                        ' gives "Paid # 1234 > 14/02".
                        rws.Item("Reference") = "Paid # " & Mid(Trim(pmtRw.Item("Reference") & ""), 1, 4) & " > " & Mid(Trim(Format(pmtRw.Item("Duedate"), "dd/MM/yy") & ""), 1, 5)
                        rws.Item("Debit") = ""
                        rws.Item("Credit") = Val(pmtRw.Item("Received") & "").ToString("###,##0.#0")
                        rws.Item("Balance") = ""
                        rws.Item("InvNo") = ""
                        rws.Item("Unpaid") = ""
                        rws.Item("Total") = ""
                        StmtDetailsDS.Rows.Add(rws)
                    End If
                    If Val(pmtRw.Item("Discount") & "") <> 0 Then 'credit for customer
                        rws = StmtDetailsDS.NewRow()
                        ty = "Discount"
                        ' The label becomes Rebate when OrderNo reads "rebate" in any case.
                        ' Otherwise it stays Discount.
                        If Trim(LCase(pmtRw.Item("OrderNo") & "")) = "rebate" Then ty = "Rebate"
                        rws.Item("Date") = ""
                        rws.Item("Reference") = ty & " # " & Mid(Trim(pmtRw.Item("Reference") & ""), 1, 4) & " > " & Mid(Trim(Format(pmtRw.Item("Duedate"), "dd/MM/yy") & ""), 1, 5)
                        rws.Item("Debit") = ""
                        ' The credit includes GST on the discount, so Discount 10 and GST 1 print
                        ' as "11.00".
                        rws.Item("Credit") = Val(Val(pmtRw.Item("Discount") & "") + Val(pmtRw.Item("GST") & "")).ToString("###,##0.#0")
                        rws.Item("Balance") = ""
                        rws.Item("InvNo") = ""
                        rws.Item("Unpaid") = ""
                        rws.Item("Total") = ""
                        StmtDetailsDS.Rows.Add(rws)
                    End If
                Next

                rws = StmtDetailsDS.NewRow()
                rws.Item("Date") = "Closing Balance"
                rws.Item("Reference") = ""
                rws.Item("Debit") = ""
                rws.Item("Credit") = ""
                rws.Item("Balance") = (Val(stmntRw.Item("Total") & "")).ToString("###,##0.#0")
                ' The prompt is split across the three right-hand columns so that it reads as one
                ' sentence beside the closing balance.
                rws.Item("InvNo") = "Please Tick the"
                rws.Item("Unpaid") = "invoices you"
                rws.Item("Total") = "are paying.    "
                StmtDetailsDS.Rows.Add(rws)

                ' Blank spacer row. It still counts in the alternating shading below.
                rws = StmtDetailsDS.NewRow()
                rws.Item("Date") = ""
                rws.Item("Reference") = ""
                rws.Item("Debit") = ""
                rws.Item("Credit") = ""
                rws.Item("Balance") = ""
                rws.Item("InvNo") = ""
                rws.Item("Unpaid") = ""
                rws.Item("Total") = ""
                StmtDetailsDS.Rows.Add(rws)

                rws = StmtDetailsDS.NewRow()
                rws.Item("Date") = "UNPAID INVOICES"
                rws.Item("Reference") = ""
                rws.Item("Debit") = ""
                rws.Item("Credit") = ""
                rws.Item("Balance") = ""
                rws.Item("InvNo") = ""
                rws.Item("Unpaid") = ""
                rws.Item("Total") = ""
                StmtDetailsDS.Rows.Add(rws)

                rws = StmtDetailsDS.NewRow()
                rws.Item("Date") = "Date"
                rws.Item("Reference") = "Invoice/Credit No."
                rws.Item("Debit") = "Amount"
                rws.Item("Credit") = "Paid"
                rws.Item("Balance") = "Unpaid"
                rws.Item("InvNo") = "Invoice No."
                rws.Item("Unpaid") = "Unpaid"
                rws.Item("Total") = "Balance"
                ' Any non-null rw_fontcolour marks a header row, which the colouring loop turns
                ' into white text on navy. This column-title row is the only one marked.
                rws.Item("rw_fontcolour") = "flag"
                StmtDetailsDS.Rows.Add(rws)
                ' Starts at 0 and accumulates the unpaid amounts in query order, giving the
                ' running Total column.
                Dim unpd1 As Double
                For i = 0 To allUnpaidDs.Tables(0).Rows.Count - 1
                    uw = allUnpaidDs.Tables(0).Rows(i)
                    rws = StmtDetailsDS.NewRow()
                    ' DueDate is passed through text and converted implicitly to DateTime before
                    ' it is reformatted.
                    dueDate = Trim(uw.Item("DueDate") & "")
                    rws.Item("Date") = dueDate.ToString("dd MMM yyyy")
                    ' Journal rows have no invoice number of their own, so they show their ID
                    ' together with the Reference. Other rows show InvNo in both columns.
                    If (UCase(Mid(uw.Item("ID"), 1, 2))) = "JN" Then
                        rws.Item("Reference") = uw.Item("ID") & ": " & uw.Item("Reference")
                        rws.Item("InvNo") = uw.Item("ID")
                    Else
                        rws.Item("Reference") = uw.Item("InvNo")
                        rws.Item("InvNo") = uw.Item("InvNo")
                    End If
                    If incOrderNo Then rws.Item("Reference") = rws.Item("Reference") & " (O/N: " & Trim(uw.Item("OrderNo") & "") & ")"
                    rws.Item("Unpaid") = Val(uw.Item("Unpaid")).ToString("###,##0.#0")

                    '*************************************************************************************
                    If Val(uw.Item("Period") & "") = cnt And Val(uw.Item("Year") & "") = y Then
                        ' A star marks items due in the statement month, matching the "Invoiced *"
                        ' summary line.
                        rws.Item("Reference") = rws.Item("Reference") + " *"
                        rws.Item("InvNo") = rws.Item("InvNo") + " *"
                    End If

                    If IsDate(uw.Item("LastPaid")) Then
                        pmtDate = uw.Item("LastPaid")
                        If pmtDate.Month = cnt And pmtDate.Year = y Then
                            ' A hash marks items last paid in the statement month, matching the
                            ' "Paid #" lines. An item can carry both marks, as in "1234 * #".
                            rws.Item("Reference") = rws.Item("Reference") + " #"
                            rws.Item("InvNo") = rws.Item("InvNo") + " #"
                        End If
                    End If
                    '*************************************************************************************
                    If Val(uw.Item("Total") & "") <> 0 Then
                        ' Zero amounts are left blank rather than printed as 0.00.
                        rws.Item("Debit") = Val(uw.Item("Total")).ToString("###,##0.#0")
                    Else
                        rws.Item("Debit") = ""
                    End If
                    If Val(uw.Item("Paid") & "") <> 0 Then
                        rws.Item("Credit") = Val(uw.Item("Paid")).ToString("###,##0.#0")
                    Else
                        rws.Item("Credit") = ""
                    End If
                    ' Balance repeats this row's own unpaid amount; the running total goes in
                    ' Total.
                    rws.Item("Balance") = Val(uw.Item("Unpaid")).ToString("###,##0.#0")
                    StmtDetailsDS.Rows.Add(rws)
                    ' The row is already in the table, but the same DataRow is still updated.
                    ' Unpaid amounts of 100, 50 and -20 give Totals of 100.00, 150.00 and 130.00.
                    unpd1 += Val(uw.Item("Unpaid"))
                    rws.Item("Total") = unpd1.ToString("###,##0.#0")
                    ' The running total is written back to the source invoice row, which is
                    ' returned as the fifth table.
                    uw.Item("Balance") = (unpd1).ToString("###,##0.#0")
                Next

                aTimer.Stop()
                tmrList.Add("Create Open Item:    " & Format(aTimer.Elapsed.TotalSeconds, "0.000"))
                aTimer.Reset()
                aTimer.Start()

            Else
                '
                'Closed Item
                '
                If Not openItem Then
                    ' The closed-item layout has no summary or invoiced line. The opening-balance
                    ' row also serves as the title row for the InvNo, Unpaid and Acc. Total
                    ' columns.
                    rws = StmtDetailsDS.NewRow()
                    rws.Item("Date") = "Opening Balance"
                    rws.Item("Reference") = ""
                    rws.Item("Debit") = ""
                    rws.Item("Credit") = ""
                    rws.Item("Balance") = (Val(stmntRw.Item("OpenBal") & "")).ToString("###,##0.#0")
                    rws.Item("InvNo") = "Inv No."
                    rws.Item("Unpaid") = "Unpaid"
                    rws.Item("Total") = "Acc. Total"
                    StmtDetailsDS.Rows.Add(rws)

                    Dim unpd As Double

                    For i = 0 To allUnpaidDs.Tables(0).Rows.Count - 1
                        uw = allUnpaidDs.Tables(0).Rows(i)
                        rws = StmtDetailsDS.NewRow()
                        ' DueDate is assigned directly to the DateTime variable, unlike the
                        ' open-item branch, which converts it through text first.
                        dueDate = uw.Item("DueDate")
                        rws.Item("Date") = dueDate.ToString("dd MMM yyyy")
                        ' Both columns always show InvNo here, including for journal rows.
                        rws.Item("Reference") = uw.Item("InvNo")
                        rws.Item("InvNo") = uw.Item("InvNo")
                        rws.Item("Unpaid") = (Val(uw.Item("Unpaid"))).ToString("###,##0.#0")

                        If Val(uw.Item("Period") & "") = cnt And Val(uw.Item("Year") & "") = y Then
                            rws.Item("Reference") = rws.Item("Reference") + " *"
                            rws.Item("InvNo") = rws.Item("InvNo") + " *"
                        End If

                        If IsDate(uw.Item("LastPaid")) Then
                            pmtDate = uw.Item("LastPaid")
                            If pmtDate.Month = cnt And pmtDate.Year = y Then
                                rws.Item("Reference") = rws.Item("Reference") + " #"
                                rws.Item("InvNo") = rws.Item("InvNo") + " #"
                            End If
                        End If

                        If Val(uw.Item("Total") & "") <> 0 Then
                            rws.Item("Debit") = Val(uw.Item("Total")).ToString("###,##0.#0")
                        Else
                            rws.Item("Debit") = ""
                        End If
                        If Val(uw.Item("Paid") & "") <> 0 Then
                            rws.Item("Credit") = Val(uw.Item("Paid")).ToString("###,##0.#0")
                        Else
                            rws.Item("Credit") = ""
                        End If
                        rws.Item("Balance") = Val(uw.Item("Unpaid")).ToString("###,##0.#0")
                        StmtDetailsDS.Rows.Add(rws)
                        ' unpd is separate from the open-item total, and the running total works
                        ' the same way. Its result is written to both the statement row and the
                        ' source invoice row.
                        unpd += Val(uw.Item("Unpaid"))
                        rws.Item("Total") = (unpd).ToString("###,##0.#0")
                        uw.Item("Balance") = (unpd).ToString("###,##0.#0")
                    Next

                    ' One "Paid #" line is written for every receipt row, even when Received is
                    ' zero. Discounts and receipt references are not shown in this layout.
                    For i = 0 To pmtsDs.Tables(0).Rows.Count - 1
                        rws = StmtDetailsDS.NewRow()
                        rws.Item("Date") = ""
                        rws.Item("Reference") = "Paid #"
                        rws.Item("Debit") = ""
                        rws.Item("Credit") = Val(pmtsDs.Tables(0).Rows(i).Item("Received") & "").ToString("###,##0.#0")
                        rws.Item("Balance") = ""
                        rws.Item("InvNo") = ""
                        rws.Item("Unpaid") = ""
                        rws.Item("Total") = ""
                        StmtDetailsDS.Rows.Add(rws)
                    Next

                    ' The closing balance is the customer's Total, not the opening balance
                    ' adjusted by the lines above.
                    rws = StmtDetailsDS.NewRow()
                    rws.Item("Date") = "Closing Balance"
                    rws.Item("Reference") = ""
                    rws.Item("Debit") = ""
                    rws.Item("Credit") = ""
                    '*************************************************************************************
                    rws.Item("Balance") = (Val(stmntRw.Item("Total") & "")).ToString("###,##0.#0")
                    ' Continues the same three-column prompt used in the open-item layout.
                    rws.Item("InvNo") = "Please Tick the"
                    rws.Item("Unpaid") = "Invoices you"
                    rws.Item("Total") = "are paying.    "
                    StmtDetailsDS.Rows.Add(rws)

                    aTimer.Stop()
                    tmrList.Add("Create Closed Item:    " & Format(aTimer.Elapsed.TotalSeconds, "0.000"))
                    aTimer.Reset()
                    aTimer.Start()
                End If
            End If
            '#############################################################################################################################            finish

            For i = 0 To StmtDetailsDS.Rows.Count - 1
                ' Unmarked rows get black text and alternate shading by their position in the
                ' whole table, with headers and spacers counted. Even rows are Gainsboro and odd
                ' rows are Transparent, so in the open-item layout the summary heading is row 0
                ' and shaded, and the opening balance is row 1 and clear.
                If IsDBNull(StmtDetailsDS.Rows(i).Item("rw_fontcolour")) Then
                    StmtDetailsDS.Rows(i).Item("rw_fontcolour") = "Black"
                    If i Mod 2 = 0 Then
                        StmtDetailsDS.Rows(i).Item("rw_shade") = "Gainsboro"
                    Else
                        StmtDetailsDS.Rows(i).Item("rw_shade") = "Transparent"
                    End If
                Else
                    ' Header rows marked earlier are overwritten with White on Navy.
                    StmtDetailsDS.Rows(i).Item("rw_fontcolour") = "White"
                    StmtDetailsDS.Rows(i).Item("rw_shade") = "Navy"
                End If
            Next

            ' Tables are added in a fixed order: info, pbsinfo, customer, StmtDetails and the
            ' invoice list. Each one is copied because a DataTable can belong to only one DataSet.
            errDs.Tables.Add(statementDs.Tables(0).Copy)
            errDs.Tables.Add(ds.Tables(0).Copy)
            errDs.Tables.Add(trnsDs.Tables(0).Copy)
            errDs.Tables.Add(StmtDetailsDS.Copy)
            errDs.Tables.Add(allUnpaidDs.Tables(0).Copy)

            aTimer.Stop()
            tmrList.Add("Finished:    " & Format(aTimer.Elapsed.TotalSeconds, "0.000"))
            ' The non-"!" name tells the caller that every stage completed.
            errDs.DataSetName = "NewDataSet"
            Return errDs

        Catch ex As System.Exception
            ' Any exception is reported only through the name. Tables already added before the
            ' failure may remain, so callers should check the name rather than the number of
            ' tables.
            errDs.DataSetName = "!" & (ex.Message)
            Return errDs
        End Try
    End Function


End Class
