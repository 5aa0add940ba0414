Option Compare Text

Imports System.Web.UI.WebControls
Imports CmicrosoftReportViewer = Microsoft.Reporting.WebForms
Imports System.Web.UI
Imports GemBox.Spreadsheet

Partial Public Class GenerateXLReport



    ''' <summary>
    ''' Fills in the caller's product table in place and returns it, or returns a table named "!"
    ''' plus the error message when the Try block fails. Each ProductPart is sent in batches for
    ''' customer pricing. The results are written back by row position. Optional steps then filter
    ''' to F8-priced rows and add quantity breaks as columns or rows, and helper columns are dropped
    ''' before returning.
    ''' </summary>
    Function GenerateCustomerPricing(ByVal dbLocation As String, ByVal CustCode As String, ByVal dtProduct As DataTable, ByVal formName As String, ByVal F8Only As Boolean, ByVal showQtyBreaks As Boolean, ByVal qtyBreaksMultiRow As Boolean, ByVal serverIP As String, Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False, Optional ByVal toggleGST As Boolean = False) As DataTable

        Dim dataObj As DataTable = Nothing


        ' An empty serverIP reads the info table through the local database path; otherwise the
        ' same query goes to the server as a request string.
        If serverIP = "" Then
            Dim sSQL As String = "Select GSTincPrice,TaxRateG from pbsinfo"
            dataObj = NetObj.GetPBSData(sSQL, "Info", dbLocation, "", 0, False, "", "", False, "").Tables(0)
        Else
            Dim sSql As String = "f=getpbsdatadx&sql=" & "Select GSTincPrice,TaxRateG from pbsinfo" & "&lcn=" & dbLocation & "&db=pbs.mdb" & "&maxrec=" & "0" & "&typData=" & "true" & "&serverIP=" & "&pagefield=" & "&ownerlock=" & "false"
            dataObj = NetObj.GetServerData(serverIP, sSql).Tables(0)
        End If

        ' This check sits outside the Try, so a missing info row throws to the caller instead of
        ' coming back as a "!"-named table.
        If dataObj.Rows.Count = 0 Then
            Throw New ArgumentException("Info Data not found...")
        End If

        Dim gstincprice As Boolean = NetObj.fnTrue(dataObj.Rows(0).Item("GSTincPrice"))
        ' TaxRateG becomes an Integer percentage, and GSTRateVal is the multiplier, e.g. 10 gives
        ' (100 + 10) / 100 = 1.1.
        Dim GSTRate As Integer = NetObj.fnVal(CStr(dataObj.Rows(0).Item("TaxRateG")))
        Dim GSTRateVal As Double = (100 + GSTRate) / 100

        Dim dt As New DataTable
        Dim dtTemp As New DataTable

        ' Batch size for pricing lookups: colCounter counts rows in the current batch, and a
        ' lookup runs when it reaches rowCount - 1 or the last product row is reached.
        Dim rowCount As Integer = 1000 ' fetch 1000 rows at a time for processing 

        Try
            ' Args is a single shared event-args object that is overwritten and raised again for
            ' each progress report.
            Args.Data = ""
            Args.DataFunction = "Generating Customer Pricing..."
            Args.DataDuration = 0
            Args.DataSuccess = True
            Args.FormName = formName
            RaiseEvent Report_Progress("FentaZa", Args)

            ' These columns are added to the caller's own dtProduct, so the caller's table is
            ' changed even if an error occurs later.
            If Not dtProduct.Columns.Contains("formula_custspecialprice") Then
                dtProduct.Columns.Add("formula_custspecialprice", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("F8Price") Then
                dtProduct.Columns.Add("F8Price", Type.GetType("System.Double"))
            End If
            If Not dtProduct.Columns.Contains("pricinglevels") Then
                dtProduct.Columns.Add("pricinglevels", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("formula_custpartno") Then
                dtProduct.Columns.Add("formula_custpartno", Type.GetType("System.String"))
            End If
            If Not dtProduct.Columns.Contains("prod_tax") Then
                dtProduct.Columns.Add("prod_tax", Type.GetType("System.String"))
            End If

            Dim colCounter As Integer = 0
            ' dt carries only the part codes for one batch; the pricing call returns it with
            ' Taxcode, CustomerPrice, F8Price, pricinglevels and customerpart filled.
            dt.Columns.Add("Part", Type.GetType("System.String"))


            Dim blnRetailExists As Boolean = False

            ' The retail check further down runs only when the report already has a formula_retail
            ' column.
            If dtProduct.Columns.Contains("formula_retail") Then blnRetailExists = True

            For i As Integer = 0 To dtProduct.Rows.Count - 1

                Dim dr As DataRow = dt.NewRow()

                dr.Item("Part") = dtProduct.Rows(i).Item("ProductPart")

                dt.Rows.Add(dr)

                ' With 2500 products this fires at i = 999, 1999 and 2499, sending batches of
                ' 1000, 1000 and 500 rows.
                If colCounter = rowCount - 1 Or i = dtProduct.Rows.Count - 1 Then

                    Args.Data = dtProduct.Rows.Count
                    Args.DataFunction = "Generating Customer Pricing :  " & Str(i + 1)
                    Args.DataDuration = 0
                    Args.DataSuccess = True
                    Args.FormName = formName
                    RaiseEvent Report_Progress("FentaZa", Args)

                    If serverIP = "" Then
                        ' The returned table replaces dt, so the rows read below are the priced
                        ' rows, not the ones just added.
                        dt = NetObj.GetCustomerPricingDT(dt, dbLocation, CustCode, False, False, True, "", False, PricingDate, FuturePricing)
                    Else
                        Dim sSql As String = NetObj.CreateDXFromDataTable(dt, 0)
                        ' "&" separates parameters in the request string, so "<" and "&" in the DX
                        ' payload are swapped for "`" and "^" before embedding it as dxproduct.
                        sSql = sSql.Replace("<", "`")
                        sSql = sSql.Replace("&", "^")
                        sSql = "f=getcustomerpricingdx" & "&dxproduct=" & sSql & "&lcn=" & dbLocation & "&custcode=" & CustCode & "&rebate=" & "false" & "&promoyn=" & "false" & "&F8Only=" & "false" & "&ServerIP=" & "&showQtyPriceYN=false" & "&PricingDate=" & PricingDate & "&FuturePricing=" & CStr(FuturePricing)
                        Dim rObj As DataSet = NetObj.GetServerData(serverIP, sSql)

                        ' The server reports failure by a DataSetName starting with "!", which is
                        ' raised here and turned into the "!"-named result by the Catch.
                        If Mid(rObj.DataSetName, 1, 1) = "!" Then
                            Throw New Exception(rObj.DataSetName)
                        End If

                        dt = rObj.Tables(0)
                    End If

                    Dim ii As Integer = 0
                    For j As Integer = 0 To dt.Rows.Count - 1

                        ' Maps a batch row back to its product row, relying on the result keeping
                        ' the order and count it was sent in. For the last 500-row batch, i = 2499
                        ' and colCounter = 499, so j = 0 maps to row 2000.
                        ii = (j + (i - colCounter))

                        dtProduct.Rows(ii).Item("prod_tax") = UCase(Trim(dt.Rows(j).Item("Taxcode") & ""))
                        Dim customerPrice As Double = Val(dt.Rows(j).Item("CustomerPrice") & "")

                        ' Only positive prices on tax code G are converted. If stored prices
                        ' include GST the tax is removed, e.g. 110 / 1.1 = 100.00; otherwise it is
                        ' added. Format rounds to two places before converting back to Double.
                        If toggleGST And customerPrice > 0 And Trim(dtProduct.Rows(ii).Item("prod_tax") & "") = "G" Then
                            If gstincprice = True Then
                                customerPrice = Format(customerPrice / GSTRateVal, "#.00")
                            Else
                                customerPrice = Format(customerPrice * GSTRateVal, "#.00")
                            End If

                        End If
                        dtProduct.Rows(ii).Item("formula_custspecialprice") = customerPrice
                        dtProduct.Rows(ii).Item("F8Price") = Val(dt.Rows(j).Item("F8Price") & "")
                        dtProduct.Rows(ii).Item("pricinglevels") = Trim(dt.Rows(j).Item("pricinglevels") & "")
                        dtProduct.Rows(ii).Item("formula_custpartno") = Trim(dt.Rows(j).Item("customerpart") & "")
                        ' A customer price above a positive retail price zeroes the retail value,
                        ' e.g. customer 12.00 against retail 10.00 leaves retail 0.
                        If blnRetailExists = True Then
                            If Val(dtProduct.Rows(ii).Item("formula_retail") & "") > 0 Then
                                If Val(dtProduct.Rows(ii).Item("formula_custspecialprice")) > Val(dtProduct.Rows(ii).Item("formula_retail") & "") Then
                                    dtProduct.Rows(ii).Item("formula_retail") = 0
                                End If
                            End If
                        End If

                    Next

                    ' Emptying dt keeps its priced-table schema and starts the next batch with
                    ' only the new part codes.
                    dt.Rows.Clear()

                    colCounter = 0
                Else
                    colCounter = colCounter + 1
                End If
            Next

            ' F8Price was set with Val, so a missing value is stored as 0 and the row is dropped
            ' by this filter. The filtered copy replaces dtProduct, so later changes no longer
            ' touch the caller's table.
            If F8Only = True Then
                Dim dv As DataView
                dv = New DataView(dtProduct, "f8price > 0", "", DataViewRowState.CurrentRows)
                dtProduct = dv.ToTable()
            End If

            colCounter = 0
            If showQtyBreaks = True Then 'if showqtybreaks is true then use multiple collumns..
                If qtyBreaksMultiRow = False Then 'else use extra rows rather than columns
                    '--- qty price
                    Dim showQtyPriceColumn As Boolean = False
                    Dim columnsName As New List(Of String)
                    ' New break columns are placed from ordinal colArray.Count onward, the same
                    ' positions their colDetails entries take when appended to colArray below.
                    Dim colIndex As Integer = colArray.Count
                    Dim rowIndex As Integer = 0
                    For Each dr As DataRow In dtProduct.Rows
                        rowIndex = rowIndex + 1
                        If Trim(dr("PricingLevels") & "") > "" Then
                            Dim s As Integer = 0
                            ' PricingLevels is a comma list of quantity:price pairs with spaces
                            ' removed, e.g. "10:5.50, 50:5.00" gives QtyBreak1 = 10, QtyPrice1 =
                            ' 5.5, QtyBreak2 = 50 and QtyPrice2 = 5.
                            Dim tmparray() As String = Replace(dr("PricingLevels"), " ", "").Split(",")
                            Dim breakColName As String = ""
                            Dim priceColName As String = ""
                            For s = 0 To tmparray.Length - 1
                                If Val(tmparray(s).Split(":")(0)) > 1 Then ' in case quantitybreak is there but qb 0 or 1 profived price is not multiple breaks
                                    ' The column number comes from the entry's position, so if the
                                    ' first pair has quantity 1 and is skipped, the next pair
                                    ' fills QtyBreak2 and QtyPrice2. Columns are created in order
                                    ' of first appearance across all rows.
                                    breakColName = "QtyBreak" & (s + 1)
                                    priceColName = "QtyPrice" & (s + 1)

                                    If Not dtProduct.Columns.Contains(breakColName) Then
                                        dtProduct.Columns.Add(breakColName, Type.GetType("System.Double")).SetOrdinal(colIndex)
                                        colIndex = colIndex + 1
                                        columnsName.Add(breakColName)
                                    End If
                                    If Not dtProduct.Columns.Contains(priceColName) Then
                                        dtProduct.Columns.Add(priceColName, Type.GetType("System.Double")).SetOrdinal(colIndex)
                                        colIndex = colIndex + 1
                                        columnsName.Add(priceColName)
                                    End If
                                    dr(breakColName) = Val(tmparray(s).Split(":")(0))
                                    Dim customerPrice As Double = Val(tmparray(s).Split(":")(1))

                                    ' Break prices get the same tax-code-G GST conversion as the
                                    ' main customer price.
                                    If toggleGST And customerPrice > 0 And Trim(dr.Item("prod_tax")) = "G" Then
                                        If gstincprice = True Then
                                            customerPrice = Format(customerPrice / GSTRateVal, "#.00")
                                        Else
                                            customerPrice = Format(customerPrice * GSTRateVal, "#.00")
                                        End If
                                    End If
                                    dr(priceColName) = customerPrice
                                    showQtyPriceColumn = True
                                End If
                            Next
                        End If
                    Next
                    ' Column metadata is added only when at least one row produced a break.
                    If showQtyPriceColumn = True Then
                        If columnsName.Count > 0 Then 'add dynamic columnns in fstring
                            For Each str As String In columnsName
                                Dim tmpCol As New colDetails
                                tmpCol.Field = str
                                ' Header text comes from the field name, e.g. "QtyBreak2" becomes
                                ' "Qty Break2" and "QtyPrice2" becomes "Qty Price2". Breaks are
                                ' formatted as whole numbers and prices with two decimals.
                                If InStr(LCase(str), "break") > 0 Then
                                    tmpCol.Text = str.Replace("QtyBreak", "Qty Break")
                                Else
                                    tmpCol.Text = str.Replace("QtyPrice", "Qty Price")
                                End If

                                tmpCol.Width = 0
                                tmpCol.Total = False
                                If InStr(LCase(str), "break") > 0 Then
                                    tmpCol.Format = "#,###,###"
                                Else
                                    tmpCol.Format = "#,###,###.00"
                                End If

                                tmpCol.Border = True

                                tmpCol.Formula = ""
                                tmpCol.RowNumber = 0
                                tmpCol.OrgFormula = ""
                                colArray.Insert(colArray.Count, tmpCol)
                            Next

                        End If
                        dtProduct.Columns.Remove("F8Price")
                        dtProduct.Columns.Remove("PricingLevels")
                    End If
                Else
                    '--- qty price
                    If Not dtProduct.Columns.Contains("QtyPrice") Then
                        ' In multi-row mode one QtyPrice column holds the break quantity and is
                        ' labelled "Qty Break". Base product rows leave it empty.
                        Dim colIndex As Integer = colArray.Count
                        dtProduct.Columns.Add("QtyPrice", Type.GetType("System.Double")).SetOrdinal(colIndex)
                    End If
                    Dim showQtyPriceColumn As Boolean = False
                    ' Clone copies only the schema. Each product row is imported first, then one
                    ' extra row follows for each break that qualifies.
                    dtTemp = dtProduct.Clone
                    For Each dr As DataRow In dtProduct.Rows
                        dtTemp.ImportRow(dr)
                        If Trim(dr("PricingLevels") & "") > "" Then
                            Dim s As Integer = 0
                            Dim tmparray() As String = Replace(dr("PricingLevels"), " ", "").Split(",")
                            For s = 0 To tmparray.Length - 1
                                If Val(tmparray(s).Split(":")(0)) > 1 Then ' in case quantitybreak is there but qb 0 or 1 profived price is not multiple breaks
                                    Dim rw As DataRow = dtTemp.NewRow
                                    rw = dtTemp.NewRow
                                    ' The break row starts as a full copy of the product row. Only
                                    ' QtyPrice (the break quantity) and formula_custspecialprice
                                    ' (the break price) are overwritten.
                                    rw.ItemArray = dr.ItemArray
                                    rw("QtyPrice") = Val(tmparray(s).Split(":")(0))
                                    Dim customerPrice As Double = Val(tmparray(s).Split(":")(1))

                                    If toggleGST And customerPrice > 0 And Trim(dr.Item("prod_tax")) = "G" Then
                                        If gstincprice = True Then
                                            customerPrice = Format(customerPrice / GSTRateVal, "#.00")
                                        Else
                                            customerPrice = Format(customerPrice * GSTRateVal, "#.00")
                                        End If
                                    End If

                                    rw.Item("formula_custspecialprice") = customerPrice
                                    dtTemp.Rows.Add(rw)
                                    showQtyPriceColumn = True
                                End If
                            Next
                        End If
                    Next
                    ' A single colDetails entry describes QtyPrice. If no row had a qualifying
                    ' break, the column still stays in the table without an entry.
                    If showQtyPriceColumn = True Then
                        '--- set value & add column to array 
                        Dim tmpCol As New colDetails
                        tmpCol.Field = "QtyPrice"
                        tmpCol.Text = "Qty Break"
                        tmpCol.Width = 0
                        tmpCol.Total = False
                        tmpCol.Format = "#,###,###"
                        tmpCol.Border = True
                        tmpCol.Formula = ""
                        tmpCol.RowNumber = 0
                        tmpCol.OrgFormula = ""
                        colArray.Insert(colArray.Count, tmpCol)
                        dtTemp.Columns.Remove("F8Price")
                        dtTemp.Columns.Remove("PricingLevels")
                    End If
                    ' The rebuilt table replaces dtProduct whether or not any break rows were
                    ' added.
                    dtProduct = dtTemp.Copy
                End If

            End If
            ' Helper columns are always removed here so the result carries only report columns.
            ' prod_tax is kept until now because every GST decision above reads it.
            If dtProduct.Columns.Contains("F8Price") Then dtProduct.Columns.Remove("F8Price")
            If dtProduct.Columns.Contains("PricingLevels") Then dtProduct.Columns.Remove("PricingLevels")
            If dtProduct.Columns.Contains("prod_tax") Then dtProduct.Columns.Remove("prod_tax")
            Return dtProduct
        Catch ex As Exception
            ' dtTemp is whatever the quantity-break step had built when the error occurred, often
            ' empty. The "!" prefix matches the convention checked on server results above.
            dtTemp.TableName = "!" & ex.Message
            Return dtTemp
        End Try
    End Function

End Class
