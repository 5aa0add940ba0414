' Builds and submits supplier orders, searches suppliers by code or name, and turns an existing
' supplier order into a delivery docket. The search and docket functions first resolve the
' connection key through validateDBArray into a database location and an optional server IP. An
' empty server IP sends work to the local PeachOnlineServer or GetPBSData; otherwise the request
' is URL-encoded and sent through GetServerData or getWebDataCall. Failures travel as strings or
' dataset names starting with "!", which each function turns into an exception and then returns as
' "!" plus the message.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports PeachOnlineServer
Imports System.Data
Imports System.Data.SqlClient
Imports pbs
Imports pbsweb

Partial Class PeachAPI
    Inherits System.Web.UI.Page

#Region "SendPO"
    ''' <summary>
    ''' Builds a one-row order header table and one stock line per product row, packs both into a DX
    ''' string and submits it as an "SO" transaction. It returns the server's reply or "!" plus the
    ''' error message.
    ''' </summary>
    Private Function updateSOTransation(DBLocation As String, ServerIP As String, infoDataRow As DataRow, _
                                     dtProducts As DataTable, drSupplier As DataRow, headerDataRow As DataRow, _
                                     WHArea As String) As String

        Dim returnStr As String = ""

        Try
            Dim taxRateG As Double = xVal(infoDataRow("TaxRateG"))
            ' Converts a percentage into a multiplier, e.g. TaxRateG 15 gives (100 + 15) / 100 =
            ' 1.15.
            Dim taxMultiplier As Double = (100.0 + xVal(taxRateG)) / 100

            Dim dtFinalPbsTrans As New DataTable
            Dim dtFinalStkTrans As New DataTable

            dtFinalPbsTrans = CreatePbstransDT_SO()
            dtFinalStkTrans = CreateStktransDT("SO")

            Dim totalNett As Double = 0
            Dim totalPrice As Double = 0
            Dim linePrice As Double = 0
            Dim lineQty As Double = 0
            Dim taxAmount As Double = 0
            ' Each product row becomes a numbered stock line. For example, OrderQty 3 at Price
            ' 12.50 gives a line Nett of 37.50, which is added to totalNett for the header.
            For p As Integer = 0 To dtProducts.Rows.Count - 1
                Dim drProducts As DataRow = dtProducts.Rows(p)
                lineQty = xVal(drProducts("OrderQty"))
                ' Despite its name, totalPrice holds the unit price of the current row.
                totalPrice = xVal(drProducts("Price"))
                linePrice = totalPrice * lineQty
                totalNett += linePrice

                Dim drStkTrans As DataRow = dtFinalStkTrans.NewRow()
                drStkTrans("UID") = 0
                drStkTrans("ID") = ""
                drStkTrans("Lne") = p + 1
                drStkTrans("SuppPart") = xTrim(drProducts("SuppPart"))
                drStkTrans("Part") = xTrim(drProducts("Part"))
                drStkTrans("Desc") = xTrim(drProducts("Descr"))
                drStkTrans("Ord") = lineQty
                ' The supplied quantity is set to the full ordered quantity.
                drStkTrans("Supp") = lineQty
                drStkTrans("Price") = totalPrice
                drStkTrans("Nett") = linePrice

                ' Lines carry no tax. Tax is worked out once on the order total further down.
                drStkTrans("SalesTax") = 0
                drStkTrans("Packslip") = ""
                drStkTrans("SOCOBkMark") = ""
                drStkTrans("Reference") = ""
                drStkTrans("StoredPart") = ""
                drStkTrans("IDLine") = ""

                dtFinalStkTrans.Rows.Add(drStkTrans)
            Next p

            Dim pbsdate As String = xTrim(infoDataRow("pbsdate"))

            Dim updateCurrentCost As Integer = 0
            If xTrue(infoDataRow("UpdateCurrentCost")) Then updateCurrentCost = 1

            Dim Imported As Integer = 0
            If xTrue(drSupplier("Import")) Then Imported = 1

            Dim KitMfg As Integer = 0
            If xTrue(drSupplier("KitMfg")) Then KitMfg = 1

            Dim asTotal As Double = 0
            Dim asFreight As Double = 0
            Dim asTax As Double = 0
            Dim asTaxG As Double = 0
            Dim asSubtotal As Double = 0

            Dim billTo As String = xTrim(headerDataRow("BillTo"))
            ' An empty BillTo falls back to the supplier code.
            If billTo = "" Then billTo = xTrim(headerDataRow("SuppCode"))

            Dim shipDate As String = xTrim(headerDataRow("ShipDate"))
            ' A blank or unparseable ship date is replaced by the system date. A valid one is
            ' reformatted as dd/MMM/yyyy.
            If Not IsDate(shipDate) Then
                shipDate = pbsdate
            Else
                shipDate = Format(CDate(shipDate), "dd/MMM/yyyy")
            End If

            asSubtotal = totalNett
            ' Tax is the grossed-up total minus the net, e.g. 100 * 1.15 - 100 = 15. Freight stays
            ' 0, so the total is 0 + 100 + 15 = 115.
            asTax = totalNett * taxMultiplier - totalNett
            asTotal = asFreight + asSubtotal + asTax

            ' Each amount is rounded to two decimals by formatting it to a string and converting
            ' it back to Double on assignment.
            asSubtotal = Format(asSubtotal, "#.#0")
            asTotal = Format(asTotal, "#.#0")
            asFreight = Format(asFreight, "#.#0")
            asTax = Format(asTax, "#.#0")

            ' With ordNumber fixed at 0, the header ID is sent as "SO0" and SupplierOrdNo as 0.
            Dim ordNumber As Integer = 0
            ' The batch ID is taken from the last ten digits of the current tick count, which
            ' always fits in a Long.
            Dim batchid As Long = CLng(Right(Now.Ticks.ToString(), 10))

            ' The header table from CreatePbstransDT_SO must already hold a row. If it is empty,
            ' the exception is caught below and returned with a "!" prefix.
            Dim drPbsTrans As DataRow = dtFinalPbsTrans.Rows(0)
            drPbsTrans("UID") = 0
            drPbsTrans("TransactionType") = "O"
            drPbsTrans("ID") = "SO" & ordNumber

            drPbsTrans("SuppCode") = UCase(headerDataRow("SuppCode"))

            drPbsTrans("Name") = xTrim(headerDataRow("Name"))
            drPbsTrans("Address1") = xTrim(headerDataRow("Address1"))
            drPbsTrans("Address2") = xTrim(headerDataRow("Address2"))
            drPbsTrans("Address3") = xTrim(headerDataRow("Address3"))

            drPbsTrans("Reference") = xTrim(headerDataRow("Reference"))
            drPbsTrans("Ship") = xTrim(headerDataRow("EnterBy"))
            drPbsTrans("ShipDate") = shipDate
            drPbsTrans("EnterBy") = xTrim(headerDataRow("EnterBy"))
            drPbsTrans("DelNme") = xTrim(headerDataRow("DelNme"))
            drPbsTrans("DelAd1") = xTrim(headerDataRow("DelAd1"))
            drPbsTrans("DelAd2") = xTrim(headerDataRow("DelAd2"))
            drPbsTrans("DelAd3") = xTrim(headerDataRow("DelAd3"))

            drPbsTrans("SubTotal") = asSubtotal
            drPbsTrans("SalesTax") = asTax
            drPbsTrans("Total") = asTotal
            drPbsTrans("Note") = xTrim(headerDataRow("Note"))
            drPbsTrans("Recall") = ""
            drPbsTrans("SupplierOrdNo") = ordNumber
            drPbsTrans("Imported") = Imported
            drPbsTrans("KitMfg") = KitMfg
            drPbsTrans("UpdateCurrentCost") = updateCurrentCost

            drPbsTrans("PbsUser") = "PeachAPI"
            drPbsTrans("AuthCode") = ""
            drPbsTrans("CsgnList") = UCase(WHArea)
            drPbsTrans("CsgnFrom") = ""
            drPbsTrans("ConsolidateOrders") = 0
            drPbsTrans("ReplaceToDate") = 0
            drPbsTrans("DeletedRows") = ""

            drPbsTrans("BatchID") = batchid
            drPbsTrans("PbsDate") = pbsdate
            drPbsTrans("BillTo") = billTo
            drPbsTrans("Status") = "API"
            drPbsTrans("LastRODate") = ""
            drPbsTrans("LastROInvoice") = ""

            ' Both tables are serialized without record counts and joined with "~~", header first,
            ' then lines. The update call receives them in that order.
            Dim dxPbsTrans As String = CreateDXFromDataTableWithOutRecCount(dtFinalPbsTrans)
            Dim dxStkTrans As String = CreateDXFromDataTableWithOutRecCount(dtFinalStkTrans)
            Dim updateDS As String = dxPbsTrans & "~~" & dxStkTrans
            miscLogFile("PO_" & DBLocation, sessionKey)
            ' No server IP means the update runs in process. The parameter array has four slots (0
            ' to 3), and only the first three are filled.
            If ServerIP = "" Then
                Dim myParams(3) As Object
                myParams(0) = fnWeb(updateDS)
                myParams(1) = "SO"
                myParams(2) = DBLocation
                Dim PeachSrv As New PeachOnlineServer.PeachOnlineServer
                returnStr = PeachSrv.UpdateTransactionDXobj(myParams)
            Else
                Dim rtnQuery As String = "f=updatetransactiondx&ds=" & fnWeb(updateDS) & "&trntype=SO&lcn=" & DBLocation
                ' Remotely, the outcome is reported through the returned DataSet's name.
                returnStr = GetServerData(ServerIP, rtnQuery).DataSetName
            End If
        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return returnStr
    End Function
#End Region

#Region "Supplier Data"


    ''' <summary>
    ''' Runs two supplier queries and merges them: first suppliers whose code starts with the search
    ''' text, then suppliers whose name contains it. The result is returned as JSON, or as "!" plus
    ''' a message.
    ''' </summary>
    Private Function GetSupplierSearch(ByVal connKey As String, searchSupp As String, sqlWhere As String) As String
        Dim returnStr As String = ""
        Dim S As New connectionProfile
        S = validateDBArray(connKey, False)
        ' A profile error message starting with "!" stops the search before any query runs.
        If Mid$(S.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"
        Dim DBLcn As String = S.DBLcn
        Dim ServerIP As String = S.ServerIP
        Dim jsonString As String = ""

        Try
            ' An empty search string is rejected, since the patterns would then match every
            ' supplier.
            If searchSupp = "" Then Throw New Exception("Need Search String")

            Dim tablename As String = "pbs.mdb"
            Dim DBdataUN As String = ""
            Dim DBdataPW As String = ""
            ' Only the remote path sends the 100-record cap, through sMaxRecs. Local calls pass 0
            ' to GetPBSData.
            Dim maxRecs As Integer = 100
            Dim sMaxRecs As String = CStr(100)
            Dim typeData As Boolean = True
            Dim dxData As String
            Dim sql As String
            Dim sqlTxt As String
            ' Single quotes are doubled so the text can sit inside the quoted LIKE patterns, which
            ' use "*" as the wildcard.
            Dim safeSupp As String = Replace(searchSupp, "'", "''")

            sqlTxt = "select uid, suppcode, billto, name, phone, fax, address1, address2, address3, pcode, contact1, hidden "
            Dim dsGoodsIn As New DataSet
            sql = sqlTxt
            sql &= " from supplier where suppcode like '" & safeSupp & "*' "
            ' A non-blank sqlWhere is appended to both queries as an extra AND condition.
            If Trim(sqlWhere) > "" Then
                sql &= " AND " & sqlWhere
            End If
            sql &= " ORDER BY SUPPCODE"

            If ServerIP = "" Then
                dsGoodsIn = GetPBSData(sql, "supplier", DBLcn, "PBS.mdb", 0, False, "", "", False, "")
            Else
                dxData = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLcn & "&db=" & tablename & "&maxrecs=" & sMaxRecs & "&typeData=" & CStr(typeData)
                dsGoodsIn = GetServerData(ServerIP, dxData)
            End If
            If Mid$(dsGoodsIn.DataSetName, 1, 1) = "!" Then Throw New Exception(dsGoodsIn.DataSetName)
            Dim dsGoodsIn1 As New DataSet
            ' The "Not like" clause leaves out suppliers already found by code, so the merge adds
            ' no row twice.
            sql = sqlTxt & " from supplier where  (name like '*" & safeSupp & "*' and suppCode Not like '" & safeSupp & "*') "
            If Trim(sqlWhere) > "" Then
                sql &= " AND " & sqlWhere
            End If
            sql &= " ORDER BY SUPPCODE"
            If ServerIP = "" Then
                dsGoodsIn1 = GetPBSData(sql, "supplier", DBLcn, "PBS.mdb", 0, False, "", "", False, "")
            Else
                dxData = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLcn & "&db=" & tablename & "&maxrecs=" & sMaxRecs & "&typeData=" & CStr(typeData)
                dsGoodsIn1 = GetServerData(ServerIP, dxData)
            End If
            If Mid$(dsGoodsIn1.DataSetName, 1, 1) = "!" Then Throw New Exception(dsGoodsIn1.DataSetName)

            ' The name matches are appended after the code matches, and each set is sorted by
            ' SUPPCODE.
            dsGoodsIn.Tables(0).Merge(dsGoodsIn1.Tables(0))

            jsonString = convertDatatableToJSON(dsGoodsIn.Tables(0))

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return jsonString
    End Function
#End Region

#Region "Create DelDkt from Suppord"
    ''' <summary>
    ''' Creates a delivery docket in Peach (no movement of stock)
    ''' </summary>
    Private Function createDelDktFromSuppOrd(ByVal connKey As String, transID As String, Optional holdLocation As String = "") As String
        ' Reads an existing supplier order and its supplier settings, then loads the order's stock
        ' lines and passes everything to updateGITransation flagged as a delivery docket. The
        ' reply comes back prefixed "DELDKT: ", or as "!" plus the message on failure.
        Dim updateStr As String = ""

        Dim S As New connectionProfile
        S = validateDBArray(connKey, False)
        If Mid$(S.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"
        Dim DBLcn As String = S.DBLcn
        Dim ServerIP As String = S.ServerIP
        Dim WHArea As String = ""

        Try
            If transID = "" Then Throw New Exception("Need search ID")
            ' The ID must begin with "SO" in any letter case, e.g. "so123" passes and "PO123" does
            ' not.
            If InStr(UCase(transID), "SO") <> 1 Then Throw New Exception("Need Supplier Order ID")

            Dim sql As String
            ' Joins the order header (pbo.pbstrans) to its supplier (pbs.supplier) by supplier
            ' code, so import, kit and GST flags come back with the order.
            sql = "Select p.uid, p.suppcode, p.name, p.billto, p.address1, p.address2, p.address3, p.area, p.freight, "
            sql &= "p.orderno, p.reference,p.EnterBy, p.userid, s.import, s.kitmfg, s.bkord, s.GSTEligible,s.glcode "
            sql &= "from pbo.pbstrans as p inner join pbs.supplier as s on p.suppcode = s.suppcode "
            sql &= "where p.ID = '" & Replace(transID, "'", "''") & "'"

            Dim dsPurchaseOrderDetails As New DataSet
            If ServerIP = "" Then
                dsPurchaseOrderDetails = GetPBSData(sql, "Supplier", DBLcn, "PBS.mdb", 0, False, "", "", False, "")
            Else
                Dim tablename As String = "pbs.mdb"
                ' Remote reads send maxrecs 0.
                Dim sMaxRecs As String = "0"
                Dim typeData As Boolean = True
                Dim dxData As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLcn & "&db=" & tablename & "&maxrecs=" & sMaxRecs & "&typeData=" & CStr(typeData)
                dsPurchaseOrderDetails = GetServerData(ServerIP, dxData)
            End If

            'Check Have Transaction Data
            If dsPurchaseOrderDetails.Tables(0).Rows.Count = 0 Then Throw New Exception("SuppCode or TransID not valid")

            ' dtStkTrans is the same table as the query result, so the two new columns also appear
            ' on drSupplier, which is that table's first row.
            Dim dtStkTrans As New DataTable
            dtStkTrans = dsPurchaseOrderDetails.Tables(0)
            dtStkTrans.Columns.Add("InvNo")
            dtStkTrans.Columns.Add("isDelDkt")
            Dim drSupplier As DataRow = dsPurchaseOrderDetails.Tables(0).Rows(0)
            If xTrim(drSupplier("BillTo")) = "" Then drSupplier("BillTo") = xTrim(drSupplier("SuppCode"))
            ' The "DEL DKT" invoice number and isDelDkt flag mark the transaction as a docket for
            ' updateGITransation.
            drSupplier("InvNo") = "DEL DKT"
            drSupplier("isDelDkt") = True

            'Get Info section data
            Dim drInfoSettings As DataRow = getInfoFields(DBLcn, ServerIP)
            ' Info settings supply the consignment and location-sync switches and the system date
            ' used below.
            If IsNothing(drInfoSettings) Then Throw New Exception("Cannot get info settings")

            ' The order's area is used as the warehouse area only when consignment (CsgnYN) is
            ' enabled. Otherwise an empty area is validated.
            If fnTrue(drInfoSettings("CsgnYN")) Then
                WHArea = xTrim(drSupplier("Area"))
            End If
            WHArea = Trim(WHArea)
            If Not validateCsgnArea(DBLcn, ServerIP, WHArea) Then Throw New Exception("!Invalid WHArea")
            Dim areaDetailsYN As Boolean = False
            ' Area-level detail is requested only when a warehouse area is set.
            If WHArea > "" Then areaDetailsYN = True

            Dim dxStktrans As String = ""
            If ServerIP = "" Then
                dxStktrans = GetStktransProductDX(transID, WHArea, DBLcn, areaDetailsYN)
            Else
                'Get the data string to send
                Dim urlData As String = "f=getstktransproductdx&srchID=" & transID & "&WHArea=" & WHArea & "&DBLocation=" & DBLcn & "&AreaDetailsYN=" & CStr(areaDetailsYN)
                ' The remote call returns the DX text directly rather than a DataSet.
                dxStktrans = getWebDataCall(ServerIP, urlData)
            End If
            ' A "!" reply is an error from the lookup. An empty reply means the order ID matched
            ' nothing.
            If Mid$(dxStktrans, 1, 1) = "!" Then Throw New Exception(dxStktrans)
            If dxStktrans = "" Then Throw New Exception(transID & " not found")
            Dim dtStkTransNew As New DataTable
            dtStkTransNew = CreateDataTableFromDX(dxStktrans)
            If dtStkTransNew.Rows.Count = 0 Then Throw New Exception("No Parts found on this order")
            ' HoldLcn is always added, but it is filled with holdLocation only when
            ' SyncLocationQty is on. Otherwise it stays empty.
            dtStkTransNew.Columns.Add("HoldLcn")
            If fnTrue(drInfoSettings("SyncLocationQty")) Then
                For x As Integer = 0 To dtStkTransNew.Rows.Count - 1
                    dtStkTransNew.Rows(x)("HoldLcn") = holdLocation
                Next
            End If
            ' The system date is passed through checkPBSDate and written back into the settings
            ' row, so updateGITransation reads the checked value.
            Dim pbsdate As String = CStr(drInfoSettings("PbsDate"))
            pbsdate = checkPBSDate(DBLcn, ServerIP, pbsdate)
            drInfoSettings("PbsDate") = pbsdate

            ' updateGITransation receives the settings, stock lines, supplier row and area. An
            ' answer starting with "!" is treated as a failure.
            updateStr = updateGITransation(DBLcn, ServerIP, drInfoSettings, dtStkTransNew, drSupplier, WHArea)
            If Mid$(updateStr, 1, 1) = "!" Then Throw New Exception(updateStr)

            ' On success the reply is prefixed "DELDKT: " so callers can tell it apart from other
            ' results.
            Dim msg As String = "DELDKT: " & updateStr
            Return msg
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function
#End Region

End Class
