Option Compare Text
Imports PeachOnlineServer.Shared
Imports GemBox.Spreadsheet ' For Export


Partial Public Class GenerateXLReport


#Region "Report"
    ''' <summary>
    ''' Fills the accumulator columns of dtSupplier in place and returns that same table. On any
    ''' exception it still returns the table, but with TableName set to "!" plus the message, so
    ''' callers must check TableName for errors. summaryOnly picks the key: supplier code, or the
    ''' grouping field in summary mode.
    ''' </summary>
    Public Function SupplierReconciliation(ByVal summaryOnly As Boolean, ByVal grpbyfld As String, ByVal dbLocation As String, ByVal dtSupplier As DataTable, ByVal formName As String, ByVal serverIP As String) As DataTable
        Dim dtTrans As New DataTable
        Args.Data = ""
        Args.DataFunction = "Generating Report..."
        Args.DataDuration = 0
        Args.DataSuccess = True
        Args.FormName = formName

        RaiseEvent Report_Progress("FentaZa", Args)

        Try

            Dim dtInfo As DataTable
            Dim fld, sql As String

            sql = "Select Name, PbsDate from Info"
            ' An empty serverIP reads the database directly. Otherwise the query travels to the
            ' server packed into a parameter string.
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(sql, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                sql = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=" & "pbs.mdb" & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, sql).Tables(0)
            End If

            ' Without an Info row there is no period date. The throw is caught below and becomes
            ' the "!" TableName.
            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")

            Dim i, j, z As Integer
            Dim suppcode As String
            suppcode = ""
            Dim arrKey(1) As DataColumn
            Dim drS As DataRow

            ' In summary mode the key is the grouping field with its dots removed, e.g.
            ' "supplier.area" gives "supplierarea". This matches the alias given to that column in
            ' the transaction query.
            If Not summaryOnly Then
                fld = "suppliersuppcode"
            Else
                fld = grpbyfld.Replace(".", "")
            End If
            j = dtSupplier.Rows.Count

            ' Blank keys become the character with code 31, so they can sit in the primary key.
            ' Transactions with a blank key get the same character and land on that row.
            For i = 0 To j - 1
                If xTrim(dtSupplier.Rows(i)(fld)) = "" Then dtSupplier.Rows(i)(fld) = Convert.ToChar(31)
                ' Asc reads only the first character, so any key starting with a space collapses
                ' to a single space. This matches transaction keys mapped to a space below.
                If Asc(dtSupplier.Rows(i)(fld) & "") = 32 Then dtSupplier.Rows(i)(fld) = Convert.ToChar(32)
            Next i

            ' The "formula_" prefix must be stripped before the key column is looked up and before
            ' the accumulator columns are addressed by plain names.
            For z = 0 To dtSupplier.Columns.Count - 1
                dtSupplier.Columns(z).ColumnName = dtSupplier.Columns(z).ColumnName.Replace("formula_", "")
            Next z
            arrKey(0) = dtSupplier.Columns(fld)
            ' The primary key makes Rows.Find a keyed lookup. Duplicate key values make this
            ' assignment throw, which ends in the catch.
            dtSupplier.PrimaryKey = arrKey


            Dim edate, estartdate As Date

            'Start reading results of query that has all transaction values of interest
            Dim startdateStr As String
            Dim enddateStr As String
            Dim outst As String

            ' The literal "01" in the format moves the date to day 1 of PbsDate's month, e.g. a
            ' PbsDate on the 17th gives the 1st.
            estartdate = CDate(Format(dtInfo.Rows(0)("PbsDate"), "01/MMM/yyyy"))
            startdateStr = estartdate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            edate = CDate(dtInfo.Rows(0)("PbsDate")) 'get the value of the PBS date
            ' The end is rebuilt from the start, not from PbsDate: one month on, minus one day, is
            ' the month's last day, e.g. the 28th or 29th in February.
            edate = DateAdd(DateInterval.Month, 1, estartdate)
            edate = DateAdd(DateInterval.Day, -1, edate)
            enddateStr = edate.ToString("dd/MMM/yyyy", System.Globalization.CultureInfo.InvariantCulture)


            ' Only GI and SP rows are fetched, and only those dated or due on or after the period
            ' start. Rows both dated and due earlier never reach the loop.
            sql = "Select pbstrans.uid, pbstrans.date,pbstrans.duedate,pbstrans.suppcode,pbstrans.billto, pbstrans.trntype, pbstrans.area, pbstrans.toarea, pbstrans.orderno, pbstrans.enteredfrom"
            sql &= " ,pbstrans.cogs, pbstrans.total,pbstrans.unpaid, pbstrans.received, pbstrans.discount, pbstrans.pmtmethod,pbstrans.suspended"
            If grpbyfld > "" Then
                ' Each dotted part is bracketed by QuoteIdentifier, and the dotless alias makes
                ' dtTrans expose the same column name as fld.
                sql &= " ," & QuoteIdentifier(grpbyfld) & " as " & QuoteIdentifier(grpbyfld.Replace(".", ""))
            End If
            sql &= " from Pbs.Pbstrans left join supplier on supplier.suppcode = pbstrans.billto"
            sql &= " where (pbstrans.Date >= #" & startdateStr & "# or pbstrans.DueDate >= #" & startdateStr & "#)"
            sql &= " and (trntype='GI' or trntype ='SP') "
            sql &= " order by pbstrans.date"
            If serverIP = "" Then
                dtTrans = NetObj.GetPBSData(sql, "pbstrans", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                sql = "f=getpbsdatadx&sql=" & sql & "&lcn=" & dbLocation & "&db=" & "pbs.mdb" & "&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtTrans = NetObj.GetServerData(serverIP, sql).Tables(0)
            End If


            For i = 0 To dtTrans.Rows.Count - 1

                ' Progress is raised on row 0 and then every 100th row.
                If (i Mod 100 = 0) Then
                    Args.Data = i
                    If (i = 0) Then
                        Args.DataFunction = "Scanning Transactions..."
                    Else
                        Args.DataFunction = "Scanning Transactions: " & Str(i)
                    End If

                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If

                ' The transaction key is the right-trimmed billto in supplier mode, or the grouping
                ' value in summary mode, with blanks turned into the code-31 character as on the
                ' table side.
                If Not summaryOnly Then
                    If xTrim(dtTrans.Rows(i)("billto")) > "" Then
                        suppcode = RTrim(dtTrans.Rows(i)("billto") & "")
                    Else
                        suppcode = Convert.ToChar(31)
                    End If
                Else
                    If xTrim(dtTrans.Rows(i)(fld)) > "" Then
                        suppcode = dtTrans.Rows(i)(fld)
                    Else
                        suppcode = Convert.ToChar(31)
                    End If
                End If
                ' Keys starting with a control character below 31, or with a space, become a
                ' single space.
                If Asc(suppcode) < 31 Or Asc(suppcode) = 32 Then suppcode = " "

                If AscW(suppcode) > 30 Then

                    If Not summaryOnly Then
                        drS = dtSupplier.Rows.Find(suppcode)
                    Else
                        drS = dtSupplier.Rows.Find(suppcode)
                    End If

                    ' Transactions whose key has no row in dtSupplier add to nothing.
                    If Not IsNothing(drS) Then

                        ' Non-suspended GI totals go to every bucket whose test they pass. A row
                        ' dated and due inside the period adds to both invgenmtd and invdatedmtd.
                        If dtTrans.Rows(i)("Trntype") = "GI" Then
                            If dtTrans.Rows(i)("Suspended") = False Then
                                If dtTrans.Rows(i)("Date") >= estartdate And dtTrans.Rows(i)("Date") <= edate Then drS("invgenmtd") = Val(drS("invgenmtd") & "") + Val(dtTrans.Rows(i)("total") & "")
                            End If

                            If dtTrans.Rows(i)("DueDate") >= estartdate And dtTrans.Rows(i)("DueDate") <= edate And dtTrans.Rows(i)("Suspended") = False Then drS("invdatedmtd") = Val(drS("invdatedmtd") & "") + Val(dtTrans.Rows(i)("total") & "")
                            If dtTrans.Rows(i)("Date") >= estartdate And dtTrans.Rows(i)("DueDate") > edate And dtTrans.Rows(i)("Suspended") = False Then drS("invfwdmtd") = Val(drS("invfwdmtd") & "") + Val(dtTrans.Rows(i)("total") & "")

                            If dtTrans.Rows(i)("Date") >= estartdate And dtTrans.Rows(i)("DueDate") < estartdate And dtTrans.Rows(i)("Suspended") = False Then drS("invpriormtd") = Val(drS("invpriormtd") & "") + Val(dtTrans.Rows(i)("total") & "")

                        End If

                        ' SP rows add received plus discount, e.g. 90 and 10 add 100, with no
                        ' Suspended test.
                        If dtTrans.Rows(i)("Trntype") = "SP" Then
                            If dtTrans.Rows(i)("Date") >= estartdate And dtTrans.Rows(i)("Date") <= edate Then drS("recgenmtd") = Val(drS("recgenmtd") & "") + Val(dtTrans.Rows(i)("received") & "") + Val(dtTrans.Rows(i)("discount") & "")

                            If dtTrans.Rows(i)("DueDate") >= estartdate And dtTrans.Rows(i)("DueDate") <= edate Then drS("recdatedmtd") = Val(drS("recdatedmtd") & "") + Val(dtTrans.Rows(i)("received") & "") + Val(dtTrans.Rows(i)("discount") & "")

                            If dtTrans.Rows(i)("Date") >= estartdate And dtTrans.Rows(i)("DueDate") < estartdate Then drS("recpriormtd") = Val(drS("recpriormtd") & "") + Val(dtTrans.Rows(i)("received") & "") + Val(dtTrans.Rows(i)("discount") & "")

                        End If

                        ' These two buckets take GI totals whether or not the row is suspended.
                        If dtTrans.Rows(i)("Trntype") = "GI" Then

                            ' priorfwd holds rows dated before the period but due in or after it.
                            ' Only such rows pass the query through their due date.
                            If dtTrans.Rows(i)("Date") < estartdate And dtTrans.Rows(i)("DueDate") >= estartdate Then drS("priorfwd") = Val(drS("priorfwd") & "") + Val(dtTrans.Rows(i)("total") & "")
                            If dtTrans.Rows(i)("DueDate") > edate Then drS("fwddated") = Val(drS("fwddated") & "") + Val(dtTrans.Rows(i)("total") & "")

                        End If
                    End If

                Else
                    outst = "dummy"
                End If

            Next i

            Dim dr As DataRow

            For i = 0 To dtSupplier.Rows.Count - 1
                dr = dtSupplier.Rows(i)
                ' Val of an empty string is 0, so empty accumulators count as zero. Example:
                ' openbal 100, priorfwd 50, invgenmtd 200, recgenmtd 80, suppliertotal 250,
                ' fwddated 20 gives 100+50+(200-80-250)-20 = 0.
                dr("variance") = Val(dr("supplieropenbal") & "") + Val(dr("priorfwd") & "") + (Val(dr("invgenmtd") & "") - Val(dr("recgenmtd") & "") - Val(dr("suppliertotal") & "")) - Val(dr("fwddated") & "")
            Next i

            ' The returned table no longer enforces the key, and the key column accepts nulls
            ' again.
            dtSupplier.PrimaryKey = Nothing
            dtSupplier.Columns(fld).AllowDBNull = True

            Return dtSupplier

        Catch ex As Exception
            ' Sums added before the failure remain in the returned rows.
            dtSupplier.TableName = "!" & ex.Message
            Return dtSupplier

        End Try
    End Function

    ''' <summary>
    ''' Wraps each dotted part in brackets after removing any brackets already in it, e.g.
    ''' "supplier.area" becomes "[supplier].[area]".
    ''' </summary>
    Private Shared Function QuoteIdentifier(ByVal name As String) As String
        Dim parts() As String = name.Split("."c)
        For k As Integer = 0 To parts.Length - 1
            parts(k) = "[" & parts(k).Replace("[", "").Replace("]", "") & "]"
        Next k
        Return String.Join(".", parts)
    End Function

#End Region

End Class
