Option Compare Text

Imports System.Data.OleDb
Imports System.Text
Imports System.Web.UI.WebControls
Imports Microsoft.Reporting.WebForms
Imports System.Data.SqlClient

Imports System.Web.Script.Serialization

Partial Public Class PeachReportService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads the product filter and field mapping from the decoded parameters and selects matching
    ''' products. It nets stock against customer orders, swaps in alternate supplier codes, and
    ''' keeps only SKUs the store already has. It then builds one JSON item per product and posts
    ''' UpdateItem in batches of 100. It returns "Success~" plus the number of items the store
    ''' reported, a plain message when nothing matched, or "!" plus the error text.
    ''' </summary>
    Private Function updateNetoProducts(ByVal params As String) As String

        Dim log As New List(Of String)
        ' One stopwatch times every phase; after each phase its seconds are added to log, and the
        ' watch is reset and restarted.
        Dim sw As New Stopwatch()

        Dim resp As String = ""

        Dim valList As String
        ' The result must hold at least seven "~"-separated values. This runs before the Try, so
        ' too few values raise an index error to the caller instead of a "!" message.
        valList = GenRpt.alphaX(params)

        Dim vals() As String = valList.Split("~")

        ' Positions are fixed: server, store URL, API key, optional remote PBS address, licence
        ' value, mapping data, filter data.
        Dim svr As String = vals(0)
        Dim netoURL As String = vals(1)
        Dim netoKey As String = vals(2)
        Dim PBSLocalIP As String = vals(3)
        Dim pLCN As String = vals(4)
        Dim netoDX As String = vals(5)
        Dim filtersDX As String = vals(6)

        ' Filled later with the store's primary warehouse reference, or the first warehouse's when
        ' none is primary; a plain "StockOnHand" mapping resolves to it.
        Dim warehouseRef As String = ""

        Dim netoMap As New DataTable
        Dim prodFilters As New DataTable

        Dim altSuppCode As String = ""

        ' Uppercased value that, when it equals a prodalt.Active value, marks that product's
        ' warehouse stock as not to be sent.
        Dim dontUpdateKey As String = ""
        ' Strings read from the userlist table and passed to cleanNetoValue for every plain mapped
        ' field.
        Dim excludeChars As New List(Of String)

        Dim checkExclList As Boolean = False

        ' Bounds parsed from the filter's UIDRange as "from_to".
        Dim frUid As String = ""
        Dim toUid As String = ""

        ' Both tables arrive with "^" in place of "~", because "~" already separates the outer
        ' parameters; the swap is undone before parsing.
        netoMap = NetObj.CreateDataTableFromDX(netoDX.Replace("^", "~"))
        prodFilters = NetObj.CreateDataTableFromDX(filtersDX.Replace("^", "~"))
        ' Holds the branch area taken from an "InStkQty (Area)" mapping, so the later mapping loop
        ' can tell branch stock from consolidated stock.
        netoMap.Columns.Add("CsgnArea")

        Try
            ' Only the first filter row is used; any further rows are ignored.
            If prodFilters.Rows.Count = 0 Then Throw New Exception("No Product Filters found")
            Dim aRow As DataRow = prodFilters.Rows(0)

            ' Each non-empty filter value becomes one equality test, with single quotes doubled.
            ' The tests are joined with " and ", so all of them must match.
            Dim wc As New List(Of String)
            'Build Search
            If xTrim(aRow("GrpCode")) > "" Then wc.Add("product.GrpCode = '" & xTrim(aRow("GrpCode")).Replace("'", "''") & "'")
            If xTrim(aRow("SubGroup")) > "" Then wc.Add("product.SubGroup = '" & xTrim(aRow("SubGroup")).Replace("'", "''") & "'")
            If xTrim(aRow("PrefSupp")) > "" Then wc.Add("product.PrefSupp = '" & xTrim(aRow("PrefSupp")).Replace("'", "''") & "'")
            If xTrim(aRow("PrefSupp2")) > "" Then wc.Add("product.PrefSupp2 = '" & xTrim(aRow("PrefSupp2")).Replace("'", "''") & "'")
            If xTrim(aRow("Brand")) > "" Then wc.Add("product.Brand = '" & xTrim(aRow("Brand")).Replace("'", "''") & "'")
            If xTrim(aRow("Category")) > "" Then wc.Add("product.Category = '" & xTrim(aRow("Category")).Replace("'", "''") & "'")
            ' The flag filters only add a condition when true; a false or empty flag means no
            ' filter, not "= false".
            If xTrue(xTrim(aRow("Active"))) Then wc.Add("product.Active = true")
            If xTrue(xTrim(aRow("PriceList"))) Then wc.Add("product.PriceList = true")
            If xTrim(aRow("CodeField")) > "" Then wc.Add("product.CodeField = '" & xTrim(aRow("CodeField")).Replace("'", "''") & "'")

            ' For example "100_250" gives uid > 100 and <= 250, and "100_" gives uid > 100. The
            ' lower bound is exclusive, a value without "_" adds no condition, and Val turns a
            ' non-numeric bound into 0.
            If xTrim(aRow("UIDRange")) > "" Then
                Dim uidRng As String = UCase(xTrim(aRow("UIDRange")))
                If InStr(uidRng, "_") > 0 Then
                    frUid = Trim(uidRng.Split("_")(0))
                    toUid = Trim(uidRng.Split("_")(1))
                    If toUid = "" Then
                        wc.Add("product.uid >" & Val(frUid))
                    Else
                        wc.Add("(product.uid >" & Val(frUid) & " and product.uid <=" & Val(toUid) & ")")
                    End If
                End If
            End If


            If xTrim(aRow("AltSuppCode")) > "" Then altSuppCode = xTrim(aRow("AltSuppCode"))

            If xTrim(aRow("DontUpdateStockFlag")) > "" Then dontUpdateKey = UCase(xTrim(aRow("DontUpdateStockFlag")))

            ' The exclude list is read only when this flag is set.
            If xTrim(aRow("CheckExclList")) > "" Then checkExclList = NetObj.fnTrue(xTrim(aRow("CheckExclList")))

            Dim csgnArray As New List(Of String)

            'Build a comma delimited list based on the mapping table
            Dim sFlds As New List(Of String)
            ' Part is always the first column because it becomes the primary key used by every
            ' later Rows.Find.
            sFlds.Add("Product.Part")
            For k As Integer = 0 To netoMap.Rows.Count - 1
                Dim lRow As DataRow = netoMap.Rows(k)

                Dim lPbsFld As String = xTrim(lRow("pbsfld"))
                ' A mapping such as "InStkQty (North)" yields the area "North". Plain "InStkQty"
                ' has no space and leaves CsgnArea empty. "Consolidated" is recorded on the row
                ' but not queried as a branch.
                If InStr(lPbsFld, "InStkQty", CompareMethod.Text) > 0 Then
                    If InStr(lPbsFld, " ") > 0 Then
                        Dim csgnArea As String = lPbsFld.Replace("InStkQty (", "").Replace(")", "")
                        lRow("CsgnArea") = csgnArea
                        If UCase(csgnArea) <> "CONSOLIDATED" Then
                            If Not csgnArray.Contains(csgnArea) Then
                                csgnArray.Add(csgnArea)
                            End If
                        End If
                    End If
                    ' The mapping row is rewritten to the bare column name, so the product query
                    ' and the later mapping loop both read the product-level InStkQty.
                    lPbsFld = "InStkQty"
                    lRow("pbsfld") = "InStkQty"
                    ' CustOrdQty is fetched whenever stock is mapped, so stock can be netted
                    ' against customer orders.
                    If Not sFlds.Contains("product.CustOrdQty") Then sFlds.Add("product.CustOrdQty")
                End If
                If lPbsFld > "" Then
                    ' Mapped names are joined straight into the select list, so a name with
                    ' anything but letters, digits or "_" stops the whole run.
                    If Not isPlainNetoFieldName(lPbsFld) Then Throw New Exception("Invalid field name in mapping")
                    If Not sFlds.Contains("product." & lPbsFld) Then sFlds.Add("product." & lPbsFld)
                End If
            Next

            Dim wcTxt As String = String.Join(" and ", wc)
            Dim sFldTxt As String = String.Join(",", sFlds)

            Dim sqlTxt As String
            sqlTxt = "Select " & sFldTxt & " from product"

            If wcTxt > "" Then sqlTxt = sqlTxt & " where " & wcTxt

            ' Returns, for each filtered product, its part number, the alternate supplier's part
            ' and that link's Active value.
            Dim alSqlTxt As String = ""
            If altSuppCode > "" Then
                alSqlTxt = "Select prodalt.SuppProd, prodalt.SuppPart, prodalt.Active from product inner join prodalt "
                alSqlTxt &= " on product.part = prodalt.suppprod "
                alSqlTxt = alSqlTxt & " where prodalt.suppcode = '" & altSuppCode.Replace("'", "''") & "' "
                If wcTxt > "" Then alSqlTxt = alSqlTxt & " and " & wcTxt & " "
            End If

            sw.Start()

            'Get the PBS Data
            Dim prodData As New DataTable
            ' With no remote address the query runs through GetPBSData; otherwise it is sent to
            ' that server as a request string with the same settings.
            If PBSLocalIP = "" Then
                prodData = NetObj.GetPBSData(sqlTxt, "Product", pLCN, "", 0, False, "", "", False, "").Tables(0)
            Else
                Dim azSql As String = "f=getpbsdatadx&sql=" & sqlTxt & "&lcn=" & pLCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                prodData = NetObj.GetServerData(PBSLocalIP, azSql).Tables(0)

            End If

            'SUBTRACT CustOrdQty from InStkQty
            If prodData.Columns.Contains("InStkQty") And prodData.Columns.Contains("CustOrdQty") Then
                ' Net stock is on hand minus customer orders, floored at zero. For example, 5 on
                ' hand with 8 ordered gives 0, and 12 with 3 ordered gives 9.
                For i As Integer = 0 To prodData.Rows.Count - 1
                    prodData.Rows(i)("InStkQty") = xVal(prodData.Rows(i)("InStkQty")) - xVal(prodData.Rows(i)("CustOrdQty"))
                    If xVal(prodData.Rows(i)("InStkQty")) < 0 Then prodData.Rows(i)("InStkQty") = 0
                Next
            End If

            ' This stays empty except on rows matched to an alternate supplier entry below.
            prodData.Columns.Add("DontUpdateStock", GetType(Boolean))

            'Get exclude chars on Neto
            If checkExclList Then
                Dim listExcludeTable As New DataTable
                ' Only the first matching row is read; its value is split on commas into the
                ' exclude list.
                Dim listSql As String = "select value from userlist where field = 'neto_excludechars'"
                If PBSLocalIP = "" Then
                    listExcludeTable = NetObj.GetPBSData(listSql, "UserList", pLCN, "", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim azSql As String = "f=getpbsdatadx&sql=" & listSql & "&lcn=" & pLCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    listExcludeTable = NetObj.GetServerData(PBSLocalIP, azSql).Tables(0)
                End If

                If listExcludeTable.Rows.Count > 0 Then

                    Dim aStrArr() As String = xTrim(listExcludeTable.Rows(0)("value")).Split(",")
                    If aStrArr.Length > 0 Then excludeChars.AddRange(aStrArr)
                End If
            End If

            ' The same one-element key array is reused for the branch stock tables further down.
            Dim keyCol(0) As DataColumn

            Try
                'Setup Primary Key on Part
                keyCol(0) = prodData.Columns("Part")
                ' A duplicate Part becomes a readable error; any other exception raised here is
                ' swallowed.
                prodData.PrimaryKey = keyCol
            Catch ex As Exception
                Dim eMsgP As String = LCase(ex.Message.ToString)
                If InStr(eMsgP, "contain duplicate") > 0 Then
                    Throw New Exception("Duplicate Product Numbers found")
                End If
            End Try

            ' For matched products the store SKU becomes the supplier's part. The original number
            ' is kept in OrgPart because branch stock rows are keyed by it.
            If altSuppCode > "" Then

                'Get the PBS Data
                Dim altProdData As New DataTable
                If PBSLocalIP = "" Then
                    altProdData = NetObj.GetPBSData(alSqlTxt, "ProdAlt", pLCN, "", 0, False, "", "", False, "").Tables(0)
                Else
                    Dim azSql As String = "f=getpbsdatadx&sql=" & alSqlTxt & "&lcn=" & pLCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                    altProdData = NetObj.GetServerData(PBSLocalIP, azSql).Tables(0)
                End If

                prodData.Columns.Add("SuppPart", GetType(String))
                prodData.Columns.Add("OrgPart", GetType(String))

                Dim sKey(0) As Object

                For i As Integer = 0 To altProdData.Rows.Count - 1
                    sKey(0) = xTrim(altProdData.Rows(i)("SuppProd"))

                    ' Alternate rows whose product is not in the filtered set are skipped.
                    Dim pRow As DataRow = prodData.Rows.Find(sKey)
                    If Not pRow Is Nothing Then
                        pRow("OrgPart") = pRow("Part")
                        pRow("SuppPart") = xTrim(altProdData.Rows(i)("SuppPart"))

                        'TO HANDLE DONTUPDATESTOCK
                        pRow("DontUpdateStock") = False
                        ' For example, with the flag "N", a prodalt.Active of "n" sets
                        ' DontUpdateStock, since both sides are uppercased.
                        If dontUpdateKey > "" Then
                            If UCase(xTrim(altProdData.Rows(i)("Active"))) = dontUpdateKey Then pRow("DontUpdateStock") = True
                        End If

                        ' Changing Part also changes the key value, so the later SKU match finds
                        ' this row by its supplier part.
                        pRow("Part") = xTrim(altProdData.Rows(i)("SuppPart"))

                    End If
                Next
            End If
            sw.Stop()
            log.Add("Get PBS Products: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            Dim itemCount As Integer = prodData.Rows.Count
            ' Returning here skips the store entirely when the filters select nothing.
            If itemCount = 0 Then
                Return "0 Products found with selected filters..."
            End If


            Dim partsList As New List(Of String)
            Dim tPart As String = ""

            For r As Integer = 0 To prodData.Rows.Count - 1
                tPart = ""
                ' Blank parts are left out; each part is wrapped in single quotes, which become
                ' double quotes once the JSON is built.
                If xTrim(prodData.Rows(r)("Part")) > "" Then tPart = "'" & xTrim(prodData.Rows(r)("Part")) & "'"
                If tPart > "" Then partsList.Add(tPart)

            Next

            Dim partFilter As String = String.Join(",", partsList)

            partFilter = partFilter.Replace(vbCrLf, "")

            'build the neto request
            Dim searchParams As New StringBuilder("")

            searchParams = New StringBuilder("")
            searchParams.Append("{")
            searchParams.Append("'Filter': {")
            searchParams.Append("'SKU': [")
            searchParams.Append(partFilter)
            searchParams.Append("],")
            searchParams.Append("'OutputSelector':['SKU']")
            searchParams.Append("}")
            searchParams.Append("}")

            Dim netoAction As String = "GetItem"
            ' Every single quote in the built text becomes a double quote, so the request is
            ' written with single quotes for readability.
            Dim jSON As String = searchParams.ToString.Replace("'", Chr(34))

            ' GetItem with only SKU in the output returns the subset of these parts that exist in
            ' the store.
            resp = postNetoWebClientCall(netoURL, netoAction, netoKey, jSON)

            Dim netoData As New DataTable

            sw.Stop()
            log.Add("Get Neto Products: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            ' Three failure texts in the response are turned into exceptions before any parsing.
            If InStr(resp, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                Dim eMsg As String = translateNetoErrorMessage(resp, "Error Getting list of SKUs from NETO")
                Throw New Exception(eMsg)
            End If

            If InStr(resp, "Invalid API Key", CompareMethod.Text) > 0 Then
                Throw New Exception("Invalid API Key")
            End If

            If InStr(resp, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                Throw New Exception("The remote name could not be resolved")
            End If

            netoData = createDataTableFromJSON(resp)

            ' The response must hold rows and a SKU column; otherwise nothing can be matched and
            ' the count of local products is reported.
            If netoData.Rows.Count = 0 Or Not netoData.Columns.Contains("SKU") Then
                Return "0 of " & itemCount & " Products found on NETO..."
            End If

            sw.Stop()
            log.Add("Convert Neto JSON: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            ' A result beginning with "!" is an error. It is only stored as the table name, which
            ' leaves warehouseRef empty.
            Dim wareParams As String = getNetoWareHouses("~" & netoURL & "~" & netoKey)
            If Mid(wareParams, 1, 1) = "!" Then
                wareHouseData.TableName = wareParams
            Else
                wareHouseData = NetObj.CreateDataTableFromDX(wareParams.Replace("^", "~"))
                For i As Integer = 0 To wareHouseData.Rows.Count - 1
                    If xTrue(wareHouseData.Rows(i)("IsPrimary")) Then
                        warehouseRef = xTrim(wareHouseData.Rows(i)("WarehouseReference"))
                        Exit For
                    End If
                Next

                If warehouseRef = "" Then
                    If wareHouseData.Rows.Count > 0 Then
                        warehouseRef = xTrim(wareHouseData.Rows(0)("WarehouseReference"))
                    End If
                End If
            End If

            Dim csgnStockData As New DataSet
            ' Only named branch areas are fetched, each with its own query limited by the same
            ' product filters.
            If csgnArray.Count > 0 Then


                Dim tCsgnArea As String = ""
                Dim csgnSql As String = ""

                Dim csAll As New List(Of DataTable)
                Dim csStock As New DataTable

                'Read through the Area Array
                For k As Integer = 0 To csgnArray.Count - 1
                    tCsgnArea = csgnArray(k)
                    csgnSql = "Select product.part, pc.instkqty, pc.custordqty from product inner join prodcsgn as pc on product.part = pc.part "
                    csgnSql = csgnSql & " where pc.area = '" & tCsgnArea.Replace("'", "''") & "' "
                    If wcTxt > "" Then csgnSql = csgnSql & " and (" & wcTxt & ") "

                    'Loop through and balance out the prodcsgn records that have null in instk qty
                    'NETO doesn't like empty fields to flick them to zero before setting the number

                    If PBSLocalIP = "" Then
                        csStock = NetObj.GetPBSData(csgnSql, "Product", pLCN, "", 0, False, "", "", False, "").Tables(0)
                    Else
                        Dim azSql As String = "f=getpbsdatadx&sql=" & csgnSql & "&lcn=" & pLCN & "&db=pbs.mdb&maxrec=0&typData=true&serverIP=&pagefield=&ownerlock=false"
                        csStock = NetObj.GetServerData(PBSLocalIP, azSql).Tables(0)
                    End If

                    'WORK OUT BALANCE

                    For i As Integer = 0 To csStock.Rows.Count - 1
                        ' Branch stock is netted and floored the same way as product stock, so an
                        ' empty quantity also ends up as a number.
                        csStock.Rows(i)("InStkQty") = xVal(csStock.Rows(i)("InStkQty")) - xVal(csStock.Rows(i)("CustOrdQty"))
                        If xVal(csStock.Rows(i)("InStkQty")) < 0 Then csStock.Rows(i)("InStkQty") = 0
                    Next

                    ' Naming the table after its area lets the mapping loop find it with
                    ' Tables.Contains(csgnArea).
                    csStock.TableName = tCsgnArea
                    Try
                        keyCol(0) = csStock.Columns("Part")
                        csStock.PrimaryKey = keyCol
                    Catch ex As Exception
                        Dim eMsgP As String = LCase(ex.Message.ToString)
                        If InStr(eMsgP, "contain duplicate") > 0 Then
                            Throw New Exception("Duplicate Product Numbers found in Branch: " & tCsgnArea)
                        End If
                    End Try

                    ' A copy is added because the fetched table already belongs to the DataSet it
                    ' came from, and a DataTable can belong to only one DataSet.
                    csgnStockData.Tables.Add(csStock.Copy)

                Next
            End If


            'Add the valid SKU records to the table
            prodData.Columns.Add("valid", GetType(Boolean))

            ' Only rows whose Part matches a SKU returned by the store are marked Valid; all
            ' others are never sent.
            Dim fKey(0) As Object

            'Read through results of neto valid records and match the part numbers to the lookup table
            For i As Integer = 0 To netoData.Rows.Count - 1
                Dim netoDataRow As DataRow = netoData.Rows(i)

                fKey(0) = xTrim(netoDataRow("SKU"))
                Dim pRow As DataRow = prodData.Rows.Find(fKey)
                If Not pRow Is Nothing Then
                    pRow("Valid") = True
                End If
            Next

            'UNABLE TO WORK OUT A WAY TO DETERMINE CONSOLIDATED STOCK BY WAREHOUSE
            'NETO HAVE TOLD US IT'S ALL OR NOTHING. SO NOW MUST CHOOSE THE PRIMARY WAREHOUSE

            Dim dataList As New List(Of String)
            ' Each entry is one finished JSON object for a single product, ready for batching.
            Dim itemList As New List(Of String)

            Dim totalStock As String = ""

            sw.Stop()
            log.Add("Scan Valid Products: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()


            ' Warehouse quantities and price groups are gathered per product and added after the
            ' plain fields.
            For i As Integer = 0 To prodData.Rows.Count - 1
                Dim dRow As DataRow = prodData.Rows(i)

                Dim whQty As New List(Of String)
                Dim whPriceGroups As New List(Of String)
                Dim priceGroups As New List(Of String)

                If xTrue(dRow("Valid")) Then

                    dataList.Clear()

                    'Start with opening
                    dataList.Add("{")

                    'Add reqd Fields        
                    dataList.Add("'SKU': '" & xTrim(dRow("Part")) & "',")

                    For nr As Integer = 0 To netoMap.Rows.Count - 1
                        Dim netoMapRow As DataRow = netoMap.Rows(nr)
                        Dim pbsField As String = xTrim(netoMapRow("PbsFld"))
                        Dim netoField As String = xTrim(netoMapRow("NetoFld"))
                        Dim csgnArea As String = xTrim(netoMapRow("csgnArea"))
                        ' NetoType picks the conversion below: 1 boolean, 4 or 5 numeric, 8
                        ' date-time.
                        Dim netoFldType As String = xVal(netoMapRow("NetoType"))

                        Dim updWhQty As Boolean = False
                        Dim updPriceGrp As Boolean = False
                        Dim priceGrp As String = ""

                        'Does the field need special attention
                        If UCase(Mid(pbsField, 1, 8)) = "INSTKQTY" Then

                            'Use the PBS figure
                            If csgnArea = "" Or csgnArea = "Consolidated" Then
                                totalStock = xVal(dRow("InStkQty"))
                                updWhQty = True
                            Else
                                Dim dKey(0) As Object
                                If csgnStockData.Tables.Contains(csgnArea) Then

                                    ' Branch tables are keyed by the original part number, so
                                    ' OrgPart is used when an alternate supplier code replaced
                                    ' Part.
                                    tPart = xTrim(dRow("Part"))
                                    If altSuppCode > "" Then
                                        If xTrim(dRow("OrgPart")) > "" Then tPart = xTrim(dRow("OrgPart"))
                                    End If

                                    dKey(0) = tPart

                                    Dim sRow As DataRow = csgnStockData.Tables(csgnArea).Rows.Find(dKey)
                                    If Not sRow Is Nothing Then
                                        totalStock = xVal(sRow("InStkQty"))
                                        updWhQty = True
                                    End If
                                End If
                            End If

                            ' A store field "StockOnHand (Main)" yields the warehouse "MAIN".
                            ' Plain "StockOnHand" uppercases to "STOCKONHAND" and is replaced by
                            ' the primary warehouse reference before fnNetoWrhRef is applied.
                            If InStr(netoField, "StockOnHand", CompareMethod.Text) > 0 Then

                                priceGrp = UCase(netoField.Replace("StockOnHand (", "").Replace(")", ""))

                                If priceGrp = "STOCKONHAND" And Mid(wareParams, 1, 1) = "!" Then Throw New Exception(wareParams)
                                If priceGrp = "STOCKONHAND" Then priceGrp = warehouseRef
                                priceGrp = fnNetoWrhRef(priceGrp)
                                updPriceGrp = True

                            End If
                        End If

                        ' A warehouse quantity entry is added only when the row is not flagged
                        ' DontUpdateStock; entries after the first are preceded by a comma.
                        If updPriceGrp Then

                            If priceGrp > "" And updWhQty And Not xTrue(dRow("DontUpdateStock")) Then
                                If whQty.Count > 0 Then whQty.Add(",")
                                whQty.Add("{'WarehouseID': '" & priceGrp & "',")
                                whQty.Add("'Quantity': '" & totalStock & "',")
                                whQty.Add("'Action': 'set'}")
                            End If


                        ElseIf pbsField > "" Then
                            ' Non-stock fields are trimmed, cleaned with the exclude list, then
                            ' converted by NetoType. Dates are sent as "yyyy-MM-dd HH:mm:ss", and
                            ' anything IsDate rejects is sent as it is.
                            If Not updWhQty Then
                                totalStock = xTrim(dRow(pbsField))
                                totalStock = cleanNetoValue(totalStock, excludeChars)
                                If netoFldType = 1 Then
                                    totalStock = xTrue(dRow(pbsField))

                                ElseIf netoFldType = 4 Or netoFldType = 5 Then
                                    totalStock = xVal(dRow(pbsField))

                                ElseIf netoFldType = 8 Then
                                    If IsDate(totalStock) Then
                                        totalStock = Format(CDate(totalStock), "yyyy-MM-dd HH:mm:ss")
                                    End If

                                End If
                            End If

                            ' Store fields PriceA to PriceF map to price groups 1 to 6. They are
                            ' collected into a PriceGroups array instead of being sent as plain
                            ' fields.
                            If netoField = "PriceA" Or netoField = "PriceB" Or netoField = "PriceC" Or netoField = "PriceD" Or _
                                netoField = "PriceE" Or netoField = "PriceF" Then

                                Dim priceGrpCount As String = "1"
                                If netoField = "PriceA" Then priceGrpCount = "1"
                                If netoField = "PriceB" Then priceGrpCount = "2"
                                If netoField = "PriceC" Then priceGrpCount = "3"
                                If netoField = "PriceD" Then priceGrpCount = "4"
                                If netoField = "PriceE" Then priceGrpCount = "5"
                                If netoField = "PriceF" Then priceGrpCount = "6"

                                priceGroups.Clear()
                                priceGroups.Add("{")
                                priceGroups.Add("'Group':'" & priceGrpCount & "',")
                                priceGroups.Add("'Price':'" & totalStock & "'")
                                priceGroups.Add("}")
                                whPriceGroups.Add(String.Join("", priceGroups))

                            Else
                                'default
                                dataList.Add("'" & netoField & "': '" & totalStock & "'")
                                ' A separator follows a plain field only when it is not from the
                                ' last mapping row, so the closing brace never follows a comma.
                                If nr < netoMap.Rows.Count - 1 Then dataList.Add(",")

                            End If

                        End If

                    Next

                    If whQty.Count > 0 Then
                        ' The check avoids a double comma when the last plain field already ended
                        ' with one.
                        If Right(dataList(dataList.Count - 1), 1) <> "," Then dataList.Add(",")
                        dataList.Add("'WarehouseQuantity':[" & String.Join("", whQty) & "]")
                    End If

                    If whPriceGroups.Count > 0 Then
                        If Right(dataList(dataList.Count - 1), 1) <> "," Then dataList.Add(",")
                        dataList.Add("'PriceGroups':{'PriceGroup': [" & String.Join(",", whPriceGroups) & "]}")
                    End If

                    dataList(dataList.Count - 1) = dataList(dataList.Count - 1).TrimEnd(","c)
                    dataList.Add("}")

                    ' Pieces are joined without separators because the commas are already in the
                    ' list.
                    itemList.Add(String.Join("", dataList))

                End If
            Next

            sw.Stop()
            log.Add("Create JSON Array: " & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
            sw.Reset()
            sw.Start()

            Dim batchCount As Integer = 100
            ' For example, 250 items give Ceiling(2.5) = 3 batches of 100, 100 and 50.
            Dim lrCount As Integer = Math.Ceiling((itemList.Count / batchCount))
            Dim tbRow As Integer = 0
            Dim tbMarker As Integer = 0
            Dim recCount As Integer = 0

            Dim subArray As New List(Of String)

            'Update all Qty's on hand
            For nla As Integer = 0 To lrCount - 1

                subArray.Clear()
                Dim z As Integer = tbMarker

                ' Each pass starts where the last one stopped and ends once the running marker
                ' reaches the next multiple of 100.
                For c As Integer = z To itemList.Count - 1
                    subArray.Add(itemList(c))
                    tbMarker += 1

                    If tbMarker >= (tbRow + 1) * batchCount Then Exit For
                Next

                Dim cleandataList As String = String.Join(",", subArray)
                

                searchParams = New StringBuilder("")
                searchParams.Append("{")
                searchParams.Append("'Item': [")
                searchParams.Append(cleandataList)
                searchParams.Append("]")
                searchParams.Append("}")

                jSON = searchParams.ToString.Replace("'", Chr(34))
                ' After the quote swap, any Chr(160) left in the payload is written as an
                ' apostrophe.
                jSON = jSON.Replace(Chr(160), "'")

                netoAction = "UpdateItem"

                resp = postNetoWebClientCall(netoURL, netoAction, netoKey, jSON)

                ' The error names the size of the failed batch and the total, so a caller can see
                ' how far the update got.
                If InStr(resp, "'Ack':'Error'".Replace("'", Chr(34)), CompareMethod.Text) > 0 Then
                    Dim eMsg As String = "(During " & CStr(subArray.Count) & " of " & CStr(itemList.Count) & ") "
                    eMsg &= translateNetoErrorMessage(resp, "Error Updating NETO")

                    Throw New Exception(eMsg)
                End If

                If InStr(resp, "Invalid API Key", CompareMethod.Text) > 0 Then
                    Throw New Exception("Invalid API Key")
                End If

                If InStr(resp, "The remote name could not be resolved", CompareMethod.Text) > 0 Then
                    Throw New Exception("The remote name could not be resolved")
                End If

                ' A response beginning with "!" is raised as the error text itself.
                If Mid(resp, 1, 1) = "!" Then Throw New Exception(resp)

                Dim netoResp As New DataTable
                netoResp = createDataTableFromJSON(resp)

                ' The count comes from the rows in the store's reply, not from the number of items
                ' sent.
                recCount += netoResp.Rows.Count

                sw.Stop()
                Dim timexing As String = "Update " & CStr(subArray.Count) & " Records: "
                log.Add(timexing & vbTab & Format(sw.Elapsed.TotalSeconds, "0.000"))
                sw.Reset()
                sw.Start()

                tbRow += 1
            Next

            sw.Stop()

            resp = "Success~" & CStr(recCount)

        Catch ex As Exception
            ' Any "!" inside the message is removed, so the one leading "!" is the only failure
            ' marker a caller checks.
            resp = "!" & ex.Message.Replace("!", "")

        End Try

        Return resp

    End Function

    ''' <summary>
    ''' True only for a non-empty name made of letters, digits and "_". For example, "InStkQty"
    ''' passes, while "Price A" and "x,y" fail. Char.IsLetterOrDigit also accepts non-Latin letters.
    ''' </summary>
    Private Shared Function isPlainNetoFieldName(ByVal fld As String) As Boolean
        If String.IsNullOrEmpty(fld) Then Return False
        For Each ch As Char In fld
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c) Then Return False
        Next
        Return True
    End Function


End Class
