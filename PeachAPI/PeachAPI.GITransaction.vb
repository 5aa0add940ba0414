Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services

Imports System.Web.Script.Serialization


Imports System.Data
Imports System
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class PeachAPI
    
    Inherits System.Web.UI.Page
#Region "TRANSACTION UPDATES"

   
    ''' <summary>
    ''' Builds a goods-in transaction from the header row, the settings row and the delivered
    ''' product lines, then posts it. It first sums the supplied value, then builds one stock line
    ''' per product, then one header row, and serialises both for the server. It returns the
    ''' server's reply, or "!" followed by the error message if any step throws.
    ''' </summary>
    Private Function updateGITransation(ByVal DBLocation As String, ByVal ServerIP As String, ByVal infoDataRow As DataRow, ByVal dtProducts As DataTable, ByVal headerDataRow As DataRow, ByVal WHArea As String) As String

        Dim rv As String = ""
        Try
            Dim TaxRate As Double
            Dim xVatRate As Double
            Dim AddFreight As Boolean
            Dim StkAvailableOnSupp As Double
            Dim SubTot As Double
            Dim VatAmt As Double
            Dim Sp As Double
            Dim CostPrice As Double
            Dim SpBkOrd As Double
            Dim NettPrice As Double
            Dim OrderOnSupp As Double
            Dim BackOrdOnSupp As Double

            Dim xInvNo As String
            Dim DelDktGI As String
            Dim Accno As String
            Dim PurchasesAccno As String

            Dim xPbsDate As String
            Dim updateCurrentCost As Integer
            Dim BkOrd As Integer
            Dim t_import As Integer
            Dim KitMfg As Integer
            Dim t_recall As String


            Dim xSubTot As Double

            Dim xOrdLineDataRow As DataRow
            Dim xStkTransDataRow As DataRow
            Dim xDataRow As DataRow
            Dim dtOrdLine As New DataTable
            Dim dtStkTrans As New DataTable

            Dim price As Double
            Dim freight As Double
            Dim totalFreight As Double
            Dim totalTax As Double
            Dim unitqty As Double
            Dim ID As String
            Dim sqlUpdate2 As String

            TaxRate = xVal(infoDataRow("TaxRateG"))
            ' With a TaxRateG of 15, for example, the multiplier is (100 + 15) / 100 = 1.15.
            xVatRate = (100 + xVal(TaxRate)) / 100 'xVatRate = 1.1 for 10% Vat

            AddFreight = xTrue(infoDataRow("addFreight"))

            dtOrdLine = CreatePbstransDT_GI()
            dtStkTrans = CreateStktransDT("GI")

            'sum up the total price
            'Me pass though all prods and work out the total price and assign to //SubTot
            'This is so we can work out the portions on the nett price BEFORE totaling as above caus eif a different customer price is applied to one item then all become different price

            xSubTot = 0
            NettPrice = 0
            price = 0
            totalTax = 0
            totalFreight = 0
            unitqty = 0
            ID = ""
            OrderOnSupp = 0
            StkAvailableOnSupp = 0
            BackOrdOnSupp = 0
            ' Header freight is the one amount that is split across all lines when freight is
            ' added, and it is also the header Freight figure.
            freight = xVal(headerDataRow("Freight"))

            ' This first pass must finish before the line loop, because each line's freight share
            ' divides by the total supplied value. Lines with zero supplied add nothing, so an
            ' order of 10 @ 5 supplied and 4 ordered but 0 supplied @ 20 gives xSubTot = 50.
            For X = 0 To dtProducts.Rows.Count - 1
                xOrdLineDataRow = dtProducts.Rows(X)

                StkAvailableOnSupp = xVal(xOrdLineDataRow("Supp"))
                price = xVal(xOrdLineDataRow("price"))
                xSubTot = xSubTot + price * StkAvailableOnSupp 'Substot = each supplied * cost (equals tot value supplied)

            Next

            'Go through each product line

            For i = 0 To dtProducts.Rows.Count - 1
                xOrdLineDataRow = dtProducts.Rows(i)

                OrderOnSupp = xVal(xOrdLineDataRow("Ord"))
                StkAvailableOnSupp = xVal(xOrdLineDataRow("Supp"))


                BackOrdOnSupp = 0
                ' Back orders are counted only when the header asks for them. Ordered 10 and
                ' supplied 7 gives 3. An oversupply such as 12 gives -2, which the next line
                ' clamps to 0.
                If xTrue(headerDataRow("BkOrd")) Then BackOrdOnSupp = OrderOnSupp - StkAvailableOnSupp
                If BackOrdOnSupp < 0 Then BackOrdOnSupp = 0

                unitqty = xVal(xOrdLineDataRow("unitQty"))

                price = xVal(xOrdLineDataRow("price"))
                ' Line value uses only the quantity supplied, not the quantity ordered.
                NettPrice = price * StkAvailableOnSupp
                totalFreight = 0

                ' Freight is shared in proportion to line value. With a line value of 200, xSubTot
                ' of 800 and freight of 40, the share is 200 / 800 * 40 = 10.
                If AddFreight AndAlso xSubTot <> 0 Then totalFreight = NettPrice / xSubTot * freight 'The freight is added to gross first

                totalTax = 0
                ' Lines with tax code "F" keep totalTax at 0; every other code gets the figure
                ' computed here.
                If Not xTrim(xOrdLineDataRow("taxcode"), False) = "F" Then totalTax = StkAvailableOnSupp * (price * xVatRate - price)
                ID = ""
                
                If xVal(xOrdLineDataRow("UID")) > 0 Then
                    ' The line link is built as "ID:partsLabour:lne" and is set only when the
                    ' product row has a UID above zero.
                    ID = xTrim(xOrdLineDataRow("ID"), False) & ":" & xTrim(xOrdLineDataRow("partsLabour"), False) & ":" & xTrim(xOrdLineDataRow("lne"), False)
                End If

                xStkTransDataRow = dtStkTrans.NewRow()
                xStkTransDataRow("UID") = xVal(xOrdLineDataRow("UID"))
                ' Line numbers are taken from loop order and start at 1, whatever numbering the
                ' incoming rows carry.
                xStkTransDataRow("Lne") = i + 1
                xStkTransDataRow("Part") = xTrim(xOrdLineDataRow("Part"), False)
                xStkTransDataRow("Desc") = xTrim(xOrdLineDataRow("Descr"), False)
                xStkTransDataRow("Ord") = OrderOnSupp
                xStkTransDataRow("Supp") = StkAvailableOnSupp
                xStkTransDataRow("BOrd") = BackOrdOnSupp
                xStkTransDataRow("MU") = xTrim(xOrdLineDataRow("Markup"), False)
                xStkTransDataRow("PkSize") = unitqty
                xStkTransDataRow("Cost") = price
                xStkTransDataRow("Price1") = xVal(xOrdLineDataRow("Price1"))
                xStkTransDataRow("Price2") = xVal(xOrdLineDataRow("Price2"))
                xStkTransDataRow("Price3") = xVal(xOrdLineDataRow("Price3"))
                xStkTransDataRow("Price4") = xVal(xOrdLineDataRow("Price4"))
                xStkTransDataRow("Price5") = xVal(xOrdLineDataRow("Price5"))
                xStkTransDataRow("Price6") = xVal(xOrdLineDataRow("Price6"))
                xStkTransDataRow("SuppPart") = xTrim(xOrdLineDataRow("SuppPart"), False)
                xStkTransDataRow("PreTax") = price
                xStkTransDataRow("SalesTax") = totalTax
                xStkTransDataRow("Nett") = NettPrice
                xStkTransDataRow("Freight") = totalFreight
                ' The stock line's packing slip carries the header's order number.
                xStkTransDataRow("PackSlip") = xTrim(headerDataRow("OrderNo"), False)
                xStkTransDataRow("Reference") = xTrim(headerDataRow("Reference"), False)
                xStkTransDataRow("SerialNo") = ""
                xStkTransDataRow("StoredPart") = ""
                xStkTransDataRow("IDLine") = ID
                xStkTransDataRow("Location") = xTrim(xOrdLineDataRow("HoldLcn"), False)
                dtStkTrans.Rows.Add(xStkTransDataRow)


            Next

            xPbsDate = xTrim(infoDataRow("pbsdate"), False)

            updateCurrentCost = 0
            ' Boolean flags are stored as 1 or 0 integers in the header row that is sent.
            If xTrue(infoDataRow("UpdateCurrentCost")) Then updateCurrentCost = 1
            t_import = 0
            If xTrue(headerDataRow("Import")) Then t_import = 1
            KitMfg = 0
            If xTrue(headerDataRow("KitMfg")) Then KitMfg = 1


            PurchasesAccno = ""
            ' A purchases account is set only when GLYN is on. It starts from the PurchCtrl
            ' control account, and a non-blank header GLCode replaces it.
            If infoDataRow("GLYN") = True Then
                PurchasesAccno = xTrim(infoDataRow("PurchCtrl"), False)
                If xTrim(headerDataRow("GLCode"), False) > "" Then PurchasesAccno = xTrim(headerDataRow("GLCode"), False)
            End If


            BkOrd = 0
            If xTrue(headerDataRow("BkOrd")) Then BkOrd = 1
            t_recall = ""
            ' The recall flag is "E" when the header already has a UID. A delivery-docket header
            ' whose InvNo is anything other than "DEL DKT" sets "R" instead, replacing that value.
            If xVal(headerDataRow("UID")) > 0 Then t_recall = "E"
            If xTrue(headerDataRow("isDelDkt")) And Not xTrim(headerDataRow("InvNo"), False) = "DEL DKT" Then t_recall = "R"
            DelDktGI = "0"
            xInvNo = ""
            ' DelDocket is "0" for a normal receipt. It is "1" for a docket whose InvNo is still
            ' "DEL DKT", and "2" for a docket that carries another invoice number. Whenever
            ' isDelDkt is set, the InvNo sent is "DEL DKT"; otherwise it is blank.
            If xTrue(headerDataRow("isDelDkt")) Then
                DelDktGI = "1"
                xInvNo = "DEL DKT"
                If Not xTrim(headerDataRow("InvNo"), False) = "DEL DKT" Then DelDktGI = "2"
            End If

            SubTot = 0
            VatAmt = 0
            CostPrice = 0
            SpBkOrd = 0
            Sp = freight

            Accno = xTrim(headerDataRow("BillTo"), False) 
            ' The bill-to account falls back to the supplier code when it is blank.
            If Accno = "" Then Accno = xTrim(headerDataRow("SuppCode"), False) 'this is for invoice level accounting.

            SubTot = xSubTot
            ' VAT is worked on the whole supplied value, not summed from the lines. With an
            ' xSubTot of 800 and a rate of 1.1, 800 * 1.1 - 800 = 80.
            VatAmt = xSubTot * xVatRate - xSubTot
            ' The total is freight + subtotal + VAT; with the figures above and freight of 40,
            ' that is 40 + 800 + 80 = 920.
            CostPrice = Sp + SubTot + VatAmt

            ' Format returns text with two decimals, which is converted back to Double when
            ' assigned, so the header values are rounded to cents.
            SubTot = Format(SubTot, "#.#0")
            CostPrice = Format(CostPrice, "#.#0")
            Sp = Format(Sp, "#.#0")
            VatAmt = Format(VatAmt, "#.#0")


            Dim StkTrans_DXStr As String
            Dim StkHead_DXStr As String
            Dim pad As Integer = 0

            'BATCH ID
            Dim xDateTime As Date
            xDateTime = Now()
            Dim tmp As Int64
            tmp = xDateTime.Ticks
            Dim batchID As Int64
            ' The batch ID is the last 10 digits of the current tick count, converted to Int64.
            batchID = Right(tmp.ToString(), 10)

            ' Header values are written into the table's first row, so this relies on
            ' CreatePbstransDT_GI returning a table that already holds a row. An empty table
            ' throws here, and the Catch turns that into a "!" result.
            xDataRow = dtOrdLine.Rows(0)
            xDataRow("UID") = xVal(headerDataRow("UID"))
            xDataRow("TransactionType") = "GI"
            ' The supplier code is sent in upper case; the warehouse area below is also
            ' upper-cased and used for both the consignment GI and list fields.
            xDataRow("SuppCode") = UCase(headerDataRow("SuppCode"))
            xDataRow("Name") = xTrim(headerDataRow("Name"), False)
            xDataRow("Address1") = xTrim(headerDataRow("Address1"), False)
            xDataRow("Address2") = xTrim(headerDataRow("Address2"), False)
            xDataRow("Address3") = xTrim(headerDataRow("Address3"), False)
            xDataRow("OrderNo") = xTrim(headerDataRow("OrderNo"), False)
            xDataRow("InvNo") = xInvNo
            xDataRow("DueDate") = xPbsDate
            xDataRow("EnterBy") = xTrim(headerDataRow("EnterBy"), False)
            xDataRow("GLCode") = PurchasesAccno
            xDataRow("BillTo") = Accno
            xDataRow("SubTotal") = SubTot
            xDataRow("Freight") = sp
            xDataRow("SalesTax") = VatAmt
            xDataRow("Total") = CostPrice
            xDataRow("CsgnGI") = UCase(WHArea)
            xDataRow("CsgnList") = UCase(WHArea)
            xDataRow("CsgnFrom") = ""
            xDataRow("DelDocket") = DelDktGI
            xDataRow("Recall") = t_recall
            xDataRow("KitMfg") = KitMfg
            xDataRow("GITfr") = "0"
            xDataRow("BackOrders") = BkOrd
            xDataRow("DontUpdateSupplier") = "0"
            xDataRow("UpdateCurrentCost") = updateCurrentCost
           
            xDataRow("PBSUser") = xTrim(headerDataRow("userid"), False)
            xDataRow("NSCogs") = ""

            xDataRow("UpdatePrefSupp") = "0"
            xDataRow("BatchID") = batchID
            xDataRow("PbsDate") = xPbsDate
            xDataRow("Reference") = xTrim(headerDataRow("Reference"), False)
            xDataRow("DeletedRows") = ""
            xDataRow("PriorPeriodGI") = False


            ' Both tables are serialised by CreateDXFromDataTableWithOutRecCount and joined with
            ' "~~", header first, then lines.
            StkHead_DXStr = CreateDXFromDataTableWithOutRecCount(dtOrdLine)
            StkTrans_DXStr = CreateDXFromDataTableWithOutRecCount(dtStkTrans)

            sqlUpdate2 = StkHead_DXStr & "~~" & StkTrans_DXStr

            ' The log entry is written before the send, so it is recorded even if the post later
            ' fails.
            miscLogFile("GI_" & DBLocation, sessionKey)
            ' With no server IP, the transaction goes in-process through
            ' PeachOnlineServer.UpdateTransactionDXobj. Otherwise it is sent as an
            ' "updatetransactiondx" request to that server, and the reply's DataSetName becomes
            ' the result. The payload goes through fnWeb in both cases.
            If ServerIP = "" Then
                Dim args() As Object = {fnWeb(sqlUpdate2), "GI", DBLocation}
                Dim s As New PeachOnlineServer.PeachOnlineServer
                rv = s.UpdateTransactionDXobj(args)
            Else
                rv = GetServerData(ServerIP, "f=updatetransactiondx&ds=" & fnWeb(sqlUpdate2) & "&trntype=GI&lcn=" & DBLocation).DataSetName
            End If
        Catch ex As Exception
            ' Any exception, from a missing column to a failed call, is reported to the caller as
            ' text starting with "!", not thrown.
            updateGITransation = "!" & ex.Message

            Exit Function
        End Try


        Return rv

    End Function
#End Region


End Class
