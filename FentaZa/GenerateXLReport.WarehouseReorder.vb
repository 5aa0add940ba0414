Option Compare Text
Imports System.Collections.Generic
Imports PbsTimer
Imports GemBox.Spreadsheet
Imports System.Web.HttpContext

Partial Public Class GenerateXLReport
    ''' <summary>
    ''' An empty serverIP reads from dbLocation directly; any other value routes the queries through
    ''' that server. Failures do not throw out of the method, they come back in the returned table's
    ''' name.
    ''' </summary>
    Public Function GenerateWarehouseReorder(ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal serverIP As String, ByVal rptextraOPtions As String) As DataTable

        Dim I As Integer, reqr As Integer = 1000, ProductPack As Single, roFactor As Single, fixMOQFactor As Single
        Dim averagePeriod As Single, averageWeeks As Single, factoredAveWeeks As Single, monthsStock As Single
        Dim suggestedReOrderQty As Single, lookaheadQty As Single, suggestedOrderQty As Single, suggestedPacks As Single
        Dim suggestedMOQ As Double, totalVolume As Single, unitVolume As Single, sOrderQty As Single, resultDT As DataTable
        Dim TransitDT As DataTable, TransitCriteria As String, TransitDV As DataView, k As Integer
        Dim TotalMOQ As Single, TotalPosQty As Single
        Dim Criteria As String, Result As String, MsgList As List(Of String)
        Dim TempPart As String, TotalROQty As Single, mtotal As Single, posOnly As Boolean
        Dim posQtyArea As String
        Dim tempArray() As String, pars() As String, key As String, Value As String

        Try
            'fire progress event
            Args.Data = ""
            Args.DataFunction = "Generating Warehouse Reorder/Transfer ..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = ""

            RaiseEvent Report_Progress("FentaZa", Args)

            'get Info table
            Criteria = "Select Name, PbsDate,ROFactor,AveragingPeriod,PbsInfo.CategoryAve as MOQFactor " & _
            "from Info,PbsInfo,Businfo"
            resultDT = Nothing


            ' The local path queries with GetPBSData; the server path sends the same SQL inside a
            ' key=value query string.
            If serverIP = "" Then   'get data from sql
                resultDT = NetObj.GetPBSData(Criteria, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                'nope. get it from server
                Result = "f=getpbsdatadx&sql=" & Criteria & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"

                resultDT = NetObj.GetServerData(serverIP, Result).Tables(0) 'new server funtion inside NetObj like GetPBSData clsnetwork has GetPBSdataX

            End If

            ' A missing Info row is treated as an error and ends in the catch block below.
            If resultDT.Rows.Count = 0 Then
                Throw New ArgumentException("Info Data not found...")
            Else
                roFactor = resultDT.Rows(0).Item("ROfactor")
                averagePeriod = resultDT.Rows(0).Item("AveragingPeriod")
                ' Val turns a null or blank MOQFactor into 0, and 0 falls back to a factor of 12.
                fixMOQFactor = Val(resultDT.Rows(0).Item("MOQFactor") & "")

                If fixMOQFactor = 0 Then fixMOQFactor = 12
            End If

            averageWeeks = 0
            factoredAveWeeks = 0
            lookaheadQty = 0
            monthsStock = 0
            sOrderQty = 0
            suggestedReOrderQty = 0
            totalVolume = 0
            suggestedPacks = 0
            unitVolume = 0
            suggestedOrderQty = 0
            ProductPack = 0
            posOnly = False
            posQtyArea = ""
            MsgList = New List(Of String)

            ' Options come as comma-separated key=value pairs, and every entry needs an "="
            ' because pars(1) is read unconditionally. Unknown keys are ignored.
            tempArray = rptextraOPtions.Split(",")
            For k = 0 To tempArray.Length - 1
                pars = tempArray(k).Split("=")
                key = pars(0)
                Value = pars(1)

                ' Only 3, 6, 9 or 12 select an average column further down; any other value leaves
                ' the monthly average at 0.
                If key = "cboRODisplayMths" Then
                    averagePeriod = Val(Value)
                End If

                If key = "txtROFactor" Then
                    roFactor = Val(Value)
                End If

                If key = "chkROPosQtyOnly" Then
                    ' The text value, such as "True", is converted to Boolean by assignment.
                    posOnly = Value
                End If

                If key = "cboPosQtyArea" Then
                    posQtyArea = Value
                End If

            Next
            rptTextOptions = ""

            rptTextOptions = rptTextOptions & "Ave Months:" & averagePeriod
            rptTextOptions = rptTextOptions & " RO Factor:" & roFactor

            If NetObj.fnTrue(posOnly) Then rptTextOptions = rptTextOptions & " Positive Only"
            'get all the back orders
            TransitCriteria = "Select Part,ToArea, Supp from Stktrans where ID like 'BT*' and Status='T' order by Part,ToArea"

            ' Selects in-transit transfers (ID starting with BT, status T), each carrying its
            ' quantity in Supp and its destination in ToArea.
            If serverIP = "" Then   'get data from sql
                TransitDT = NetObj.GetPBSData(TransitCriteria, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                'nope. get it from server
                Result = "f=getpbsdatadx&sql=" & TransitCriteria & "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=True&serverIP=&pagefield=&ownerlock=False" 'new server funtion inside NetObj like GetPBSData clsnetwork has GetPBSdataX
                TransitDT = NetObj.GetServerData(serverIP, Result).Tables(0)
            End If

            TransitDV = New DataView
            TransitDV.Table = TransitDT
            TempPart = ""
            Dim tempGrpCode As String = ""
            Dim tempCodeField, tempPackQty, tempCurrCost, tempVolume As Single
            tempCodeField = 0
            TotalMOQ = 0
            tempPackQty = 0
            tempCurrCost = 0
            tempVolume = 0
            TotalPosQty = 0
            suggestedMOQ = 0
            TotalROQty = 0
            mtotal = 0
            For I = 0 To dtProduct.Rows.Count - 1 'deal with last row
                With dtProduct.Rows(I)
                    'do transittotals
                    TransitDV.RowFilter = "part = '" & Replace(xTrim(.Item("productpart")), "'", "''") & "' and ToArea='" & Replace(xTrim(.Item("prodcsgnarea")), "'", "''") & "'"
                    If TransitDV.Count > 0 Then
                        'assumming only one row
                        For k = 0 To TransitDV.Count - 1
                            ' Each matching transfer moves its quantity from supplier-on-order
                            ' into in-transit, with on-order clamped at 0, so the goods are not
                            ' counted twice. Example: on-order 10 and Supp 4 give transit +4 and
                            ' on-order 6.
                            .Item("formula_transitqty") = Val("" & .Item("formula_transitqty")) + Val("" & TransitDV.Item(k).Item("Supp"))
                            .Item("prodcsgnsuppordqty") = Val("" & .Item("prodcsgnsuppordqty")) - Val("" & TransitDV.Item(k).Item("Supp"))
                            If Val("" & .Item("prodcsgnsuppordqty")) < 0 Then .Item("prodcsgnsuppordqty") = 0
                        Next
                    End If

                    '07feb17(wip 7.5.6) - make sure packsize is not less than 1. zero causes a problem
                    ProductPack = 1
                    ' Only pack sizes above 1 are kept. Otherwise the column is cleared and a pack
                    ' of 1 is used, so the pack division later never divides by zero.
                    If Val("" & .Item("formula_packsize")) > 1 Then
                        ProductPack = Val("" & .Item("formula_packsize"))
                        .Item("formula_packsize") = ProductPack
                    Else
                        .Item("formula_packsize") = System.DBNull.Value
                        ProductPack = 1
                    End If

                    '1. calculate calcdPurchForDispWOHoldingQty 
                    averageWeeks = 0
                    ' Picks the monthly sales average matching the chosen period.
                    If averagePeriod = 3 Then averageWeeks = Val("" & .Item("ProdCsgnAve3Month"))
                    If averagePeriod = 6 Then averageWeeks = Val("" & .Item("ProdCsgnAve6Month"))
                    If averagePeriod = 9 Then averageWeeks = Val("" & .Item("ProdCsgnAve9Month"))
                    If averagePeriod = 12 Then averageWeeks = Val("" & .Item("ProdCsgnAve12Month"))

                    'sales per week = averageWeeks /4.33
                    factoredAveWeeks = averageWeeks / 4.33
                    .Item("formula_aveweeks") = factoredAveWeeks

                    'total lookahead qty = factoredAveWeeks * roFactor
                    lookaheadQty = factoredAveWeeks * roFactor
                    .Item("formula_factorweeks") = lookaheadQty

                    'for backorders, insert phantom stockmonths
                    If factoredAveWeeks = 0 Then
                        'use one average month of sales
                        monthsStock = (Val("" & .Item("ProdCsgnInStkQty")) + Val("" & .Item("formula_transitqty")) - Val("" & .Item("ProdCsgnCustOrdQty")) - Val("" & .Item("ProdCsgnBkOrdQty")) + Val("" & .Item("ProdCsgnSuppOrdQty"))) / 1
                    Else
                        ' Net stock is in-stock + transit - customer orders - back orders +
                        ' supplier orders, divided by weekly sales. Example: 50+0-5-5+10 = 50, and
                        ' 50/10 = 5.
                        monthsStock = (Val("" & .Item("ProdCsgnInStkQty")) + Val("" & .Item("formula_transitqty")) - Val("" & .Item("ProdCsgnCustOrdQty")) - Val("" & .Item("ProdCsgnBkOrdQty")) + Val("" & .Item("ProdCsgnSuppOrdQty"))) / factoredAveWeeks
                    End If
                    .Item("formula_weekscover") = monthsStock

                    'suggested moq
                    suggestedMOQ = Math.Round(factoredAveWeeks * fixMOQFactor, 0)
                    .Item("formula_suggmoq") = suggestedMOQ

                    ' Lookahead minus supply plus demand: 80-50-0-10+5+5 = 30. formula_calcord
                    ' keeps this raw value, negatives included.
                    suggestedReOrderQty = lookaheadQty - Val("" & .Item("ProdCsgnInStkQty")) - Val("" & .Item("formula_transitqty")) - Val("" & .Item("ProdCsgnSuppOrdQty")) + Val("" & .Item("ProdCsgnCustOrdQty")) + Val("" & .Item("ProdCsgnBkOrdQty"))
                    suggestedReOrderQty = Math.Round(suggestedReOrderQty, 0)
                    .Item("formula_calcord") = suggestedReOrderQty
                    suggestedOrderQty = suggestedReOrderQty
                    'compare moq with actual order qty and use MOQ as the suggested Order. changed 30jul16

                    If suggestedMOQ > suggestedReOrderQty And suggestedReOrderQty > 0 Then
                        'use the MOQ as the suggestedORder
                        suggestedOrderQty = suggestedMOQ
                    End If

                    ' Clamps negatives so formula_suggord and everything derived from it is never
                    ' below 0.
                    If suggestedOrderQty < 0 Then
                        'this is the leftover code from bincards. 
                        'phantom order seems to generate a negative difference when adjusted for phantom purchases
                        suggestedOrderQty = 0
                    End If
                    sOrderQty = Math.Round(suggestedOrderQty, 0)
                    .Item("formula_suggord") = suggestedOrderQty

                    ' An area column exists only if the caller added "formula_"+area. The order
                    ' quantity goes there and into the total slot with the same name.
                    if DTProduct.Columns.Contains("formula_" & .Item("prodcsgnarea")) then
                        .Item("formula_" & .Item("prodcsgnarea"))= suggestedOrderQty
                        if not IsNothing(ColTotalsName)= true then
                            for iCols=0 to  colTotalsName.Length -1
                                if "formula_" & .Item("prodcsgnarea") = colTotalsName(icols) then
                                    Coltotalsvalue1(iCols) = coltotalsvalue1(icols) + suggestedOrderQty
                                end if
                            next
                        end if
                    end if

                    ' Packs are not rounded, so 130 with a pack of 12 gives about 10.83.
                    If ProductPack > 1 Then
                        suggestedPacks = suggestedOrderQty / ProductPack
                    Else
                        suggestedPacks = suggestedOrderQty
                    End If

                    .Item("formula_suggpacks") = suggestedPacks

                    ' Line volume is the order quantity times unit volume; a missing or
                    ' non-positive volume counts as 0.
                    If Val("" & .Item("ProductVolume")) > 0 Then
                        unitVolume = suggestedOrderQty * Val("" & .Item("ProductVolume"))
                    Else
                        unitVolume = 0
                    End If
                    if DTProduct.Columns.Contains("formula_" & .Item("prodcsgnarea")) then
                        if not IsNothing(ColTotalsName)= true then
                            for iCols=0 to  colTotalsName.Length -1
                                if "formula_" & .Item("prodcsgnarea") = colTotalsName(icols) then
                                    Coltotalsvalue2(iCols) = coltotalsvalue2(icols) + unitVolume
                                end if
                            next
                        end if
                    end if

                    ' Consecutive rows of the same part add up TotalROQty and TotalMOQ. A new part
                    ' closes the previous part's totals, and the last part is closed after the
                    ' loop. Example: part A rows with reorders 5 and -10 total -5, so A is
                    ' marked when positive-only is on.
                    If (.Item("productpart") = TempPart Or I = 0) Then
                        TotalROQty = TotalROQty + suggestedReOrderQty
                        TotalMOQ = TotalMOQ + (factoredAveWeeks * fixMOQFactor)

                    Else
                        'out with old, in with new   ... but deal with last row too!!!
                        'get the posQty for this previous part / total ReOrder qty mark for zero of all +

                        If TotalROQty < 1 And posOnly = True Then
                            'ok add part to msglst
                            MsgList.Add(TempPart)
                        End If

                        ' Adds the closed part's total reorder times that part's ProductVolume,
                        ' and only when both are positive.
                        If tempVolume > 0 Then
                            If TotalROQty > 0 Then
                                TotalCalcVolume = TotalCalcVolume + (TotalROQty * tempVolume)
                            End If
                        End If
                        'INIT everything now!
                        TotalROQty = suggestedReOrderQty

                        TotalMOQ = (factoredAveWeeks * fixMOQFactor)
                    End If


                    'preserve these total totals. we dont want to save the last part read coz it is us...get it next run
                    TempPart = .Item("productpart") & ""
                    tempGrpCode = .Item("productGrpCode") & ""
                    tempCodeField = Val("" & .Item("productcodefield"))
                    tempPackQty = ProductPack
                    tempCurrCost = Val("" & .Item("ProductCurrCost"))
                    tempVolume = Val("" & .Item("ProductVolume"))
                End With
            Next
            'close the last part
            If TotalROQty < 1 And posOnly = True Then
                MsgList.Add(TempPart)
            End If
            If tempVolume > 0 Then
                If TotalROQty > 0 Then
                    TotalCalcVolume = TotalCalcVolume + (TotalROQty * tempVolume)
                End If
            End If
            ' A marked part's rows can sit anywhere in the table, so every row of that part is
            ' blanked. The filter "productpart > ' '" then keeps only non-blank parts, and ToTable
            ' returns a new table rather than the one passed in.
            If posOnly = True Then
                'remove all the blank parts...they could be spread all over the dt!

                For Each row As DataRow In dtProduct.Rows
                    If MsgList.Contains(row.Item("productpart")) Then row.Item("productpart") = ""
                Next
                Dim vwR As New Data.DataView
                vwR.Table = dtProduct
                vwR.RowFilter = "productpart > ' '"
                dtProduct = vwR.ToTable

                ' The running totals still include the removed parts, so they are zeroed and
                ' rebuilt from the rows that remain.
                If not IsNothing(ColTotalsName)= true then
                    for iCols=0 to  colTotalsName.Length -1
                        ColTotalsValue1(iCols) =0
                        ColTotalsValue2(iCols) = 0
                    next
                end if
                for icol = 0 to dtProduct.rows.count -1
                    dim drC as DataRow
                    Drc = dtProduct.rows(icol)
                    if DTProduct.Columns.Contains("formula_" & drC.Item("prodcsgnarea")) then
                        if not IsNothing(ColTotalsName)= true then
                            for iCols=0 to  colTotalsName.Length -1
                                if "formula_" & drC.Item("prodcsgnarea") = colTotalsName(icols) then
                                    Coltotalsvalue1(iCols) = coltotalsvalue1(icols) + Val(drC.Item("formula_" & drC.Item("prodcsgnarea")) & "")
                                    ' The volume total here is formula_suggord times
                                    ' productvolume, taken straight from each surviving row.
                                    Coltotalsvalue2(iCols) = coltotalsvalue2(icols) + Val("" & drC.item("formula_suggord") & "") *  Val("" & drc.item("productvolume") & "")
                                end if
                            Next
                        end if
                    end if
                Next

            End If

            ' The result is the input table, or the filtered copy when positive-only was applied.
            GenerateWarehouseReorder = dtProduct

        Catch ex As Exception
            ' Failure is signalled by a table name starting with "!" followed by the exception
            ' message.
            dtProduct.TableName = "!" & ex.Message
            GenerateWarehouseReorder = dtProduct
        End Try

    End Function


End Class
