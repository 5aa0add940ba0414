' Builds the data set behind a report. It loads the .rdl definition from the Reports folder, takes
' each CommandText query, rewrites it with the caller's filter, grouping and any needed joins,
' runs it through GetPBSData, and adds one result table per query to dsRpt. Some report files
' (trading summary, GST, balance-forward, stock-forward, price list, wizard) get their own
' handling before or after the query runs, keyed on the file name and the first table name in the
' query. Every table then gains rw_ layout columns. VB functions from the definition's Code
' element are compiled in memory and run against each row of the non-info tables. Failures come
' back as a DataSetName starting "!" rather than as exceptions. Option Compare Text makes =, >,
' Like and default InStr ignore case, while String.Replace stays case-sensitive.
Option Compare Text
Imports PeachOnlineServer.NetObj
Imports System.Xml
Imports Microsoft.Reporting.WebForms
Imports System.Reflection
Imports System.CodeDom.Compiler

Partial Public Class GenerateReport

    ''' <summary>
    ''' sqlOnly stops before a non-info query runs and returns its SQL as the DataSetName.
    ''' rptExtraOptions is read per report: "date%area" for the trading summary,
    ''' "supplier@priceLevel@finalFlag" for p_splist, and a plain date for the balance-forward and
    ''' stock-forward reports. wizardSQL is "query%header" and is used only when a command text is
    ''' exactly wizardDS. Returns dsRpt holding one table per command, or dsRpt with a DataSetName
    ''' starting "!" on failure.
    ''' </summary>
    Public Function GenerateReportData(ByVal sqlOnly As Boolean, _
        ByVal rptFile As String, _
        ByVal WhereSQL As String, _
        ByVal DBLocation As String, _
        ByVal RptFormat As Integer, _
        ByVal grp1 As String, _
        ByVal grp2 As String, _
        ByVal summ1 As Boolean, _
        ByVal summ2 As Boolean, _
        ByVal rptExtraOptions As String, _
        ByVal wizardSQL As String) As DataSet

        ' Set only on the two normal exits: the SQL-only data set, or dsRpt after the function
        ' step. The Catch and the empty-table-name exit return dsRpt directly.
        Dim report_ds As DataSet
        Try

            '1. get the info header
            '2, extract the SQL command

            Dim inFile() As Byte = Nothing
            Dim qrySQL As String = ""
            Dim sqlcmd As String = ""
            Dim singleRptName As String = ""
            Dim fromClause As String = ""
            Dim row_whereSQl As String = ""
            Dim groupCols As String = ""
            Dim reportText As String = "" ' The report heading
            ' True when the caller's filter names an area column of prodcsgn, pbstrans or
            ' stktrans. It decides whether area-specific product joins and columns are kept.
            Dim prodrep As Boolean = False
            Dim wzSQL As String = ""
            Dim warning() As Warning = Nothing
            Dim aBand() As String = Nothing
            ' Reset for every command, so only a command whose text is wizardDS gets the wizard
            ' treatment.
            Dim wizardDSDefn As Boolean = False
            ' Holds the raw and then summarised trading-summary table. For t_trdsum.rdl it
            ' replaces dt2 as the table added to dsRpt.
            Dim dt_Full As New DataTable

            Dim base As String = AppDomain.CurrentDomain.BaseDirectory()

            Dim row_FunctionsToRun As DataRow()
            Dim row_FunctionToRun As DataRow
            Dim eFn As String

            'Tradingsummary fields
            '====================
            Dim tradDate1 As Date
            Dim tdt2 As DateTime
            Dim dfrom, dto As String
            Dim fMth As Integer
            Dim fDteS As String
            Dim dateFiltered, csgn As String
            Dim i, [eNum], sNum, s_cnt, selPos1 As Integer
            Dim sTr, sds As String
            Dim dr As DataRow

            ' Now, open the XML file which contains the report definition.
            Dim XDocument As XmlDocument
            XDocument = New XmlDocument
            Dim report As New LocalReport

            'start the stopwatch
            Dim tmr As New Stopwatch
            tmr.Start()

            ' align rpt file name
            rptFile = LCase(rptFile)

            ' STEP 2
            ' open file if it's a .rdl file
            ' fname is the relative path

            Dim reportsDir As String = System.IO.Path.GetFullPath(base & "Reports\")
            Dim rptPath As String
            ' A name that already contains .rdl is used as it is; otherwise the extension is
            ' added. So "t_trdsum" and "t_trdsum.rdl" load the same file.
            If InStr(rptFile, ".rdl") > 0 Then
                rptPath = base & "Reports\" & rptFile
            Else
                rptPath = base & "Reports\" & rptFile & ".rdl"
            End If
            rptPath = System.IO.Path.GetFullPath(rptPath)
            ' GetFullPath resolves any .. segments first, so a name such as ..\x.rdl ends up
            ' outside reportsDir and is rejected. The trailing backslash on reportsDir stops a
            ' sibling folder whose name merely starts with Reports from passing the prefix test.
            If Not rptPath.StartsWith(reportsDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Invalid report file name.")
            End If
            XDocument.Load(rptPath)

            ' With Option Compare Text these InStr calls match in any case. Or evaluates all three
            ' tests; only the combined result matters.
            If InStr(WhereSQL, "prodcsgn.area") > 0 Or InStr(WhereSQL, "pbstrans.area") > 0 Or InStr(WhereSQL, "stktrans.area") > 0 Then
                prodrep = True
            Else
                prodrep = False
            End If

            ' Every CommandText element of the definition, in document order. The second loop uses
            ' this same order to pair each node with the table added for it.
            Dim XNodes As XmlNodeList = XDocument.GetElementsByTagName("CommandText")

            Dim fromPos As Integer = 0
            Dim tblPos As Integer = 0
            Dim singleTblName As String = ""

            ' STEP 2
            ' process report definitions
            For Each xnode In XNodes

                ' replace any cr/lf
                sqlcmd = xnode.innerText
                ' Line breaks become spaces so that the later searches for " from ", "where " and
                ' "group by " also find keywords that started a new line in the definition.
                sqlcmd = sqlcmd.Replace(vbLf, " ").Replace(vbCr, " ")
                ' STEP 3
                ' NOW WE HAVE THE COMMAND TEXT HERE
                '==============================================================
                ' if sqlcmd = "wizardDS" then user wants to use the wizard to run the report
                '==============================================================

                If LCase(sqlcmd) = "wizardds" Then
                    wizardDSDefn = True
                    ' wizardSQL must contain a "%". The part before it is the query run for this
                    ' command; the part after it becomes the info row's reportheader.
                    sqlcmd = wizardSQL.Split("%")(0)
                    wzSQL = wizardSQL.Split("%")(1)
                Else
                    wizardDSDefn = False
                End If

                '-------------------------------------------------------------

                If InStr(LCase(sqlcmd), " from ", CompareMethod.Text) > 0 Then
                    ' InStr gives the position of the leading space of " from ", so adding 6 lands
                    ' on the first character of the table list. The loop then copies characters up
                    ' to the next space.
                    fromPos = InStr(LCase(sqlcmd), " from ", CompareMethod.Text) + 6
                    singleTblName = ""
                    For tblPos = fromPos To Len(sqlcmd)
                        If Mid(sqlcmd, tblPos, 1) = " " Then
                            Exit For
                        End If
                        singleTblName = singleTblName & Mid(sqlcmd, tblPos, 1)
                    Next

                    singleTblName = singleTblName.Replace(vbLf, "").Replace(vbCr, "")
                    ' Example: "select * from (pbo.customer left join ..." yields "(pbo.customer",
                    ' which the bracket and prefix stripping turns into "customer". This name
                    ' selects the special cases below and is passed to GetPBSData.
                    singleTblName = singleTblName.Replace("(", "")
                    singleTblName = singleTblName.Replace(")", "")

                    singleTblName = singleTblName.Replace(",", "")

                    ' strip the any prefixes
                    singleTblName = singleTblName.Replace("pbo.", "")
                    singleTblName = singleTblName.Replace("pbs.", "")

                    singleTblName = Trim(singleTblName)
                    ' if we have no tablename then we forget it
                    If Trim(singleTblName) = "" Then
                        ' Returning here skips the remaining commands, the month headers and the
                        ' function step. dsRpt keeps only the tables added so far.
                        Return dsRpt
                    End If
                    '=============
                    ' TradingSummary
                    ' step 1 which file is info in?
                    If InStr(LCase(singleTblName), "info", CompareMethod.Text) > 0 Then
                        ' Info queries run unchanged: no filter, grouping or join rewriting is
                        ' applied, and control jumps straight to execution.
                        qrySQL = sqlcmd
                        GoTo endCommandSQL
                        ' nowork to be done
                    End If
                    ' Need to identify the trans table for the trading summary filter
                    If LCase(rptFile) = "t_trdsum.rdl" Then
                        ' The trading summary takes its own path: its queries get a fixed date
                        ' window and are then summarised. The generic filter and grouping rewrite
                        ' in the Else branch is skipped.
                        csgn = ""

                        If singleTblName = "pbstrans" Then
                            ' breakdown rptExtraOptions into actual date and area
                            If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                                ' Only the part before "%" is the report date. CDate parses it
                                ' using the current culture.
                                tradDate1 = CDate(rptExtraOptions.Split("%")(0))
                            Else
                                tradDate1 = CDate(rptExtraOptions)
                            End If
                            ' get the date minus - must work for 12 or 24 month trad-sums
                            tdt2 = DateAdd(DateInterval.Month, -23, tradDate1)
                            ' Assigning this string to a DateTime converts it back with the
                            ' current culture, which moves the start to day one of the month 23
                            ' months earlier. For a March report month the window starts on the
                            ' first of April two years before, giving 24 whole months.
                            tdt2 = "01" & "/" & Month(tdt2) & "/" & Year(tdt2)
                            dfrom = tdt2.ToString("dd/MMM/yyyy")
                            dto = tradDate1.ToString("dd/MMM/yyyy")
                            fMth = 7 ' month number of the first month
                            fDteS = "jul" ' first month as an alpha
                            If dsRpt.Tables.Contains("info") Then
                                ' YearEndMth comes from an info table added by an earlier command.
                                ' A blank or non-numeric value makes Val return 0, which the next
                                ' test turns back into the default of 7.
                                fMth = Val(dsRpt.Tables("info").Rows(0)("YearEndMth") & "") '  user set 1-12
                            End If
                            If fMth = 0 Then fMth = 7
                            fDteS = MonthName(fMth, True)
                            '========================================================
                            ' move any groups to the end to keep the group sql happy
                            '========================================================================
                            dateFiltered = ""
                            ' The tail from "group by " onward is cut off so the date filters can
                            ' be appended to the where clause, then put back. The filters begin
                            ' with " and ", so the command is expected to hold both a where clause
                            ' and a group by.
                            dateFiltered = Mid(sqlcmd, InStr(sqlcmd, "group by ", CompareMethod.Text), sqlcmd.Length)
                            ' remove the group text
                            sqlcmd = Mid(sqlcmd, 1, InStr(sqlcmd, "group by ", CompareMethod.Text) - 1)
                            ' add the date filter
                            sqlcmd = sqlcmd & " and pbstrans.duedate >= datevalue(#" & dfrom & "#)  "
                            sqlcmd = sqlcmd & " and pbstrans.duedate <= datevalue(#" & dto & "#)  "
                            ' A third lower bound: the first day of the configured month in the
                            ' start year. fDteS is the abbreviated month name from MonthName.
                            sqlcmd = sqlcmd & " and pbstrans.duedate >= datevalue(#" & "01" & "/" & fDteS & "/" & Year(tdt2) & "#)  "
                            ' add the group text back
                            sqlcmd = sqlcmd & dateFiltered

                        End If

                        ' Get the InstkVal of the products
                        If singleTblName = "prodcsgn" Then
                            If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                                'Get areas for SQL statement
                                csgn = rptExtraOptions.Split("%")(1)
                                If csgn > "" Then
                                    ' The consignment query is replaced outright by one total of
                                    ' instkval over every area other than csgn. Doubling single
                                    ' quotes keeps the area inside its SQL string literal.
                                    sqlcmd = "select sum(prodcsgn.instkval) as instkvalue from prodcsgn where prodcsgn.area <> '" & csgn.Replace("'", "''") & "'"
                                End If
                            End If
                        End If

                        ' Every trading-summary query runs here, including the replaced prodcsgn
                        ' total. Only the first table of the result is kept.
                        dt_Full = GetPBSData(sqlcmd, singleTblName, DBLocation, , , , , , , ).Tables(0)

                        If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                            'Get areas for SQL statement
                            tradDate1 = rptExtraOptions.Split("%")(0)
                            csgn = rptExtraOptions.Split("%")(1)
                        Else
                            tradDate1 = rptExtraOptions
                        End If


                        If singleTblName = "pbstrans" And LCase(rptFile) = "t_trdsum.rdl" Then
                            reportText = "24 Month Business Analysis"
                            dt_Full = CalcTradingSummary(DBLocation, dt_Full, tradDate1, "pbstrans", "")
                            ' CalcTradingSummary signals failure with a table name starting "!".
                            ' The message is copied to dsRpt.DataSetName and thrown, so the Catch
                            ' returns it to the caller.
                            If Mid(dt_Full.TableName, 1, 1) = "!" Then
                                dsRpt.DataSetName = (dt_Full.TableName)
                                Throw New Exception(dt_Full.TableName)
                            End If
                        End If

                        If singleTblName = "stktrans" And LCase(rptFile) = "t_trdsum.rdl" Then
                            dt_Full = CalcTradingSummary(DBLocation, dt_Full, tradDate1, "stktrans", "")
                            If Mid(dt_Full.TableName, 1, 1) = "!" Then
                                dsRpt.DataSetName = (dt_Full.TableName)
                                Throw New Exception(dt_Full.TableName)
                            End If
                        End If

                        If singleTblName = "product" Then
                            csgn = ""
                            If InStr(rptExtraOptions, "%", CompareMethod.Text) > 0 Then
                                csgn = (rptExtraOptions).Split("%")(1)
                            End If
                            ' The product table is summarised for the area after "%" only. With no
                            ' "%", csgn stays empty.
                            dt_Full = CalcTradingSummary(DBLocation, dt_Full, tradDate1, "product", csgn)
                        End If

                    Else
                        ' Everything before " from " is the select list. Later edits to the column
                        ' list work on this copy, while the from, where and group parts are cut
                        ' from sqlcmd separately.
                        singleRptName = Mid(sqlcmd, 1, InStr(sqlcmd, " from ", CompareMethod.Text) - 1)

                        If Not prodrep Then
                            ' need to strip out parts of the prod section if there is no area specified in the fields
                            singleRptName = singleRptName.Replace("and csgnstat.area = prodstat.area", "")
                            singleRptName = singleRptName.Replace("and prodstat.area = csgnstat.area", "")
                            singleRptName = singleRptName.Replace("prodcsgn.area,", "")
                            singleRptName = singleRptName.Replace("prodcsgn.", "product.")
                            singleRptName = singleRptName.Replace("csgnstat.", "prodstat.")
                            singleRptName = singleRptName.Replace("prodstat.area,", "")
                        End If

                        ' checkGrouping receives the select list together with all grouping and
                        ' summary choices, and returns the list used from here on.
                        singleRptName = checkGrouping(grp1, grp2, summ1, summ2, singleRptName, sqlcmd, rptFile)

                        ' extract the from clause with its table joins
                        fromClause = Mid(sqlcmd, InStr(sqlcmd, " from ", CompareMethod.Text), sqlcmd.Length)
                        ' The from clause runs from " from " up to the first where. Cutting at
                        ' group by also drops any order by after it; order by is cut only when
                        ' there is no group by.
                        If InStr(fromClause, "where ", CompareMethod.Text) > 0 Then
                            fromClause = Mid(fromClause, 1, InStr(fromClause, "where ", CompareMethod.Text) - 1)
                        End If
                        If InStr(fromClause, "group by ", CompareMethod.Text) > 0 Then
                            fromClause = Mid(fromClause, 1, InStr(fromClause, "group by ", CompareMethod.Text) - 1)
                        Else
                            If InStr(fromClause, "order by ", CompareMethod.Text) > 0 Then
                                fromClause = Mid(fromClause, 1, InStr(fromClause, "order by ", CompareMethod.Text) - 1)

                            End If
                        End If

                        ' we DO have to add the cust & sales joins if referenced
                        '=========================================================

                        If InStr(singleRptName, "salesman.", CompareMethod.Text) > 0 Then
                            If InStr(fromClause, "left join salesman", CompareMethod.Text) = 0 Then
                                ' only add the join if it doesn't already exist
                                fromClause = fromClause.Replace(" from ", " from (")
                                ' Wrapping the existing tables in parentheses nests the new join:
                                ' " from customer" becomes " from (customer left join salesman on
                                ' customer.salesman = salesman.code)". The join is skipped when
                                ' the from clause already has one.
                                fromClause = fromClause & " left join salesman on customer.salesman = salesman.code)"
                            End If
                        End If

                        '----------------
                        If InStr(singleRptName, "areas.", CompareMethod.Text) > 0 Then
                            If InStr(fromClause, "left join areas", CompareMethod.Text) = 0 Then
                                ' only add the join if it doesn't already exist
                                fromClause = fromClause.Replace(" from ", " from (")
                                fromClause = fromClause & " left join areas on customer.area = areas.code)"
                            End If
                        End If

                        ' some reports need to have the joining structure replaced to make them work
                        ' if not a prod report then remove the tables which do not join validly if the filter doesn't have a field from them 
                        If Not prodrep And LCase(Mid(rptFile, 1, 1)) = "p" Then
                            ' we don't have a prod/stock table so remove the missing link - otherwise no matches attained
                            fromClause = fromClause.Replace("((product left join prodcsgn on product.part = prodcsgn.part) left join csgnstat on prodcsgn.part = csgnstat.part and prodcsgn.area = csgnstat.area)", "(product left join prodstat on product.part = prodstat.part)")
                            ' For product reports (file name starting "p") without an area filter,
                            ' the consignment joins are swapped for a single product-to-prodstat
                            ' join. The search texts must match the definition's joins exactly,
                            ' including spacing and case, or nothing changes.
                            fromClause = fromClause.Replace("((product left join prodcsgn on product.part = prodcsgn.part) left join csgnstat on prodcsgn.part = csgnstat.part)", "(product left join prodstat on product.part = prodstat.part)")

                            fromClause = fromClause.Replace("(product left join prodcsgn on product.part = prodcsgn.part)", "product")
                            fromClause = fromClause.Replace("(product left join csgnstat on product.part = csgnstat.part)", "(product left join prodstat on product.part = prodstat.part)")

                        End If


                        ' Grouping?
                        ' are they asking for a group by on product structure?

                        ' we have group ( & group line)
                        If grp1 = "product.grpcode" Or grp2 = "product.grpcode" Then
                            ' Grouping on a code column needs its lookup table joined. addJoin
                            ' gets the join text only when the from clause does not already
                            ' contain that join.
                            If InStr(fromClause, "left join [group]", CompareMethod.Text) = 0 Then
                                ' add the missing link in
                                fromClause = addJoin(fromClause, "left join [group] on product.grpcode = [group].code")
                            End If
                        End If

                        ' we have group subgroup (& group line)
                        If grp1 = "product.subgroup" Or grp2 = "product.subgroup" Then
                            ' missing link
                            If InStr(fromClause, "left join subgroup", CompareMethod.Text) = 0 Then
                                ' add the missing link in
                                fromClause = addJoin(fromClause, "left join subgroup on product.subgroup = subgroup.code")
                            End If
                        End If


                        ' we have group & SmmSup
                        If grp1 = "product.prefsupp" Or grp2 = "product.prefsupp" Then
                            ' missing join
                            If InStr(fromClause, "left join supplier", CompareMethod.Text) = 0 Then
                                ' add the missing link in
                                fromClause = addJoin(fromClause, "left join supplier on product.prefsupp = supplier.suppcode")
                            End If
                        End If

                        ' salesman addition to from
                        If grp1 = "customer.salesman" Or grp2 = "customer.salesman" Then
                            If InStr(fromClause, "left join salesman", CompareMethod.Text) = 0 Then
                                ' add the missing link in
                                fromClause = addJoin(fromClause, "left join salesman on customer.salesman = salesman.code")
                            End If
                        End If

                        'area addition to from
                        If grp1 = "customer.area" Or grp2 = "customer.area" Then
                            If InStr(fromClause, "left join areas", CompareMethod.Text) = 0 Then
                                ' add the missing link in
                                fromClause = addJoin(fromClause, "left join areas on customer.area = areas.code")
                            End If
                        End If


                        ' we have a where ....
                        If InStr(sqlcmd, "where ", CompareMethod.Text) > 0 Then
                            ' The command's own where clause is taken up to group by or order by,
                            ' then the caller's filter is appended with its "where " turned into "
                            ' and ". Example: "where product.active = true" plus "where
                            ' product.grpcode = 'A'" gives "where product.active = true   and
                            ' product.grpcode = 'A'".
                            row_whereSQl = Mid(sqlcmd, InStr(sqlcmd, "where ", CompareMethod.Text), sqlcmd.Length)

                            If InStr(row_whereSQl, "group by ", CompareMethod.Text) > 0 Then
                                row_whereSQl = Mid(row_whereSQl, 1, InStr(row_whereSQl, "group by ", CompareMethod.Text) - 1)
                            Else
                                If InStr(row_whereSQl, "order by ", CompareMethod.Text) > 0 Then
                                    row_whereSQl = Mid(row_whereSQl, 1, InStr(row_whereSQl, "order by ", CompareMethod.Text) - 1)
                                End If
                            End If

                            ' add the report filter to the where clause
                            row_whereSQl = row_whereSQl & " " & WhereSQL.Replace("where ", " and ")

                        Else
                            ' When the command has no where, the caller's filter becomes the whole
                            ' clause; it is expected to start with "where " if it is not empty.
                            row_whereSQl = WhereSQL
                        End If

                        ' check insert of area criteria into csgnstats part of report
                        If InStr(singleRptName, "csgnstat", CompareMethod.Text) > 0 And InStr(row_whereSQl, "prodcsgn.area", CompareMethod.Text) > 0 Then

                            ' Copies an area filter on prodcsgn onto csgnstat as well. The scan
                            ' starts 13 characters on, the length of "prodcsgn.area", and stops at
                            ' the second single quote.
                            selPos1 = InStr(row_whereSQl, "prodcsgn.area", CompareMethod.Text)

                            ' what's the qty of characters that are the area name?
                            s_cnt = 0
                            sNum = 0
                            For [eNum] = selPos1 + 13 To Len(row_whereSQl)
                                If Mid(row_whereSQl, [eNum], 1) = "'" Then
                                    If s_cnt = 0 Then
                                        s_cnt = [eNum]
                                    Else
                                        sNum = [eNum]
                                        Exit For
                                    End If
                                End If
                            Next

                            ' Example: in "... and prodcsgn.area = 'N' ..." sTr is "prodcsgn.area
                            ' = 'N'" (closing quote included), and the clause becomes
                            ' "prodcsgn.area = 'N' and csgnstat.area = 'N'". Every occurrence of
                            ' sTr is doubled this way.
                            sTr = Mid(row_whereSQl, selPos1, sNum + 1 - selPos1)

                            sds = sTr.Replace("prodcsgn.area", "csgnstat.area")
                            row_whereSQl = row_whereSQl.Replace(sTr, sTr & " and " & sds)
                        End If


                        ' we have a group by / order by
                        If InStr(sqlcmd, "group by ", CompareMethod.Text) > 0 Then
                            ' groupCols holds the command's tail from group by to the end of the
                            ' text, or from order by when there is no group by.
                            groupCols = Mid(sqlcmd, InStr(sqlcmd, "group by ", CompareMethod.Text), sqlcmd.Length)
                        Else

                            If InStr(sqlcmd, "order by ", CompareMethod.Text) > 0 Then
                                groupCols = Mid(sqlcmd, InStr(sqlcmd, "order by ", CompareMethod.Text), sqlcmd.Length)
                            End If
                        End If

                        ' remove any entries of prod/csch for the productliste report
                        If Not prodrep And LCase(Mid(rptFile, 1, 1)) = "p" Then
                            ' Keeps the grouping in line with the select list, which lost
                            ' prodcsgn.area in this same case above.
                            groupCols = groupCols.Replace("prodcsgn.area,", "")
                        End If

                        ' sort special select for stktrans/pbstrans report (2016) 
                        ' amended the select columns = duedate should be date for those tans other than sales
                        If InStr(LCase(singleRptName), "pbstrans", CompareMethod.Text) = 0 And InStr(LCase(fromClause), "pbstrans", CompareMethod.Text) = 0 And InStr(LCase(singleRptName), "stktrans", CompareMethod.Text) > 0 Then
                            ' the date field in stktrans = duedate
                            row_whereSQl = row_whereSQl.Replace("pbstrans.duedate", "stktrans.duedate")
                            ' Applies when the select list uses stktrans and neither the select
                            ' nor the from uses pbstrans: filter fields written against pbstrans
                            ' are mapped to stktrans. The specific mappings must come before the
                            ' generic "pbstrans." replacement, or custcode and suppcode would
                            ' become stktrans.custcode and stktrans.suppcode.
                            row_whereSQl = row_whereSQl.Replace("pbstrans.custcode", "stktrans.reference")
                            row_whereSQl = row_whereSQl.Replace("pbstrans.suppcode", "stktrans.reference")
                            row_whereSQl = row_whereSQl.Replace("pbstrans.area", "stktrans.fromarea")
                            row_whereSQl = row_whereSQl.Replace("pbstrans.", "stktrans.")
                        End If

                        ' The rebuilt query: the select list, the from clause with any added
                        ' joins, and the merged where clause.
                        qrySQL = Trim(singleRptName) & " " & Trim(fromClause) & " " & Trim(row_whereSQl)

                        ' if no order by then just add the group bys in the header section
                        If InStr(qrySQL, "order by ", CompareMethod.Text) = 0 Then
                            ' The command's group or order tail is appended only if the query has
                            ' no order by yet. The query can already have one when the caller's
                            ' filter ends in an order by.
                            qrySQL = qrySQL & " " & Trim(groupCols)
                        End If

                        ' collect results for the report filters hdr
                        reportText = Trim(WhereSQL).Replace(vbLf, "").Replace(vbCr, "")
                        ' With Option Compare Text, a blank or "." grouping is not greater than
                        ' ".", so only real group names are added to the heading.
                        If Trim(grp1) > "." Then
                            reportText = reportText & " Group By: " & UCase(grp1)
                        End If
                        If Trim(grp2) > "." Then
                            reportText = reportText & " / " & UCase(grp2)
                        End If
                        If summ1 Or summ2 Then
                            reportText = reportText & " / [Summary Only]"
                        End If
                        ' Turns the SQL filter into a readable heading. Example: "where
                        ' customer.area = 'N'" becomes "area :  N", because the where, the quotes
                        ' and the table prefix go and "=" becomes ": ". The ">:" and "<:" steps
                        ' then restore ">=" and "<=", so the duedate and date replacements can
                        ' match them.
                        If Trim(reportText) > "" Then
                            reportText = reportText.Replace("where ", "")
                            reportText = reportText.Replace("'", "")
                            reportText = reportText.Replace(" and ", " ")
                            reportText = reportText.Replace("order by ", "")
                            reportText = reportText.Replace("customer.", "")
                            reportText = reportText.Replace("product.", "")
                            reportText = reportText.Replace("pbstrans.", "")
                            reportText = reportText.Replace("lostsales.", "")
                            reportText = reportText.Replace("supplier.", "")
                            reportText = reportText.Replace("stktrans.", "")
                            reportText = reportText.Replace("csgnstat.", "")
                            reportText = reportText.Replace("prodcsgn.", "")
                            reportText = reportText.Replace("""", "")
                            reportText = reportText.Replace("(", "")
                            reportText = reportText.Replace(")", "")
                            reportText = reportText.Replace("=", ": ")
                            reportText = reportText.Replace(">:", ">=")
                            reportText = reportText.Replace("<:", "<=")
                            reportText = reportText.Replace("datevalue", "")
                            reportText = reportText.Replace("duedate >=", "Date From ")
                            reportText = reportText.Replace("duedate <=", " To ")
                            reportText = reportText.Replace("date >=", "Date From ")
                            reportText = reportText.Replace("date <=", " To ")
                        End If
                    End If

' Execution point shared by the rewritten queries and by the info query that jumped here
' unchanged.
endCommandSQL:
                    '==========================
                    ' STEP 4 send sql to app server for reading
                    '=========================
                    reportText = Trim(reportText)
                    Dim dt2 As New DataTable

                    ' In SQL-only mode a non-info command is not run normally. A wizard command
                    ' carries on with its SQL stored in dsRpt.DataSetName and its select cut to
                    ' the top row. Any other command returns at once a new empty data set whose
                    ' DataSetName is the query.
                    If sqlOnly And InStr(singleTblName, "info", CompareMethod.Text) = 0 Then
                        If wizardDSDefn Then
                            ' wizard 
                            ' must wipe out the row col def
                            dsRpt.DataSetName = qrySQL
                            ' Replace changes every lowercase "select " in the query, including
                            ' any subqueries.
                            qrySQL = qrySQL.Replace("select ", "select top 1 ")
                        Else
                            'return the sql bit and we are eventually drilling the report 
                            'into something that's done in PBS
                            Dim ds6 As New DataSet

                            ds6.DataSetName = qrySQL
                            report_ds = ds6
                            ' The jump leaves both the loop and the Try, so later commands, the
                            ' info header and the function step do not run.
                            GoTo exitPoint
                        End If
                    End If


                    ' for the p_splist.rdl show price1
                    If singleTblName = "product" And InStr(LCase(rptFile & ".rdl"), "p_splist.rdl", CompareMethod.Text) > 0 Then
                        Dim strSmmSup, strPrice, strFinal As String
                        ' p_splist options are "supplier@priceLevel@finalFlag" and must contain
                        ' two "@" separators. Example: "ABC@2@False" reads product.price2 as
                        ' rrprice and drops the instkqty columns. A price level of "n" blanks
                        ' rrprice instead.
                        strSmmSup = rptExtraOptions.Split("@")(0)
                        strPrice = rptExtraOptions.Split("@")(1)
                        strFinal = rptExtraOptions.Split("@")(2)
                        If LCase(strPrice) = "n" Then
                            'IF N BYPASS
                            qrySQL = qrySQL.Replace("product.price1 as rrprice,", "'' as rrprice,")
                        ElseIf strPrice Like "*[!0-9]*" Then
                            ' A price level with any non-digit character is rejected, because its
                            ' text is spliced into a column name.
                            Throw New ArgumentException("Invalid price level.")
                        Else
                            qrySQL = qrySQL.Replace("product.price1 as rrprice,", "product.price" & strPrice & " as rrprice,")
                        End If
                        ' CBool accepts True/False text or a number; any other text throws and
                        ' ends in the Catch.
                        If CBool(strFinal) = False Then
                            qrySQL = qrySQL.Replace("prodcsgn.instkqty,", "").Replace("product.instkqty,", "")
                        End If
                        dt2 = GetProductPriceDS(qrySQL, singleTblName, DBLocation, strSmmSup, 0).Tables(0)
                    Else
                        sqlcmd = sqlcmd.Replace("prodcsgn.avecost", "product.avecost")
                        ' GetPBSData reports failure with a DataSetName starting "!". That is
                        ' turned into an exception here so the Catch hands the message back.
                        Dim ds_q As DataSet = GetPBSData(qrySQL, singleTblName, DBLocation, , , , , , , )
                        If Mid(ds_q.DataSetName, 1, 1) = "!" Then Throw New Exception(ds_q.DataSetName)
                        ' For transaction tables, a query holding calc_ columns together with _ty
                        ' or _ly goes through calcSpecificDateRange, whose returned table is used
                        ' from here on.
                        dt2 = ds_q.Tables(0)

                        ' DATE HANDLING - CALC RANGES TY & LY
                        If singleTblName = "pbstrans" Or singleTblName = "stktrans" Then
                            ' if doing ty/ly comparison then rebalance the DataTable
                            If InStr(qrySQL, "calc_", CompareMethod.Text) > 0 And (InStr(qrySQL, "_ty", CompareMethod.Text) > 0 Or InStr(qrySQL, "_ly", CompareMethod.Text) > 0) Then
                                ' sort column date ranges and amend report column headings while at it
                                dt2 = calcSpecificDateRange(dt2, DBLocation)
                            End If
                        End If
                    End If

                    ' if the group table was read then be sure to only return the word [group] for subsequent searches
                    '==================================

                    If LCase(dt2.TableName) = "[group]" Then
                        ' The brackets are removed only when the table name is exactly "[group]",
                        ' in any case.
                        dt2.TableName = dt2.TableName.Replace("[", "").Replace("]", "")

                    End If

                    ' add the tax rates from pbsinfo to the gst report
                    If singleTblName = "pbstrans" And LCase(Mid(rptFile, 1, 5)) = "t_gst" Then
                        ' read the gst rates
                        Dim report_dsx As New DataSet
                        ' GST reports read the seven tax rates from pbsinfo. Only its first row is
                        ' used, and the rates are copied onto every transaction row so the report
                        ' can reach them per row.
                        report_dsx = GetPBSData("select taxratea, taxrateb, taxratec, taxrated, taxratee, taxratef, taxrateg from pbsinfo", "pbsinfo", DBLocation)
                        If Mid(report_dsx.DataSetName, 1, 1) = "!" Then Throw New Exception(report_dsx.DataSetName)
                        ' there should only be one entry in pbsinfo
                        If report_dsx.Tables.Count > 0 Then
                            ' add the columns to the dataset and then port it in
                            dt2.Columns.Add("taxratea", Type.GetType("System.Single"))
                            dt2.Columns.Add("taxrateb", Type.GetType("System.Single"))
                            dt2.Columns.Add("taxratec", Type.GetType("System.Single"))
                            dt2.Columns.Add("taxrated", Type.GetType("System.Single"))
                            dt2.Columns.Add("taxratee", Type.GetType("System.Single"))
                            dt2.Columns.Add("taxratef", Type.GetType("System.Single"))
                            dt2.Columns.Add("taxrateg", Type.GetType("System.Single"))

                            'dt2 now has the columns in it

                            If report_dsx.Tables(0).Rows.Count > 0 Then
                                ' When pbsinfo returns no rows, the rate columns are still added
                                ' but stay null.
                                For i = 0 To dt2.Rows.Count - 1
                                    With report_dsx.Tables(0).Rows(0)
                                        dr = dt2.Rows(i)
                                        dr("taxratea") = .Item("taxratea")
                                        dr("taxrateb") = .Item("taxrateb")
                                        dr("taxratec") = .Item("taxratec")
                                        dr("taxrated") = .Item("taxrated")
                                        dr("taxratee") = .Item("taxratee")
                                        dr("taxratef") = .Item("taxratef")
                                        dr("taxrateg") = .Item("taxrateg")
                                    End With
                                Next
                            End If
                        End If
                    End If

                    If singleTblName = "product" And LCase(rptFile) = "p_stkfwd.rdl" Then
                        reportText = "Dated as at: " & rptExtraOptions & " " & reportText
                        ' Stock-forward and balance-forward reports pass rptExtraOptions as the
                        ' as-at date to their rebalance routine. A returned table name starting
                        ' "!" becomes the error message.
                        dt2 = RebalanceProducts(rptExtraOptions, DBLocation, dt2)
                        If Mid(dt2.TableName, 1, 1) = "!" Then
                            dsRpt.DataSetName = (dt2.TableName)
                            Throw New Exception(dt2.TableName)
                            ' enables user to get an warning box
                        End If
                    End If

                    If singleTblName = "customer" And LCase(rptFile) = "c_balfwd.rdl" Then
                        reportText = "Dated as at: " & rptExtraOptions & " " & reportText
                        ' As with stock-forward, the as-at date is shown at the front of the
                        ' heading.
                        dt2 = RebalanceCustomers(rptExtraOptions, DBLocation, dt2)
                        If Mid(dt2.TableName, 1, 1) = "!" Then
                            dsRpt.DataSetName = (dt2.TableName)
                            Throw New Exception(dt2.TableName)
                            ' enables user to get an warning box
                        End If
                    End If

                    If singleTblName = "supplier" And LCase(rptFile) = "s_balfwd.rdl" Then
                        reportText = "Dated as at: " & rptExtraOptions & " " & reportText
                        dt2 = RebalanceSuppliers(rptExtraOptions, DBLocation, dt2)
                        If Mid(dt2.TableName, 1, 1) = "!" Then
                            dsRpt.DataSetName = (dt2.TableName)
                            Throw New Exception(dt2.TableName)
                            ' enables user to get an warning box
                        End If
                    End If

                    ' set row number headings for wizard dataset
                    If wizardDSDefn Then
                        ' The wizard table always gets this fixed name, whatever the query is.
                        dt2.TableName = "wizardds"
                        Dim groupBit As String = ""
                        ' The select list runs from position 7 up to the first "from", found
                        ' without regard to case, and is split on commas. Example: "select a.code,
                        ' a.name as x from a" gives "a.code" and "a.name as x".
                        Dim tMp() As String = Trim(Mid(qrySQL, 7, InStr(qrySQL, LCase("from"), CompareMethod.Text) - 7)).Split(",")
                        Dim where_bit As DataRow = Nothing
                        Dim aBit As String = ""
                        Dim h_cnt As Integer
                        ' Thirty string columns, head1 to head30, carry the column captions, and
                        ' only on the first data row.
                        For h_cnt = 1 To 30 ' maxumum of 30 columns
                            dt2.Columns.Add("head" & h_cnt, Type.GetType("System.String"))
                        Next

                        ' assign the table .head columns for the headers of the workbook
                        If dt2.Rows.Count > 0 Then
                        For i = 0 To tMp.Length - 1
                            aBit = tMp(i)
                            ' Captions stop at the first item containing "as grp". Otherwise item
                            ' i gets the first word of its text, passed through ulCase; "a.name as
                            ' x" puts "a.name" into head2.
                            If InStr(aBit, "as grp") = 0 Then
                                ' must exclude the grp bit
                                dt2.Rows(0)("head" & i + 1) = ulCase(Trim(aBit).Split(" ")(0))
                            Else
                                Exit For
                            End If
                        Next
                        End If
                        ' The header text after "%" in wizardSQL goes into the info row, which
                        ' needs an info table already in dsRpt.
                        dsRpt.Tables("info").Rows(0)("reportheader") = wzSQL
                    End If

                    '==========================
                    ' SECTION FOR LAYER COLUMNS
                    '==========================
                    ' all tables require a shade field and onwards grph fields
                    ' if not set to 0 formats fail for nested detail rows
                    If Not dt2.Columns.Contains("rw_shade") Then dt2.Columns.Add("rw_shade", Type.GetType("System.String"))
                    ' Each column is added only when it is absent, so a query that already returns
                    ' it keeps its own type.
                    If Not dt2.Columns.Contains("rw_grp1") Then dt2.Columns.Add("rw_grp1", Type.GetType("System.Boolean"))
                    If Not dt2.Columns.Contains("rw_grp2") Then dt2.Columns.Add("rw_grp2", Type.GetType("System.Boolean"))
                    If Not dt2.Columns.Contains("rw_details") Then dt2.Columns.Add("rw_details", Type.GetType("System.Boolean"))
                    If Not dt2.Columns.Contains("rw_summ1") Then dt2.Columns.Add("rw_summ1", Type.GetType("System.Boolean"))
                    If Not dt2.Columns.Contains("rw_summ2") Then dt2.Columns.Add("rw_summ2", Type.GetType("System.Boolean"))

                    For i = 0 To dt2.Rows.Count - 1
                        ' i Mod 2 is converted to Boolean: odd rows get White, and even rows,
                        ' starting with the first, get Whitesmoke.
                        If i Mod 2 Then
                            dt2.Rows(i)("rw_shade") = "White"
                        Else
                            dt2.Rows(i)("rw_shade") = "Whitesmoke"
                        End If
                        ' Every row gets the same five flags, copied from the members of the same
                        ' names.
                        dt2.Rows(i)("rw_grp1") = rw_grp1
                        dt2.Rows(i)("rw_grp2") = rw_grp2
                        dt2.Rows(i)("rw_details") = rw_details
                        dt2.Rows(i)("rw_summ1") = rw_summ1
                        dt2.Rows(i)("rw_summ2") = rw_summ2
                    Next

                    ' For the trading summary the summarised dt_Full is added instead of dt2. Copy
                    ' is needed because a DataTable that belongs to one DataSet, as a table taken
                    ' from a query result does, cannot be added to another.
                    If LCase(rptFile) = "t_trdsum.rdl" And InStr(LCase(singleTblName), "info", CompareMethod.Text) = 0 Then
                        dsRpt.Tables.Add(dt_Full.Copy)
                    Else
                        dsRpt.Tables.Add(dt2.Copy)

                    End If

                End If

            Next

            ' eliminate undue headers from groups
            ' apply to the info table

            If dsRpt.Tables("Info").Columns.Contains("m(1)") And dsRpt.Tables("Info").Columns.Contains("m(12)") Then
                ' Month headers are rewritten only when the Info table has both the m(1) and m(12)
                ' columns.
                dsRpt = infoMonthHeaders(dsRpt)
            End If

            If InStr(LCase(rptFile), "t_custprod12") > 0 Or InStr(LCase(rptFile), "t_prodcust12") > 0 Then
                ' The 12-month customer/product reports are post-processed on the whole data set,
                ' with the file name passed in lowercase.
                dsRpt = calc24mthReport(dsRpt, LCase(rptFile))
            End If
            ' now functions
            Dim it As Integer = -1

            ' if it's an LS report - need to run column functions
            For Each xnode In XNodes
                Dim T_Cnt As Integer
                ' it counts CommandText nodes so that the n-th node pairs with dsRpt.Tables(n).
                ' This needs exactly one table per node, in the same order, with none in dsRpt
                ' before the first command.
                it += 1
                Dim tblFn As DataTable = dsRpt.Tables(it)

                ' Info tables get no function columns.
                If InStr(LCase(tblFn.TableName), "info", CompareMethod.Text) = 0 Then ' if not the info section
                    ' read the source code so we can manipulate it
                    Dim repCode As XmlNodeList = XDocument.GetElementsByTagName("Code")
                    Dim ffunction As String = ""
                    Dim functLine() As String = Nothing
                    For Each xx In repCode
                        ' build the source code for each function
                        ffunction = LCase(xx.innerText)
                        Dim sFunc As String = LCase(xx.innerText)

                        sFunc = Trim(sFunc.Replace(vbLf, " ").Replace(vbCr, " ") & "")
                        ' add break point in guise of @
                        Dim wfunc As String = sFunc.Replace("end function", "end function @")
                        ' Each Code element is flattened to one line and split after every "end
                        ' function", so each piece is one function. The piece after the last "@"
                        ' is empty and is skipped later. When there are several Code elements,
                        ' only the last one's text survives this loop.
                        functLine = wfunc.Split("@")

                    Next

                    ' With no Code element, functLine stays Nothing and the whole function step
                    ' ends, not just this table.
                    If functLine Is Nothing Then Exit For ' there are no functtions to run.

                    ' set up the source code and the VB compiler
                    Dim csc As CodeDomProvider
                    ' The Code text is compiled again for each non-info table, in memory, as a
                    ' library that references System, System.Data, System.Xml and the VB runtime.
                    csc = CodeDomProvider.CreateProvider("VB") ' sets up VB.NEt 
                    Dim cp As CompilerParameters = New CompilerParameters
                    Dim assyy As System.Reflection.Assembly
                    Dim cr As CompilerResults

                    cp.GenerateInMemory = True
                    cp.GenerateExecutable = False
                    cp.ReferencedAssemblies.Add("System.dll")
                    cp.ReferencedAssemblies.Add("System.Data.dll")
                    cp.ReferencedAssemblies.Add("System.Xml.dll")
                    cp.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")


                    ' buildFunctionWrapper puts all the functions into one source unit. The
                    ' compiled type is then created as ReportFunctions.EvalRunTime.
                    eFn = buildFunctionWrapper(ffunction)
                    cr = csc.CompileAssemblyFromSource(cp, eFn)
                    Dim runtimeObj As Object = Nothing
                    Dim runtimeObjType As Type
                    Dim runtimeMethod As MethodInfo = Nothing
                    ' On compile errors the table is left without function columns, and no error
                    ' is reported.
                    If cr.Errors.Count > 0 Then
                        ' there is a problem compiling.
                    Else
                        ' now we need to call a dynamic function run it and save the results back to the passed DataRow

                        assyy = cr.CompiledAssembly    'now we have compiled assembly.
                        runtimeObj = assyy.CreateInstance("ReportFunctions.EvalRunTime")
                        runtimeObjType = runtimeObj.GetType()

                        If Not functLine.Length = 0 Then
                            If functLine.Length > 0 Then
                                ' set up the new functions
                                For T_Cnt = 0 To functLine.Length - 1
                                    ' Example piece: " function fndmargin(r as datarow) as double
                                    ' ... end function " gives fTyp "fndmargin", the text before
                                    ' the first "(" once "function " is removed.
                                    Dim fTyp As String = LCase(functLine(T_Cnt))
                                    If fTyp > "" Then
                                        Dim rArg As String = ""
                                        Dim argPos As Integer = InStr(fTyp, "(")     ' position of field
                                        Dim argPosEnd As Integer = InStr(fTyp, ")") + 1    ' one char after then )
                                        rArg = Mid(fTyp, argPos, argPosEnd - argPos) ' get the length of the function argument
                                        fTyp = fTyp.Replace("function ", "")
                                        fTyp = Trim(Mid(fTyp, 1, InStr(fTyp, "(") - 1))
                                        ' set up the column type based on naming
                                        If Not tblFn.Columns.Contains(fTyp) Then
                                            ' The three-letter prefix sets the column type: fnd
                                            ' Double, fns String, fnb Boolean, fnt DateTime. Any
                                            ' other prefix adds no column.
                                            If Mid(fTyp, 1, 3) = "fnd" Then
                                                tblFn.Columns.Add(fTyp, Type.GetType("System.Double"))
                                            ElseIf Mid(fTyp, 1, 3) = "fns" Then
                                                ' string
                                                tblFn.Columns.Add(fTyp, Type.GetType("System.String"))
                                            ElseIf Mid(fTyp, 1, 3) = "fnb" Then
                                                ' boolean
                                                tblFn.Columns.Add(fTyp, Type.GetType("System.Boolean"))
                                            ElseIf Mid(fTyp, 1, 3) = "fnt" Then
                                                tblFn.Columns.Add(fTyp, Type.GetType("System.DateTime"))
                                            End If
                                        End If
                                        ' GetMethod searches for the lowercase name, and the match
                                        ' is case-sensitive.
                                        runtimeMethod = runtimeObjType.GetMethod(fTyp)
                                        'for each row 
                                        For i = 0 To tblFn.Rows.Count - 1
                                            'execute the method marrying into sortkey etc., from the datarow
                                            row_FunctionToRun = tblFn.Rows(i)
                                            Dim ar1(0) As DataRow
                                            ar1(0) = row_FunctionToRun
                                            row_FunctionsToRun = ar1
                                            ' Each row is passed as the only argument. The return
                                            ' value lands in a variable that the next row
                                            ' overwrites, so results reach the table only through
                                            ' what the function writes into the row.
                                            row_FunctionToRun = runtimeMethod.Invoke(runtimeObj, row_FunctionsToRun)
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

            Next

            ' The cleaned filter heading goes into the info row's reporttxt after passing through
            ' ulCase. This needs an info table with at least one row.
            dsRpt.Tables("info").Rows(0)("reporttxt") = ulCase(reportText)

            tmr.Stop()
            Dim elapsedTime As Integer = tmr.ElapsedMilliseconds
            report_ds = dsRpt

        Catch exp As Exception
            ' Any failure, including the "!" errors raised above, is returned in dsRpt with "!"
            ' before the message, the same convention tested on the GetPBSData results.
            dsRpt.DataSetName = "!" & exp.Message
            Return dsRpt
        End Try
exitPoint:
        ' Reached both by falling out of the Try and by the SQL-only jump.
        Return report_ds
    End Function

End Class
