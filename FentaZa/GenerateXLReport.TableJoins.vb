Option Compare Text

Partial Public Class GenerateXLReport

    ''' <summary>
    ''' Turns a main table name and the list of tables that a report's columns come from into a FROM
    ''' clause in which every join is wrapped in brackets: N joins give N opening brackets before
    ''' the main table, and each join ends with a closing bracket. The list is first pruned of
    ''' regular stktrans and pbstrans entries whenever their pbo counterparts are listed, and
    ''' because the list is passed by reference this changes the caller's list too. A few cases
    ''' return a fixed clause at once. The product, customer, supplier, pbstrans and gledger
    ''' branches walk the list in order and append joins; any other main table, vehicle included,
    ''' leaves the join text empty before cleanup. Several joins test what was appended earlier, so
    ''' the order of list entries can change which ON clause is used, and the final cleanup may
    ''' reorder the first two tables.
    ''' </summary>
    Public Function CreateTableJoins(ByVal tbl As String, ByVal ar As List(Of String)) As String
        ' Together with Option Compare Text, this makes the tbl tests ignore case. InStr without a
        ' compare argument also follows Option Compare Text, so the duplicate checks below ignore
        ' case as well. List.Contains and String.Replace still compare exactly, so the Contains
        ' tests only match entries stored in lowercase, while the loops lowercase each entry
        ' before comparing.
        tbl = LCase(tbl)
        Dim sjt As String = "" 'string for join tables
        ' Every join appended here ends with ")" and adds exactly one "(" to sjt, so the two
        ' strings must grow together for the brackets to balance when they are joined around the
        ' main table name.
        Dim jstr As String = "" 'string for the join command
        ' The pbo joins are still named stktrans in their ON clauses, so keeping both the regular
        ' and the pbo table would put two sources with that name in the clause. Remove only drops
        ' the first match, which is why the loop repeats until every duplicate is gone.
        If ar.Contains("pbo-stktrans") Then 'If the report has pbo-stktrans in it then remove all regular stktrans
            While ar.Contains("stktrans")
                ar.Remove("stktrans")
            End While
        End If

        ' The same pruning applies to pbstrans. After this step, ar.Contains("pbstrans") is True
        ' only when no pbo-pbstrans entry is listed, and the branches below rely on that.
        If ar.Contains("pbo-pbstrans") Then 'If the report has pbo-pbstrans in it then remove all regular pbstrans
            While ar.Contains("pbstrans")
                ar.Remove("pbstrans")
            End While
        End If


        'For each table, add the join tables depending on what other tables are in the column
        If ar.Contains("vservice") Or ar.Contains("vscodes") Then
            ' Service tables take precedence over whatever tbl says. The fixed clauses returned
            ' here skip the cleanup at the end and already carry the leading space.
            Return " from (vscodes inner join vservice on vscodes.code = vservice.code)"
        ElseIf tbl = "lost sales" Then
            ' The main-table name tested here contains a space, while the SQL table it maps to is
            ' lostsales.
            Return " from (lostsales left join customer on lostsales.custcode = customer.custcode)"
        ElseIf tbl = "coinv" Then
            Return " from (coinv left join customer on coinv.custcode = customer.custcode)"
        ElseIf tbl = "soinv" Then
            Return " from (soinv left join supplier on soinv.suppcode = supplier.suppcode)"
        ElseIf tbl = "mechperf" Then
            Return " from (mechperf inner join mechanic on mechperf.code = mechanic.code)"
        ElseIf tbl = "product" Then 'Only look for columns in helper tables if certain tables are included
            Dim gcnt As Integer
            Dim place As String
            jstr = " left join [group] on product.grpcode = [group].code) "
            jstr += "left join subgroup on product.subgroup = subgroup.code) "
            jstr += "left join supplier on product.prefsupp = supplier.suppcode) "
            ' The three joins above are always present and each closes one bracket, so three
            ' openings are seeded before the loop adds one more per extra join.
            sjt += "(((" 'Need to add extra bracket to handle group, subgroup and supplier tables
            For gcnt = 0 To ar.Count - 1
                place = LCase(ar.Item(gcnt))
                ' group, subgroup and supplier are already joined unconditionally above, so these
                ' entries add nothing.
                If place = "[group]" Then
                ElseIf place = "subgroup" Then
                ElseIf place = "supplier" Then
                ElseIf place = "stktrans" Then
                    ' The InStr test keeps stktrans from being joined twice when it is listed more
                    ' than once or was already brought in by a pbstrans entry.
                    If InStr(jstr, "inner join stktrans on product.part = stktrans.part") = 0 Then
                        jstr += " inner join stktrans on product.part = stktrans.part)"
                        sjt += "("
                    End If
                ElseIf place = "pbstrans" Then
                    ' pbstrans can only reach product through stktrans.id, so the stktrans join is
                    ' ensured first. The duplicate test uses the same text as the stktrans branch,
                    ' so the two entries share a single join.
                    If InStr(jstr, "inner join stktrans on product.part = stktrans.part") = 0 Then
                        jstr += " inner join stktrans on product.part = stktrans.part)"
                        sjt += "("
                    End If
                    jstr += " inner join pbstrans on stktrans.id = pbstrans.id)"
                    sjt += "("
                ElseIf place = "pbo-stktrans" Then
                    ' The archive table is referenced as stktrans in the ON clause, which lets the
                    ' pbo-pbstrans join below use stktrans.id without change.
                    If InStr(jstr, "inner join pbo.stktrans on product.part = stktrans.part") = 0 Then
                        jstr += " inner join pbo.stktrans on product.part = stktrans.part)"
                        sjt += "("
                    End If
                ElseIf place = "pbo-pbstrans" Then
                    If InStr(jstr, "inner join pbo.stktrans on product.part = stktrans.part") = 0 Then
                        jstr += " inner join pbo.stktrans on product.part = stktrans.part)"
                        sjt += "("
                    End If
                    jstr += " inner join pbo.pbstrans on stktrans.id = pbstrans.id)"
                    sjt += "("
                ElseIf place = "customer" Then
                    ' Customer is linked through the transaction header's custcode when pbstrans
                    ' columns are present, whether regular or archived; otherwise it is linked
                    ' through stktrans.reference. Each form has its own duplicate check.
                    If ar.Contains("pbstrans") = False And ar.Contains("pbo-pbstrans") = False Then
                        If InStr(jstr, "left join customer on stktrans.reference = customer.custcode)") = 0 Then
                            jstr += " left join customer on stktrans.reference = customer.custcode) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "left join customer on pbstrans.custcode = customer.custcode)") = 0 Then
                            jstr += " left join customer on pbstrans.custcode = customer.custcode) "
                            sjt += "("
                        End If
                    End If
                ElseIf place = "dnggoods" Then
                    jstr += " left join dnggoods on product.dgcode = dnggoods.uncode)"
                    sjt += "("
                ElseIf place = "markup" Then
                    jstr += " left join markup on product.markup = markup.code)"
                    sjt += "("
                ElseIf place = "pricelvl" Then
                    jstr += " left join pricelvl on product.pricelvl = pricelvl.code)"
                    sjt += "("
                ElseIf place = "prodalt" Then
                    jstr += " left join prodalt on product.part = prodalt.suppprod)"
                    sjt += "("
                ElseIf place = "kit" Then
                    ' matchKitParent chooses which kit column matches product.part: kitcode when
                    ' False, kitpart when True. kit and kitproduct test for the same text, so
                    ' listing both adds the kit join only once.
                    If matchKitParent = False Then
                        If InStr(jstr, "left join kit on product.part = kit.kitcode)") = 0 Then
                            jstr += " left join kit on product.part = kit.kitcode)"
                            sjt += "("
                        End If
                    ElseIf matchKitParent = True Then
                        If InStr(jstr, "left join kit on product.part = kit.kitpart)") = 0 Then
                            jstr += " left join kit on product.part = kit.kitpart)"
                            sjt += "("
                        End If
                    End If
                ElseIf place = "kitproduct" Then
                    If matchKitParent = False Then
                        If InStr(jstr, "left join kit on product.part = kit.kitcode)") = 0 Then
                            jstr += " left join kit on product.part = kit.kitcode)"
                            sjt += "("
                        End If
                    ElseIf matchKitParent = True Then
                        If InStr(jstr, "left join kit on product.part = kit.kitpart)") = 0 Then
                            jstr += " left join kit on product.part = kit.kitpart)"
                            sjt += "("
                        End If
                    End If
                    ' Product is joined a second time under the alias kitproduct, always through
                    ' kit.kitpart. For example, with matchKitParent False, product matches
                    ' kit.kitcode and kitproduct matches kit.kitpart.
                    jstr += " left join product as kitproduct on kitproduct.part = kit.kitpart)"
                    sjt += "("
                ElseIf place = "prodcsgn" Then
                    jstr += " left join prodcsgn on product.part = prodcsgn.part)"
                    sjt += "("
                ElseIf place = "prodlcn" Then
                    jstr += " left join prodlcn on product.part = prodlcn.part)"
                    sjt += "("
                ElseIf place = "prodstat" Then
                    jstr += " left join prodstat on product.part = prodstat.part)"
                    sjt += "("
                ElseIf place = "csgnstat" Then
                    ' The ON clause refers to prodcsgn, so this join relies on a prodcsgn entry
                    ' having been joined earlier in the list.
                    jstr += " left join csgnstat on prodcsgn.part = csgnstat.part)"
                    sjt += "("
                ElseIf place = "prodgrph" Then
                    jstr += " left join prodgrph on product.part = prodgrph.part)"
                    sjt += "("
                ElseIf place = "custprce" Then
                    jstr += " left join custprce on product.part = custprce.part)"
                    sjt += "("
                ElseIf place = "prodpack" Then
                    jstr += " left join prodpack on product.part = prodpack.part)"
                    sjt += "("
                ElseIf place = "brand" Then
                    jstr += " left join brand on product.brand = brand.code)"
                    sjt += "("
                End If

            Next 'place
            ' The product branch puts no space after "from". With ar = {"markup"}, the result is "
            ' from((((Product  left join [group] ...) left join subgroup ...) left join supplier
            ' ...) left join markup on product.markup = markup.code)", with four openings and four
            ' closings.
            jstr = " from" & sjt & "Product " & jstr
        ElseIf tbl = "customer" Then
            Dim gcnt As Integer
            Dim place As String
            ' Starting sjt with a space yields " from (" rather than " from(". The swap tests at
            ' the end look for "from (customer", which only matches when exactly one bracket was
            ' added.
            sjt = " "
            jstr = ""
            For gcnt = 0 To ar.Count - 1
                place = LCase(ar.Item(gcnt))
                If place = "areas" Then
                    jstr += " left join areas on customer.area = areas.code)"
                    sjt += "("
                ElseIf place = "salesman" Then
                    jstr += " left join salesman on customer.salesman = salesman.code)"
                    sjt += "("
                ElseIf place = "courier" Then
                    jstr += " left join courier on customer.courier = courier.courier)"
                    sjt += "("
                ElseIf place = "custcsgn" Then
                    ' Two tables are added here, custcsgn and product, but only one bracket is
                    ' opened, because the product join carries no closing bracket of its own.
                    jstr += " inner join custcsgn on customer.custcode = custcsgn.custcode) inner join product on custcsgn.part=product.part"
                    sjt += "("
                ElseIf place = "custprce" Then
                    jstr += " left join custprce on customer.custcode = custprce.custcode)"
                    sjt += "("
                    ' The product, group and subgroup joins under custprce are only added when
                    ' those entries are also listed. The group test accepts the spelling with or
                    ' without brackets.
                    If ar.Contains("product") Then
                        If InStr(jstr, "left join product on custprce.part = product.part)") = 0 Then
                            jstr += " left join product on custprce.part = product.part)"
                            sjt += "("
                        End If
                    End If
                    If ar.Contains("group") Or ar.Contains("[group]") Then
                        If InStr(jstr, "left join [group] on custprce.[group] = [group].code)") = 0 Then
                            jstr += " left join [group] on custprce.[group] = [group].code)"
                            sjt += "("
                        End If
                    End If
                    If ar.Contains("subgroup") Then
                        If InStr(jstr, "left join subgroup on custprce.subgroup = subgroup.code)") = 0 Then
                            jstr += " left join subgroup on custprce.subgroup = subgroup.code)"
                            sjt += "("
                        End If
                    End If
                ElseIf place = "custmkt" Then
                    jstr += " left join custmkt on customer.custcode = custmkt.custcode)"
                    sjt += "("
                ElseIf place = "collect" Then
                    jstr += " left join collect on customer.custcode = collect.collcust)"
                    sjt += "("
                ElseIf place = "custstat" Then
                    jstr += " left join custstat on customer.custcode = custstat.custcode)"
                    sjt += "("
                ElseIf place = "contacts" Then
                    jstr += " left join contacts on customer.custcode = contacts.custcode)"
                    sjt += "("
                ElseIf place = "pbstrans" Then
                    ' The header is matched on billto, not custcode, in the customer branch.
                    If InStr(jstr, "left join pbstrans on pbstrans.billto = customer.custcode)") = 0 Then
                        jstr += " left join pbstrans on pbstrans.billto = customer.custcode)"
                        sjt += "("
                    End If
                ElseIf place = "stktrans" Then
                    ' This choice depends on list order: if a pbstrans entry came earlier,
                    ' stktrans hangs off pbstrans.id; otherwise it is linked directly to the
                    ' customer by reference.
                    If InStr(jstr, "left join stktrans on") = 0 Then
                        If InStr(jstr, "left join pbstrans") > 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id)"
                        Else
                            jstr += " left join stktrans on stktrans.reference = customer.custcode)"
                        End If
                        sjt += "("
                    End If
                ElseIf place = "pbo-stktrans" Then
                    ' When both archive entries are listed, the header and lines are joined as a
                    ' pair, each guarded by InStr, whichever of the two entries is reached first.
                    If ar.Contains("pbo-pbstrans") = True Then
                        If InStr(jstr, "left join pbo.pbstrans") = 0 Then
                            jstr += " left join pbo.pbstrans on pbstrans.custcode = customer.custcode)"
                            sjt += "("
                        End If
                        If InStr(jstr, "left join pbo.stktrans") = 0 Then
                            jstr += " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                            sjt += "("
                        End If
                    Else
                        ' Otherwise the archive lines are joined straight to the customer by
                        ' reference, at most once.
                        If InStr(jstr, "left join pbo.pbstrans") > 0 And InStr(jstr, "left join pbo.stktrans") = 0 Then
                            jstr += " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                            sjt += "("
                        ElseIf InStr(jstr, "left join pbo.stktrans on stktrans.reference = customer.custcode") = 0 Then
                            jstr += " left join pbo.stktrans on stktrans.reference = customer.custcode)"
                            sjt += "("
                        End If
                    End If
                ElseIf place = "pbo-pbstrans" Then
                    ' The check text has no closing bracket, so it also matches the join that the
                    ' pbo-stktrans branch may already have added.
                    If InStr(jstr, "left join pbo.pbstrans on pbstrans.custcode = customer.custcode") = 0 Then
                        jstr += " left join pbo.pbstrans on pbstrans.custcode = customer.custcode)"
                        sjt += "("
                    End If
                ElseIf place = "product" Then
                    ' This makes sure a reference-based stktrans link exists before product is
                    ' joined from stktrans.part.
                    If ar.Contains("pbo-stktrans") = True Then
                        If InStr(jstr, "left join pbo.stktrans on stktrans.reference = customer.custcode)") = 0 Then
                            jstr += " left join pbo.stktrans on stktrans.reference = customer.custcode)"
                            sjt += "("
                        End If
                    Else
                        If ar.Contains("stktrans") = True Then
                            If InStr(jstr, "left join stktrans on stktrans.reference = customer.custcode)") = 0 Then
                                jstr += " left join stktrans on stktrans.reference = customer.custcode)"
                                sjt += "("
                            End If
                        End If
                    End If
                    ' The top of the function strips stktrans whenever pbo-stktrans is listed, so
                    ' this product join follows either table; the archive table keeps the stktrans
                    ' name in its ON clauses.
                    If ar.Contains("stktrans") = True Or ar.Contains("pbo-stktrans") = True Then
                        jstr += " left join product on stktrans.part = product.part)"
                        sjt += "("
                    End If
                    If ar.Contains("supplier") = True Then
                        jstr += " left join supplier on product.prefsupp = supplier.suppcode)"
                        sjt += "("
                    End If
                ElseIf place = "vehicle" Then
                    ' Vehicles are matched on billto, and the InStr check keeps a repeated vehicle
                    ' entry from adding a second join.
                    If InStr(jstr, "left join vehicle on customer.custcode = vehicle.billto)") = 0 Then
                        jstr += " left join vehicle on customer.custcode = vehicle.billto) "
                        sjt += "("
                    End If
                End If
            Next 'place
            jstr = " from" & sjt & "Customer " & jstr
        ElseIf tbl = "supplier" Then
            Dim gcnt As Integer
            Dim place As String
            sjt = " "
            jstr = ""
            For gcnt = 0 To ar.Count - 1
                place = LCase(ar.Item(gcnt))
                If place = "gledger" Then
                    jstr += " left join gledger on supplier.glcode = gledger.glcode)"
                    sjt += "("
                ElseIf place = "contacts" Then
                    jstr += " left join contacts on supplier.suppcode = contacts.suppcode)"
                    sjt += "("
                ElseIf place = "pbstrans" Then
                    ' Supplier transactions are joined on suppcode. A later stktrans entry then
                    ' hangs off pbstrans.id, because of the InStr test that follows.
                    jstr += " left join pbstrans on supplier.suppcode = pbstrans.suppcode)"
                    sjt += "("
                ElseIf place = "stktrans" Then
                    ' As in the customer branch, list order decides whether stktrans is linked
                    ' through pbstrans.id or directly by reference to suppcode.
                    If InStr(jstr, "left join pbstrans") > 0 Then
                        jstr += " left join stktrans on pbstrans.id = stktrans.id)"
                    Else
                        jstr += " left join stktrans on supplier.suppcode = stktrans.reference)"
                    End If
                    sjt += "("
                ElseIf place = "pbo-stktrans" Then
                    ' Both archive entries present: the header and lines are added as a pair, each
                    ' at most once.
                    If ar.Contains("pbo-pbstrans") = True Then
                        If InStr(jstr, "left join pbo.pbstrans") = 0 Then
                            jstr += " left join pbo.pbstrans on pbstrans.suppcode = supplier.suppcode)"
                            sjt += "("
                        End If
                        If InStr(jstr, "left join pbo.stktrans") = 0 Then
                            jstr += " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "left join pbo.pbstrans") > 0 And InStr(jstr, "left join pbo.stktrans") = 0 Then
                            jstr += " left join pbo.stktrans on pbstrans.id = stktrans.id)"
                            sjt += "("
                        ElseIf InStr(jstr, "left join pbo.stktrans on stktrans.reference = supplier.suppcode") = 0 Then
                            jstr += " left join pbo.stktrans on stktrans.reference = supplier.suppcode)"
                            sjt += "("
                        End If
                    End If
                ElseIf place = "pbo-pbstrans" Then
                    ' The test text omits the closing bracket, so it also finds the join added by
                    ' the pbo-stktrans branch above.
                    If InStr(jstr, "left join pbo.pbstrans on pbstrans.suppcode = supplier.suppcode") = 0 Then
                        jstr += " left join pbo.pbstrans on pbstrans.suppcode = supplier.suppcode)"
                        sjt += "("
                    End If
                End If
            Next 'place
            jstr = " from" & sjt & "Supplier " & jstr
        ElseIf tbl = "vehicle" Then
        ElseIf tbl = "pbstrans" Then
            Dim gcnt As Integer
            Dim place As String
            sjt = " "
            jstr = ""
            ' pbons is set when any archive entry is listed; it switches the main table to
            ' pbo.pbstrans after the loop.
            Dim pbons As Boolean = False
            ' nop stays True when no regular pbstrans entry survived the pruning at the top. In
            ' that case stktrans is right-joined, so every stktrans row is kept even without a
            ' matching header.
            Dim nop As Boolean = True
            If ar.Contains("pbo-pbstrans") = True Or ar.Contains("pbo-stktrans") = True Then pbons = True
            If ar.Contains("pbstrans") = True Then nop = False
            For gcnt = 0 To ar.Count - 1
                place = LCase(ar.Item(gcnt))
                ' nop is fixed before the loop, so only one of the left or right stktrans forms
                ' can ever be appended. Each form's InStr test therefore guards against duplicates
                ' of its own kind.
                If place = "stktrans" Then
                    If nop = False Then
                        If InStr(jstr, "left join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "right join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " right join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    End If
                    ' Listing stktrans also brings in the group table via stktrans.grpcode. This
                    ' uses the same text as the group branch below, so the two never duplicate.
                    If InStr(jstr, "left join [group] on stktrans.grpcode = [group].code)") = 0 Then
                        jstr += " left join [group] on stktrans.grpcode = [group].code)"
                        sjt += "("
                    End If
                ElseIf place = "gledger" Then
                    jstr += " left join gledger on pbstrans.glcode = gledger.glcode)"
                    sjt += "("
                ElseIf place = "product" Then
                    If nop = False Then
                        If InStr(jstr, "left join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "right join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " right join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    End If
                    ' Product is reached through stktrans.part, so the stktrans join above is
                    ' ensured first. The same pattern repeats for prodcsgn, group, subgroup and
                    ' brand.
                    If InStr(jstr, "left join product on stktrans.part = product.part)") = 0 Then
                        jstr += " left join product on stktrans.part = product.part)"
                        sjt += "("
                    End If
                ElseIf place = "prodcsgn" Then
                    If nop = False Then
                        If InStr(jstr, "left join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "right join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " right join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    End If
                    If InStr(jstr, "left join prodcsgn on stktrans.part = prodcsgn.part)") = 0 Then
                        jstr += " left join prodcsgn on stktrans.part = prodcsgn.part)"
                        sjt += "("
                    End If
                ElseIf place = "customer" Then
                    ' When matchBillTo is True, customer is matched on billto whatever else is
                    ' listed. This form has no duplicate check.
                    If matchBillTo = True Then
                        jstr += " left join customer on pbstrans.billto = customer.custcode) "
                        sjt += "("
                    ElseIf ar.Contains("pbstrans") = False And ar.Contains("pbo-pbstrans") = False Then
                        If InStr(jstr, "left join customer on stktrans.reference = customer.custcode)") = 0 Then
                            jstr += " left join customer on stktrans.reference = customer.custcode) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "left join customer on pbstrans.custcode = customer.custcode)") = 0 Then
                            jstr += " left join customer on pbstrans.custcode = customer.custcode) "
                            sjt += "("
                        End If
                    End If
                ElseIf place = "supplier" Then
                    ' Supplier comes from the product's preferred supplier only when product is
                    ' listed and no header columns are; otherwise it comes from the header's
                    ' suppcode.
                    If (ar.Contains("product") = True) And (ar.Contains("pbstrans") = False) And (ar.Contains("pbo-pbstrans") = False) Then
                        If InStr(jstr, "left join supplier on supplier.suppcode = product.prefsupp)") = 0 Then
                            jstr += " left join supplier on supplier.suppcode = product.prefsupp) "
                            sjt += "("
                        End If
                    Else
                        jstr += " left join supplier on pbstrans.suppcode = supplier.suppcode) "
                        sjt += "("
                    End If
                ElseIf place = "dnggoods" Then
                    ' dnggoods is keyed from product.dgcode, so product is ensured first using the
                    ' same text as the product branch.
                    If InStr(jstr, "left join product on stktrans.part = product.part)") = 0 Then
                        jstr += " left join product on stktrans.part = product.part)"
                        sjt += "("
                    End If
                    jstr += " left join dnggoods on product.dgcode = dnggoods.uncode)"
                    sjt += "("
                ElseIf place = "salesman" Then
                    jstr += " left join salesman on pbstrans.salesman = salesman.code) "
                    sjt += "("
                ElseIf place = "area" Or place = "areas" Then
                    ' The area entry needs customer first. It reuses the custcode join text so
                    ' that it will not add a second copy of that form.
                    If InStr(jstr, "left join customer on pbstrans.custcode = customer.custcode)") = 0 Then
                        jstr += " left join customer on pbstrans.custcode = customer.custcode) "
                        sjt += "("
                    End If
                    If InStr(jstr, "left join areas on customer.area = areas.code") = 0 Then
                        jstr += " left join areas on customer.area = areas.code) "
                        sjt += "("
                    End If
                ElseIf place = "[group]" Or place = "group" Then
                    If nop = False Then
                        If InStr(jstr, "left join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "right join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " right join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    End If
                    If InStr(jstr, "left join [group] on stktrans.grpcode = [group].code)") = 0 Then
                        jstr += " left join [group] on stktrans.grpcode = [group].code)"
                        sjt += "("
                    End If
                ElseIf place = "subgroup" Then
                    If nop = False Then
                        If InStr(jstr, "left join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "right join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " right join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    End If
                    If InStr(jstr, "left join subgroup on stktrans.subgroup = subgroup.code)") = 0 Then
                        jstr += " left join subgroup on stktrans.subgroup = subgroup.code)"
                        sjt += "("
                    End If
                ElseIf place = "brand" Then
                    If nop = False Then
                        If InStr(jstr, "left join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " left join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    Else
                        If InStr(jstr, "right join stktrans on pbstrans.id = stktrans.id)") = 0 Then
                            jstr += " right join stktrans on pbstrans.id = stktrans.id) "
                            sjt += "("
                        End If
                    End If
                    If InStr(jstr, "left join product on stktrans.part = product.part)") = 0 Then
                        jstr += " left join product on stktrans.part = product.part)"
                        sjt += "("
                    End If
                    If InStr(jstr, "left join brand on product.brand = brand.code)") = 0 Then
                        jstr += " left join brand on product.brand = brand.code)"
                        sjt += "("
                    End If
                ElseIf place = "invpmt" Then
                    ' Invoice payments link on the batch number, at most once.
                    If InStr(jstr, "left join invpmt on pbstrans.batchno = invpmt.batch)") = 0 Then
                        jstr += " left join invpmt on pbstrans.batchno = invpmt.batch)"
                        sjt += "("
                    End If
                End If 'place
            Next
            ' Header joins are built with plain stktrans names. The Replace after this rewrites
            ' both "left join stktrans" and "right join stktrans" to the pbo table, while ON
            ' clauses such as "stktrans.id" stay as they are. For example, " right join stktrans
            ' on pbstrans.id = stktrans.id)" becomes " right join pbo.stktrans on pbstrans.id =
            ' stktrans.id)".
            If pbons = True Then
                jstr = " from" & sjt & "pbo.pbstrans " & jstr
                jstr = jstr.Replace("join stktrans", "join pbo.stktrans")
            Else
                jstr = " from" & sjt & "pbstrans " & jstr
            End If
        ElseIf tbl = "gledger" Then
            Dim gcnt As Integer
            Dim place As String
            sjt = " "
            jstr = ""
            For gcnt = 0 To ar.Count - 1
                place = LCase(ar.Item(gcnt))
                ' These are separate If blocks rather than ElseIf, but each entry matches at most
                ' one of them.
                If place = "gltrn" Then
                    jstr += " left join gltrn on gledger.glcode = gltrn.glcode)"
                    sjt += "("
                End If
                If place = "gltype" Then
                    jstr += " left join gltype on gledger.type = gltype.gltype)"
                    sjt += "("
                End If
                If place = "supplier" Then
                    ' List order matters here: if gltrn was listed before supplier, the supplier
                    ' is matched on gltrn.credcode; otherwise it is matched on gledger.glcode.
                    If InStr(jstr, "left join gltrn") > 0 Then
                        jstr += " left join supplier on gltrn.credcode = supplier.suppcode)"
                        sjt += "("
                    Else
                        jstr += " left join supplier on gledger.glcode = supplier.glcode)"
                        sjt += "("
                    End If
                End If
            Next 'place
            ' The branches pair a trailing space after the table name with joins that begin with a
            ' space, which leaves double spaces that the cleanup below collapses.
            jstr = " from" & sjt & "GLedger " & jstr
        End If
        'clean up the join string
        jstr = xTrim(jstr)
        ' The swap patterns below contain single spaces, so they only match after this collapse.
        ' For example, "(Customer  left join" becomes "(Customer left join".
        jstr = jstr.Replace("  ", " ")
        ' When a customer or supplier clause holds a single join to a transaction table, the two
        ' table names are swapped so that the transaction table drives the left join, and the ON
        ' clause is left as it was. For example, "from (customer left join pbstrans on
        ' pbstrans.billto = customer.custcode)" becomes "from (pbstrans left join customer on
        ' pbstrans.billto = customer.custcode)". The whole string is lowercased only when a swap
        ' happens.
        If InStr(LCase(jstr), "from (customer left join pbstrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (customer left join pbstrans", "from (pbstrans left join customer")
        If InStr(LCase(jstr), "from (customer left join stktrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (customer left join stktrans", "from (stktrans left join customer")
        If InStr(LCase(jstr), "from (supplier left join pbstrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (supplier left join pbstrans", "from (pbstrans left join supplier")
        If InStr(LCase(jstr), "from (supplier left join stktrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (supplier left join stktrans", "from (stktrans left join supplier")
        ' The archive swaps follow the same rule, leaving the pbo prefix on the table moved to the
        ' front.
        If InStr(LCase(jstr), "from (customer left join pbo.pbstrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (customer left join pbo.pbstrans", "from (pbo.pbstrans left join customer")
        If InStr(LCase(jstr), "from (customer left join pbo.stktrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (customer left join pbo.stktrans", "from (pbo.stktrans left join customer")
        If InStr(LCase(jstr), "from (supplier left join pbo.pbstrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (supplier left join pbo.pbstrans", "from (pbo.pbstrans left join supplier")
        If InStr(LCase(jstr), "from (supplier left join pbo.stktrans", vbTextCompare) > 0 Then jstr = LCase(jstr).Replace("from (supplier left join pbo.stktrans", "from (pbo.stktrans left join supplier")
        ' The leading space matches the early returns, so every path gives a result that begins
        ' with a space.
        Return " " & jstr
    End Function


End Class
