Option Compare Text

Imports System
Imports System.Net.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports GemBox.Spreadsheet

Partial Public Class GenerateReport
    ''' <summary>
    ''' Fills fixed placeholder columns in a report query and returns the rewritten text. The query
    ''' is first flattened and lowercased; then the summary flags set the grpstatus code and the
    ''' grpsumm caption, and grp1 and grp2 each choose the column and header expressions that
    ''' replace the grp1/grp1header and grp2/grp2header placeholders. Along the way it sets the
    ''' class fields rw_grp1, rw_grp2, rw_details, rw_summ1 and rw_summ2 as a side result. Because
    ''' sql is passed ByVal, the caller must use the returned text. The query must already contain
    ''' the exact lowercase placeholders, or nothing in it changes.
    ''' </summary>
    Public Function checkGrouping(ByVal grp1 As String, ByVal grp2 As String, ByVal summ1 As Boolean, ByVal summ2 As Boolean, ByVal sql As String, ByVal fullSql As String, ByVal rpt As String)
        ' Carriage returns and line feeds each become one space, so the query ends up on a single
        ' line. A CRLF pair becomes two spaces, so a placeholder split across a line break is
        ' still not found by the Replace calls below.
        sql = sql.Replace(vbLf, " ")
        sql = sql.Replace(vbCr, " ")
        ' String.Replace compares case-sensitively even under Option Compare Text, so the query is
        ' lowercased first and every placeholder searched for below is written in lowercase. This
        ' also lowercases any literals already in the query, while text inserted afterwards keeps
        ' its capitals, e.g. '[Markup]'.
        sql = LCase(sql)
        sql = Trim(sql)

        ' Only the first character of rpt is kept, lowercased. The Select Case on it below has
        ' nothing but a Case Else branch, so every rpt value, an empty one included, takes the
        ' same path.
        rpt = LCase(Mid(rpt, 1, 1))

        ' Parentheses are stripped from both grouping keys, so the exact-match cases and the
        ' "duedate"/"month" substring checks below work on the bare text.
        grp1 = grp1.Replace("(", "").Replace(")", "")
        grp2 = grp2.Replace("(", "").Replace(")", "")

        ' Caption for the summary row, built from the part of each key after its first dot; both
        ' summary branches reuse it.
        Dim grpName As String = ""

        ' These class fields start in the no-summary state: both group rows on, detail rows off,
        ' both summary rows on. The branches below only ever switch a flag the other way. Example:
        ' summ1 True, grp1 set and grp2 empty end with rw_summ1 False, rw_details True, and
        ' rw_grp1, rw_grp2 and rw_summ2 still True.
        rw_grp1 = True
        rw_grp2 = True
        rw_details = False
        rw_summ1 = True
        rw_summ2 = True

        Select Case rpt
            Case Else


                ' Order matters here. Whichever summary branch runs first consumes the "0 as
                ' grpstatus," and "'' as grpsumm," placeholders. When both flags are True, the
                ' query ends with status 4 and the two-level caption, and the summ1 replacements
                ' find nothing.
                Select Case summ2
                    Case "True"
                        rw_summ2 = False
                        rw_details = True

                        ' Code 4 goes with summ2. Once the 0 placeholder is replaced, the later
                        ' rewrites to 3, 1 and 2 find nothing to match, so 4 is final.
                        sql = sql.Replace("0 as grpstatus,", "4 as grpstatus,")

                        'replace sql summary details
                        grpName = grp1.Split(".").GetValue(1)
                        ' The caption is grp1's part after the dot, then " / ", then grp2's part
                        ' after the dot, passed through ulCase with parentheses removed. Example:
                        ' "product.grpcode" and "customer.area" give "grpcode / area" before
                        ' ulCase. Both keys must contain a dot, because GetValue(1) on a
                        ' one-element array raises an exception.
                        grpName = ulCase(grpName & " / " & grp2.Split(".").GetValue(1)).Replace("(", "").Replace(")", "")
                        ' Single quotes in the caption are doubled so it stays a valid SQL string
                        ' literal; a caption a'b is written as 'a''b'.
                        sql = sql.Replace("'' as grpsumm,", "'" & grpName.Replace("'", "''") & "' as grpsumm,")
                End Select

                'summary group1 only
                Select Case summ1
                    ' Same pattern for the first level alone. It only takes effect when summ2 was
                    ' False, because otherwise both placeholders it targets are already gone.
                    Case "True"
                        rw_summ1 = False
                        rw_details = True

                        ' Code 3 goes with summ1. With this set, the grp1 and grp2 steps below
                        ' find no "0" or "1" status placeholder, so 3 is final.
                        sql = sql.Replace("0 as grpstatus,", "3 as grpstatus,")

                        ' The caption is just grp1's part after the dot, e.g. "product.subgroup"
                        ' gives "subgroup" before ulCase; grp1 must contain a dot here too.
                        grpName = ulCase(grp1.Split(".").GetValue(1)).Replace("(", "").Replace(")", "")
                        sql = sql.Replace("'' as grpsumm,", "'" & grpName.Replace("'", "''") & "' as grpsumm,")
                End Select

                ' Under Option Compare Text, grp1 > "" is True for any non-empty key. The group-1
                ' row is switched off only when no first-level summary was requested, that is,
                ' when rw_summ1 is still True.
                If grp1 > "" Then
                    If rw_summ1 Then rw_grp1 = False
                    ' Status becomes 1 only if neither summary branch ran, because only then is 0
                    ' still present.
                    sql = sql.Replace("0 as grpstatus,", "1 as grpstatus,")
                End If
                ' grp2 is tested on its own, not nested under grp1.
                If grp2 > "" Then
                    If rw_summ2 Then rw_grp2 = False
                    ' This moves 1 to 2, so code 2 needs both keys. With grp2 set but grp1 empty,
                    ' the query still reads "0 as grpstatus," and the status stays 0. Trace with
                    ' no summaries and both keys set: 0, then 1, then 2.
                    sql = sql.Replace("1 as grpstatus,", "2 as grpstatus,")
                End If

                ' Each If below compares the whole key, case-insensitively under Option Compare
                ' Text, and fills both placeholders. String.Replace changes every occurrence, and
                ' once a placeholder is filled, later cases find nothing. A key that matches no
                ' case leaves '' as grp1 and '' as grp1header in the query.
                If grp1 > "" Then
                    ' A header that names another table's column, such as [group].name here, needs
                    ' that table in the query's FROM clause, as does the key's own table.
                    If grp1 = "product.grpcode" Then
                        sql = sql.Replace("'' as grp1,", "product.grpcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "[group].name as grp1header,")
                    End If
                    If grp1 = "product.subgroup" Then
                        sql = sql.Replace("'' as grp1,", "product.subgroup as grp1,")
                        sql = sql.Replace("'' as grp1header,", "subgroup.name as grp1header,")
                    End If
                    ' prefsupp and prefsupp2 both take their header from supplier.name, so which
                    ' supplier name appears depends on how the query joins supplier.
                    If grp1 = "product.prefsupp" Then
                        sql = sql.Replace("'' as grp1,", "product.prefsupp as grp1,")
                        sql = sql.Replace("'' as grp1header,", "supplier.name as grp1header,")
                    End If
                    If grp1 = "product.prefsupp2" Then
                        sql = sql.Replace("'' as grp1,", "product.prefsupp2 as grp1,")
                        sql = sql.Replace("'' as grp1header,", "supplier.name as grp1header,")
                    End If
                    ' Keys without a lookup table get a fixed bracketed label as their header. The
                    ' label is inserted after lowercasing, so its capitals survive.
                    If grp1 = "product.markup" Then
                        sql = sql.Replace("'' as grp1,", "product.markup as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Markup]' as grp1header,")
                    End If
                    If grp1 = "product.pricelvl" Then
                        sql = sql.Replace("'' as grp1,", "product.pricelvl as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[PriceLvl]' as grp1header,")
                    End If
                    If grp1 = "product.location" Then
                        sql = sql.Replace("'' as grp1,", "product.location as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Location]' as grp1header,")
                    End If
                    If grp1 = "product.codefield" Then
                        sql = sql.Replace("'' as grp1,", "product.codefield as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Codefield]' as grp1header,")
                    End If
                    If grp1 = "product.category" Then
                        sql = sql.Replace("'' as grp1,", "product.category as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Category]' as grp1header,")
                    End If
                    If grp1 = "product.active" Then
                        sql = sql.Replace("'' as grp1,", "product.active as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Active]' as grp1header,")
                    End If

                    ' The header for a product key is the product's descr column, with the table
                    ' name bracketed as for group above.
                    If grp1 = "product.part" Then
                        sql = sql.Replace("'' as grp1,", "product.part as grp1,")
                        sql = sql.Replace("'' as grp1header,", "[product].descr as grp1header,")
                    End If
                    ' Customer keys follow the same rule: custcode, salesman and area show a
                    ' joined name column, and the rest show a bracketed label.
                    If grp1 = "customer.custcode" Then
                        sql = sql.Replace("'' as grp1,", "customer.custcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "customer.name as grp1header,")
                    End If
                    If grp1 = "customer.salesman" Then
                        sql = sql.Replace("'' as grp1,", "customer.salesman as grp1,")
                        sql = sql.Replace("'' as grp1header,", "salesman.name as grp1header,")
                    End If
                    If grp1 = "customer.area" Then
                        sql = sql.Replace("'' as grp1,", "customer.area as grp1,")
                        sql = sql.Replace("'' as grp1header,", "areas.name as grp1header,")
                    End If
                    If grp1 = "customer.courier" Then
                        sql = sql.Replace("'' as grp1,", "customer.courier as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Courier]' as grp1header,")
                    End If
                    If grp1 = "customer.billto" Then
                        sql = sql.Replace("'' as grp1,", "customer.billto as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[BillTo]' as grp1header,")
                    End If
                    If grp1 = "customer.rptcode" Then
                        sql = sql.Replace("'' as grp1,", "customer.rptcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[RptCode]' as grp1header,")
                    End If
                    If grp1 = "customer.mktcode" Then
                        sql = sql.Replace("'' as grp1,", "customer.mktcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[MktCode]' as grp1header,")
                    End If
                    If grp1 = "customer.cycle" Then
                        sql = sql.Replace("'' as grp1,", "customer.cycle as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Cycle]' as grp1header,")
                    End If
                    If grp1 = "customer.pcode" Then
                        sql = sql.Replace("'' as grp1,", "customer.pcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[PCode]' as grp1header,")
                    End If
                    If grp1 = "customer.delpcode" Then
                        sql = sql.Replace("'' as grp1,", "customer.delpcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[DelPCode]' as grp1header,")
                    End If
                    If grp1 = "customer.priceas" Then
                        sql = sql.Replace("'' as grp1,", "customer.priceas as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[PriceAs]' as grp1header,")
                    End If
                    If grp1 = "customer.pricelvl" Then
                        sql = sql.Replace("'' as grp1,", "customer.pricelvl as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[PriceLvl]' as grp1header,")
                    End If

                    ' All supplier keys other than suppcode use bracketed labels.
                    If grp1 = "supplier.rptcode" Then
                        sql = sql.Replace("'' as grp1,", "supplier.rptcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[RptCode]' as grp1header,")
                    End If
                    If grp1 = "supplier.billto" Then
                        sql = sql.Replace("'' as grp1,", "supplier.billto as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[BillTo]' as grp1header,")
                    End If
                    If grp1 = "supplier.cycle" Then
                        sql = sql.Replace("'' as grp1,", "supplier.cycle as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Cycle]' as grp1header,")
                    End If
                    If grp1 = "supplier.method" Then
                        sql = sql.Replace("'' as grp1,", "supplier.method as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Method]' as grp1header,")
                    End If
                    If grp1 = "supplier.pcode" Then
                        sql = sql.Replace("'' as grp1,", "supplier.pcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[PCode]' as grp1header,")
                    End If
                    If grp1 = "supplier.delpcode" Then
                        sql = sql.Replace("'' as grp1,", "supplier.delpcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[DelPCode]' as grp1header,")
                    End If
                    If grp1 = "supplier.glcode" Then
                        sql = sql.Replace("'' as grp1,", "supplier.glcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[GLCode]' as grp1header,")
                    End If

                    ' suppcode shows supplier.name, like the prefsupp keys, so it also relies on
                    ' supplier being in the query.
                    If grp1 = "supplier.suppcode" Then
                        sql = sql.Replace("'' as grp1,", "supplier.suppcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "supplier.name as grp1header,")
                    End If
                    ' For the pbstrans keys billto, suppcode and custcode, the header comes from
                    ' pbstrans.name on the same row, so no extra table is needed.
                    If grp1 = "pbstrans.billto" Then
                        sql = sql.Replace("'' as grp1,", "pbstrans.billto as grp1,")
                        sql = sql.Replace("'' as grp1header,", "pbstrans.name as grp1header,")
                    End If
                    If grp1 = "pbstrans.suppcode" Then
                        sql = sql.Replace("'' as grp1,", "pbstrans.suppcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "pbstrans.name as grp1header,")
                    End If
                    If grp1 = "pbstrans.custcode" Then
                        sql = sql.Replace("'' as grp1,", "pbstrans.custcode as grp1,")
                        sql = sql.Replace("'' as grp1header,", "pbstrans.name as grp1header,")
                    End If
                    ' The remaining pbstrans keys without a name column get bracketed labels.
                    If grp1 = "pbstrans.courier" Then
                        sql = sql.Replace("'' as grp1,", "pbstrans.courier as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Courier]' as grp1header,")
                    End If
                    If grp1 = "pbstrans.area" Then
                        sql = sql.Replace("'' as grp1,", "pbstrans.area as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Area/Branch]' as grp1header,")
                    End If
                    If grp1 = "pbstrans.salesman" Then
                        sql = sql.Replace("'' as grp1,", "pbstrans.salesman as grp1,")
                        sql = sql.Replace("'' as grp1header,", "'[Salesman]' as grp1header,")
                    End If
                    ' For the transaction id key, the table is chosen from the query text, not
                    ' from the key.
                    If grp1 = "pbstrans.id" Then
                        ' InStr with CompareMethod.Text matches anywhere in the query, even inside
                        ' a longer word. pbstrans is tried first, so a query that mentions both
                        ' tables uses pbstrans.id. If the query mentions neither, grp1 stays ''
                        ' while the header below is still set.
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp1,", "pbstrans.id as grp1,")
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp1,", "stktrans.id as grp1,")
                            ' grp2 is overwritten here, after the status and rw_grp2 steps above
                            ' have already used its original value. "stktrans.id" matches none of
                            ' the grp2 cases, so no second-level column is filled in this case.
                            grp2 = "stktrans.id"
                        End If
                        ' The header is set whichever table was chosen.
                        sql = sql.Replace("'' as grp1header,", "'[TransID]' as grp1header,")
                    End If

                    ' Unlike the exact matches, any key containing "duedate" enters this branch.
                    ' If the key also contains "month", grouping is monthly; otherwise it is
                    ' daily.
                    If InStr(grp1, "duedate", CompareMethod.Text) > 0 Then
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            If InStr(grp1, "month", CompareMethod.Text) > 0 Then
                                ' The monthly value is built with the query's own Format, & and
                                ' year syntax: the full month name, a separator, then the year.
                                ' All due dates in the same month and year therefore share one
                                ' grp1 value.
                                sql = sql.Replace("'' as grp1,", "Format(pbstrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(pbstrans.duedate)  as grp1,")
                                sql = sql.Replace("'' as grp1header,", "'[Monthly]' as grp1header,")
                            Else
                                ' Daily grouping turns the date into dd/mm/yyyy text, giving one
                                ' value per calendar day.
                                sql = sql.Replace("'' as grp1,", "Format(pbstrans.duedate, 'dd/mm/yyyy') as grp1,")
                                sql = sql.Replace("'' as grp1header,", "'[Daily]' as grp1header,")
                            End If
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            ' Same as above for stktrans, used only when the query does not
                            ' mention pbstrans.
                            If InStr(grp1, "month", CompareMethod.Text) > 0 Then
                                sql = sql.Replace("'' as grp1,", "Format(stktrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(stktrans.duedate)  as grp1,")
                                sql = sql.Replace("'' as grp1header,", "'[Monthly]' as grp1header,")
                            Else
                                sql = sql.Replace("'' as grp1,", "Format(stktrans.duedate, 'dd/mm/yyyy') as grp1,")
                                sql = sql.Replace("'' as grp1header,", "'[Daily]' as grp1header,")
                            End If
                        End If
                    End If

                    ' The key names pbstrans, but the column comes from stktrans when the query
                    ' mentions only that table. With neither table present, both placeholders stay
                    ' empty.
                    If grp1 = "pbstrans.glcode" Then
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp1,", "pbstrans.glcode as grp1,")
                            sql = sql.Replace("'' as grp1header,", "'[GLCode]' as grp1header,")
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp1,", "stktrans.glcode as grp1,")
                            sql = sql.Replace("'' as grp1header,", "'[GLCode]' as grp1header,")
                        End If
                    End If

                    ' stktrans.part is matched only by its exact key, with stktrans.desc as the
                    ' header.
                    If grp1 = "stktrans.part" Then
                        sql = sql.Replace("'' as grp1,", "stktrans.part as grp1,")
                        sql = sql.Replace("'' as grp1header,", "stktrans.desc as grp1header,")
                    End If
                End If
                ' The second level mirrors the first, using the grp2 and grp2header placeholders.
                ' Most header searches here leave out the trailing comma, so "'' as grp2header" is
                ' found whether or not a comma follows it in the query.
                If grp2 > "" Then
                    If grp2 = "product.grpcode" Then
                        sql = sql.Replace("'' as grp2,", "product.grpcode as grp2,")
                        ' Same lookup rule as for grp1: a joined name column for code keys, a
                        ' bracketed label otherwise.
                        sql = sql.Replace("'' as grp2header", "[group].name as grp2header")
                    End If
                    If grp2 = "product.subgroup" Then
                        sql = sql.Replace("'' as grp2,", "product.subgroup as grp2,")
                        sql = sql.Replace("'' as grp2header", "subgroup.name as grp2header")
                    End If
                    If grp2 = "product.prefsupp" Then
                        sql = sql.Replace("'' as grp2,", "product.prefsupp as grp2,")
                        sql = sql.Replace("'' as grp2header", "supplier.name as grp2header")
                    End If
                    If grp2 = "product.prefsupp2" Then
                        sql = sql.Replace("'' as grp2,", "product.prefsupp2 as grp2,")
                        sql = sql.Replace("'' as grp2header", "supplier.name as grp2header")
                    End If
                    If grp2 = "product.markup" Then
                        sql = sql.Replace("'' as grp2,", "product.markup as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Markup]' as grp2header")
                    End If
                    If grp2 = "product.pricelvl" Then
                        sql = sql.Replace("'' as grp2,", "product.pricelvl as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[PriceLvl]' as grp2header")
                    End If
                    If grp2 = "product.location" Then
                        sql = sql.Replace("'' as grp2,", "product.location as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Location]' as grp2header")
                    End If
                    If grp2 = "product.codefield" Then
                        sql = sql.Replace("'' as grp2,", "product.codefield as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Codefield]' as grp2header")
                    End If
                    If grp2 = "product.category" Then
                        sql = sql.Replace("'' as grp2,", "product.category as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Category]' as grp2header")
                    End If
                    If grp2 = "product.active" Then
                        sql = sql.Replace("'' as grp2,", "product.active as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Active]' as grp2header")
                    End If

                    If grp2 = "product.part" Then
                        sql = sql.Replace("'' as grp2,", "product.part as grp2,")
                        sql = sql.Replace("'' as grp2header", "[product].descr as grp2header")
                    End If
                    ' The customer keys map exactly as at the first level, into the grp2
                    ' placeholders.
                    If grp2 = "customer.custcode" Then
                        sql = sql.Replace("'' as grp2,", "customer.custcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "customer.name as grp2header")
                    End If
                    If grp2 = "customer.salesman" Then
                        sql = sql.Replace("'' as grp2,", "customer.salesman as grp2,")
                        sql = sql.Replace("'' as grp2header", "salesman.name as grp2header")
                    End If
                    If grp2 = "customer.area" Then
                        sql = sql.Replace("'' as grp2,", "customer.area as grp2,")
                        sql = sql.Replace("'' as grp2header", "areas.name as grp2header")
                    End If
                    If grp2 = "customer.courier" Then
                        sql = sql.Replace("'' as grp2,", "customer.courier as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Courier]' as grp2header")
                    End If
                    If grp2 = "customer.billto" Then
                        sql = sql.Replace("'' as grp2,", "customer.billto as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[BillTo]' as grp2header")
                    End If
                    If grp2 = "customer.rptcode" Then
                        sql = sql.Replace("'' as grp2,", "customer.rptcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[RptCode]' as grp2header")
                    End If
                    If grp2 = "customer.mktcode" Then
                        sql = sql.Replace("'' as grp2,", "customer.mktcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[MktCode]' as grp2header")
                    End If
                    If grp2 = "customer.cycle" Then
                        sql = sql.Replace("'' as grp2,", "customer.cycle as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Cycle]' as grp2header")
                    End If
                    If grp2 = "customer.pcode" Then
                        sql = sql.Replace("'' as grp2,", "customer.pcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[PCode]' as grp2header")
                    End If
                    If grp2 = "customer.delpcode" Then
                        sql = sql.Replace("'' as grp2,", "customer.delpcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[DelPCode]' as grp2header")
                    End If
                    If grp2 = "customer.priceas" Then
                        sql = sql.Replace("'' as grp2,", "customer.priceas as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[PriceAs]' as grp2header")
                    End If
                    If grp2 = "customer.pricelvl" Then
                        sql = sql.Replace("'' as grp2,", "customer.pricelvl as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[PriceLvl]' as grp2header")
                    End If

                    If grp2 = "supplier.rptcode" Then
                        sql = sql.Replace("'' as grp2,", "supplier.rptcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[RptCode]' as grp2header")
                    End If
                    If grp2 = "supplier.billto" Then
                        sql = sql.Replace("'' as grp2,", "supplier.billto as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[BillTo]' as grp2header")
                    End If
                    If grp2 = "supplier.cycle" Then
                        sql = sql.Replace("'' as grp2,", "supplier.cycle as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Cycle]' as grp2header")
                    End If
                    If grp2 = "supplier.method" Then
                        sql = sql.Replace("'' as grp2,", "supplier.method as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Method]' as grp2header")
                    End If
                    If grp2 = "supplier.pcode" Then
                        sql = sql.Replace("'' as grp2,", "supplier.pcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[PCode]' as grp2header")
                    End If
                    If grp2 = "supplier.delpcode" Then
                        sql = sql.Replace("'' as grp2,", "supplier.delpcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[DelPCode]' as grp2header")
                    End If
                    If grp2 = "supplier.glcode" Then
                        sql = sql.Replace("'' as grp2,", "supplier.glcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[GLCode]' as grp2header")
                    End If

                    ' suppcode again shows supplier.name, so the query must include supplier for
                    ' the header to resolve.
                    If grp2 = "supplier.suppcode" Then
                        sql = sql.Replace("'' as grp2,", "supplier.suppcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "supplier.name as grp2header")
                    End If
                    ' As at the first level, these transaction keys read their header from
                    ' pbstrans.name on the same row.
                    If grp2 = "pbstrans.billto" Then
                        sql = sql.Replace("'' as grp2,", "pbstrans.billto as grp2,")
                        sql = sql.Replace("'' as grp2header", "pbstrans.name as grp2header")
                    End If
                    If grp2 = "pbstrans.suppcode" Then
                        sql = sql.Replace("'' as grp2,", "pbstrans.suppcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "pbstrans.name as grp2header")
                    End If
                    If grp2 = "pbstrans.custcode" Then
                        sql = sql.Replace("'' as grp2,", "pbstrans.custcode as grp2,")
                        sql = sql.Replace("'' as grp2header", "pbstrans.name as grp2header")
                    End If
                    If grp2 = "pbstrans.courier" Then
                        sql = sql.Replace("'' as grp2,", "pbstrans.courier as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Courier]' as grp2header")
                    End If
                    If grp2 = "pbstrans.area" Then
                        sql = sql.Replace("'' as grp2,", "pbstrans.area as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[Area/Branch]' as grp2header")
                    End If
                    If grp2 = "pbstrans.salesman" Then
                        sql = sql.Replace("'' as grp2,", "pbstrans.salesman as grp2,")
                        sql = sql.Replace("'' as grp2header", "'[salesman]' as grp2header")
                    End If
                    ' Same table choice as for grp1: pbstrans if the query mentions it, otherwise
                    ' stktrans, with the header set either way.
                    If grp2 = "pbstrans.id" Then
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp2,", "pbstrans.id as grp2,")
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp2,", "stktrans.id as grp2,")
                            grp2 = "stktrans.id"
                        End If
                        sql = sql.Replace("'' as grp2header", "'[TransID]' as grp2header")
                    End If
                    ' Same substring rule as for grp1: "duedate" enters the branch, "month" picks
                    ' monthly over daily, and pbstrans is preferred over stktrans.
                    If InStr(grp2, "duedate", CompareMethod.Text) > 0 Then
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            If InStr(grp2, "month", CompareMethod.Text) > 0 Then
                                sql = sql.Replace("'' as grp2,", "Format(pbstrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(pbstrans.duedate)  as grp2,")
                                sql = sql.Replace("'' as grp2header", "'[Monthly]' as grp2header")
                            Else
                                sql = sql.Replace("'' as grp2,", "Format(pbstrans.duedate, 'dd/mm/yyyy') as grp2,")
                                sql = sql.Replace("'' as grp2header", "'[Daily]' as grp2header")
                            End If
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            If InStr(grp2, "month", CompareMethod.Text) > 0 Then
                                sql = sql.Replace("'' as grp2,", "Format(stktrans.duedate, 'mmmm') & space(1) & chr(47) & space(1) & year(stktrans.duedate)  as grp2,")
                                sql = sql.Replace("'' as grp2header", "'[Monthly]' as grp2header")
                            Else
                                sql = sql.Replace("'' as grp2,", "Format(stktrans.duedate, 'dd/mm/yyyy') as grp2,")
                                sql = sql.Replace("'' as grp2header", "'[Daily]' as grp2header")
                            End If
                        End If
                    End If
                    ' Same table fallback as grp1's glcode case; nothing is filled if the query
                    ' mentions neither table.
                    If grp2 = "pbstrans.glcode" Then
                        If InStr(sql, "pbstrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp2,", "pbstrans.glcode as grp2,")
                            sql = sql.Replace("'' as grp2header", "'[GLCode]' as grp2header")
                        ElseIf InStr(sql, "stktrans", CompareMethod.Text) > 0 Then
                            sql = sql.Replace("'' as grp2,", "stktrans.glcode as grp2,")
                            sql = sql.Replace("'' as grp2header", "'[GLCode]' as grp2header")
                        End If
                    End If
                End If
        End Select

        ' The returned text is the lowercased, flattened query with its placeholders filled; any
        ' placeholder that no case matched remains as a '' column. The function has no As clause,
        ' so the result comes back typed as Object.
        Return sql
    End Function
End Class
