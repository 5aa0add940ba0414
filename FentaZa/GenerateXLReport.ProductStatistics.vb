' Fills monthly and summary sales statistics into a product table from its monthly history rows.
' GenerateProdGrphStats reads the base date and flags from the info tables, removes neighbouring
' duplicate key rows, and keys the table on part (plus area) or on up to two grouping columns. It
' then builds one history query from the WHERE part of the caller's SQL and runs it locally or as
' a server request through NetObj. Each history row goes into a slot 1 to 24 counted back from the
' base month and is added into the u, s, p and g columns and their totals and averages;
' suggested-order columns, a positive-quantity filter and a performance sort can follow. Errors
' raised inside the Try come back as the table with a name starting with "!", and Option Compare
' Text makes string comparisons and InStr calls without a compare argument case-insensitive.
Option Compare Text

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Returns dtProduct, or a filtered or sorted copy of it, with its statistic columns filled.
    ''' dtProduct must already be ordered by its key (part, part and area, or the grouping columns),
    ''' because duplicates are found only between neighbouring rows. Statistic cells are read and
    ''' added to rather than overwritten. strSQL supplies only its WHERE part and any (prodcsgn.area
    ''' ...) condition. grpByFld and grpByFld2 are honoured only when summaryOnly is set. An empty
    ''' ServerIP means the local database at dbLocation.
    ''' </summary>
    Public Function GenerateProdGrphStats(ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal strSQL As String, ByVal grpByFld As String, ByVal grpByFld2 As String, ByVal rptName As String, ByVal rptextraOptions As String, ByVal formName As String, ByVal ServerIP As String) As DataTable

        Dim rowCount, i, maxMth, a, whereIdx, monthEstInd As Integer
        Dim iPart, rowsTotal As Integer
        Dim sSQL, CsgnArea, ProdGrphSQL As String
        Dim dsProdGrphResults As DataSet
        Dim dtProdGrphResults As DataTable
        Dim rowProduct, rowTempProduct As DataRow
        Dim StartDate, minStartDate As Date
        Dim tmpMth, tmpYr As Integer
        Dim ProgrphMonth, ProgrphYear As Integer
        Dim finalSearch As String
        Dim infoRequest, grphRequest As String
        Dim Pbs_Sql_Result As DataTable
        Dim rowData() As Object
        Dim Totu As String
        Dim ProgrphMaxMonth As Integer
        Dim ProgrphMinMonth As Integer
        Dim maxPartWeeks As Integer
        Dim csgnYN As Boolean
        Dim salesDrGrouped As Boolean = False
        Dim intRODisplayMths As Integer
        Dim strSQLWhereClause As String = ""
        Dim i1 As Integer
        Dim str3 As String
        Dim tmplen As Integer
        Dim groupByPos As Integer
        Dim lensql As Integer
        Dim strSQLOrderBy As String
        Dim tmpgrpByFld As String
        Dim tmpgrpByFld2 As String
        Dim DistributeArea As Boolean
        ' Resolved column names for the u, s, p and g statistics and the reorder figures; a name
        ' stays empty when the table has no such column, and an empty name switches that statistic
        ' off.
        Dim uTotalName, uTotalCurrName, uTotalPriorName, uAveName, uAveCurrName, uAvePriorName As String
        Dim sTotalName, sTotalCurrName, sTotalPriorName, sAveName, sAveCurrName, sAvePriorName As String
        Dim pTotalName, pTotalCurrName, pTotalPriorName, pAveName, pAveCurrName, pAvePriorName As String
        Dim gTotalName, gTotalCurrName, gTotalPriorName As String
        Dim WksFactorName, WksCoverName, WksSuggOrdName, SuggOrdName As String

        strSQLWhereClause = strSQL
        ProdGrphSQL = ""
        CsgnArea = ""
        ' The consignment area condition is cut from the first "(prodcsgn.area" through the first
        ' ")" within the next 100 characters, so it must be one parenthesised test without nested
        ' brackets. If no ")" is found, CsgnArea stays empty and the plain ProdGrph history is
        ' used. The copy is pointed at CsgnGrph, for example (prodcsgn.area='N') becomes
        ' (csgngrph.area='N').
        If InStr(LCase(strSQL), "(prodcsgn.area") > 0 Then
            i1 = InStr(strSQL, "(prodcsgn.area")
            str3 = Mid(strSQL, i1, 100)
            tmplen = InStr(str3, ")")
            CsgnArea = Mid(strSQL, i1, tmplen)
            CsgnArea = CsgnArea.Replace("prodcsgn.", "csgngrph.")
        End If
        Try
            ' Only row 0 of this info query is used; it supplies the base date and the usage and
            ' consignment flags.
            finalSearch = "Select pbsdate, activated999,CsgnYN,ConsolidateMinMax,SalesIncludeUsage,LastGenerated,ActivePartsOnly from info,pbsinfo,businfo"

            Pbs_Sql_Result = Nothing
            ' With no server address the query runs against the local database; otherwise the same
            ' SQL is sent to the server as a getpbsdatadx request.
            If ServerIP = "" Then
                Pbs_Sql_Result = NetObj.GetPBSData(finalSearch, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                infoRequest = "f=getpbsdatadx&sql=" & finalSearch & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                Pbs_Sql_Result = NetObj.GetServerData(ServerIP, infoRequest).Tables(0)
            End If
            ' An empty info result ends the run through the Catch below, which returns the table
            ' marked with this message.
            If Pbs_Sql_Result.Rows.Count = 0 Then Throw New System.ArgumentException("Info Data not found...")

            ' The base date's month and year define slot 24 when history rows are placed further
            ' down.
            StartDate = Pbs_Sql_Result.Rows(0).Item("PbsDate")
            tmpMth = Month(StartDate)
            tmpYr = Year(StartDate)
            ' When fnTrue reports SalesIncludeUsage set, usage quantities count toward the u
            ' figures, and history rows that have only usage are fetched too.
            salesDrGrouped = NetObj.fnTrue(Pbs_Sql_Result.Rows(0).Item("SalesIncludeUsage"))
            csgnYN = NetObj.fnTrue(Pbs_Sql_Result.Rows(0).Item("CsgnYN"))

            tmpgrpByFld = ""
            tmpgrpByFld2 = ""
            ' Grouping applies only in summaryOnly mode; otherwise the work is per part. A
            ' grouping field written as table.field maps to the dotless column name tablefield,
            ' which is also the alias the history query gives it.
            If summaryOnly Then
                If grpByFld > "" Then tmpgrpByFld = grpByFld
                If grpByFld2 > "" Then tmpgrpByFld2 = grpByFld2
            End If

            ' Progress is reported before the long part begins, through the Report_Progress event
            ' and the shared Args object.
            Args.Data = ""
            Args.DataFunction = "Generating Product Statistics..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            i = 0
            rowsTotal = dtProduct.Rows.Count
            ' Blank key values are replaced before deduplication and keying. A value that xTrim
            ' reduces to empty becomes Chr(31). After that, a part whose first character is a
            ' space, or a grouping value that Trim leaves empty, becomes a single space.
            For iPart = 0 To rowsTotal - 1
                If tmpgrpByFld = "" Then
                    If xTrim(dtProduct.Rows(iPart).Item("productpart")) = "" Then dtProduct.Rows(iPart).Item("productpart") = Chr(31)
                    If Asc(dtProduct.Rows(iPart).Item("productpart") & "") = 32 Then dtProduct.Rows(iPart).Item("productpart") = " "c
                End If
                If tmpgrpByFld > "" Then
                    If xTrim(dtProduct.Rows(iPart).Item(tmpgrpByFld.Replace(".", ""))) = "" Then dtProduct.Rows(iPart).Item(tmpgrpByFld.Replace(".", "")) = Chr(31)
                    If Trim(dtProduct.Rows(iPart).Item(tmpgrpByFld.Replace(".", "")) & "") = "" Then dtProduct.Rows(iPart).Item(tmpgrpByFld.Replace(".", "")) = " "c
                End If
                If tmpgrpByFld2 > "" Then
                    If xTrim(dtProduct.Rows(iPart).Item(tmpgrpByFld2.Replace(".", ""))) = "" Then dtProduct.Rows(iPart).Item(tmpgrpByFld2.Replace(".", "")) = Chr(31)
                    If Trim(dtProduct.Rows(iPart).Item(tmpgrpByFld2.Replace(".", "")) & "") = "" Then dtProduct.Rows(iPart).Item(tmpgrpByFld2.Replace(".", "")) = " "c
                End If
            Next

            ' A prodcsgnarea column means rows are per part and consignment area, so the area
            ' joins the part in the duplicate test and in the key.
            DistributeArea = False
            If dtProduct.Columns.Contains("prodcsgnarea") Then DistributeArea = True

            ' Walks from the last row up to the second and marks a row DELETE when its key equals
            ' the row above it, so only neighbouring duplicates are caught. Going backwards
            ' matters: each pass writes only to the later row of the pair, and later passes look
            ' only at earlier rows, so no comparison ever sees a mark. Example: parts A, A, B mark
            ' the second A and keep the first.
            For rowCount = dtProduct.Rows.Count - 1 To 1 Step -1
                If tmpgrpByFld = "" Then
                    If DistributeArea = False Then
                        If dtProduct.Rows(rowCount).Item(0) = dtProduct.Rows(rowCount - 1).Item(0) Then
                            dtProduct.Rows(rowCount).Item(0) = "DELETE"
                        End If
                    Else
                        ' With areas present, a row is a duplicate only when both part and area
                        ' match the row above; part A in area N followed by part A in area S keeps
                        ' both.
                        If dtProduct.Rows(rowCount).Item(0) = dtProduct.Rows(rowCount - 1).Item(0) And dtProduct.Rows(rowCount).Item("prodcsgnarea") = dtProduct.Rows(rowCount - 1).Item("prodcsgnarea") Then
                            dtProduct.Rows(rowCount).Item(0) = "DELETE"
                        End If
                    End If
                End If
                ' With grouping, the DELETE mark goes into the first grouping column instead of
                ' column 0.
                If tmpgrpByFld > "" And tmpgrpByFld2 = "" Then
                    If dtProduct.Rows(rowCount).Item(tmpgrpByFld.Replace(".", "")) = dtProduct.Rows(rowCount - 1).Item(tmpgrpByFld.Replace(".", "")) Then
                        dtProduct.Rows(rowCount).Item(tmpgrpByFld.Replace(".", "")) = "DELETE"
                    End If
                End If
                If tmpgrpByFld > "" And tmpgrpByFld2 > "" Then
                    If dtProduct.Rows(rowCount).Item(tmpgrpByFld.Replace(".", "")) = dtProduct.Rows(rowCount - 1).Item(tmpgrpByFld.Replace(".", "")) And dtProduct.Rows(rowCount).Item(tmpgrpByFld2.Replace(".", "")) = dtProduct.Rows(rowCount - 1).Item(tmpgrpByFld2.Replace(".", "")) Then
                        dtProduct.Rows(rowCount).Item(tmpgrpByFld.Replace(".", "")) = "DELETE"
                    End If
                End If
            Next

            Dim dtView As New DataView(dtProduct)
            ' The filter tests column 0 only, so a marked row is dropped only when its mark sits
            ' in the first column. ToTable returns a new table, so the marks and blank-key changes
            ' made above stay in the table the caller passed in.
            dtView.RowFilter = dtProduct.Columns(0).ColumnName & "<> 'DELETE'"
            dtProduct = dtView.ToTable

            ' rowData holds the values for Rows.Find and must have exactly as many entries as the
            ' primary key has columns: one for part or one grouping field, two for part and area
            ' or for two grouping fields.
            ReDim rowData(0)
            If tmpgrpByFld = "" And tmpgrpByFld2 = "" Then
                If DistributeArea = False Then
                    ' Setting a primary key fails when duplicate key values remain, which is why
                    ' duplicates are removed first.
                    dtProduct.PrimaryKey = {dtProduct.Columns("ProductPart")}
                Else
                    ReDim rowData(1)
                    dtProduct.PrimaryKey = {dtProduct.Columns("ProductPart"), dtProduct.Columns("ProdcsgnArea")}
                End If

            End If
            If tmpgrpByFld > "" And tmpgrpByFld2 = "" Then
                ' A single grouping field is the whole key.
                dtProduct.PrimaryKey = {dtProduct.Columns(tmpgrpByFld.Replace(".", ""))}
            End If
            If tmpgrpByFld > "" And tmpgrpByFld2 > "" Then
                ReDim rowData(1)
                ' Two grouping fields form a two-column key, matched by the two values rowData
                ' gets in the history loop.
                dtProduct.PrimaryKey = {dtProduct.Columns(tmpgrpByFld.Replace(".", "")), dtProduct.Columns(tmpgrpByFld2.Replace(".", ""))}
            End If

            Totu = ""
            maxPartWeeks = 0
            ProgrphMaxMonth = 0
            ProgrphMinMonth = 0
            a = 0

            ' Every name starts empty so that a statistic whose column is absent is skipped by the
            ' > "" tests below.
            uTotalName = ""
            uTotalCurrName = ""
            uTotalPriorName = ""
            uAveName = ""
            uAveCurrName = ""
            uAvePriorName = ""
            sTotalName = ""
            sTotalCurrName = ""
            sTotalPriorName = ""
            sAveName = ""
            sAveCurrName = ""
            sAvePriorName = ""
            pTotalName = ""
            pTotalCurrName = ""
            pTotalPriorName = ""
            pAveName = ""
            pAveCurrName = ""
            pAvePriorName = ""
            gTotalName = ""
            gTotalCurrName = ""
            gTotalPriorName = ""
            WksFactorName = ""
            WksCoverName = ""
            WksSuggOrdName = ""
            SuggOrdName = ""

            ' Each statistic prefers a formula_ column over the plain one; with both
            ' formula_uTotal and uTotal present, totals go to formula_uTotal only.
            If dtProduct.Columns.Contains("formula_uTotal") Then
                uTotalName = "formula_uTotal"
            ElseIf dtProduct.Columns.Contains("uTotal") Then
                uTotalName = "uTotal"
            End If
            If dtProduct.Columns.Contains("formula_uTotalCurr") Then
                uTotalCurrName = "formula_uTotalCurr"
            ElseIf dtProduct.Columns.Contains("uTotalCurr") Then
                uTotalCurrName = "uTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_uTotalPrior") Then
                uTotalPriorName = "formula_uTotalPrior"
            ElseIf dtProduct.Columns.Contains("uTotalPrior") Then
                uTotalPriorName = "uTotalPrior"
            End If
            If dtProduct.Columns.Contains("formula_uAve") Then
                uAveName = "formula_uAve"
            ElseIf dtProduct.Columns.Contains("uAve") Then
                uAveName = "uAve"
            End If
            If dtProduct.Columns.Contains("formula_uAveCurr") Then
                uAveCurrName = "formula_uAveCurr"
            ElseIf dtProduct.Columns.Contains("uAveCurr") Then
                uAveCurrName = "uAveCurr"
            End If
            If dtProduct.Columns.Contains("formula_uAvePrior") Then
                uAvePriorName = "formula_uAvePrior"
            ElseIf dtProduct.Columns.Contains("uAvePrior") Then
                uAvePriorName = "uAvePrior"
            End If
            If dtProduct.Columns.Contains("formula_sTotal") Then
                sTotalName = "formula_sTotal"
            ElseIf dtProduct.Columns.Contains("sTotal") Then
                sTotalName = "sTotal"
            End If
            If dtProduct.Columns.Contains("formula_sTotalCurr") Then
                sTotalCurrName = "formula_sTotalCurr"
            ElseIf dtProduct.Columns.Contains("sTotalCurr") Then
                sTotalCurrName = "sTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_sTotalPrior") Then
                sTotalPriorName = "formula_sTotalPrior"
            ElseIf dtProduct.Columns.Contains("sTotalPrior") Then
                sTotalPriorName = "sTotalPrior"
            End If
            If dtProduct.Columns.Contains("formula_sAve") Then
                sAveName = "formula_sAve"
            ElseIf dtProduct.Columns.Contains("sAve") Then
                sAveName = "sAve"
            End If
            If dtProduct.Columns.Contains("formula_sAveCurr") Then
                sAveCurrName = "formula_sAveCurr"
            ElseIf dtProduct.Columns.Contains("sAveCurr") Then
                sAveCurrName = "sAveCurr"
            End If
            If dtProduct.Columns.Contains("formula_sAvePrior") Then
                sAvePriorName = "formula_sAvePrior"
            ElseIf dtProduct.Columns.Contains("sAvePrior") Then
                sAvePriorName = "sAvePrior"
            End If
            If dtProduct.Columns.Contains("formula_pTotal") Then
                pTotalName = "formula_pTotal"
            ElseIf dtProduct.Columns.Contains("pTotal") Then
                pTotalName = "pTotal"
            End If
            If dtProduct.Columns.Contains("formula_pTotalCurr") Then
                pTotalCurrName = "formula_pTotalCurr"
            ElseIf dtProduct.Columns.Contains("pTotalCurr") Then
                pTotalCurrName = "pTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_pTotalPrior") Then
                pTotalPriorName = "formula_pTotalPrior"
            ElseIf dtProduct.Columns.Contains("pTotalPrior") Then
                pTotalPriorName = "pTotalPrior"
            End If
            If dtProduct.Columns.Contains("formula_pAve") Then
                pAveName = "formula_pAve"
            ElseIf dtProduct.Columns.Contains("pAve") Then
                pAveName = "pAve"
            End If
            If dtProduct.Columns.Contains("formula_pAveCurr") Then
                pAveCurrName = "formula_pAveCurr"
            ElseIf dtProduct.Columns.Contains("pAveCurr") Then
                pAveCurrName = "pAveCurr"
            End If
            If dtProduct.Columns.Contains("formula_pAvePrior") Then
                pAvePriorName = "formula_pAvePrior"
            ElseIf dtProduct.Columns.Contains("pAvePrior") Then
                pAvePriorName = "pAvePrior"
            End If
            If dtProduct.Columns.Contains("formula_gTotal") Then
                gTotalName = "formula_gTotal"
            ElseIf dtProduct.Columns.Contains("gTotal") Then
                gTotalName = "gTotal"
            End If
            If dtProduct.Columns.Contains("formula_gTotalCurr") Then
                gTotalCurrName = "formula_gTotalCurr"
            ElseIf dtProduct.Columns.Contains("gTotalCurr") Then
                gTotalCurrName = "gTotalCurr"
            End If
            If dtProduct.Columns.Contains("formula_gTotalPrior") Then
                gTotalPriorName = "formula_gTotalPrior"
            ElseIf dtProduct.Columns.Contains("gTotalPrior") Then
                gTotalPriorName = "gTotalPrior"
            End If
            If dtProduct.Columns.Contains("formula_WksFactor") Then
                WksFactorName = "formula_WksFactor"
            ElseIf dtProduct.Columns.Contains("WksFactor") Then
                WksFactorName = "WksFactor"
            End If
            If dtProduct.Columns.Contains("formula_WksCover") Then
                WksCoverName = "formula_WksCover"
            ElseIf dtProduct.Columns.Contains("WksCover") Then
                WksCoverName = "WksCover"
            End If
            ' SuggOrdName first takes the WksSuggOrd column and is replaced just below when a
            ' SuggOrd column exists, so suggested quantities go to SuggOrd in preference.
            If dtProduct.Columns.Contains("formula_WksSuggOrd") Then
                WksSuggOrdName = "formula_WksSuggOrd"
                SuggOrdName = "formula_WksSuggOrd"
            ElseIf dtProduct.Columns.Contains("WksSuggOrd") Then
                WksSuggOrdName = "WksSuggOrd"
                SuggOrdName = "WksSuggOrd"
            End If
            If dtProduct.Columns.Contains("formula_SuggOrd") Then
                SuggOrdName = "formula_SuggOrd"
            ElseIf dtProduct.Columns.Contains("SuggOrd") Then
                SuggOrdName = "SuggOrd"
            End If

            ' Counts how many of the indices 1 to 24 have a u, s or p column, plain or formula_.
            ' These counts divide the totals into averages and set how many months of history are
            ' fetched. They count the columns present, not the highest index, so columns u13 to
            ' u24 give 12.
            maxPartWeeks = 0
            ProgrphMaxMonth = 0
            ProgrphMinMonth = 0
            For a = 1 To 24
                If dtProduct.Columns.Contains("u" & Trim(Str(a))) Or dtProduct.Columns.Contains("formula_u" & Trim(Str(a))) Then maxPartWeeks = maxPartWeeks + 1
                If dtProduct.Columns.Contains("s" & Trim(Str(a))) Or dtProduct.Columns.Contains("formula_s" & Trim(Str(a))) Then ProgrphMaxMonth = ProgrphMaxMonth + 1
                If dtProduct.Columns.Contains("p" & Trim(Str(a))) Or dtProduct.Columns.Contains("formula_p" & Trim(Str(a))) Then ProgrphMinMonth = ProgrphMinMonth + 1
            Next

            'Add Reoder Stats
            Dim ReOrderWeeks As Double
            ' Reorder settings come from the extra-options string; Val gives 0 for text that does
            ' not start with a number.
            ReOrderWeeks = Val(getReportParam(rptextraOptions, "txtReOrderWeeks"))
            intRODisplayMths = Val(getReportParam(rptextraOptions, "cboRODisplayMths"))
            Dim intROFactor As Integer
            intROFactor = Val(getReportParam(rptextraOptions, "txtROFactor"))
            Dim chkPosQtys As Boolean
            chkPosQtys = NetObj.fnTrue(getReportParam(rptextraOptions, "chkROPosQtyOnly"))

            ' A positive display-months setting replaces all three column counts, so it also
            ' changes the averaging divisors and the history window.
            If intRODisplayMths > 0 Then
                maxPartWeeks = intRODisplayMths
                ProgrphMaxMonth = intRODisplayMths
                ProgrphMinMonth = intRODisplayMths
            End If

            ' The history window starts maxMth - 1 months before the base month. Example: maxMth
            ' 12 and base month 3 give month 4 of the previous year. With maxMth 0 the start falls
            ' one month after the base date.
            maxMth = maxPartWeeks
            If ProgrphMaxMonth > maxMth Then maxMth = ProgrphMaxMonth
            If ProgrphMinMonth > maxMth Then maxMth = ProgrphMinMonth
            minStartDate = DateAdd(DateInterval.Month, ((maxMth - 1) * -1), StartDate)
            ' Keeps the caller's WHERE part, from " where " up to any " group by " or " order by
            ' ", for reuse in the history query. The keywords are matched case-insensitively and
            ' only with a space on each side. Example: "select * from product where product.x=1
            ' order by part" yields " where product.x=1". The kept conditions must name only
            ' tables that the history query joins.
            whereIdx = InStr(strSQL, " where ", CompareMethod.Text)
            Dim sqlwhereclause As String = ""
            If whereIdx > 0 Then
                sqlwhereclause = Mid(strSQL, whereIdx, Len(strSQL) - whereIdx + 1)
                groupByPos = InStr(sqlwhereclause, " group by ", CompareMethod.Text)
                If groupByPos > 0 Then
                    sqlwhereclause = Mid(sqlwhereclause, 1, groupByPos - 1)
                End If
                lensql = InStr(sqlwhereclause, " order by ", CompareMethod.Text)
                If lensql > 0 Then
                    sqlwhereclause = Mid(sqlwhereclause, 1, lensql - 1)
                End If
            End If

            ' With two grouping fields the history is summed per pair of group values and month.
            ' The Access SQL first() aggregate returns the group values, year and month under the
            ' dotless aliases that match the key columns.
            If tmpgrpByFld > "" And tmpgrpByFld2 > "" Then
                If CsgnArea = "" Then
                    sSQL = "Select first(" & tmpgrpByFld & ") as " & tmpgrpByFld.Replace(".", "")
                    sSQL = sSQL & ",first(" & tmpgrpByFld2 & ") as " & tmpgrpByFld2.Replace(".", "")
                    sSQL = sSQL & ",first(ProdGrph.Year) as gYear,first(Prodgrph.Month) as gMonth"
                    sSQL = sSQL & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                    sSQL = sSQL & " from product inner join prodgrph on prodgrph.part = product.part"
                    sSQL = sSQL & " " & sqlwhereclause
                    ' History rows need a non-null, non-zero sales quantity; when usage counts as
                    ' sales, a non-zero usage quantity is enough. The condition starts the WHERE
                    ' when the caller gave none and is appended with and otherwise.
                    If Not salesDrGrouped Then
                        If sqlwhereclause = "" Then
                            sSQL = sSQL & " where ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        Else
                            sSQL = sSQL & " and ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                        End If
                    Else
                        If sqlwhereclause = "" Then
                            sSQL = sSQL & " where ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        Else
                            sSQL = sSQL & " and ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                        End If
                        sSQL = sSQL & "or (ProdGrph.UsageQty <> null And ProdGrph.UsageQty<>0)) "
                    End If
                    ' Only a lower bound is set: months from minStartDate on are fetched, and
                    ' later months are thrown out by the slot range check in the loop.
                    sSQL = sSQL & " and (ProdGrph.Year > " & Str(Year(minStartDate))
                    sSQL = sSQL & " or (ProdGrph.Year = " & Str(Year(minStartDate)) & " and ProdGrph.Month >= " & Str(Month(minStartDate)) & ") )"
                    sSQL = sSQL & " group by " & tmpgrpByFld & "," & tmpgrpByFld2 & ",Prodgrph.Year,ProdGrph.Month"

                Else
                    ' With an area condition the history comes from CsgnGrph, with the condition
                    ' placed in the join. ProdCsgn is joined as well so that the reused WHERE part
                    ' can still refer to it.
                    sSQL = "Select first(" & tmpgrpByFld & ") as " & tmpgrpByFld.Replace(".", "")
                    sSQL = sSQL & ",first(" & tmpgrpByFld2 & ") as " & tmpgrpByFld2.Replace(".", "")
                    sSQL = sSQL & ",first(CsgnGrph.Year) as gYear,first(CsgnGrph.Month) as gMonth"
                    sSQL = sSQL & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                    sSQL = sSQL & " from (product inner join CsgnGrph on (CsgnGrph.part = product.part and " & CsgnArea & "))"
                    sSQL = sSQL & " inner Join ProdCsgn on Product.part=ProdCsgn.Part"
                    sSQL = sSQL & " " & sqlwhereclause
                    If Not salesDrGrouped Then
                        If sqlwhereclause = "" Then
                            sSQL = sSQL & " where CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        Else
                            sSQL = sSQL & " and CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                        End If
                    Else
                        If sqlwhereclause = "" Then
                            sSQL = sSQL & " where ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        Else
                            sSQL = sSQL & " and ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                        End If
                        sSQL = sSQL & "or (CsgnGrph.UsageQty <> null And CsgnGrph.UsageQty<>0)) "
                    End If
                    sSQL = sSQL & " And (CsgnGrph.Year > " & Str(Year(minStartDate))
                    sSQL = sSQL & " Or (CsgnGrph.Year = " & Str(Year(minStartDate)) & " And CsgnGrph.Month >= " & Str(Month(minStartDate)) & ") )"
                    sSQL = sSQL & " group by " & tmpgrpByFld & "," & tmpgrpByFld2 & ",Csgngrph.Year,Csgngrph.Month"
                End If
            Else
                ' With one grouping field the same shape is used, grouped by that field, year and
                ' month.
                If tmpgrpByFld > "" And tmpgrpByFld2 = "" Then
                    If CsgnArea = "" Then
                        sSQL = "Select first(" & tmpgrpByFld & ") as " & tmpgrpByFld.Replace(".", "")
                        sSQL = sSQL & ",first(ProdGrph.Year) as gYear,first(Prodgrph.Month) as gMonth"
                        sSQL = sSQL & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                        sSQL = sSQL & " from product inner join prodgrph on prodgrph.part = product.part"
                        sSQL = sSQL & " " & sqlwhereclause
                        If Not salesDrGrouped Then
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                            Else
                                sSQL = sSQL & " and ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                            End If
                        Else
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                            Else
                                sSQL = sSQL & " and ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                            End If
                            sSQL = sSQL & " or (ProdGrph.UsageQty <> null And ProdGrph.UsageQty<>0)) "
                        End If
                        sSQL = sSQL & " and (ProdGrph.Year > " & Str(Year(minStartDate))
                        sSQL = sSQL & " or (ProdGrph.Year = " & Str(Year(minStartDate)) & " and ProdGrph.Month >= " & Str(Month(minStartDate)) & ") )"
                        sSQL = sSQL & " group by " & tmpgrpByFld & ", Prodgrph.Year,ProdGrph.Month"
                    Else
                        sSQL = "Select first(" & tmpgrpByFld & ") as " & tmpgrpByFld.Replace(".", "")
                        sSQL = sSQL & ",first(CsgnGrph.Year) as gYear,first(CsgnGrph.Month) as gMonth"
                        sSQL = sSQL & ",sum(salesqty) as gsalesqty,sum(usageqty) as gusageqty,sum(salesval) as gsalesval,sum(profitval) as gprofitval"
                        sSQL = sSQL & " from (product inner join CsgnGrph on (CsgnGrph.part = product.part and " & CsgnArea & "))"
                        sSQL = sSQL & " inner Join ProdCsgn on Product.part=ProdCsgn.Part"
                        sSQL = sSQL & " " & sqlwhereclause
                        If Not salesDrGrouped Then
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                            Else
                                sSQL = sSQL & " and CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                            End If
                        Else
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                            Else
                                sSQL = sSQL & " and ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                            End If
                            sSQL = sSQL & "or (CsgnGrph.UsageQty <> null And CsgnGrph.UsageQty<>0)) "
                        End If
                        sSQL = sSQL & " And (CsgnGrph.Year > " & Str(Year(minStartDate))
                        sSQL = sSQL & " Or (CsgnGrph.Year = " & Str(Year(minStartDate)) & " And CsgnGrph.Month >= " & Str(Month(minStartDate)) & ") )"
                        sSQL = sSQL & " group by " & tmpgrpByFld & ", CsgnGrph.Year,CsgnGrph.Month"
                    End If
                Else
                    ' Without grouping, raw history rows are fetched per part, year and month and
                    ' sorted in that order. strSQLOrderBy carries the select list: quantity, sales
                    ' value and profit columns are asked for only when u, s or p columns exist.
                    strSQLOrderBy = ""
                    If CsgnArea = "" Then
                        If maxPartWeeks > 0 Then
                            strSQLOrderBy = strSQLOrderBy & ",ProdGrph.SalesQty as gsalesqty, ProdGrph.UsageQty as gusageqty"
                        End If
                        If ProgrphMaxMonth > 0 Then
                            strSQLOrderBy = strSQLOrderBy & ",ProdGrph.SalesVal as gsalesval"
                        End If
                        If ProgrphMinMonth > 0 Then
                            strSQLOrderBy = strSQLOrderBy & ",ProdGrph.ProfitVal as gprofitval"
                        End If

                        sSQL = "Select Prodgrph.Part,ProdGrph.Year as gYear,ProdGrph.Month as gMonth" & strSQLOrderBy
                        sSQL = sSQL & " from product inner join prodgrph on prodgrph.part = product.part"
                        sSQL = sSQL & " " & sqlwhereclause
                        If Not salesDrGrouped Then
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                            Else
                                sSQL = sSQL & " and ProdGrph.SalesQty <> null and prodgrph.salesqty<>0 "
                            End If
                        Else
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                            Else
                                sSQL = sSQL & " and ((ProdGrph.SalesQty <> null and prodgrph.salesqty<>0) "
                            End If
                            sSQL = sSQL & "or (ProdGrph.UsageQty <> null And ProdGrph.UsageQty<>0)) "
                        End If
                        sSQL = sSQL & " And (ProdGrph.Year > " & Str(Year(minStartDate))
                        sSQL = sSQL & " Or (ProdGrph.Year = " & Str(Year(minStartDate)) & " And ProdGrph.Month >= " & Str(Month(minStartDate)) & ") )"
                        sSQL = sSQL & " order by ProdGrph.Part,ProdGrph.Year,ProdGrph.Month"
                    Else
                        If maxPartWeeks > 0 Then
                            strSQLOrderBy = strSQLOrderBy & ",CsgnGrph.SalesQty as gsalesqty, CsgnGrph.UsageQty as gusageqty"
                        End If
                        If ProgrphMaxMonth > 0 Then
                            strSQLOrderBy = strSQLOrderBy & ",CsgnGrph.SalesVal as gsalesval"
                        End If
                        If ProgrphMinMonth > 0 Then
                            strSQLOrderBy = strSQLOrderBy & ",CsgnGrph.ProfitVal as gprofitval"
                        End If
                        ' The consignment form adds Area and uses Distinct; the Area column lets
                        ' per-area product rows find their match.
                        sSQL = "Select Distinct CsgnGrph.Part,CsgnGrph.Area,CsgnGrph.Year as gYear,CsgnGrph.Month as gMonth" & strSQLOrderBy
                        sSQL = sSQL & " from (product inner join CsgnGrph on (CsgnGrph.part = product.part and " & CsgnArea & "))"
                        sSQL = sSQL & " inner Join ProdCsgn on Product.part=ProdCsgn.Part"
                        sSQL = sSQL & " " & sqlwhereclause
                        If Not salesDrGrouped Then
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                            Else
                                sSQL = sSQL & " and CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0 "
                            End If
                        Else
                            If sqlwhereclause = "" Then
                                sSQL = sSQL & " where ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                            Else
                                sSQL = sSQL & " and ((CsgnGrph.SalesQty <> null and CsgnGrph.salesqty<>0) "
                            End If
                            sSQL = sSQL & "or (CsgnGrph.UsageQty <> null And CsgnGrph.UsageQty<>0)) "
                        End If
                        sSQL = sSQL & " And (CsgnGrph.Year > " & Str(Year(minStartDate))
                        sSQL = sSQL & " Or (CsgnGrph.Year = " & Str(Year(minStartDate)) & " And CsgnGrph.Month >= " & Str(Month(minStartDate)) & ") )"
                        sSQL = sSQL & " order by CsgnGrph.Part,CsgnGrph.Year,CsgnGrph.Month"
                    End If
                End If
            End If

            ' The builders write "<> null", which this turns into is not null. It has to run
            ' before the server substitution below, which would otherwise change the < first and
            ' leave "<> null" unmatched.
            sSQL = sSQL.Replace("<> null", "is not null")
            If ServerIP = "" Then
                dsProdGrphResults = NetObj.GetPBSData(sSQL, "ProdGrph", dbLocation, "", 0, False, "", "", False, "")
            Else
                ' Before the SQL is placed in the request string, where & separates parameters, <
                ' becomes a backtick and & becomes ^.
                sSQL = sSQL.Replace("<", "`").Replace("&", "^")
                grphRequest = "f=getpbsdatadx&sql=" & sSQL & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=True&serverIP=&pagefield=&ownerlock=False"
                dsProdGrphResults = NetObj.GetServerData(ServerIP, grphRequest)
            End If

            ' A data set whose name starts with "!" carries an error message; it is thrown so that
            ' the Catch returns it the same way as any other failure.
            If Mid(dsProdGrphResults.DataSetName, 1, 1) = "!" Then
                Throw New System.Exception(dsProdGrphResults.DataSetName)
            End If

            ' Only the first table of the result is read.
            dtProdGrphResults = dsProdGrphResults.Tables(0)

            ' Each history row is matched to its product row, and its figures are added into the
            ' slot for its month.
            For rowCount = 0 To dtProdGrphResults.Rows.Count - 1
                rowProduct = dtProdGrphResults.Rows(rowCount)
                ' The key values are built in the same order as the primary key columns; & ""
                ' turns a null into an empty string.
                If tmpgrpByFld = "" And tmpgrpByFld2 = "" Then
                    rowData(0) = rowProduct.Item("Part") & ""
                    If DistributeArea Then
                        If dtProdGrphResults.Columns.Contains("Area") Then rowData(1) = rowProduct.Item("Area") & ""
                    End If
                End If
                If tmpgrpByFld > "" And tmpgrpByFld2 = "" Then
                    rowData(0) = rowProduct.Item(tmpgrpByFld.Replace(".", "")) & ""
                End If
                If tmpgrpByFld > "" And tmpgrpByFld2 > "" Then
                    rowData(0) = rowProduct.Item(tmpgrpByFld.Replace(".", "")) & ""
                    rowData(1) = rowProduct.Item(tmpgrpByFld2.Replace(".", "")) & ""
                End If
                ' Find returns Nothing when no product row has this key, and such history rows are
                ' skipped.
                rowTempProduct = dtProduct.Rows.Find(rowData)

                If Not IsNothing(rowTempProduct) Then
                    ' CInt fails on a null month or year, which would end the run through the
                    ' Catch.
                    ProgrphMonth = CInt(rowProduct.Item("gMonth"))
                    ProgrphYear = CInt(rowProduct.Item("gYear"))
                    ' Slot number is the months since the base month plus 24, so the base month is
                    ' slot 24. Example: with base month 6 of year Y, month 7 of year Y-1 gives 7 +
                    ' 12(Y-1) - (6 + 12Y) + 24 = 13, and month 6 of year Y-1 gives 12.
                    monthEstInd = ProgrphMonth + (ProgrphYear * 12) - (tmpMth + (tmpYr * 12)) + 24
                    ' Slots 1 to 24 cover the base month and the 23 months before it; anything
                    ' outside that range, such as months after the base date, is ignored.
                    If monthEstInd >= 1 And monthEstInd <= 24 Then

                        Dim uSuffix As String = ""
                        Dim sSuffix As String = ""
                        Dim pSuffix As String = ""
                        Dim gSuffix As String = ""
                        Totu = ""

                        'Unit Fields
                        uSuffix = ""

                        ' Column names for this slot are resolved with formula_ first. An empty
                        ' name means the statistic has no column for this month, and then its
                        ' totals are not fed either.
                        If dtProduct.Columns.Contains("formula_u" & Trim(Str(monthEstInd))) Then
                            uSuffix = "formula_u" & Trim(Str(monthEstInd))
                        ElseIf dtProduct.Columns.Contains("u" & Trim(Str(monthEstInd))) Then
                            uSuffix = "u" & Trim(Str(monthEstInd))
                        End If

                        sSuffix = ""

                        If dtProduct.Columns.Contains("formula_s" & Trim(Str(monthEstInd))) Then
                            sSuffix = "formula_s" & Trim(Str(monthEstInd))
                        ElseIf dtProduct.Columns.Contains("s" & Trim(Str(monthEstInd))) Then
                            sSuffix = "s" & Trim(Str(monthEstInd))
                        End If

                        pSuffix = ""
                        If dtProduct.Columns.Contains("formula_p" & Trim(Str(monthEstInd))) Then
                            pSuffix = "formula_p" & Trim(Str(monthEstInd))
                        ElseIf dtProduct.Columns.Contains("p" & Trim(Str(monthEstInd))) Then
                            pSuffix = "p" & Trim(Str(monthEstInd))
                        End If

                        gSuffix = ""
                        If dtProduct.Columns.Contains("formula_g" & Trim(Str(monthEstInd))) Then
                            gSuffix = "formula_g" & Trim(Str(monthEstInd))
                        ElseIf dtProduct.Columns.Contains("g" & Trim(Str(monthEstInd))) Then
                            gSuffix = "g" & Trim(Str(monthEstInd))
                        End If

                        ' Values are added, not assigned, because several history rows can land on
                        ' the same key and slot, for example per-area rows when the key has no
                        ' area.
                        If uSuffix > "" Then
                            If Not salesDrGrouped Then
                                rowTempProduct.Item(uSuffix) = rowTempProduct.Item(uSuffix) + Val(rowProduct.Item("gSalesQty") & "")
                                If uTotalName > "" Then
                                    rowTempProduct.Item(uTotalName) = rowTempProduct.Item(uTotalName) + Val(rowProduct.Item("gSalesQty") & "")
                                    If uAveName > "" And maxPartWeeks > 0 Then
                                        ' The average is recomputed from the running total on
                                        ' every addition, so the value left after the last row is
                                        ' the one kept. Its divisor is the number of u columns,
                                        ' not the months with data: a total of 60 with 12 columns
                                        ' gives 5.
                                        rowTempProduct.Item(uAveName) = rowTempProduct.Item(uTotalName) / maxPartWeeks
                                    End If
                                End If
                                If uTotalCurrName > "" Then
                                    ' Slots 13 to 24 are the latest 12 months and feed the Curr
                                    ' figures; slots 1 to 12 feed the Prior figures. Both averages
                                    ' always divide by 12.
                                    If monthEstInd >= 13 And monthEstInd <= 24 Then
                                        rowTempProduct.Item(uTotalCurrName) = rowTempProduct.Item(uTotalCurrName) + Val(rowProduct.Item("gSalesQty") & "")
                                        If uAveCurrName > "" Then
                                            rowTempProduct.Item(uAveCurrName) = rowTempProduct.Item(uTotalCurrName) / 12
                                        End If
                                    End If
                                End If
                                If uTotalPriorName > "" Then
                                    If monthEstInd >= 1 And monthEstInd <= 12 Then
                                        rowTempProduct.Item(uTotalPriorName) = rowTempProduct.Item(uTotalPriorName) + Val(rowProduct.Item("gSalesQty") & "")
                                        If uAvePriorName > "" Then
                                            rowTempProduct.Item(uAvePriorName) = rowTempProduct.Item(uTotalPriorName) / 12
                                        End If
                                    End If
                                End If
                            Else
                                ' The same accumulation, with the usage quantity added to the
                                ' sales quantity.
                                rowTempProduct.Item(uSuffix) = rowTempProduct.Item(uSuffix) + Val(rowProduct.Item("gSalesQty") & "") + Val(rowProduct.Item("gUsageQty") & "")
                                If uTotalName > "" Then
                                    rowTempProduct.Item(uTotalName) = rowTempProduct.Item(uTotalName) + Val(rowProduct.Item("gSalesQty") & "") + Val(rowProduct.Item("gUsageQty") & "")
                                    If uAveName > "" And maxPartWeeks > 0 Then
                                        rowTempProduct.Item(uAveName) = rowTempProduct.Item(uTotalName) / maxPartWeeks
                                    End If
                                End If
                                If uTotalCurrName > "" Then
                                    If monthEstInd >= 13 And monthEstInd <= 24 Then
                                        rowTempProduct.Item(uTotalCurrName) = rowTempProduct.Item(uTotalCurrName) + Val(rowProduct.Item("gSalesQty") & "") + Val(rowProduct.Item("gUsageQty") & "")
                                        If uAveCurrName > "" Then
                                            rowTempProduct.Item(uAveCurrName) = rowTempProduct.Item(uTotalCurrName) / 12
                                        End If
                                    End If
                                End If
                                If uTotalPriorName > "" Then
                                    If monthEstInd >= 1 And monthEstInd <= 12 Then
                                        rowTempProduct.Item(uTotalPriorName) = rowTempProduct.Item(uTotalPriorName) + Val(rowProduct.Item("gSalesQty") & "") + Val(rowProduct.Item("gUsageQty") & "")
                                        If uAvePriorName > "" Then
                                            rowTempProduct.Item(uAvePriorName) = rowTempProduct.Item(uTotalPriorName) / 12
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        'Total s Fields
                        If sSuffix > "" Then
                            ' Sales value accumulates the same way, averaged over the number of s
                            ' columns.
                            rowTempProduct.Item(sSuffix) = rowTempProduct.Item(sSuffix) + Val(rowProduct.Item("gSalesVal") & "")
                            If sTotalName > "" Then
                                rowTempProduct.Item(sTotalName) = rowTempProduct.Item(sTotalName) + Val(rowProduct.Item("gSalesVal") & "")
                                If sAveName > "" And ProgrphMaxMonth > 0 Then
                                    rowTempProduct.Item(sAveName) = rowTempProduct.Item(sTotalName) / ProgrphMaxMonth
                                End If
                            End If
                            If sTotalCurrName > "" Then
                                If monthEstInd >= 13 And monthEstInd <= 24 Then
                                    rowTempProduct.Item(sTotalCurrName) = rowTempProduct.Item(sTotalCurrName) + Val(rowProduct.Item("gSalesVal") & "")
                                    If sAveCurrName > "" Then
                                        rowTempProduct.Item(sAveCurrName) = rowTempProduct.Item(sTotalCurrName) / 12
                                    End If
                                End If
                            End If
                            If sTotalPriorName > "" Then
                                If monthEstInd >= 1 And monthEstInd <= 12 Then
                                    rowTempProduct.Item(sTotalPriorName) = rowTempProduct.Item(sTotalPriorName) + Val(rowProduct.Item("gSalesVal") & "")
                                    If sAvePriorName > "" Then
                                        rowTempProduct.Item(sAvePriorName) = rowTempProduct.Item(sTotalPriorName) / 12
                                    End If
                                End If
                            End If
                        End If
                        'End Total s Fields

                        'Total p Fields
                        If pSuffix > "" Then
                            ' Profit value accumulates the same way, averaged over the number of p
                            ' columns.
                            rowTempProduct.Item(pSuffix) = rowTempProduct.Item(pSuffix) + Val(rowProduct.Item("gProfitVal") & "")
                            If pTotalName > "" Then
                                rowTempProduct.Item(pTotalName) = rowTempProduct.Item(pTotalName) + Val(rowProduct.Item("gProfitVal") & "")
                                If pAveName > "" And ProgrphMinMonth > 0 Then
                                    rowTempProduct.Item(pAveName) = rowTempProduct.Item(pTotalName) / ProgrphMinMonth
                                End If
                            End If
                            If pTotalCurrName > "" Then
                                If monthEstInd >= 13 And monthEstInd <= 24 Then
                                    rowTempProduct.Item(pTotalCurrName) = rowTempProduct.Item(pTotalCurrName) + Val(rowProduct.Item("gProfitVal") & "")
                                    If pAveCurrName > "" Then
                                        rowTempProduct.Item(pAveCurrName) = rowTempProduct.Item(pTotalCurrName) / 12
                                    End If
                                End If
                            End If
                            If pTotalPriorName > "" Then
                                If monthEstInd >= 1 And monthEstInd <= 12 Then
                                    rowTempProduct.Item(pTotalPriorName) = rowTempProduct.Item(pTotalPriorName) + Val(rowProduct.Item("gProfitVal") & "")
                                    If pAvePriorName > "" Then
                                        rowTempProduct.Item(pAvePriorName) = rowTempProduct.Item(pTotalPriorName) / 12
                                    End If
                                End If
                            End If
                        End If
                        ' The g cell is the ratio of this slot's accumulated profit to its sales
                        ' value, recomputed after each addition and set to 0 when sales value is
                        ' 0. Example: p 25 and s 100 give 0.25. The overall g total follows the
                        ' same rule from the p and s totals.
                        If gSuffix > "" And sSuffix > "" And pSuffix > "" Then
                            If Not Val(rowTempProduct.Item(sSuffix) & "") = 0 Then
                                rowTempProduct.Item(gSuffix) = Val(rowTempProduct.Item(pSuffix) & "") / Val(rowTempProduct.Item(sSuffix) & "")
                            Else
                                rowTempProduct.Item(gSuffix) = 0
                            End If
                            If sTotalName > "" And pTotalName > "" And gTotalName > "" Then
                                If Not Val(rowTempProduct.Item(sTotalName) & "") = 0 Then
                                    rowTempProduct.Item(gTotalName) = Val(rowTempProduct.Item(pTotalName) & "") / Val(rowTempProduct.Item(sTotalName) & "")
                                Else
                                    rowTempProduct.Item(gTotalName) = 0
                                End If
                            End If
                        End If
                    End If
                End If
                ' Progress is reported every 1000 history rows, starting with the first.
                If rowCount Mod 1000 = 0 Then
                    Args.Data = CStr(rowCount)
                    Args.DataFunction = "Generating Reorder Stats :    " & Str(rowCount)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)
                End If
            Next

            ' The reorder pass runs when any suggested-order or weeks column was found.
            If SuggOrdName > "" Or WksFactorName > "" Or WksCoverName > "" Or WksSuggOrdName > "" Then
                Dim rowReorder As DataRow
                Dim custOrdQty, bkOrdQty, suppOrdQty, inStkQty, suggOrdQty As Double
                For rowCount = 0 To dtProduct.Rows.Count - 1
                    rowReorder = dtProduct.Rows(rowCount)
                    ' Values are written only while a u total column exists and maxPartWeeks is
                    ' above 0; otherwise the reorder cells keep what they held.
                    If maxPartWeeks > 0 And uTotalName > "" Then
                        custOrdQty = 0
                        suppOrdQty = 0
                        bkOrdQty = 0
                        inStkQty = 0
                        ' Customer order, back order, supplier order and stock quantities come
                        ' from product columns when present, else from prodcsgn columns, else 0.
                        If dtProduct.Columns.Contains("productcustordqty") Then
                            custOrdQty = Val(rowReorder.Item("productcustordqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgncustordqty") Then
                            custOrdQty = Val(rowReorder.Item("prodcsgncustordqty") & "")
                        End If
                        If dtProduct.Columns.Contains("productbkordqty") Then
                            bkOrdQty = Val(rowReorder.Item("productbkordqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgnbkordqty") Then
                            bkOrdQty = Val(rowReorder.Item("prodcsgnbkordqty") & "")
                        End If
                        If dtProduct.Columns.Contains("productsuppordqty") Then
                            suppOrdQty = Val(rowReorder.Item("productsuppordqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgnsuppordqty") Then
                            suppOrdQty = Val(rowReorder.Item("prodcsgnsuppordqty") & "")
                        End If
                        If dtProduct.Columns.Contains("productinstkqty") Then
                            inStkQty = Val(rowReorder.Item("productinstkqty") & "")
                        ElseIf dtProduct.Columns.Contains("prodcsgninstkqty") Then
                            inStkQty = Val(rowReorder.Item("prodcsgninstkqty") & "")
                        End If
                        ' Example: a u total of 130, 12 u columns and 4 reorder weeks give 130 /
                        ' 12 / 4.33 * 4, about 10.01, for the factor, and 130 / 12 / 4.33, about
                        ' 2.50, for the cover.
                        If WksFactorName > "" And maxPartWeeks > 0 Then rowReorder.Item(WksFactorName) = Val(rowReorder.Item(uTotalName)) / maxPartWeeks / 4.33 * ReOrderWeeks
                        If WksCoverName > "" And maxPartWeeks > 0 Then rowReorder.Item(WksCoverName) = Val(rowReorder.Item(uTotalName)) / maxPartWeeks / 4.33
                        ' The suggested quantity adds customer and back orders and subtracts
                        ' supplier orders and stock. Continuing the example with 2, 1, 3 and 5:
                        ' 10.01 + 2 + 1 - 3 - 5 gives about 5.01.
                        suggOrdQty = Val(rowReorder.Item(uTotalName)) / maxPartWeeks / 4.33 * ReOrderWeeks + custOrdQty + bkOrdQty - suppOrdQty - inStkQty
                        If SuggOrdName > "" Then rowReorder.Item(SuggOrdName) = suggOrdQty
                    End If
                Next
                ' With positive quantities only, rows whose suggested quantity is not above 0.5,
                ' or is null, are left out of a new copied table.
                If chkPosQtys And SuggOrdName > "" Then
                    Dim dvPosQty As New DataView(dtProduct)
                    dvPosQty.RowFilter = SuggOrdName & ">.5"
                    dtProduct = dvPosQty.ToTable
                End If
            End If

            ' Setting PrimaryKey had made the key columns refuse nulls; after the key is dropped
            ' these lines allow nulls again. Columns 1 and 2 are reset by position, not by the
            ' grouping column names.
            dtProduct.PrimaryKey = Nothing
            dtProduct.Columns(0).AllowDBNull = True
            If tmpgrpByFld > "" Then dtProduct.Columns(1).AllowDBNull = True
            If tmpgrpByFld2 > "" Then dtProduct.Columns(2).AllowDBNull = True
            If DistributeArea Then
                If dtProduct.Columns.Contains("prodcsgnarea") Then dtProduct.Columns("prodcsgnarea").AllowDBNull = True
            End If

            'Add Sort option for Performance Report
            If orderByPerformance Then
                Dim perfField As String
                Dim dv1 As DataView = dtProduct.DefaultView
                ' The performance sort uses the first statistic column found in the order tested,
                ' descending, with ties ordered by column 0; ToTable returns the sorted copy.
                perfField = sTotalCurrName
                If perfField = "" Then perfField = pTotalCurrName
                If perfField = "" Then perfField = gTotalCurrName
                If perfField = "" Then perfField = sTotalCurrName
                If perfField = "" Then perfField = pTotalName
                If perfField = "" Then perfField = gTotalName
                If perfField = "" Then perfField = sTotalName
                If perfField = "" Then perfField = uTotalName
                If perfField = "" Then perfField = uTotalCurrName
                If perfField > "" Then
                    dv1.Sort = perfField & " Desc," & dtProduct.Columns(0).ColumnName
                    dtProduct = dv1.ToTable
                End If

            End If
            'End Add Sort option for Performance Report

            GenerateProdGrphStats = dtProduct

        Catch ex As Exception
            ' The failure travels back in TableName, which callers must test for a leading "!";
            ' the rows are in whatever state dtProduct had reached when the error was raised.
            dtProduct.TableName = "!" & ex.Message
            GenerateProdGrphStats = dtProduct
        End Try

    End Function


End Class
