Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports ICSharpCode.SharpZipLib.Core ' zip
Imports ICSharpCode.SharpZipLib.Zip ' zip
Imports PeachOnlineServer

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds an accounting transaction from an incoming order and submits it: updateIETransation
    ''' produces an invoice (type IE) and updateCOTransation an order (type CO), by the same steps.
    ''' Each converts every product line's price to the company's tax basis, adds one stock line row
    ''' per product, then derives subtotal, freight, sales tax and total from the summed line
    ''' amounts and writes them into a single header row. The header and stock tables are serialized
    ''' with CreateDXFromDataTable, joined by "~~", and sent either to an in-process
    ''' PeachOnlineServer or to the remote server at ServerIP. Both return the server's reply behind
    ''' a success prefix, or "!" followed by the error message on any failure.
    ''' </summary>
    Private Function updateIETransation(DBLocation As String, ServerIP As String, infoDataRow As DataRow, dsProducts As DataSet, drCustomer As DataRow, headerDataRow As DataRow, WHArea As String, IncExTax As String) As String

        Dim response, returnStr As String
        response = ""
        Try
            Dim batchid As Long
            Dim Billto As String
            Dim Amount As Double
            Dim rowProduct As DataRow
            Dim pbsdate As String
            Dim unitCost As Double
            Dim taxrate, master As Double
            Dim pbsrans, stkTrans As DataTable
            Dim pbsRecord, stkRecord As DataRow
            Dim subTot, salestax, total, freight As Double
            Dim subTotal, freightAmount As Double
            Dim ABN As String
            Dim tendered, invpaid As Double

            ' master is the tax multiplier: a TaxRateG of 10 gives (100 + 10) / 100 = 1.1, so
            ' dividing by it strips tax and multiplying by it adds tax.
            taxrate = xVal(infoDataRow("TaxRateG"))
            master = (100 + xVal(taxrate)) / 100

            pbsrans = New DataTable
            stkTrans = New DataTable

            ' The header table's first row is filled in below rather than added, so
            ' CreatePbstransDT_IE must return a table that already holds a row; the stock table
            ' gets one new row per product.
            pbsrans = CreatePbstransDT_IE()
            stkTrans = CreateStktransDT("IE")

            Amount = 0
            freightAmount = 0
            subTotal = 0
            unitCost = 0
            ' Each pass turns one product into a stock line and adds its line total, on the
            ' company's tax basis, to Amount; an empty product table leaves Amount at 0 and adds
            ' no stock lines.
            For i As Integer = 0 To dsProducts.Tables(0).Rows.Count - 1
                rowProduct = dsProducts.Tables(0).Rows(i)
                ' Unit cost falls back from average to last to current cost, taking the first that
                ' is nonzero.
                unitCost = xVal(rowProduct("AveCost"))
                If unitCost = 0 Then unitCost = xVal(rowProduct("LastCost"))
                If unitCost = 0 Then unitCost = xVal(rowProduct("CurrCost"))
                ' Inside this loop freightAmount holds the line's unit price, not freight; after
                ' the loop it is reset to 0 and reused for the tax on freight.
                freightAmount = xVal(rowProduct("Price"))
                ' The price is brought to the company's basis: with GSTIncPrice set, an exclusive
                ' input (IncExTax not "I") is grossed up, e.g. 100 * 1.1 = 110; with it unset, an
                ' inclusive input is reduced, e.g. 110 / 1.1 = 100. When the bases already match
                ' the price is left as it is.
                If fnTrue(infoDataRow("GSTIncPrice")) Then
                    If IncExTax = "I" Then
                    Else
                        freightAmount = freightAmount * master
                    End If
                Else
                    If Not fnTrue(infoDataRow("GSTIncPrice")) Then
                        If IncExTax = "I" Then
                            freightAmount = freightAmount / master
                        Else
                        End If
                    End If
                End If
                ' For a tax-exempt customer on inclusive pricing the tax is taken back out of the
                ' unit price, so 110 becomes 100 at a rate of 10.
                If fnTrue(infoDataRow("GSTIncPrice")) Then
                    If xTrue(drCustomer("GSTExempt")) Then
                        freightAmount = freightAmount / master
                    End If
                End If
                ' Line total is unit price times quantity; Price 110 and Qty 3 give Nett 330 and
                ' add 330 to Amount.
                subTotal = freightAmount * xVal(rowProduct("Qty"))
                Amount += subTotal

                stkRecord = stkTrans.NewRow()

                stkRecord("UID") = 0
                stkRecord("ApplyUID") = 0
                ' Line numbers are 1-based and follow the order of the product rows.
                stkRecord("Lne") = i + 1
                stkRecord("Part") = xTrim(rowProduct("Part"))
                stkRecord("Desc") = xTrim(rowProduct("Descr"))
                stkRecord("Taxcode") = xTrim(rowProduct("Taxcode"))
                stkRecord("Ord") = xVal(rowProduct("Qty"))
                stkRecord("Supp") = xVal(rowProduct("Qty"))
                stkRecord("BOrd") = 0
                stkRecord("RefPrice") = xVal(rowProduct("RefPrice"))
                stkRecord("Disc") = ""
                stkRecord("Price") = freightAmount
                stkRecord("Nett") = subTotal
                stkRecord("UnitCost") = unitCost
                stkRecord("SerialNo") = ""
                stkRecord("CustomerPart") = ""
                stkRecord("IDLine") = ""

                stkTrans.Rows.Add(stkRecord)
            Next
            pbsdate = xTrim(infoDataRow("pbsdate"))
            Dim glCode As String
            glCode = ""
            ' The sales control account is used only when GLYN is true, and a nonblank GLCode in
            ' the header overrides it when the header has that column.
            If infoDataRow("GLYN") = True Then
                glCode = xTrim(infoDataRow("SalesCtrl"))
                If headerDataRow.Table.Columns.Contains("GLCode") Then
                    If xTrim(headerDataRow("GLCode")) > "" Then glCode = xTrim(headerDataRow("GLCode"))
                End If
            End If
            Dim adjustStock As String
            adjustStock = "1"
            ' Stock adjustment defaults to "1" unless the header has an AdJustStock column; the
            ' value is written to both KitUpdating and AdjustStock.
            If headerDataRow.Table.Columns.Contains("AdJustStock") Then adjustStock = xTrim(headerDataRow("AdJustStock"))

            ' With master at 1 every tax amount below comes out as 0, so an exempt customer's
            ' total is just Amount plus freight.
            If xTrue(drCustomer("GSTExempt")) Then
                master = 1
            End If

            total = 0
            subTot = 0
            salestax = 0
            freightAmount = 0

            freight = xVal(headerDataRow("Freight"))
            invpaid = 0
            tendered = 0

            ' Billing falls back to the customer's own code when BillTo is blank.
            Billto = xTrim(drCustomer("BillTo"))
            If Billto = "" Then Billto = xTrim(drCustomer("CustCode"))

            ' Inclusive basis, with master 1.1, Amount 110 and Freight 11: salestax = 110 - 100 =
            ' 10, freight tax = 11 - 10 = 1, subTot = 100, salestax becomes 11 and total = 10 +
            ' 100 + 11 = 121; freight stays 11 in this branch.
            If fnTrue(infoDataRow("GSTIncPrice")) Then
                salestax = Amount - Amount / master
                If Not freight = 0 Then
                    freightAmount = freight - freight / master
                End If
                subTot = Amount - salestax
                salestax += freightAmount
                total = freight / master + subTot + salestax 'gst is already added
            Else
                ' Exclusive basis, with master 1.1, Amount 100 and Freight 10: salestax = 110 -
                ' 100 = 10, freight is grossed up to 11 with tax 1, total = 11 + 100 + 10 = 121,
                ' then salestax becomes 11 and freight is reduced back to 10 for storage.
                subTot = Amount
                salestax = Amount * master - Amount
                If Not freight = 0 Then
                    freight = freight * master
                    freightAmount = freight - freight / master
                End If
                ' Total is taken before the freight tax is added to salestax, because the
                ' grossed-up freight already carries that tax; swapping these lines would count it
                ' twice.
                total = freight + subTot + salestax
                salestax += freightAmount
                freight = freight / master
            End If

            ' The invoice is recorded as fully paid unless PmtMethod is 9, which records nothing
            ' paid; PmtMethod 1 also records the full total as tendered.
            invpaid = total

            If xVal(headerDataRow("PmtMethod")) = 9 Then ' get by header
                invpaid = 0
            End If
            If xVal(headerDataRow("PmtMethod")) = 1 Then
                tendered = total
            End If
            ' Format rounds to two decimals and returns text, which is converted back to Double on
            ' assignment, so 120.996 becomes 121.
            subTot = Format(subTot, "#.#0")
            total = Format(total, "#.#0")
            freight = Format(freight, "#.#0")
            salestax = Format(salestax, "#.#0")
            invpaid = Format(invpaid, "#.#0")
            tendered = Format(tendered, "#.#0")

            ' The batch id is the last ten digits of the current tick count as text, converted to
            ' Long.
            batchid = Right(Now.Ticks.ToString, 10)

            ' An exempt customer gets the text "EXEMPT" in place of a tax number.
            ABN = xTrim(drCustomer("ABN"))
            If xTrue(drCustomer("GSTExempt")) Then
                ABN = "EXEMPT" 'changed due to text column in db
            End If

            ' Rows(0) throws when the table has no rows; the catch below then returns that error
            ' as text.
            pbsRecord = pbsrans.Rows(0)

            pbsRecord("UID") = 0
            pbsRecord("TransactionType") = "IE"
            pbsRecord("ID") = ""
            pbsRecord("CustCode") = UCase(headerDataRow("CustCode"))
            pbsRecord("Billto") = UCase(Billto)
            pbsRecord("Name") = xTrim(headerDataRow("Name"))
            pbsRecord("Address1") = xTrim(headerDataRow("Address1"))
            pbsRecord("Address2") = xTrim(headerDataRow("Address2"))
            pbsRecord("Address3") = xTrim(headerDataRow("Address3"))
            pbsRecord("DelNme") = xTrim(headerDataRow("DelNme"))
            pbsRecord("DelAd1") = xTrim(headerDataRow("DelAd1"))
            pbsRecord("DelAd2") = xTrim(headerDataRow("DelAd2"))
            pbsRecord("DelAd3") = xTrim(headerDataRow("DelAd3"))
            pbsRecord("Orderno") = xTrim(headerDataRow("OrderNo"))
            pbsRecord("PackSlip") = ""
            pbsRecord("TaxNumber") = ABN
            pbsRecord("Salesman") = xTrim(headerDataRow("Salesman"))
            pbsRecord("DueDate") = xTrim(headerDataRow("DueDate"))
            pbsRecord("Courier") = xTrim(headerDataRow("Courier"))
            pbsRecord("ConNote") = ""
            pbsRecord("Cartons") = ""
            pbsRecord("PackedBy") = ""
            pbsRecord("Weight") = ""
            pbsRecord("Labels") = ""
            pbsRecord("SubTotal") = subTot
            pbsRecord("Freight") = freight
            pbsRecord("Labour") = 0
            pbsRecord("SalesTax") = salestax
            pbsRecord("Total") = total
            pbsRecord("Note") = xTrim(headerDataRow("Comments"))
            pbsRecord("EntryDate") = pbsdate
            pbsRecord("COReference") = ""
            pbsRecord("CsgnIE") = ""
            pbsRecord("CsgnList") = WHArea
            pbsRecord("CsgnFrom") = ""
            pbsRecord("Recall") = ""
            pbsRecord("Account") = "0"
            pbsRecord("Backorders") = "0"
            pbsRecord("Scan") = "0"
            pbsRecord("UserID") = "PeachAPI"
            pbsRecord("CashDiscRate") = ""
            pbsRecord("CashDiscAmount") = ""
            pbsRecord("CommRate") = ""
            pbsRecord("CommAmount") = ""
            pbsRecord("PayDays") = ""
            pbsRecord("PayDate") = ""
            pbsRecord("PayMethod") = xTrim(headerDataRow("PmtMethod"))
            pbsRecord("AllowCashDisc") = "0"
            pbsRecord("KitUpdating") = adjustStock
            pbsRecord("Tendered") = tendered
            pbsRecord("Change") = 0
            pbsRecord("InvType") = "I"
            pbsRecord("CurrentDept") = xTrim(headerDataRow("DeptCode"))
            pbsRecord("AdjustStock") = adjustStock
            pbsRecord("GLCode") = glCode
            pbsRecord("Drawer") = ""
            pbsRecord("Bank") = ""
            pbsRecord("Branch") = ""
            pbsRecord("BankReference") = ""
            pbsRecord("InvoicedBy") = "API"
            pbsRecord("CheckedBy") = ""
            pbsRecord("AuthCode") = ""
            pbsRecord("COUserID") = "PeachAPI"
            pbsRecord("InvPaid") = invpaid
            pbsRecord("ApplyInvoiceNo") = ""
            pbsRecord("BatchID") = batchid
            pbsRecord("PbsDate") = pbsdate
            pbsRecord("InterCompanyStatus") = ""
            pbsRecord("RepriceInvoice") = "0"
            pbsRecord("Reference") = xTrim(headerDataRow("Reference"))
            pbsRecord("DeletedRows") = ""

            Dim tran1, tran2, tranResult As String
            ' Header and stock tables are serialized separately and joined with "~~" between the
            ' two parts.
            tran1 = CreateDXFromDataTable(pbsrans)
            tran2 = CreateDXFromDataTable(stkTrans)

            tranResult = tran1 & "~~" & tran2

            ' An empty ServerIP calls the server class in-process with the encoded payload, the
            ' transaction type and DBLocation in an object array; otherwise the same three values
            ' go as a query string to the remote server.
            If ServerIP = "" Then
                Dim objArray(3) As Object

                objArray(0) = fnWeb(tranResult)
                objArray(1) = "IE"
                objArray(2) = DBLocation

                Dim peachServer As New PeachOnlineServer.PeachOnlineServer
                response = peachServer.UpdateTransactionDXobj(objArray)
            Else
                Dim getStr As String

                getStr = "f=updatetransactiondx&ds=" & fnWeb(tranResult) & "&trntype=IE&lcn=" & DBLocation
                ' The remote server's reply text is carried in the returned DataSet's DataSetName.
                response = GetServerData(ServerIP, getStr).DataSetName
            End If

            ' A reply starting with "!" is the server's error form; throwing it routes it through
            ' the catch, so the caller receives it with one more "!" in front, e.g. "!!message".
            If Mid(response, 1, 1) = "!" Then
                Throw New Exception(response)
            End If
        Catch ex As Exception
            ' Any failure, including a missing column or a failed conversion, is returned as text
            ' beginning with "!" instead of being thrown.
            returnStr = "!" & ex.Message
            Return returnStr
        End Try
        returnStr = "Invoice Created: " & response
        Return returnStr

    End Function

    ''' <summary>
    ''' Builds and submits an order of type CO by the same pricing, totals, serialization and
    ''' sending steps as updateIETransation; the differences are noted where they occur.
    ''' </summary>
    Private Function updateCOTransation(DBLocation As String, ServerIP As String, infoDataRow As DataRow, dsProducts As DataSet, drCustomer As DataRow, headerDataRow As DataRow, WHArea As String, IncExTax As String) As String

        Dim response, returnStr As String
        response = ""
        Try
            Dim batchid As Long
            Dim Billto As String
            Dim Amount As Double
            Dim rowProduct As DataRow
            Dim pbsdate As String
            Dim unitCost As Double
            Dim taxrate, master As Double
            Dim priceStr As String
            Dim pbsrans, stkTrans As DataTable
            Dim pbsRecord, stkRecord As DataRow
            Dim subTot, salestax, total, freight As Double

            Dim subTotal, freightAmount As Double

            taxrate = xVal(infoDataRow("TaxRateG"))
            master = (100 + xVal(taxrate)) / 100

            pbsrans = New DataTable
            stkTrans = New DataTable

            ' CreatePbstransDT_CO must likewise return a table already holding the row that is
            ' filled at Rows(0).
            pbsrans = CreatePbstransDT_CO()
            stkTrans = CreateStktransDT("CO")

            Amount = 0
            freightAmount = 0
            subTotal = 0
            unitCost = 0
            For i As Integer = 0 To dsProducts.Tables(0).Rows.Count - 1
                rowProduct = dsProducts.Tables(0).Rows(i)
                unitCost = xVal(rowProduct("AveCost"))
                If unitCost = 0 Then unitCost = xVal(rowProduct("LastCost"))
                If unitCost = 0 Then unitCost = xVal(rowProduct("CurrCost"))
                ' freightAmount again holds the unit price here, and the basis conversion and
                ' exempt adjustment are the same as in the invoice.
                freightAmount = xVal(rowProduct("Price"))
                If fnTrue(infoDataRow("GSTIncPrice")) Then
                    If IncExTax = "I" Then
                    Else
                        freightAmount = freightAmount * master
                    End If
                Else
                    If Not fnTrue(infoDataRow("GSTIncPrice")) Then
                        If IncExTax = "I" Then
                            freightAmount = freightAmount / master
                        Else
                        End If
                    End If
                End If
                If fnTrue(infoDataRow("GSTIncPrice")) Then
                    If xTrue(drCustomer("GSTExempt")) Then
                        freightAmount = freightAmount / master
                    End If
                End If
                subTotal = freightAmount * xVal(rowProduct("Qty"))
                Amount += subTotal

                stkRecord = stkTrans.NewRow()

                stkRecord("UID") = 0
                stkRecord("ApplyUID") = 0
                stkRecord("Lne") = i + 1
                stkRecord("Part") = xTrim(rowProduct("Part"))
                stkRecord("Desc") = xTrim(rowProduct("Descr"))
                stkRecord("Taxcode") = xTrim(rowProduct("Taxcode"))
                stkRecord("Ord") = xVal(rowProduct("Qty"))
                stkRecord("Supp") = xVal(rowProduct("Qty"))
                stkRecord("BOrd") = 0
                stkRecord("RefPrice") = xVal(rowProduct("RefPrice"))
                stkRecord("Disc") = ""
                stkRecord("Price") = freightAmount
                stkRecord("Nett") = subTotal
                stkRecord("UnitCost") = unitCost
                stkRecord("SerialNo") = ""
                stkRecord("CustomerPart") = ""
                stkRecord("IDLine") = ""

                stkTrans.Rows.Add(stkRecord)
            Next
            pbsdate = xTrim(infoDataRow("pbsdate"))
            Dim glCode As String
            glCode = ""
            ' Unlike the invoice, the GL code comes only from SalesCtrl when GLYN is true, with no
            ' header override; it is worked out but not written to the order row.
            If infoDataRow("GLYN") = True Then
                glCode = xTrim(infoDataRow("SalesCtrl"))
            End If

            If xTrue(drCustomer("GSTExempt")) Then
                master = 1
            End If

            total = 0
            subTot = 0
            salestax = 0
            freightAmount = 0

            ' Orders carry no payment, tendered, stock-adjustment or tax-number fields, so only
            ' freight and billing are read from the header and customer here.
            freight = xVal(headerDataRow("Freight"))

            Billto = xTrim(drCustomer("BillTo"))
            If Billto = "" Then Billto = xTrim(drCustomer("CustCode"))

            ' Totals follow the same two formulas as the invoice, so Amount 110, Freight 11 and
            ' master 1.1 again give subtotal 100, tax 11 and total 121.
            If fnTrue(infoDataRow("GSTIncPrice")) Then
                salestax = Amount - Amount / master
                If Not freight = 0 Then
                    freightAmount = freight - freight / master
                End If
                subTot = Amount - salestax
                salestax += freightAmount
                total = freight / master + subTot + salestax 'gst is already added
            Else
                subTot = Amount
                salestax = Amount * master - Amount
                If Not freight = 0 Then
                    freight = freight * master
                    freightAmount = freight - freight / master
                End If
                total = freight + subTot + salestax
                salestax += freightAmount
                freight = freight / master
            End If

            ' Only the four totals are rounded, since the order records no payment amounts.
            subTot = Format(subTot, "#.#0")
            total = Format(total, "#.#0")
            freight = Format(freight, "#.#0")
            salestax = Format(salestax, "#.#0")

            batchid = Right(Now.Ticks.ToString, 10)

            priceStr = ""
            ' A header that has a MobileDueDate column marks the order by writing "PBSMobile" into
            ' Note3; that column's value is not read.
            If headerDataRow.Table.Columns.Contains("MobileDueDate") Then
                priceStr = "PBSMobile"
            End If

            pbsRecord = pbsrans.Rows(0)

            pbsRecord("UID") = 0
            pbsRecord("TransactionType") = "CO"
            pbsRecord("ID") = ""
            pbsRecord("CustCode") = UCase(headerDataRow("CustCode"))
            pbsRecord("Billto") = UCase(Billto)
            pbsRecord("Name") = xTrim(headerDataRow("Name"))
            pbsRecord("Address1") = xTrim(headerDataRow("Address1"))
            pbsRecord("Address2") = xTrim(headerDataRow("Address2"))
            pbsRecord("Address3") = xTrim(headerDataRow("Address3"))
            pbsRecord("DelNme") = xTrim(headerDataRow("DelNme"))
            pbsRecord("DelAd1") = xTrim(headerDataRow("DelAd1"))
            pbsRecord("DelAd2") = xTrim(headerDataRow("DelAd2"))
            pbsRecord("DelAd3") = xTrim(headerDataRow("DelAd3"))
            pbsRecord("Orderno") = xTrim(headerDataRow("OrderNo"))
            ' The header Reference is written to both RefNote and Reference.
            pbsRecord("RefNote") = xTrim(headerDataRow("Reference"))
            pbsRecord("OrderStatus") = xTrim(headerDataRow("Status"))
            pbsRecord("Salesman") = xTrim(headerDataRow("Salesman"))
            pbsRecord("DueDate") = xTrim(headerDataRow("DueDate"))
            pbsRecord("Courier") = xTrim(headerDataRow("Courier"))
            pbsRecord("ConNote") = ""
            pbsRecord("Cartons") = ""
            pbsRecord("PackedBy") = ""
            pbsRecord("Weight") = ""
            pbsRecord("Labels") = ""
            pbsRecord("SubTotal") = subTot
            pbsRecord("Freight") = freight
            pbsRecord("Labour") = 0
            pbsRecord("SalesTax") = salestax
            pbsRecord("Total") = total
            pbsRecord("Note") = xTrim(headerDataRow("Comments"))
            pbsRecord("Recall") = ""
            pbsRecord("PackSlipNo") = ""
            pbsRecord("Account") = "0"
            pbsRecord("Backorders") = "0"
            pbsRecord("UserID") = "PeachAPI"
            pbsRecord("CsgnFrom") = ""
            pbsRecord("CsgnList") = WHArea
            pbsRecord("RetrievedFromQuote") = "0"
            pbsRecord("StockOrder") = "0"
            pbsRecord("DeletedRows") = ""
            pbsRecord("QOType") = "O"
            pbsRecord("BatchID") = batchid
            pbsRecord("PbsDate") = pbsdate
            pbsRecord("Reference") = xTrim(headerDataRow("Reference"))
            pbsRecord("Note2") = ""
            pbsRecord("Note3") = priceStr

            Dim tran1, tran2, tranResult As String
            tran1 = CreateDXFromDataTable(pbsrans)
            tran2 = CreateDXFromDataTable(stkTrans)

            tranResult = tran1 & "~~" & tran2

            ' Sent by the same local or remote path as the invoice, with transaction type "CO".
            If ServerIP = "" Then
                Dim objArray(3) As Object

                objArray(0) = fnWeb(tranResult)
                objArray(1) = "CO"
                objArray(2) = DBLocation

                Dim peachServer As New PeachOnlineServer.PeachOnlineServer
                response = peachServer.UpdateTransactionDXobj(objArray)
            Else
                Dim getStr As String

                getStr = "f=updatetransactiondx&ds=" & fnWeb(tranResult) & "&trntype=CO&lcn=" & DBLocation
                response = GetServerData(ServerIP, getStr).DataSetName
            End If

            ' An error reply is handled as in the invoice, reaching the caller with an extra "!"
            ' in front.
            If Mid(response, 1, 1) = "!" Then
                Throw New Exception(response)
            End If
        Catch ex As Exception
            returnStr = "!" & ex.Message
            Return returnStr
        End Try
        ' On success the server reply follows the "Packslip Created: " prefix.
        returnStr = "Packslip Created: " & response
        Return returnStr

    End Function

End Class
