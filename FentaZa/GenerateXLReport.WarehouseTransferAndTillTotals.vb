Option Compare Text
Imports FentaZa.PBSEventArgs
Imports System.Math
Imports System.Collections.Generic
Imports System.Data.DataView
Imports GemBox.Spreadsheet
Partial Public Class GenerateXLReport

#Region " Warehouse Reorder/Transfer"
    ''' <summary>
    ''' Fills the formula_ columns of dtProduct row by row: transit quantities, weekly average,
    ''' weeks cover, suggested order and available stock. When positive-only is requested, it then
    ''' drops whole parts. Rows must be grouped by productpart for the per-part checks to work. On
    ''' any error it returns the table with TableName set to "!" plus the message.
    ''' </summary>
    Public Function GenerateWarehouseTransfer(ByVal dbLocation As String, ByVal dtProduct As DataTable, ByVal serverIP As String, ByVal rptextraOPtions As String) As DataTable
        Dim maxRecNo As Integer = 1000
        Try
            Args.Data = "" : Args.DataFunction = "Generating Warehouse Reorder/Transfer ..." : Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)

            ' Only the first row is read; its reorder factor and averaging period are defaults
            ' that the option string below can override.
            Dim SQL As String = "Select Name, PbsDate,ROFactor,AveragingPeriod,PbsInfo.CategoryAve as MOQFactor from Info,PbsInfo,Businfo"

            Dim dtInfo As DataTable = Nothing
            ' An empty serverIP reads through GetPBSData at dbLocation; otherwise the same SQL is
            ' embedded in a parameter string and passed to GetServerData.
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(SQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim SQL1 As String = "f=getpbsdatadx&sql=" & SQL
                SQL1 += "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, SQL1).Tables(0)
            End If

            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")

            Dim OrderQty As Single
            Dim AveWks, ROfactor, factorWks, snapshot As Single
            Dim AvailableStock As Single
            Dim ProdCsgn As Single
            Dim ave, factor As Single
            Dim PositiveQtyOnly As Boolean
            Dim PositiveOnlyArea As String = ""
            Dim priorProductPart As Single
            Dim ProductList As New List(Of String)
            Dim MOQFactor As Single

            ROfactor = dtInfo.Rows(0).Item("ROfactor")
            ave = dtInfo.Rows(0).Item("AveragingPeriod")
            ' Val of the value joined with "" gives 0 for a null or blank MOQFactor, which then
            ' falls back to 12.
            MOQFactor = Val(dtInfo.Rows(0).Item("MOQFactor") & "")
            If MOQFactor = 0 Then MOQFactor = 12
            AveWks = 0
            factorWks = 0
            snapshot = 0
            AvailableStock = 0
            ProdCsgn = 0
            OrderQty = 0
            factor = 0
            priorProductPart = 0
            PositiveQtyOnly = False
            PositiveOnlyArea = ""

            ' Options come as comma-separated name=value pairs, for example
            ' "cboRODisplayMths=6,txtROFactor=4,chkROPosQtyOnly=True". An entry without "=" makes
            ' SelectionSplit(1) throw, which lands in the Catch block.
            Dim OptionsArray() As String = rptextraOPtions.Split(",")
            Dim word As String ' word is a part of the string
            Dim p As Integer   ' p is a counter which increases in this loop
            For p = 0 To OptionsArray.Length - 1

                word = OptionsArray(p)

                Dim SelectionSplit() As String = word.Split("=")
                Dim Item As String = SelectionSplit(0)
                Dim ItemValue As String = SelectionSplit(1)
                ' Option Compare Text makes these key matches case-insensitive; unknown keys are
                ' ignored.
                Select Case Item
                    Case "cboRODisplayMths" : ave = Val(ItemValue)
                    Case "txtROFactor" : ROfactor = Val(ItemValue)
                    ' Implicit String-to-Boolean conversion: "True" or "False" work, any other
                    ' text throws and the report fails through the Catch block.
                    Case "chkROPosQtyOnly" : PositiveQtyOnly = ItemValue
                    Case "cboPosQtyArea" : PositiveOnlyArea = ItemValue

                End Select

            Next p

        rptTextOptions = ""
        rptTextOptions &= "Ave Months:" & ave
        rptTextOptions &= " RO Factor:" & ROfactor
        If NetObj.fnTrue(PositiveQtyOnly) Then rptTextOptions &= " Positive Only"
        ' With Option Compare Text, any non-empty area sorts after "", so this only tests that an
        ' area was chosen.
        If PositiveOnlyArea > "" Then rptTextOptions &= " for Area " & PositiveOnlyArea


            ' Only transfers whose ID starts with BT and whose status is T count as in transit;
            ' Like with * is the database wildcard here.
            Dim SQLTransit As String = "Select Part,ToArea, Supp from Stktrans where ID like 'BT*' and Status='T' order by Part,ToArea"
            Dim dtTransit As DataTable = Nothing
            If serverIP = "" Then
                dtTransit = NetObj.GetPBSData(SQLTransit, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim SQL1 As String = "f=getpbsdatadx&sql=" & SQLTransit
                SQL1 += "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=True&serverIP=&pagefield=&ownerlock=False"
                dtTransit = NetObj.GetServerData(serverIP, SQL1).Tables(0)
            End If

            ' One view is reused for every product row; only its RowFilter changes per row.
            Dim dvTransit As New DataView

            dvTransit.Table = dtTransit

            Dim part As String = ""
            Dim ColAreaName As String = ""
            Dim ColCode As Single = 0
            Dim ColData As Single = 0
            Dim ColAreaCode As Single = 0
            Dim ColArea As Single = 0
            Dim ColAreaCost As Single = 0
            Dim ColAreaVol As Single = 0
            Dim suggest_baseqty As Single = 0
            Dim suggest_startdate As Single = 0
            Dim FirstRecord As Single

            Dim rowx, rowZ, rowF As Integer
            For rowx = 0 To dtProduct.Rows.Count - 1
                Dim tRow As DataRow = dtProduct.Rows(rowx)

                'update transit qty
                Dim rowT As Integer, ToAreaRowFilter As String
                ' Single quotes are doubled so part or area codes that contain an apostrophe still
                ' form a valid filter expression.
                ToAreaRowFilter = "part = '" & Replace(xTrim(tRow("productpart")), "'", "''") & "' and ToArea='" & Replace(xTrim(tRow("prodcsgnarea")), "'", "''") & "'"
                dvTransit.RowFilter = ToAreaRowFilter

                If dvTransit.Count > 0 Then
                    ' Each in-transit line moves its Supp quantity from the supplier order
                    ' quantity into the transit quantity, so stock is not counted twice.
                    For rowT = 0 To dvTransit.Count - 1
                        'add supp to transit qty
                        tRow("formula_transitqty") = Val(tRow("formula_transitqty") & "") + Val(dvTransit(rowT)("Supp") & "")
                        'reduce supp order qty
                        tRow("prodcsgnsuppordqty") = Val(tRow("prodcsgnsuppordqty") & "") - Val(dvTransit(rowT)("Supp") & "")
                        ' The supplier order quantity never goes below zero, even when more is in
                        ' transit than was on order.
                        If Val(tRow("prodcsgnsuppordqty") & "") < 0 Then tRow("prodcsgnsuppordqty") = 0

                    Next
                End If


                snapshot = 0
                ' Only periods 3, 6, 9 and 12 pick a column; any other value leaves snapshot at 0,
                ' which makes the average, cover and factor weeks all 0.
                If ave = 3 Then snapshot = Val(tRow("ProdCsgnAve3Month") & "")
                If ave = 6 Then snapshot = Val(tRow("ProdCsgnAve6Month") & "")
                If ave = 9 Then snapshot = Val(tRow("ProdCsgnAve9Month") & "")
                If ave = 12 Then snapshot = Val(tRow("ProdCsgnAve12Month") & "")

                ' Turns the chosen average into a weekly figure: a snapshot of 13 gives about
                ' 3.0023 per week.
                AveWks = snapshot / 4.33
                tRow("formula_aveweeks") = AveWks

                factorWks = AveWks * ROfactor
                tRow("formula_factorweeks") = factorWks
                ' With no weekly usage, the divisor 1 makes weeks cover equal the raw net quantity
                ' instead of a Single division by zero giving Infinity or NaN.
                If AveWks = 0 Then
                    AvailableStock = ((Val(tRow("ProdCsgnInStkQty") & "") + Val(tRow("formula_transitqty") & "") - Val(tRow("ProdCsgnCustOrdQty") & "") - Val(tRow("ProdCsgnBkOrdQty") & "")) / 1)
                Else
                    AvailableStock = ((Val(tRow("ProdCsgnInStkQty") & "") + Val(tRow("formula_transitqty") & "") - Val(tRow("ProdCsgnCustOrdQty") & "") - Val(tRow("ProdCsgnBkOrdQty") & "")) / AveWks)
                End If
                tRow("formula_weekscover") = AvailableStock
                ' Suggested order is the reorder target (weekly average times ROfactor), less
                ' stock on hand and in transit, plus customer and back orders. Example: AveWks
                ' 3.0023 × ROfactor 4 ≈ 12.01, minus 5 in stock and 2 in transit, plus 1 customer
                ' order, gives about 6.01, rounded to 6.
                OrderQty = factorWks - (Val(tRow("ProdCsgnInStkQty") & "")) - (Val(tRow("formula_transitqty") & "")) + (Val(tRow("ProdCsgnCustOrdQty") & "")) + (Val(tRow("ProdCsgnBkOrdQty") & ""))
                ' Math.Round with no mode rounds halves to even, so 2.5 becomes 2 and 3.5 becomes
                ' 4.
                OrderQty = Round(OrderQty, 0)
                ' formula_suggord is written only for positive orders; otherwise it keeps whatever
                ' value the row already had, which the area check later reads.
                If OrderQty > 0 Then tRow("formula_suggord") = OrderQty
                ' A per-area column is filled only if the table has a column named formula_ plus
                ' this row's area code.
                If dtProduct.Columns.Contains("formula_" & tRow("prodcsgnarea")) Then
                    If OrderQty > 0 Then
                        tRow("formula_" & tRow("prodcsgnarea")) = OrderQty


                        ' Adds the order to the matching area total; the string comparison is
                        ' case-insensitive under Option Compare Text.
                        If Not IsNothing(ColTotalsName) Then
                            For rowZ = 0 To ColTotalsName.Length - 1
                                If "formula_" & tRow("prodcsgnarea") = ColTotalsName(rowZ) Then ColTotalsValue1(rowZ) = ColTotalsValue1(rowZ) + OrderQty
                            Next
                        End If
                    End If
                End If
                ' This is a separate quantity from the weeks cover above: factor weeks and orders
                ' are subtracted from the stock figure, and only a positive rounded result is
                ' stored.
                AvailableStock = (Val(tRow("ProdCsgnInStkQty") & "") + Val(tRow("formula_transitqty") & "") - factorWks) - (Val(tRow("ProdCsgnCustOrdQty") & "")) - (Val(tRow("ProdCsgnBkOrdQty") & ""))
                AvailableStock = Round(AvailableStock, 0)
                If AvailableStock > 0 Then tRow("formula_availableStock") = AvailableStock


                ' ColCode is reused here as the rounded order. Its volume is added to
                ' ColTotalsValue2 even when the order is zero or negative. Example: an order of 6
                ' with ProductVolume 0.5 adds 3.
                ColCode = Round(OrderQty, 0)
                If Val(tRow("ProductVolume") & "") > 0 Then
                    ColArea = ColCode * Val(tRow("ProductVolume") & "")
                Else
                    ColArea = 0
                End If
                If dtProduct.Columns.Contains("formula_" & tRow("prodcsgnarea")) Then
                    If Not IsNothing(ColTotalsName) Then
                        For rowZ = 0 To ColTotalsName.Length - 1
                            If "formula_" & tRow("prodcsgnarea") = ColTotalsName(rowZ) Then ColTotalsValue2(rowZ) = ColTotalsValue2(rowZ) + ColArea
                        Next
                    End If
                End If

                ' part holds the previous row's productpart, so this branch runs while rows
                ' continue the same part. The final row always takes the Else branch.
                ' suggest_baseqty sums suggested orders across areas of one part.
                If (tRow("productpart") = part Or rowx = 0) And rowx < dtProduct.Rows.Count - 1 Then
                    suggest_baseqty += OrderQty
                    FirstRecord += ((AveWks * MOQFactor))

                    ' With a chosen area, a non-positive order in that area marks the current part
                    ' for removal.
                    If PositiveOnlyArea > "" And PositiveOnlyArea = tRow("prodcsgnarea") Then
                        If OrderQty < 1 And PositiveQtyOnly Then
                            ProductList.Add(part)


                        End If
                    End If
                Else
                    ' Reached on the first row of a new part, so the check applies to the finished
                    ' part's total. Example: area orders of 0 and -3 sum to -3, which is under 1,
                    ' so that part is listed. suggest_baseqty then restarts from the new row's
                    ' order.
                    If suggest_baseqty < 1 And PositiveQtyOnly And PositiveOnlyArea = "" Then ProductList.Add(part)
                    suggest_baseqty = OrderQty
                    FirstRecord = (AveWks * MOQFactor)

                End If

                ' Remembers this row's part for the same-part comparison on the next row.
                part = tRow("productpart") & "" : ColAreaName = tRow("productGrpCode") & "" : ColCode = Val(tRow("productcodefield") & "") : ColData = priorProductPart : ColAreaCode = Val(tRow("ProductCurrCost") & "") : ColAreaVol = Val(tRow("ProductVolume") & "")

            Next

            ' Second pass for a chosen area: every part is kept only if it has a row in that area
            ' whose formula_suggord is at least 1. A part with no row there, or a smaller value
            ' there, is listed for removal. Parts may be listed many times, which is harmless for
            ' Contains.
            If PositiveOnlyArea > "" And PositiveQtyOnly Then
                ' get column index of formula_suggord
                Dim sugOrdering As Integer = dtProduct.Columns("formula_suggord").Ordinal
                For Each rowch As DataRow In dtProduct.Rows
                    Dim rowToCheck As String = "productpart = '" & Replace(rowch("productpart") & "", "'", "''") & "' and prodcsgnarea = '" & Replace(PositiveOnlyArea, "'", "''") & "'"
                    Dim fRows() As DataRow = dtProduct.Select(rowToCheck)
                    If fRows.Count = 0 Then
                        ' Area Item not found; therefore add part to delete list
                        ProductList.Add(rowch("productpart"))
                    Else
                        If fRows(0)(sugOrdering) < 1 Then
                            ' suggest ord is less than 1; thus add part to delete list
                            ProductList.Add(rowch("productpart"))

                        End If

                    End If
                Next
            End If

            If PositiveQtyOnly = True Then

                For Each delRow As DataRow In dtProduct.Rows
                    ' Blanking productpart marks a row for removal. This changes the rows of the
                    ' table that was passed in.
                    If ProductList.Contains(delRow("productpart")) Then delRow("productpart") = ""
                Next

                'delete all rows whose part value was set to an empty string
                Dim dtDel As New DataView
                dtDel.Table = dtProduct
                ' Keeps only parts that sort after a single space, which excludes blank and null
                ' parts.
                dtDel.RowFilter = "productpart > ' '"

                ' ToTable builds a new table, so the caller gets a filtered copy rather than the
                ' instance it passed in.
                dtProduct = dtDel.ToTable
            End If




            Return dtProduct


        Catch ex As Exception
            ' Errors are signalled by a TableName starting with "!". Rows already processed keep
            ' their changes.
            dtProduct.TableName = "!" & ex.Message
            Return dtProduct
        End Try
    End Function


#End Region

#Region " Till Totals for Exported PBSTrans "
    ''' <summary>
    ''' Works out, per exported transaction row, how much the till took in each payment method, plus
    ''' cash sales, account receipts and account sales. Results go into formula_ columns of the same
    ''' table. Rows are independent; nothing is carried between them. Failures use the same "!"
    ''' TableName convention.
    ''' </summary>
    Public Function calculateTillTotals(ByVal dbLocation As String, ByVal dtPbstrans As DataTable, ByVal serverIP As String, ByVal rptextraOPtions As String) As DataTable


        Dim maxRecNo As Integer = 1000
        Try
            Args.Data = "" : Args.DataFunction = "Calculating Till Totals ..." : Args.DataDuration = 0 : Args.DataSuccess = True : Args.FormName = ""
            RaiseEvent Report_Progress("FentaZa", Args)

            Dim recNo As Integer

            ' The Info lookup only confirms that data exists; none of its values are used below.
            Dim SQL As String = "Select Name, PbsDate,ROFactor,AveragingPeriod from Info,PbsInfo,Businfo"

            Dim dtInfo As DataTable = Nothing
            If serverIP = "" Then
                dtInfo = NetObj.GetPBSData(SQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim SQL1 As String = "f=getpbsdatadx&sql=" & SQL
                SQL1 += "&lcn=" & dbLocation & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                dtInfo = NetObj.GetServerData(serverIP, SQL1).Tables(0)
            End If

            If dtInfo.Rows.Count = 0 Then Throw New ArgumentException("Info Data not found...")


            For recNo = 0 To dtPbstrans.Rows.Count - 1

                Dim tRow As DataRow = dtPbstrans.Rows(recNo)

                ' The numeric method code is stored as a string; comparisons with numbers below
                ' convert it back, so a blank method becomes 0.
                Dim  payMethod  As String = Val(tRow("pbstranspmtmethod") & "")
                Dim  TranType  As String = UCase(tRow("pbstranstrntype") & "")
                Dim TotalTendered As Double = Val(tRow("pbstranstendered") & "")
                Dim Change As Double = Val(tRow("pbstranschange") & "")
                Dim PaidAmount As Double = Val(tRow("pbstranspaid") & "")
                ' Cash handed over, net of change: tendered 50 with change 8 collects 42.
                Dim CollectedAmount As Double = TotalTendered - Change


                Dim tot_Total As Double = Val(tRow("pbstranstotal") & "")
                Dim tot_PriorPays As Double = Val(tRow("pbstranspriorpayments") & "")
                Dim tot_Received As Double = Val(tRow("pbstransreceived") & "")

                ''-- Total Till
                Dim totTill As Double = 0
                ''--Total By Payment Methods
                Dim totCash As Double = 0
                Dim totEFTPOS As Double = 0
                Dim tot_paypal As Double = 0
                Dim tot_master As Double = 0
                Dim totVisa As Double = 0
                Dim tot_amex As Double = 0
                Dim tot_direct As Double = 0
                Dim tot_Cheque As Double = 0
                ''--Order Payments
                Dim tot_CashSales As Double = 0
                Dim tot_ARReceipts As Double = 0
                Dim tot_AccSales As Double = 0

                ' For IE and CR sales paid by a non-cash method, the collected amount counts as
                ' the cash part of a split tender.
                If (TranType = "IE" Or TranType = "CR") And payMethod <> 1 Then
                    totCash = CollectedAmount
                ElseIf payMethod = 1 Then
                    If TranType = "CR" Then
                        totCash = tot_Received
                    ElseIf tot_PriorPays = 0 Then
                        totCash = PaidAmount
                    Else
                        totCash = tot_Received - tot_PriorPays

                    End If
                End If
                tRow("formula_cash") = totCash

                ' Methods 2 to 8 follow one pattern. CR takes the full amount received. IE takes
                ' what the cash part did not cover. Example: total 100, tendered 50 with no change
                ' gives cash 50 and 50 on the card, so the till total is 100.
                If payMethod = 2 Then
                    If TranType = "CR" Then
                        totEFTPOS = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            totEFTPOS = tot_Total - CollectedAmount
                        Else
                            totEFTPOS = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If

                ' Same rule as above, with code 3 written to formula_paypal.
                If payMethod = 3 Then
                    If TranType = "CR" Then
                        tot_paypal = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            tot_paypal = tot_Total - CollectedAmount
                        Else
                            tot_paypal = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If

                If payMethod = 4 Then
                    If TranType = "CR" Then
                        tot_master = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            tot_master = tot_Total - CollectedAmount
                        Else
                            tot_master = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If

                If payMethod = 5 Then
                    If TranType = "CR" Then
                        totVisa = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            totVisa = tot_Total - CollectedAmount
                        Else
                            totVisa = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If

                If payMethod = 6 Then
                    If TranType = "CR" Then
                        tot_amex = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            tot_amex = tot_Total - CollectedAmount
                        Else
                            tot_amex = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If

                If payMethod = 7 Then
                    If TranType = "CR" Then
                        tot_direct = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            tot_direct = tot_Total - CollectedAmount
                        Else
                            tot_direct = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If

                ' Same rule for code 8, written to formula_cheque.
                If payMethod = 8 Then
                    If TranType = "CR" Then
                        tot_Cheque = tot_Received
                    End If
                    If TranType = "IE" Then
                        If tot_PriorPays = 0 Then
                            tot_Cheque = tot_Total - CollectedAmount
                        Else
                            tot_Cheque = tot_Received - tot_PriorPays - CollectedAmount
                        End If
                    End If
                End If


                ' Till total is the sum across methods. Code 9 and unknown codes add only the cash
                ' part.
                totTill = totCash + totEFTPOS + tot_paypal + tot_master + totVisa + tot_amex + tot_direct + tot_Cheque


                ' IE sales count as cash sales unless the method is 9, which is booked as an
                ' account sale below.
                If payMethod <> 9 And TranType = "IE" Then tot_CashSales = tot_Total
                If TranType = "CR" Then
                    tot_ARReceipts = tot_Received
                ElseIf TranType = "IE" And tot_PriorPays > 0 Then
                    tot_ARReceipts = tot_PriorPays * -1
                End If
                If payMethod = 9 And TranType = "IE" Then tot_AccSales = tot_Total
                ' Every output column is written for every row, so zero results overwrite any
                ' earlier values.
                tRow("formula_tilltotal") = totTill
                tRow("formula_cash") = totCash
                tRow("formula_eftpos") = totEFTPOS
                tRow("formula_paypal") = tot_paypal
                tRow("formula_mastercard") = tot_master
                tRow("formula_visa") = totVisa
                tRow("formula_amex") = tot_amex
                tRow("formula_direct") = tot_direct
                tRow("formula_cashsales") = tot_CashSales
                tRow("formula_receipts") = tot_ARReceipts
                tRow("formula_accsales") = tot_AccSales
                tRow("formula_cheque") = tot_Cheque


            Next
            Return dtPbstrans


        Catch ex As Exception
            ' Same error convention as the warehouse report: TableName becomes "!" plus the
            ' message, and rows already processed keep their totals.
            dtPbstrans.TableName = "!" & ex.Message
            Return dtPbstrans
        End Try
    End Function



#End Region


End Class
