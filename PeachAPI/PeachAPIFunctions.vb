Imports Microsoft.VisualBasic
Imports FentaZa.clsICData
Imports FentaZa.clsArData
Imports FentaZa.clsCommon
Imports FentaZa.clsAccountData
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Security.Cryptography

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds a supplier purchase order from three JSON strings and a warehouse area, and returns a
    ''' status string rather than throwing. The connection key is checked first, then the warehouse
    ''' area, header, parts, supplier and system settings, and each part is priced. The order is
    ''' only written once every part is known. Failures come back prefixed with "!". Success looks
    ''' like "Purchase Order: &lt;uid&gt;;Email: &lt;status&gt;".
    ''' </summary>
    Private Function prepareSupplierOrder(ByVal connKey As String, ByVal jsonHeader As String, ByVal jsonPartsList As String, ByVal jsonEmail As String, ByVal WHArea As String) As String

        Dim validateKey As New connectionProfile
        validateKey = validateDBArray(connKey, False)

        ' A leading "!" in ErrorMsg is the failure marker used across these helpers, so it is
        ' tested with Mid rather than by checking for an empty string.
        If Mid(validateKey.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"

        Dim DBLcn As String = validateKey.DBLcn
        Dim ServerIP As String = validateKey.ServerIP
        Dim SOuid As String = ""

        Try

            'Check the WHArea is valid
            WHArea = Trim(WHArea)
            ' The area is trimmed before validateCsgnArea sees it. This check runs before the
            ' consignment default is applied further down.
            If (Not validateCsgnArea(DBLcn, ServerIP, WHArea)) Then Throw New Exception("!Invalid WHArea")

            '1. Load and validate the header
            Dim dtHeader As New DataTable
            ' An empty or Nothing JSON string leaves an empty table, so the row-count check below
            ' rejects it instead of calling the converter. Only the first header row is used.
            If jsonHeader > "" Then dtHeader = convertJSONToDatatable(jsonHeader)

            If dtHeader.Rows.Count = 0 Then Throw New Exception("Header details incomplete")
            Dim drH As DataRow = dtHeader.Rows(0)

            '2. Load and validate the parts list
            Dim dtParts As New DataTable
            ' The same rule applies to parts: no JSON, or JSON with no rows, stops the order.
            If jsonPartsList > "" Then dtParts = convertJSONToDatatable(jsonPartsList)
            If dtParts.Rows.Count = 0 Then Throw New Exception("Parts list incomplete")

            '3. load and validate the email details
            Dim dtEmail As New DataTable
            ' The email JSON is optional, and an empty table is acceptable at this point.
            If jsonEmail > "" Then dtEmail = convertJSONToDatatable(jsonEmail)

            '3.1 Check that we have the send field in the dataTable
            If Not dtEmail.Columns.Contains("send") Then
                ' When the column is absent, a Send value of False is added to the first row, or
                ' to a new row when the table is empty. This gives the email step at the end a row
                ' to read and makes it report "Not Requested".
                dtEmail.Columns.Add("send", Type.GetType("System.Boolean"))
                If dtEmail.Rows.Count = 0 Then
                    Dim rwEm As DataRow = dtEmail.NewRow
                    rwEm("Send") = False
                    dtEmail.Rows.Add(rwEm)
                Else
                    dtEmail.Rows(0)("Send") = False
                End If
            End If

            '4. Validate the suppcode in the Header datatable
            If Not dtHeader.Columns.Contains("suppcode") Then Throw New Exception("SuppCode missing")
            ' A supplier code that exists but is blank is rejected separately from a missing
            ' column.
            If Share.xTrim(drH("suppcode"), False) = "" Then Throw New Exception("SuppCode cannot be blank")

            '4.1 Now add the additional fields to the header
            If Not dtHeader.Columns.Contains("Name") Then dtHeader.Columns.Add("Name", Type.GetType("System.String"))
            ' Every header field used later is created up front when absent. The reads below then
            ' find the column and get an empty value instead of failing on a missing column.
            If Not dtHeader.Columns.Contains("DelNme") Then dtHeader.Columns.Add("DelNme", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("DelAd1") Then dtHeader.Columns.Add("DelAd1", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("DelAd2") Then dtHeader.Columns.Add("DelAd2", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("DelAd3") Then dtHeader.Columns.Add("DelAd3", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("Reference") Then dtHeader.Columns.Add("Reference", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("TransDate") Then dtHeader.Columns.Add("TransDate", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("TransID") Then dtHeader.Columns.Add("TransID", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("Comments") Then dtHeader.Columns.Add("Comments", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("ShipDate") Then dtHeader.Columns.Add("ShipDate", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("EnterBy") Then dtHeader.Columns.Add("EnterBy", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("Note") Then dtHeader.Columns.Add("Note", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("Address1") Then dtHeader.Columns.Add("Address1", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("Address2") Then dtHeader.Columns.Add("Address2", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("Address3") Then dtHeader.Columns.Add("Address3", Type.GetType("System.String"))

            If dtHeader.Columns.Contains("OrderNo") Then
                If Share.xTrim(drH("OrderNo"), False) > "" Then
                    If Share.xTrim(drH("Reference"), False) = "" Then
                        drH("Reference") = Share.xTrim(drH("OrderNo"), False)
                    End If
                End If
            End If

            'Build a note field
            Dim SoNote As String = ""
            ' The note is assembled from optional parts. For example, Comments "Rush", TransID
            ' "T1" and no TransDate give "Comments: Rush [TransID: T1]".
            If Share.xTrim(drH("Comments"), False) > "" Then
                SoNote = "Comments: " & Share.xTrim(drH("Comments"), False)
            End If

            If Share.xTrim(drH("transID"), False) > "" Then
                SoNote = SoNote & " [TransID: " & Share.xTrim(drH("transID"), False) & "]"
            End If
            If Share.xTrim(drH("transDate"), False) > "" Then
                SoNote = SoNote & " [TransDate: " & Share.xTrim(drH("transDate"), False) & "]"
            End If

            ' Without Comments, the note starts with a space before the bracketed parts. It passes
            ' through Share.xTrim before being stored.
            drH("Note") = Share.xTrim(SoNote, False)

            '5. Load the supplier details to clean and validate the records
            If Not dtParts.Columns.Contains("Part") Then Throw New Exception("Part missing")
            ' Part and Qty are required columns. Note is the only optional parts column the loop
            ' looks for.
            If Not dtParts.Columns.Contains("Qty") Then Throw New Exception("Qty missing")

            Dim SQLString As String = "Select uid, suppcode, name, billto, address1, address2, address3, pcode, import, kitmfg from supplier "
            ' Single quotes in the code are doubled so that an apostrophe stays inside the SQL
            ' string literal.
            SQLString = SQLString & "where suppcode = '" & Share.xTrim(drH("suppcode"), False).Replace("'", "''") & "'"

            Dim dsPBS As New DataSet
            ' An empty ServerIP reads the local PBS.mdb directly. Otherwise the same SQL is sent
            ' as a query-string request to the server, and either path yields a DataSet whose
            ' first table is used.
            If ServerIP = "" Then
                dsPBS = GetPBSData(SQLString, "Supplier", DBLcn, "PBS.mdb", 0, False)
            Else
                Dim DB As String = "pbs.mdb"
                Dim maxRecs As String = "0"
                Dim typeData As Boolean = True
                Dim ACTION As String = "f=getpbsdatadx&sql=" & Share.fnWeb(SQLString) & "&lcn=" & DBLcn & "&db=" & DB & "&maxrecs=" & maxRecs & "&typeData=" & typeData
                dsPBS = GetServerData(ServerIP, ACTION)
            End If

            '5.1 Check to see we actually found a supplier
            If dsPBS.Tables(0).Rows.Count = 0 Then Throw New Exception("SuppCode not valid")
            ' Only the first supplier row is used. dr is kept for the Import flag in pricing and
            ' is passed to updateSOTransation.
            Dim dr As DataRow = dsPBS.Tables(0).Rows(0)

            '5.2 Add the supplier details to the header table
            drH("Name") = Share.xTrim(dr("Name"), False)
            drH("Address1") = Share.xTrim(dr("Address1"), False)
            drH("Address2") = Share.xTrim(dr("Address2"), False)
            drH("Address3") = Share.xTrim(dr("Address3"), False)
            ' A non-empty postcode is appended to Address3 after a space, e.g. "Springfield" and
            ' "1234" become "Springfield 1234".
            If Share.xTrim(dr("Pcode"), False) > "" Then drH("Address3") = Share.xTrim(drH("Address3"), False) & " " & Share.xTrim(dr("Pcode"), False)

            If Not dtHeader.Columns.Contains("CustSupp") Then dtHeader.Columns.Add("CustSupp", Type.GetType("System.String"))
            If Not dtHeader.Columns.Contains("BillTo") Then dtHeader.Columns.Add("BillTo", Type.GetType("System.String"))

            ' CustSupp and BillTo are added after the supplier lookup and copied from it, so any
            ' values supplied in the header are overwritten.
            drH("CustSupp") = Share.xTrim(dr("SuppCode"), False)
            drH("BillTo") = Share.xTrim(dr("BillTo"), False)

            '6. Get the system info settings
            Dim drInfo As DataRow = getInfoFields(DBLcn, ServerIP)
            ' drInfo supplies the consignment default, the pricing and pack flags, and PbsDate, so
            ' nothing after this point can run without it.
            If IsNothing(drInfo) Then Throw New Exception("Cannot get info settings")

            'Check if we are using csgns and assign the warehouse area here if not supplied
            If fnTrue(drInfo("CsgnYN")) Then
                ' The default warehouse is only applied when consignments are on and no area was
                ' given.
                If WHarea = "" Then WHarea = drInfo("CsgnWH")
            End If

            'Ok, if we get here we are ready to attempt to add the order
            'so let us first handle the delivery address if required, ie. take from csgns
            If Share.xTrim(drH("DelNme"), False) = "" And Share.xTrim(drH("delad1"), False) = "" Then
                ' The branch or company address for WHArea is used only when both DelNme and
                ' DelAd1 are blank. A header that supplies either one keeps its delivery address
                ' as given.
                Dim drBranch As DataRow = getBranchORCompanyAddress(DBLcn, ServerIP, WHArea, False)
                drH("DelNme") = Share.xTrim(drBranch("Name"), False)
                drH("DelAd1") = Share.xTrim(drBranch("Address1"), False)
                drH("DelAd2") = Share.xTrim(drBranch("Address2"), False)
                drH("DelAd3") = Share.xTrim(drBranch("Address3"), False)
            End If

            '7. Create the list of products
            Dim dtDXSource As New DataTable("Product")
            ' These four columns form the request sent to GetProductDetailsDX. ColumnDetails
            ' carries the line's note through to the product rows.
            dtDXSource.Columns.Add("Part", Type.GetType("System.String"))
            dtDXSource.Columns.Add("RefPart", Type.GetType("System.String"))
            dtDXSource.Columns.Add("Qty", Type.GetType("System.String"))
            dtDXSource.Columns.Add("ColumnDetails", Type.GetType("System.String"))

            'Check if we have a note field
            Dim OmitCheck As Boolean = dtParts.Columns.Contains("Note")
            Dim notefld As String = ""

            For i As Integer = 0 To dtParts.Rows.Count - 1
                Dim druNew As DataRow = dtDXSource.NewRow
                ' Part codes are upper-cased before lookup. Quantities go through Share.xVal.
                druNew("Part") = UCase(Share.xTrim(dtParts.Rows(i)("Part"), False))
                druNew("RefPart") = ""
                druNew("Qty") = Share.xVal(Share.xTrim(dtParts.Rows(i)("Qty"), False))

                'We can take the note field content if required
                If OmitCheck Then
                    notefld = Share.xTrim(dtParts.Rows(i)("Note"), False)
                End If

                druNew("ColumnDetails") = notefld
                dtDXSource.Rows.Add(druNew)
            Next

            ' The request table is serialised and passed with the warehouse, a blank delivery
            ' account, the supplier code and "false" for UseSuppCodeNum.
            Dim dxSetSource As String = CreateDXFromDataTableWithOutRecCount(dtDXSource)

            '7.1 Get the product details
            Dim WhArea1 As String = WHArea
            Dim DelAC As String = ""
            Dim SuppCode As String = Share.xTrim(drH("suppcode"), False)

            Dim UseSuppCodeNum As String = "false"
            Dim ProdDetDX As String = GetProductDetailsDX(dxSetSource, WhArea1, DelAC, SuppCode, DBLcn, UseSuppCodeNum)

            ' A "!" result from the product lookup stops the order with a fixed message.
            If Mid(ProdDetDX, 1, 1) = "!" Then Throw New Exception("Erroring getting Product List")

            Dim lstErrParts As New List(Of String)
            Dim dtProd As New DataTable("Product")
            ' dtProd is both priced in place below and passed as the order lines to
            ' updateSOTransation.
            dtProd = CreateDataTableFromDX(ProdDetDX)

            Dim purcnetamt As Double = 0.0
            Dim orderQty As Double = 0.0
            For j As Integer = 0 To dtProd.Rows.Count - 1
                Dim rw As DataRow = dtProd.Rows(j)

                ' A row without a UID was not matched to a product. It is kept as a text line,
                ' with Descr taken from its note, if its Part is blank or, when notes were
                ' supplied, the lookup returned "Not Found". Otherwise its code is collected, so
                ' all unknown parts are reported together before anything is written.
                If Share.xTrim(rw("UID"), False) = "" Then
                    If Share.xTrim(rw("Part"), False) = "" Or (OmitCheck And Share.xTrim(rw("Descr"), False) = "Not Found") Then
                        rw("Descr") = Share.xTrim(rw("ColumnDetails"), False)
                    Else
                        lstErrParts.Add(Share.xTrim(rw("Part"), False))
                    End If
                Else

                    ' Cost and quantity are reset for each product so one line's values never
                    ' carry into the next.
                    purcnetamt = 0
                    orderQty = Share.xVal(rw("OrderQty"))

                    'Pick up a unit cost depending on whether the supplier is of Import or not
                    If fnTrue(dr("Import")) Then

                        'Note that on an import supplier the currCost is usually inclusive of charges, and goods
                        'therefore we should use the price level according to the supplier setup for the expected
                        'value to be within this price level, or correspond to this lval.
                        purcnetamt = Share.xVal(rw("CurrCost"))

                        ' For import suppliers, a positive SuppFOB replaces CurrCost.
                        If Share.xVal(rw("SuppFOB")) > 0 Then purcnetamt = Share.xVal(rw("SuppFOB"))

                    Else

                        'On a non-import, check firstly the supp cost, or, if not valid, then the last cost prior to last changed, then
                        'check the currCost and if valid then replace
                        purcnetamt = Share.xVal(rw("LastCost"))

                        ' Each later positive value overrides the one before it. For example,
                        ' LastCost 5, CurrCost 6, SuppCost 0 and SuppFOB 7 give 7. With PriceFOB
                        ' set, CurrCost is applied again and the result is 6.
                        If Share.xVal(rw("CurrCost")) > 0 Then purcnetamt = Share.xVal(rw("CurrCost"))
                        If Share.xVal(rw("SuppCost")) > 0 Then purcnetamt = Share.xVal(rw("SuppCost"))
                        If Share.xVal(rw("SuppFOB")) > 0 Then purcnetamt = Share.xVal(rw("SuppFOB"))

                        If fnTrue(drInfo("PriceFOB") = True) Then

                            If Share.xVal(rw("CurrCost")) > 0 Then purcnetamt = Share.xVal(rw("CurrCost"))

                        End If
                    End If

                    Dim numOfItemsPerPack As Boolean = False
                    Dim minOrderQty As Integer = 1

                    'Check UnitQty and PackSize
                    If fnTrue(drInfo("ROUnitQty") = False) Then
                        'Set the minimum order quantity from the packsize
                        minOrderQty = fnVal(rw("packsize"))
                    Else
                        ' ROUnitQty chooses whether the order multiple comes from the product's
                        ' packsize or its unitqty.
                        minOrderQty = fnVal(rw("unitqty"))
                    End If

                    'Set the minOrderQty as a packsize
                    If minOrderQty <= 1 And fnVal(rw("packsize")) > 1 And fnTrue(drInfo("PackToObserveOrderLevel") = True) Then
                        ' When the multiple would be 1 or less but the packsize exceeds 1 and
                        ' PackToObserveOrderLevel is on, the packsize is used. numOfItemsPerPack
                        ' then stops the later conversion into packs.
                        minOrderQty = fnVal(rw("packsize"))
                        numOfItemsPerPack = True
                    End If

                    ' A zero or negative multiple becomes 1, which leaves the quantity unchanged
                    ' in the rounding steps below.
                    If minOrderQty < 1 Then minOrderQty = 1

                    'Now we need to test for observing the order level
                    If orderQty > 0 And minOrderQty > 1 Then
                        If fnTrue(drInfo("PackToObserveOrderLevel")) Or fnTrue(drInfo("PackConversion")) Then
                            ' Quantities are rounded up to the next full multiple. For example, 7
                            ' with a multiple of 6 gives 7 Mod 6 = 1, Floor(7/6) = 1, so 6 + 6 =
                            ' 12. An exact multiple such as 12 is left as it is.
                            If (orderQty Mod minOrderQty <> 0) Then
                                orderQty = (Floor((orderQty) / minOrderQty) * minOrderQty) + minOrderQty
                            End If
                        End If

                        ' The order is then expressed in packs. For example, 12 units at 10 each
                        ' with a multiple of 6 becomes 2 packs at 60.
                        If Share.xTrue(drInfo("PackToObserveOrderLevel")) And Not numOfItemsPerPack Then
                            purcnetamt = purcnetamt * minOrderQty
                            orderQty = orderQty / minOrderQty
                        End If
                    End If

                    'Now lets do a check on the PackConversion to see where the unitqty or packsize lnks with the cost
                    If fnTrue(drInfo("PackConversion")) Then
                        If fnTrue(drInfo("ROUnitQty")) Then
                            If fnVal(rw("unitqty")) > 1 Then
                                ' Pack conversion turns the order back into units with the cost
                                ' per unit. For example, 2 at 60 with unitqty 6 becomes 12 at 10.
                                ' Packsize is used instead when ROUnitQty is off.
                                orderQty = orderQty * fnVal(rw("unitqty"))
                                purcnetamt = purcnetamt / fnVal(rw("unitqty"))
                            End If
                        Else
                            If fnVal(rw("packsize")) > 1 Then
                                orderQty = orderQty * fnVal(rw("packsize"))
                                purcnetamt = purcnetamt / fnVal(rw("packsize"))
                            End If
                        End If
                    End If

                    'Now we need to assign the values back into the datatable for assignment
                    rw("OrderQty") = orderQty
                    ' The final quantity and price are written back into dtProd, which is what
                    ' updateSOTransation receives.
                    rw("Price") = purcnetamt

                End If
            Next

            'If we have messages and invalid parts then throw them back
            If lstErrParts.Count > 0 Then Throw New Exception("Invalid Parts List: " & String.Join(",", lstErrParts))

            ' The system date is checked through checkPBSDate and written back into drInfo, so
            ' updateSOTransation sees the checked value.
            Dim pbsDate As String = drInfo("PbsDate")
            pbsDate = checkPBSDate(DBLcn, ServerIP, pbsDate)
            drInfo("PbsDate") = pbsDate

            '10.1 Add the details to the sales order transaction and return the uid reference...

            SOuid = updateSOTransation(DBLcn, ServerIP, drInfo, dtProd, dr, drH, WHArea)
            ' A "!" result from the update is rethrown, so the caller still receives a
            ' "!"-prefixed message.
            If Mid(SOuid, 1, 1) = "!" Then Throw New Exception(SOuid)

            'Add success to return message
            Dim buildMessage As String = "Purchase Order: " & SOuid

            'Add the email status
            Dim emlStatus As String = "Email: Not Requested"
            ' The Send flag on the first email row decides whether prepareEmail runs at all.
            Dim sendEml As Boolean = Share.xTrue(dtEmail.Rows(0)("Send"))
            If sendEml Then
                Dim Email As New EmailServer
                Dim Mssge As String = Email.prepareEmail(DBLcn, ServerIP, SOuid, drH, dtEmail, drInfo)
                If Mid(Mssge, 1, 1) = "!" Then
                    ' Every "!" is removed from the email error and the status carries its own
                    ' "!Failed" marker. A failed email does not undo the order that was already
                    ' created.
                    emlStatus = "Email: !Failed to send: " & Mssge.Replace("!", "")
                Else
                    emlStatus = "Email: Success"
                End If
            End If

            ' Order and email status are joined with ";", e.g. "Purchase Order: 123;Email:
            ' Success".
            Dim completeMessage As String = buildMessage & ";" & emlStatus
            Return completeMessage

        Catch ex As Exception
            ' Every exception becomes a returned string with a leading "!", so callers test the
            ' first character rather than catching exceptions.
            Return "!" & ex.Message
        End Try

    End Function

End Class
