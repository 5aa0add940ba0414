Option Compare Text

Partial Public Class GenerateXLReport
    Public Function GenerateCustGrphStats(ByVal dbLocation As String, ByVal dtCustomer As DataTable, ByVal strSQL As String, ByVal grpByFld As String, ByVal grpByFld2 As String, ByVal rptName As String, ByVal rptextraOptions As String, ByVal formName As String, ByVal ServerIP As String) As DataTable
        Try
            ' PbsDate from this query is the current period: its month becomes column 24, and
            ' every other month column is counted back from it.
            Dim InfoSQL As String = "Select pbsdate, activated999,LastGenerated from info,pbsinfo,businfo"
            Dim InfoTable As DataTable = Nothing
            ' An empty ServerIP reads the local database through GetPBSData. Otherwise the same
            ' query is packed into a name=value request string and sent to the server at ServerIP.
            If ServerIP = "" Then
                InfoTable = NetObj.GetPBSData(InfoSQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim sql As String = "f=getpbsdatadx&sql=" & InfoSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                InfoTable = NetObj.GetServerData(ServerIP, sql).Tables(0)
            End If
            ' With no info row there is no period date to align months against. The exception is
            ' caught below, so the caller gets the table back with the message in its name.
            If InfoTable.Rows.Count = 0 Then Throw New ArgumentException("Info Data Not found...")
            Dim PeriodDate As Date = InfoTable.Rows(0).Item("PbsDate")
            Dim p_mth As Integer = Month(PeriodDate)
            Dim p_yr As Integer = Year(PeriodDate)
            Dim grp2 As String = ""
            Dim grp3 As String = ""
            ' Grouping fields are only used in summary mode. Otherwise grpByFld and grpByFld2 are
            ' ignored, and each row is matched by customer code alone.
            If summaryOnly Then
                If grpByFld > "" Then
                    grp2 = grpByFld
                End If
                If grpByFld2 > "" Then
                    If grp2 = "" Then grp2 = grpByFld2 Else grp3 = grpByFld2
                End If
            End If

            ' Args is not created in this method, so it must be assigned before the call. It is
            ' reused for every progress event, so handlers see only its latest values.
            Args.Data = ""
            Args.DataFunction = "Generating Customer Statistics..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            Dim row As DataRow
            Dim Rec As Integer = 0
            Dim sql2 As String
            Dim dt2 As DataTable

            Dim Yr As Integer
            Dim Mth As Integer
            Dim relCol As Integer
            Dim MnthsOrdered As Integer
            Dim ndx As Integer
            Dim ds As DataSet
            Dim row1 As DataRow
            Dim newFrom As Date

            ' Blank key values are replaced with Chr(31) before the primary key is set below. A
            ' blank customer code or group value still gets a distinct, non-empty key.
            For Rec = 0 To dtCustomer.Rows.Count - 1
                If grp2 = "" Then
                    If xTrim(dtCustomer.Rows(Rec).Item("CustomerCustCode")) = "" Then dtCustomer.Rows(Rec).Item("CustomerCustCode") = Chr(31)
                    If Asc(dtCustomer.Rows(Rec).Item("CustomerCustCode") & "") = 32 Then dtCustomer.Rows(Rec).Item("CustomerCustCode") = Chr(32)
                End If
                If grp2 > "" Then
                    If xTrim(dtCustomer.Rows(Rec).Item(grp2.Replace(".", ""))) = "" Then dtCustomer.Rows(Rec).Item(grp2.Replace(".", "")) = Chr(31)
                End If
                If grp3 > "" Then
                    If xTrim(dtCustomer.Rows(Rec).Item(grp3.Replace(".", ""))) = "" Then dtCustomer.Rows(Rec).Item(grp3.Replace(".", "")) = Chr(31)
                End If
            Next
            ' index holds the lookup values for Rows.Find. It has one element for a single key
            ' column and is widened to two when both group fields are used.
            Dim index(0) As Object
            If grp2 = "" And grp3 = "" Then
                ' Setting PrimaryKey requires every key value to be unique. Duplicate codes or
                ' group values throw here and end up in the Catch.
                dtCustomer.PrimaryKey = {dtCustomer.Columns("CustomerCustCode")}
            End If


            If grp2 > "" And grp3 = "" Then
                dtCustomer.PrimaryKey = {dtCustomer.Columns(grp2.Replace(".", ""))}
            End If

            If grp2 > "" And grp3 > "" Then
                ReDim index(1)
                dtCustomer.PrimaryKey = {dtCustomer.Columns(grp2.Replace(".", "")), dtCustomer.Columns(grp3.Replace(".", ""))}
            End If
            Dim ScolSum As String = ""
            Dim ScolCurr As String = ""
            Dim ScolPrior As String = ""
            Dim ScolAve As String = ""
            Dim ScolAveCurr As String = ""
            Dim ScolAvePrior As String = ""
            Dim PcolSum As String = ""
            Dim PcolCurr As String = ""
            Dim PcolPrior As String = ""
            Dim PcolAve As String = ""
            Dim PcolAveCurr As String = ""
            Dim PcolAvePrior As String = ""
            Dim GcolSum As String = ""
            Dim GcolCurr As String = ""
            Dim GcolPrior As String = ""
            Dim GcolAve As String = ""
            Dim GcolAveCurr As String = ""
            Dim GcolAvePrior As String = ""

            ' Each total and average column is looked up with a formula_ name first and a plain
            ' name second. An empty string means that figure is not produced.
            If dtCustomer.Columns.Contains("formula_sTotal") Then ScolSum = "formula_sTotal" Else If dtCustomer.Columns.Contains("sTotal") Then ScolSum = "sTotal"
            If dtCustomer.Columns.Contains("formula_sTotalCurr") Then ScolCurr = "formula_sTotalCurr" Else If dtCustomer.Columns.Contains("sTotalCurr") Then ScolCurr = "sTotalCurr"
            If dtCustomer.Columns.Contains("formula_sTotalPrior") Then ScolPrior = "formula_sTotalPrior" Else If dtCustomer.Columns.Contains("sTotalPrior") Then ScolPrior = "sTotalPrior"
            If dtCustomer.Columns.Contains("formula_sAve") Then ScolAve = "formula_sAve" Else If dtCustomer.Columns.Contains("sAve") Then ScolAve = "sAve"
            If dtCustomer.Columns.Contains("formula_sAveCurr") Then ScolAveCurr = "formula_sAveCurr" Else If dtCustomer.Columns.Contains("sAveCurr") Then ScolAveCurr = "sAveCurr"
            If dtCustomer.Columns.Contains("formula_sAvePrior") Then ScolAvePrior = "formula_sAvePrior" Else If dtCustomer.Columns.Contains("sAvePrior") Then ScolAvePrior = "sAvePrior"

            If dtCustomer.Columns.Contains("formula_pTotal") Then PcolSum = "formula_pTotal" Else If dtCustomer.Columns.Contains("pTotal") Then PcolSum = "pTotal"
            If dtCustomer.Columns.Contains("formula_pTotalCurr") Then PcolCurr = "formula_pTotalCurr" Else If dtCustomer.Columns.Contains("pTotalCurr") Then PcolCurr = "pTotalCurr"
            If dtCustomer.Columns.Contains("formula_pTotalPrior") Then PcolPrior = "formula_pTotalPrior" Else If dtCustomer.Columns.Contains("pTotalPrior") Then PcolPrior = "pTotalPrior"
            If dtCustomer.Columns.Contains("formula_pAve") Then PcolAve = "formula_pAve" Else If dtCustomer.Columns.Contains("pAve") Then PcolAve = "pAve"
            If dtCustomer.Columns.Contains("formula_pAveCurr") Then PcolAveCurr = "formula_pAveCurr" Else If dtCustomer.Columns.Contains("pAveCurr") Then PcolAveCurr = "pAveCurr"
            If dtCustomer.Columns.Contains("formula_pAvePrior") Then PcolAvePrior = "formula_pAvePrior" Else If dtCustomer.Columns.Contains("pAvePrior") Then PcolAvePrior = "pAvePrior"

            If dtCustomer.Columns.Contains("formula_gTotal") Then GcolSum = "formula_gTotal" Else If dtCustomer.Columns.Contains("gTotal") Then GcolSum = "gTotal"
            If dtCustomer.Columns.Contains("formula_gTotalCurr") Then GcolCurr = "formula_gTotalCurr" Else If dtCustomer.Columns.Contains("gTotalCurr") Then GcolCurr = "gTotalCurr"
            If dtCustomer.Columns.Contains("formula_gTotalPrior") Then GcolPrior = "formula_gTotalPrior" Else If dtCustomer.Columns.Contains("gTotalPrior") Then GcolPrior = "gTotalPrior"
            If dtCustomer.Columns.Contains("formula_gAve") Then GcolAve = "formula_gAve" Else If dtCustomer.Columns.Contains("gAve") Then GcolAve = "gAve"
            If dtCustomer.Columns.Contains("formula_gAveCurr") Then GcolAveCurr = "formula_gAveCurr" Else If dtCustomer.Columns.Contains("gAveCurr") Then GcolAveCurr = "gAveCurr"
            If dtCustomer.Columns.Contains("formula_gAvePrior") Then GcolAvePrior = "formula_gAvePrior" Else If dtCustomer.Columns.Contains("gAvePrior") Then GcolAvePrior = "gAvePrior"

            Dim RecSpend As Integer = 0
            Dim RecProfit As Integer = 0
            ' The month columns present, s1 to s24 and p1 to p24 in either naming, are counted.
            ' Each count is the divisor for that measure's overall average.
            For i = 1 To 24
                If dtCustomer.Columns.Contains("s" & Trim(Str(i))) Or dtCustomer.Columns.Contains("formula_s" & Trim(Str(i))) Then RecSpend = RecSpend + 1
                If dtCustomer.Columns.Contains("p" & Trim(Str(i))) Or dtCustomer.Columns.Contains("formula_p" & Trim(Str(i))) Then RecProfit = RecProfit + 1
            Next

            Dim reOrderFactor As Double = Val(getReportParam(rptextraOptions, "txtReOrderWeeks"))
            Dim MonthsOrdered As Integer = Val(getReportParam(rptextraOptions, "cboRODisplayMths"))
            Dim WeeksFactor As Integer = Val(getReportParam(rptextraOptions, "txtROFactor"))
            Dim PosQtyOnly As Boolean = NetObj.fnTrue(getReportParam(rptextraOptions, "chkROPosQtyOnly"))
            ' A positive cboRODisplayMths value replaces both column counts. It then sets the
            ' average divisor and the length of the date window.
            If MonthsOrdered > 0 Then
                RecSpend = MonthsOrdered
                RecProfit = MonthsOrdered
            End If
            MnthsOrdered = RecSpend
            If RecProfit > MnthsOrdered Then MnthsOrdered = RecProfit
            ' The window starts MnthsOrdered - 1 months before the period. For example, 24 months
            ' back from month 3 of year Y gives month 4 of year Y-2, so exactly 24 months are
            ' fetched.
            newFrom = DateAdd(DateInterval.Month, ((MnthsOrdered - 1) * -1), PeriodDate)
            Dim strFrom As String = strSQL.Replace(" where ", " left join CustGrph on Customer.CustCode=CustGrph.CustCode where ")
            Dim ndx2 As Integer = InStr(strFrom, " group by ", CompareMethod.Text)
            If ndx2 > 0 Then strFrom = Mid(strFrom, 1, ndx2 - 1)
            ndx = InStr(strFrom, " order by ", CompareMethod.Text)
            If ndx > 0 Then strFrom = Mid(strFrom, 1, ndx - 1)
            ndx = InStr(strFrom, " from ", CompareMethod.Text)
            If ndx > 0 Then strFrom = Mid(strFrom, ndx)

            Dim displayCols As String = ""
            ' Only the value columns that have matching month columns are selected.
            If RecSpend > 0 Then displayCols &= ",CustGrph.SalesVal"
            If RecProfit > 0 Then displayCols &= ",CustGrph.ProfitVal"

            If Not summaryOnly Then
                sql2 = "Select CustGrph.CustCode,CustGrph.Year,CustGrph.Month" & displayCols
            Else
                sql2 = "Select CustGrph.CustCode,CustGrph.Year,CustGrph.Month" & displayCols
                ' In summary mode the group fields are added to the selection. Each history row
                ' can then be matched to its group's row in dtCustomer.
                If grpByFld > "" Then sql2 &= "," & grpByFld
                If grpByFld2 > "" Then sql2 &= "," & grpByFld2
            End If
            sql2 = sql2 & " " & strFrom
            sql2 = sql2 & " And CustGrph.CustCode >'.' "  'exclude summary rows from getting to report
            ' The year/month pair is compared as a unit. It keeps later years whole, and only
            ' months on or after the start month in the start year.
            sql2 = sql2 & " and (CustGrph.Year > " & Str(Year(newFrom))
            sql2 = sql2 & " or (CustGrph.Year = " & Str(Year(newFrom)) & " and CustGrph.Month >= " & Str(Month(newFrom)) & "))"
            sql2 = sql2 & " order by CustGrph.CustCode,CustGrph.Year,CustGrph.Month"
            If ServerIP = "" Then
                ds = NetObj.GetPBSData(sql2, "CustGrph", dbLocation, "", 0, False, "", "", False, "")
            Else
                ' In the server request, & would end the sql parameter, so it and < are swapped
                ' for other characters before sending.
                sql2 = sql2.Replace("<", "`").Replace("&", "^")
                Dim sql As String = "f=getpbsdatadx&sql=" & sql2 & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                ds = NetObj.GetServerData(ServerIP, sql)
            End If

            ' A DataSetName starting with "!" carries an error message. Throwing it routes the
            ' error to the same "!" convention used when returning.
            If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
            dt2 = ds.Tables(0)
            For Rec = 0 To dt2.Rows.Count - 1
                row1 = dt2.Rows(Rec)

                If grp2 = "" And grp3 = "" Then index(0) = row1("CustCode") & ""
                ' Key columns in dtCustomer have their dots removed, while result columns are read
                ' with the "customer." prefix dropped. For example, customer.Area is column
                ' customerArea in dtCustomer and Area in the results.
                If grp2 > "" And grp3 = "" Then index(0) = row1(grp2.Replace("customer.", "")) & ""
                If grp2 > "" And grp3 > "" Then
                    index(0) = row1(grp2.Replace("customer.", "")) & ""
                    index(1) = row1(grp3.Replace("customer.", "")) & ""
                End If

                ' History for customers or groups not in dtCustomer finds no row and is skipped.
                ' Progress reporting still happens for it.
                row = dtCustomer.Rows.Find(index)
                If Not IsNothing(row) Then
                    Mth = row1("Month")
                    Yr = row1("Year")
                    ' relCol is the month offset from the period plus 24. With period month 3 of
                    ' year Y: month 3 of Y gives 24, month 4 of Y-1 gives 4 - 12 - 3 + 24 = 13,
                    ' and month 3 of Y-1 gives 12. Months outside 1 to 24 are dropped.
                    relCol = (Mth + Yr * 12) - ((p_mth + p_yr * 12)) + 24
                    If relCol >= 1 And relCol <= 24 Then
                        Dim colS As String = ""
                        Dim colP As String = ""
                        Dim colG As String = ""
                        colS = ""
                        ' A formula_ month column takes precedence over the plain one, matching
                        ' how the total columns were chosen.
                        If dtCustomer.Columns.Contains("formula_s" & Trim(Str(relCol))) Then
                            colS = "formula_s" & Trim(Str(relCol))
                        ElseIf dtCustomer.Columns.Contains("s" & Trim(Str(relCol))) Then
                            colS = "s" & Trim(Str(relCol))
                        End If

                        If colS > "" Then
                            If LCase(Mid(colS, 1, 1)) = "s" Or LCase(Mid(colS, 1, 9)) = "formula_s" Then
                                ' Values are added rather than assigned. In grouped mode many
                                ' customers share one row and month. Val on the value joined with
                                ' "" turns DBNull or blank into 0.
                                row(colS) = Val(row(colS) & "") + Val(row1("SalesVal") & "")
                                If ScolSum > "" Then
                                    row(ScolSum) = Val(row(ScolSum) & "") + Val(row1("SalesVal") & "")
                                    ' The average is recomputed on every history row as the
                                    ' running total divided by the number of month columns. It
                                    ' does not use the months that actually had sales. For
                                    ' example, 1200 over 24 columns gives 50.
                                    If ScolAve > "" And RecSpend > 0 Then row(ScolAve) = Val(row(ScolSum) & "") / RecSpend
                                End If

                                If ScolCurr > "" Then
                                    ' Columns 13 to 24 are the latest twelve months and 1 to 12
                                    ' the twelve before. Both averages always divide by 12,
                                    ' whatever the number of months with data.
                                    If relCol >= 13 And relCol <= 24 Then
                                        row(ScolCurr) = Val(row(ScolCurr) & "") + Val(row1("SalesVal") & "")
                                        If ScolAveCurr > "" Then row(ScolAveCurr) = Val(row(ScolCurr) & "") / 12
                                    End If
                                End If

                                If ScolPrior > "" Then
                                    If relCol >= 1 And relCol <= 12 Then
                                        row(ScolPrior) = Val(row(ScolPrior) & "") + Val(row1("SalesVal") & "")
                                        If ScolAvePrior > "" Then row(ScolAvePrior) = Val(row(ScolPrior) & "") / 12
                                    End If
                                End If
                            End If
                        End If

                        colP = ""
                        If dtCustomer.Columns.Contains("formula_p" & Trim(Str(relCol))) Then
                            colP = "formula_p" & Trim(Str(relCol))
                        ElseIf dtCustomer.Columns.Contains("p" & Trim(Str(relCol))) Then
                            colP = "p" & Trim(Str(relCol))
                        End If

                        If colP > "" Then
                            If LCase(Mid(colP, 1, 1)) = "p" Or LCase(Mid(colP, 1, 9)) = "formula_p" Then
                                row(colP) = Val(row(colP) & "") + Val(row1("ProfitVal") & "")
                                If PcolSum > "" Then
                                    row(PcolSum) = Val(row(PcolSum) & "") + Val(row1("ProfitVal") & "")
                                    ' Profit averages follow the sales rule, dividing by the
                                    ' profit column count.
                                    If PcolAve > "" And RecProfit > 0 Then row(PcolAve) = Val(row(PcolSum) & "") / RecProfit
                                End If
                                If PcolCurr > "" Then
                                    If relCol >= 13 And relCol <= 24 Then

                                        row(PcolCurr) = Val(row(PcolCurr) & "") + Val(row1("ProfitVal") & "")
                                        If PcolAveCurr > "" Then row(PcolAveCurr) = Val(row(PcolCurr) & "") / 12
                                    End If
                                End If
                                If PcolPrior > "" Then
                                    If relCol >= 1 And relCol <= 12 Then

                                        row(PcolPrior) = Val(row(PcolPrior) & "") + Val(row1("ProfitVal") & "")
                                        If PcolAvePrior > "" Then row(PcolAvePrior) = Val(row(PcolPrior) & "") / 12
                                    End If
                                End If
                            End If
                        End If

                        colG = ""
                        If dtCustomer.Columns.Contains("formula_g" & Trim(Str(relCol))) Then
                            colG = "formula_g" & Trim(Str(relCol))
                        ElseIf dtCustomer.Columns.Contains("g" & Trim(Str(relCol))) Then
                            colG = "g" & Trim(Str(relCol))
                        End If

                        ' The margin is only written when sales, profit and margin columns all
                        ' exist for this month. It is profit divided by the accumulated sales, so
                        ' 25 on 100 gives 0.25, and zero sales gives 0.
                        If colG > "" And colS > "" And colP > "" Then
                            If Val(row(colS) & "") <> 0 Then
                                row(colG) = Val(row(colP) & "") / Val(row(colS) & "")
                            Else
                                row(colG) = 0
                            End If
                            ' The overall margin is recomputed from the running totals after each
                            ' row, so the final value reflects all months added.
                            If ScolSum > "" And PcolSum > "" And GcolSum > "" Then
                                If Val(row(ScolSum) & "") <> 0 Then
                                    row(GcolSum) = Val(row(PcolSum) & "") / Val(row(ScolSum) & "")
                                Else
                                    row(GcolSum) = 0
                                End If
                            End If
                        End If
                    End If
                End If


                ' Progress is raised on history row 0 and every 1000th row after it. Rec counts
                ' history rows, not customers.
                If Rec Mod 1000 = 0 Then
                    Args.Data = Rec
                    Args.DataFunction = "Generating Reorder Stats :   " & Str(Rec)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
            Next

            ' The key is removed once matching is done, so the returned table no longer enforces
            ' unique key values.
            dtCustomer.PrimaryKey = Nothing
            dtCustomer.Columns(0).AllowDBNull = True 'was turned off to create a suitable primary key
            ' The group key columns are assumed to sit at positions 1 and 2, after the first
            ' column.
            If grp2 > "" Then dtCustomer.Columns(1).AllowDBNull = True
            If grp3 > "" Then dtCustomer.Columns(2).AllowDBNull = True

            If orderByPerformance Then
                Dim dv As DataView = dtCustomer.DefaultView
                ' The sort column is the first that exists in this order: current-year sales,
                ' profit and margin, then overall sales, profit and margin. Ties fall back to the
                ' first column in ascending order.
                Dim ScolSort As String = ScolCurr
                If ScolSort = "" Then ScolSort = PcolCurr
                If ScolSort = "" Then ScolSort = GcolCurr
                If ScolSort = "" Then ScolSort = ScolSum
                If ScolSort = "" Then ScolSort = PcolSum
                If ScolSort = "" Then ScolSort = GcolSum
                If ScolSort > "" Then
                    dv.Sort = ScolSort & " Desc, " & dtCustomer.Columns(0).ColumnName
                    ' ToTable builds a new table in sorted order. The caller must use the returned
                    ' table, not the one passed in.
                    dtCustomer = dv.ToTable()
                End If
            End If
            Return dtCustomer

        Catch ex As Exception
            ' Errors are returned, not thrown. A table name starting with "!" marks a failure, and
            ' the rows may already hold part of the figures.
            dtCustomer.TableName = "!" & ex.Message
            Return dtCustomer
        End Try
    End Function

End Class
