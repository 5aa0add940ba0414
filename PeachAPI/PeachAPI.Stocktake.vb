' Applies a stocktake request together with optional single-row product and consignment edits,
' returning one status string. prepareStocktake resolves the connection, reads the info flags and
' turns each JSON argument into a table. It first writes at most one Product row and one ProdCsgn
' row, each cut down to updatable fields. It then checks the consignment area, stamps location
' rows and verifies every counted part, before updateSTTransation posts the lines as an ST
' transaction locally or on the remote server. Results are joined with "~" under "Stock:", "Lcn:",
' "Prod:" and "Csgn:" prefixes, and failures come back as "!" plus the message.
Imports System.Web.Script.Serialization
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    Private Function prepareStocktake(ByVal connKey As String, ByVal jsonSTakeHeader As String, ByVal jsonSTakeParts As String, ByVal jsonProdLcn As String, ByVal jsonProdMain As String, ByVal jsonProdCsgn As String) As String
        Dim oConnData As New connectionProfile
        oConnData = validateDBArray(connKey, False)
        ' This check sits outside the Try, so a bad connection key returns the fixed text
        ' "!Validation failed" rather than the profile's own message.
        If Mid(oConnData.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"
        Dim strData As String = ""
        Dim DBLocation As String = oConnData.DBLcn
        Dim ServerIP As String = oConnData.ServerIP
        Dim TransactionType As String = ""
        Dim ProductsUpdated As String = ""
        Dim CsgnsUpdated As String = ""


        Try
            Dim headerDR As DataRow = getInfoFields(DBLocation, ServerIP)
            If IsNothing(headerDR) Then Throw New Exception("Cannot get info settings")
            ' The info date, formatted as dd/MMM/yyyy, is the single stamp written to lastmodified
            ' on the product row and lastupdated on every location row in this request.
            Dim dtDate As String = Format(CDate(headerDR("pbsdate")), "dd/MMM/yyyy") 'gets current pbsdate

            Dim dtSTakeHeader As New DataTable
            ' A blank JSON argument leaves an empty table, so its section is skipped. A blank
            ' stocktake header skips the stock posting entirely, while product and consignment
            ' edits still run.
            If jsonSTakeHeader > "" Then dtSTakeHeader = convertJSONToDatatable(jsonSTakeHeader)
            Dim dtSTakeParts As New DataTable
            If jsonSTakeParts > "" Then dtSTakeParts = convertJSONToDatatable(jsonSTakeParts)

            Dim dtProdMain As New DataTable
            If jsonProdMain > "" Then dtProdMain = convertJSONToDatatable(jsonProdMain)
            Dim dtProdLcn As New DataTable
            If jsonProdLcn > "" Then dtProdLcn = convertJSONToDatatable(jsonProdLcn)
            Dim dtProdCsgn As New DataTable
            If jsonProdCsgn > "" Then dtProdCsgn = convertJSONToDatatable(jsonProdCsgn)

            Dim dxProdMain As String = ""
            If dtProdMain.Rows.Count > 0 Then 'product changes, only actions a single one at a time
                ' Exactly one product row is accepted, and its UID must give a non-zero xVal, so a
                ' missing or non-numeric UID is rejected.
                If dtProdMain.Rows.Count > 1 Then Throw New Exception("Update 1 Product at a time")
                If Not dtProdMain.Columns.Contains("uid") Then Throw New Exception("Primary Product requires UID")
                If xVal(dtProdMain.Rows(0)("UID")) = 0 Then Throw New Exception("Primary Product requires a valid UID")
                Dim sKeep As String = ""
                Dim iProd As Integer
                'Keep only Product Updatable fields and date (and UID for updating)
                Dim lstRemoved As New List(Of String)
                ' Columns other than UID that validField does not accept under "PRODUCTUPD" are
                ' only collected in this pass. They are removed in a second loop, because the
                ' upper bound here is fixed and removing inside this loop would shift the
                ' remaining columns out from under the index.
                For iProd = 0 To dtProdMain.Columns.Count - 1
                    sKeep = Trim(dtProdMain.Columns(iProd).ColumnName)
                    If UCase(sKeep) <> "UID" Then
                        If Not validField("PRODUCTUPD", sKeep) Then
                            If Not lstRemoved.Contains(sKeep) Then lstRemoved.Add(sKeep)
                        End If
                    End If
                Next
                Dim lRemoved As Integer
                For lRemoved = 0 To lstRemoved.Count - 1
                    dtProdMain.Columns.Remove(lstRemoved(lRemoved))
                Next
                ' A caller-supplied lastmodified is always overwritten with the info date.
                If Not dtProdMain.Columns.Contains("lastmodified") Then dtProdMain.Columns.Add("lastmodified")
                dtProdMain.Rows(0)("lastmodified") = dtDate
                ' UID is moved to the first column before the table is serialised, so it leads the
                ' DX data ahead of the updated fields.
                dtProdMain.Columns("UID").SetOrdinal(0)
                dxProdMain = CreateDXFromDataTable(dtProdMain, 0, False)
                Dim strProdDX As String = dxProdMain

                If ServerIP = "" Then
                    ProductsUpdated = UpdatePbsDataDX(strProdDX, "Product", DBLocation, "Pbs.mdb", "", False, "")
                Else
                    Dim tblFName As String = "pbs.mdb"
                    Dim tblName As String = "Product"
                    Dim sql As String = "f=updatepbsdatadx&dx=" & fnWeb(strProdDX) & "&tbl=" & tblName & "&lcn=" & DBLocation & "&db=" & tblFName
                    ' For a remote server, the update result is read from the name of the returned
                    ' dataset.
                    ProductsUpdated = GetServerData(ServerIP, sql).DataSetName
                End If
                ProductsUpdated = "Prod:" & ProductsUpdated
            End If


            Dim dxProdCsgn As String = ""
            ' ProdCsgn JSON is acted on only when the CsgnYN flag is set; otherwise it is ignored
            ' without an error.
            If fnTrue(headerDR("CsgnYN")) Then
                If dtProdCsgn.Rows.Count > 0 Then 'csgn changes, only action 1 at a time
                    If dtProdCsgn.Rows.Count > 1 Then Throw New Exception("Update 1 ProdCsgn at a time")
                    If Not dtProdCsgn.Columns.Contains("uid") Then Throw New Exception("ProdCsgn requires UID")
                    ' A zero UID is allowed only when both Part and Area are non-blank. For
                    ' example, UID 0 with Part "ABC" and a blank Area is rejected.
                    If xVal(dtProdCsgn.Rows(0)("UID")) = 0 Then
                        If xTrim(dtProdCsgn.Rows(0)("Part"), False) = "" Or xTrim(dtProdCsgn.Rows(0)("Area"), False) = "" Then
                            Throw New Exception("ProdCsgn requires a valid UID, or Part And Area")
                        End If
                    End If

                    Dim sKeepCsgn As String = ""
                    Dim iCsgn As Integer
                    'Keep only ProdCsgn Updatable fields (and UID, Part and Area for updating)
                    Dim lstRemovedCsgn As New List(Of String)
                    For iCsgn = 0 To dtProdCsgn.Columns.Count - 1
                        sKeepCsgn = Trim(dtProdCsgn.Columns(iCsgn).ColumnName)
                        ' UID, Part and Area are always kept, whatever validField says for
                        ' "PRODCSGNUPD", so the consignment row can still be matched.
                        If UCase(sKeepCsgn) <> "UID" And UCase(sKeepCsgn) <> "PART" And UCase(sKeepCsgn) <> "AREA" Then
                            If Not validField("PRODCSGNUPD", sKeepCsgn) Then
                                If Not lstRemovedCsgn.Contains(sKeepCsgn) Then lstRemovedCsgn.Add(sKeepCsgn)
                            End If
                        End If
                    Next
                    Dim lRemovedCsgn As Integer
                    For lRemovedCsgn = 0 To lstRemovedCsgn.Count - 1
                        dtProdCsgn.Columns.Remove(lstRemovedCsgn(lRemovedCsgn))
                    Next

                    ' Unlike the product row, the consignment row gets no date stamp.
                    dtProdCsgn.Columns("UID").SetOrdinal(0)
                    dxProdCsgn = CreateDXFromDataTable(dtProdCsgn, 0, False)

                    Dim Csgn As String = dxProdCsgn

                    If ServerIP = "" Then
                        CsgnsUpdated = UpdatePbsDataDX(Csgn, "ProdCsgn", DBLocation, "Pbs.mdb", "", False, "")
                    Else
                        Dim tblFName As String = "pbs.mdb"
                        Dim tblName As String = "ProdCsgn"
                        Dim sql As String = "f=updatepbsdatadx&dx=" & fnWeb(Csgn) & "&tbl=" & tblName & "&lcn=" & DBLocation & "&db=" & tblFName
                        CsgnsUpdated = GetServerData(ServerIP, sql).DataSetName
                    End If
                    CsgnsUpdated = "Csgn:" & CsgnsUpdated
                End If
            End If


            ' This early return comes before the stocktake section, so in this case no stock
            ' transaction is posted.
            If Mid(ProductsUpdated, 1, 1) = "!" Or Mid(CsgnsUpdated, 1, 1) = "!" Then  'something went wrong with product or consignment updates
                strData = ProductsUpdated
                If strData > "" Then strData = strData & "~"
                strData = strData & CsgnsUpdated
                Return strData
            End If

            If dtSTakeHeader.Rows.Count > 0 Then
                'Here we do stock inserts and Locations
                Dim dr As DataRow = dtSTakeHeader.Rows(0)

                ' Only the first header row is used, and it must come with at least one parts
                ' line.
                If dtSTakeParts.Rows.Count = 0 Then Throw New Exception("Stocktake details incomplete")

                If fnTrue(headerDR("CsgnYN")) Then
                    If Not dtSTakeHeader.Columns.Contains("CsgnArea") Then Throw New Exception("CsgnArea missing")
                End If

                ' With consignment off, the missing CsgnArea and Comment columns are added blank
                ' so the reads below cannot fail. PBSUser must be present as a column, but its
                ' value is not checked.
                If Not dtSTakeHeader.Columns.Contains("CsgnArea") Then dtSTakeHeader.Columns.Add("CsgnArea", Type.GetType("System.String"))
                If Not dtSTakeHeader.Columns.Contains("PBSUser") Then Throw New Exception("PBSUser missing")
                If Not dtSTakeHeader.Columns.Contains("Comment") Then dtSTakeHeader.Columns.Add("Comment", Type.GetType("System.String"))
                If Not dtSTakeParts.Columns.Contains("Part") Then Throw New Exception("Part missing")
                If Not dtSTakeParts.Columns.Contains("Qty") Then Throw New Exception("Qty missing")
                Dim sCsgnArea As String = xTrim(dr("CsgnArea"), False)
                ' With consignment on, the area must be non-blank and is upper-cased before
                ' validation. With it off, any non-blank area is rejected.
                If fnTrue(headerDR("CsgnYN")) Then
                    If sCsgnArea = "" Then Throw New Exception("CsgnArea cannot be blank")
                    sCsgnArea = UCase(sCsgnArea)
                    If Not validateCsgnArea(DBLocation, ServerIP, sCsgnArea) Then
                        Throw New Exception("CsgnArea not valid")
                    End If
                Else
                    If sCsgnArea > "" Then Throw New Exception("Consignment system not activated, but Area detected")
                End If

                Dim strDXProdLcn As String = ""
                ' Location rows are posted only as part of a stocktake. Every UID is checked in
                ' one full pass before any row is stamped, so one bad row stops the request before
                ' any row is changed.
                If dtProdLcn.Rows.Count > 0 Then 'there are locations to save
                    If Not dtProdLcn.Columns.Contains("uid") Then Throw New Exception("Product Location requires UID")
                    Dim iRow As Integer
                    For iRow = 0 To dtProdLcn.Rows.Count - 1
                        If xVal(dtProdLcn.Rows(iRow)("UID")) = 0 Then Throw New Exception("All Product Location rows require a valid UID")
                    Next
                    If Not dtProdLcn.Columns.Contains("lastupdated") Then dtProdLcn.Columns.Add("lastupdated")
                    For iRow = 0 To dtProdLcn.Rows.Count - 1
                        dtProdLcn.Rows(iRow)("lastupdated") = dtDate
                    Next
                    dtProdLcn.Columns("UID").SetOrdinal(0)
                    ' The "prodlcn~~" prefix names the table ahead of its DX data, and the string
                    ' travels unchanged into updateSTTransation.
                    strDXProdLcn = "prodlcn~~" & CreateDXFromDataTable(dtProdLcn, 0, False)
                End If

                'make sure all part codes are valid
                Dim dsChkPartDX As New DataSet
                dsChkPartDX.Tables.Add("Product")
                dsChkPartDX.Tables(0).Columns.Add("UID", Type.GetType("System.String"))
                dsChkPartDX.Tables(0).Columns.Add("Part", Type.GetType("System.String"))
                Dim iRow2 As Integer
                ' One lookup row is built per counted line with the part upper-cased. The lookup
                ' fills UID for known parts, and a UID still blank afterwards marks an unknown
                ' code.
                For iRow2 = 0 To dtSTakeParts.Rows.Count - 1
                    Dim newrow As DataRow = dsChkPartDX.Tables(0).NewRow
                    newrow("Part") = UCase(xTrim(dtSTakeParts.Rows(iRow2)("Part"), False))
                    dsChkPartDX.Tables(0).Rows.Add(newrow)
                Next
                Dim dsProduct As DataSet
                If ServerIP = "" Then
                    dsProduct = GetXDS(dsChkPartDX, DBLocation & "\Pbs.mdb", "Product", "Part", "")
                Else
                    Dim sdx As String = CreateDXFromDataTable(dsChkPartDX.Tables(0), 0, False)
                    Dim tableName As String = "Product"
                    Dim index1 As String = "Part"
                    Dim index2 As String = ""
                    Dim sql As String = "f=GetXDX&dxData=" & fnWeb(sdx) & "&lcn=" & DBLocation & "\\pbs.mdb"
                    sql = sql & "&tablename=" & tableName & "&index1=" & index1 & "&index2=" & index2
                    dsProduct = GetServerData(ServerIP, sql)
                End If
                If Mid(dsProduct.DataSetName, 1, 1) = "!" Then Throw New Exception(dsProduct.DataSetName)
                Dim sBadCombo As New List(Of String)
                Dim iRowSrc As Integer
                For iRowSrc = 0 To dsProduct.Tables(0).Rows.Count - 1
                    If xTrim(dsProduct.Tables(0).Rows(iRowSrc)("UID"), False) = "" Then
                        sBadCombo.Add(xTrim(dsProduct.Tables(0).Rows(iRowSrc)("Part"), False))
                    End If
                Next
                ' All unknown codes are reported together, for example "Invalid Parts List:
                ' ABC,XYZ".
                If sBadCombo.Count > 0 Then Throw New Exception("Invalid Parts List: " & String.Join(",", sBadCombo))

                TransactionType = updateSTTransation(DBLocation, ServerIP, headerDR, dtSTakeParts, dr, strDXProdLcn)

                If Mid(TransactionType, 1, 1) = "!" Then Throw New Exception(TransactionType)

                Dim StockResult As String = "Stock:" & TransactionType
                Dim StockLcnResult As String = ""
                ' A result holding "~" is split into its stock and location counts, and only the
                ' first two pieces are kept. For example, "12~3" becomes "Stock:12~Lcn:3".
                If InStr(TransactionType, "~") > 0 Then
                    StockResult = "Stock:" & TransactionType.Split("~")(0)
                    StockLcnResult = "Lcn:" & TransactionType.Split("~")(1)
                    TransactionType = StockResult & "~" & StockLcnResult
                End If
            End If


            ' Pieces are joined in the order stock, product, consignment, and blank ones are
            ' skipped. For example, a product-only request gives "Prod:1", and a request with
            ' nothing to do returns an empty string.
            strData = TransactionType
            If ProductsUpdated > "" Then
                If strData > "" Then strData = strData & "~"
                strData = strData & ProductsUpdated
            End If
            If CsgnsUpdated > "" Then
                If strData > "" Then strData = strData & "~"
                strData = strData & CsgnsUpdated
            End If
            Return strData

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds the ST transaction header and line tables, serialises both, and posts them with the
    ''' location DX through the local server object or the remote updatetransactiondx command. The
    ''' result text goes back to prepareStocktake for splitting.
    ''' </summary>
    Private Function updateSTTransation(ByVal DBLocation As String, ByVal ServerIP As String, ByVal infoDataRow As DataRow, ByVal dtProducts As DataTable, ByVal headerDataRow As DataRow, ByVal dxProdLcn As String) As String
        Dim Result As String = ""
        Try
            Dim drHeader As DataRow
            Dim drLine As DataRow
            Dim dtPbsTrans As New DataTable
            Dim dtStkLines As New DataTable

            dtPbsTrans = CreatePbstransDT_ST()
            dtStkLines = CreateStktransDT("ST")

            'populate STKLINES - drlines
            Dim iRow As Integer
            ' One stock line is made per parts row, in the same order. Part is trimmed, Qty goes
            ' through xVal, and NewCost is left blank.
            For iRow = 0 To dtProducts.Rows.Count - 1
                Dim drProdStkAjstLn As DataRow = dtProducts.Rows(iRow)
                Dim drProdStkLine As DataRow = dtStkLines.NewRow
                drProdStkLine("Part") = xTrim(drProdStkAjstLn("Part"), False)
                drProdStkLine("Qty") = xVal(drProdStkAjstLn("Qty"))
                drProdStkLine("NewCost") = ""
                dtStkLines.Rows.Add(drProdStkLine)
            Next

            Dim sComment As String = xTrim(headerDataRow("Comment"), False)
            ' The comment always starts with "PDA", so "Recount" becomes "PDA Recount" and a blank
            ' comment becomes just "PDA".
            If sComment > "" Then sComment = "PDA " & sComment Else sComment = "PDA"

            Dim strCsgnArea As String = "" 'need a valid csgn area
            ' The area is copied from the request header only when consignment is on; otherwise
            ' the transaction carries a blank area.
            If fnTrue(infoDataRow("CsgnYN")) Then
                strCsgnArea = xTrim(headerDataRow("CsgnArea"), False)
            End If

            ' The header table from CreatePbstransDT_ST is used through its first row, so this
            ' code relies on that table being created with one row.
            drHeader = dtPbsTrans.Rows(0)
            drHeader("CsgnArea") = strCsgnArea
            drHeader("Status") = ""
            drHeader("Comment") = sComment
            drHeader("GLCode") = ""
            drHeader("PBSUser") = xTrim(headerDataRow("PBSUser"), False)

            Dim PbstransDX As String
            Dim StklinesDX As String
            PbstransDX = CreateDXFromDataTableWithOutRecCount(dtPbsTrans)
            StklinesDX = CreateDXFromDataTableWithOutRecCount(dtStkLines)
            ' The header DX comes first and the lines follow, separated by "~~", the same
            ' separator used in the location string.
            Dim FinalDX As String = PbstransDX & "~~" & StklinesDX
            If ServerIP = "" Then
                Dim PBSO As New PeachOnlineServer.PeachOnlineServer
                Result = PBSO.UpdateTransactionDXobj(fnWeb(FinalDX), "ST", DBLocation, dxProdLcn)
            Else
                Dim sql As String = "f=updatetransactiondx&ds=" & fnWeb(FinalDX) & "&trntype=ST&lcn=" & DBLocation & "&lcndx=" & fnWeb(dxProdLcn)
                Result = GetServerDataDX(ServerIP, sql)
            End If
            ' An error result is raised here, so the catch returns it to prepareStocktake with a
            ' "!" prefix.
            If Mid(Result, 1, 1) = "!" Then Throw New Exception(Result)

            Return Result
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

End Class
