Imports System.Web
Imports System.Data
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip

Partial Class PeachAPI
    Inherits System.Web.UI.Page

#Region "General Product Methods"

    ''' <summary>
    ''' Builds one SQL query from the requested fields and filters, runs it against the local
    ''' database or a remote host, and returns the rows as JSON. Tax adjustment is applied last. Any
    ''' failure comes back as a string starting with "!" and never as an exception.
    ''' </summary>
    Private Function getProductDetails(connKey As String, jsonFields As String, jsonFilters As String, WHArea As String, IncExTax As String) As String
        Dim profile As New connectionProfile
        ' The profile supplies the database location and an optional server address. An ErrorMsg
        ' starting with "!" stops the call before any input is read.
        profile = validateDBArray(connKey, False)
        If Mid(profile.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If

        Dim DBLcn As String = profile.DBLcn
        Dim HostIP As String = profile.ServerIP
        Dim sData As String = ""

        Try

            WHArea = xTrim(WHArea, True)
            ' The area is checked before anything else. An area that validateCsgnArea rejects ends
            ' the request with an error message.
            If Not validateCsgnArea(DBLcn, HostIP, WHArea) Then
                Throw New Exception("!Invalid WHArea")
            End If
            ' After upper-casing and trimming, only "I" or "X" is accepted, so a lowercase "i" or
            ' " x " is also valid.
            IncExTax = xTrim(UCase(IncExTax), True)
            If IncExTax <> "I" And IncExTax <> "X" Then
                Throw New Exception("Invalid Tax Request. Must be I = Include or X = Exclude")
            End If
            '------------------------------------------------------------------------------------
            'Convert the JSON fields into a datatable
            '------------------------------------------------------------------------------------
            Dim dt As New DataTable
            Dim dtf As New DataTable
            Dim flds As String = ""
            Dim filts As String = ""
            ' Each row of the fields table names one column in its first cell. An empty or missing
            ' jsonFields leaves the table with no rows, so the request is refused.
            If jsonFields > "" Then dt = convertJSONToDatatable(jsonFields)
            If dt.Rows.Count = 0 Then
                Throw New Exception("No fields requested")
            End If
            '------------------------------------------------------------------------------------
            'Convert the JSON filters into a datatable
            '------------------------------------------------------------------------------------
            If jsonFilters > "" Then
                ' Only the first row of the filter table is read. Each column name is a field name
                ' and its value is the criteria for that field.
                dtf = convertJSONToDatatable(jsonFilters)
                Dim thisField, thisCriteria As String
                thisField = ""
                Dim qry, sign As String
                Dim qrys() As String
                For col As Integer = 0 To dtf.Columns.Count - 1
                    thisField = UCase(dtf.Columns(col).ColumnName)
                    ' Field names that validField rejects for PRODFILTER, and blank criteria, are
                    ' skipped without error. Every accepted filter is joined to the previous ones
                    ' with "and".
                    If validField("PRODFILTER", thisField) Then
                        thisCriteria = dtf.Rows(0).Item(dtf.Columns(col).ColumnName)
                        If thisCriteria > "" Then
                            If filts > "" Then filts = filts & " and "
                            'If this field uses a list of values
                            If InStr(thisCriteria, ",") > 0 Then
                                ' A comma list becomes one bracketed OR group. For example, "A,B"
                                ' on field F gives (product.F='A' or product.F='B'). Each value
                                ' has its quotes doubled, but spaces after the commas are kept.
                                qrys = thisCriteria.Split(",")
                                qry = ""
                                For q As Integer = 0 To qrys.Length - 1
                                    If qry > "" Then qry = qry & " or "
                                    qry = qry & "product." & thisField & "='" & qrys(q).Replace("'", "''") & "'"
                                Next
                                filts = filts & "(" & qry & ")"
                            Else
                                If UCase(thisField) = "PRICELIST" Then
                                    ' PRICELIST is compared as an unquoted number. Val reads
                                    ' leading digits only, so "3x" gives 3 and text with no digits
                                    ' gives 0. The invariant culture keeps the decimal point as
                                    ' ".".
                                    filts = filts & "product." & thisField & "=" & Val(thisCriteria).ToString(System.Globalization.CultureInfo.InvariantCulture)
                                ElseIf UCase(thisField) = "LASTMODIFIED" Then
                                    ' A LASTMODIFIED value whose text is not a date once <, > and
                                    ' = are removed adds no filter at all.
                                    If IsDate(thisCriteria.Replace("<", "").Replace(">", "").Replace("=", "")) Then
                                        sign = ""
                                        If InStr(thisCriteria, "=") > 0 Or InStr(thisCriteria, "<") > 0 Or InStr(thisCriteria, ">") > 0 Then
                                            ' Only the first two characters are checked for a
                                            ' sign. A leading "<=" gives "<=", a single ">" gives
                                            ' ">", and a value starting with anything else keeps the
                                            ' sign empty.
                                            If InStr("<>=", Mid(thisCriteria, 1, 1)) > 0 Then sign = Mid(thisCriteria, 1, 1)
                                            If InStr("<>=", Mid(thisCriteria, 2, 1)) > 0 Then sign = sign & Mid(thisCriteria, 2, 1)
                                            thisCriteria = thisCriteria.Replace("<", "").Replace(">", "").Replace("=", "")
                                        End If
                                        ' With no sign given, the filter means "modified on or
                                        ' after" the date.
                                        If sign = "" Then sign = ">="
                                        ' The date is rewritten with a month abbreviation and
                                        ' wrapped in # marks as a date literal. This keeps day and
                                        ' month order from being misread.
                                        thisCriteria = Format(CDate(thisCriteria), "dd/MMM/yyyy")
                                        filts = filts & "product." & thisField & sign & "#" & thisCriteria & "#"
                                    End If
                                Else
                                    ' Any other field is matched as quoted text, with single
                                    ' quotes doubled so the value stays inside the string literal.
                                    filts = filts & "product." & thisField & "='" & thisCriteria.Replace("'", "''") & "'"
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            '------------------------------------------------------------------------------------
            'Get the field requirements and work out if the area is needed
            '------------------------------------------------------------------------------------
            Dim PictReq As Boolean = False
            Dim fldName As String = ""
            For r As Integer = 0 To dt.Rows.Count - 1
                ' Picture handling is triggered by the name alone, before the field is checked
                ' against either table.
                fldName = Trim(dt.Rows(r).Item(0))
                If LCase(fldName) = "picturefile" Then PictReq = True
                ' With an area given, a field valid for prodcsgn is read from the area table
                ' first. Otherwise the product table is tried. A field valid for neither is
                ' dropped silently.
                If WHArea > "." And validField("prodcsgn", fldName) Then
                    If flds > "" Then flds = flds & ","
                    flds = flds & "prodcsgn." & fldName
                Else
                    If validField("product", fldName) Then
                        If flds > "" Then flds = flds & ","
                        flds = flds & "product." & fldName
                    End If
                End If
            Next
            ' The part code is always present and leads the column list, even when every requested
            ' field was rejected.
            If flds > "" Then
                If InStr(LCase(flds), "product.part") = 0 Then flds = "product.part," & flds
            Else
                flds = "product.part"
            End If
            Dim sql As String = ""
            sql = "Select " & flds & " "
            ' Without an area only Product is read. With an area, the where clause on
            ' prodcsgn.area keeps only parts that have a row for that area.
            If WHArea = "" Then
                sql = sql & "from Product where Product.part > '.' "
            Else
                sql = sql & "from (Product left join Prodcsgn on product.part = prodcsgn.part) "
                sql = sql & "where product.part > '.' and prodcsgn.area = '" & WHArea.Replace("'", "''") & "' "
            End If
            ' Filters are appended after the part condition, so the where clause always starts
            ' with product.part > '.'.
            If filts > "" Then sql = sql & " and " & filts & " "
            sql = sql & "order by product.part"

            Dim ChgBasis As Boolean = False
            Dim da As DataSet
            ' The query is tried at most twice. A first result whose DataSetName starts with "!"
            ' sets ChgBasis, waits through Delay and runs again. A second failure leaves the loop
            ' and is raised below.
            Do
                da = New DataSet
                If HostIP = "" Then
                    ' With no server address the query runs directly against Pbs.mdb at the
                    ' database location.
                    da = GetPBSData(sql, "Product", DBLcn, "Pbs.mdb", 0, True, "", "", False, "")
                Else
                    Dim db As String = "pbs.mdb"
                    Dim mr As String = "0"
                    Dim td As Boolean = True
                    ' Otherwise the SQL and settings are sent to the remote host as a request
                    ' string, with the SQL passed through fnWeb.
                    Dim params As String = "f=getpbsdatadx&sql=" & fnWeb(sql) & "&lcn=" & DBLcn & "&db=" & db & "&maxrecs=" & mr & "&typeData=" & td
                    da = GetServerData(HostIP, params)
                    ' The remote table is renamed so both paths give a table named Product.
                    If da.Tables.Count > 0 Then da.Tables(0).TableName = "Product"
                End If
                If Mid(da.DataSetName, 1, 1) = "!" And Not ChgBasis Then
                    ChgBasis = True
                    Delay()
                Else
                    Exit Do
                End If
            Loop
            If Mid(da.DataSetName, 1, 1) = "!" Then
                Throw New Exception(da.DataSetName)
            End If
            If da.Tables.Count = 0 Then
                Throw New Exception("No Tables generated")
            End If
            ' The UID column is removed so it is not part of the JSON output.
            If da.Tables(0).Columns.Contains("UID") Then
                da.Tables(0).Columns.Remove("UID")
            End If
            If PictReq Then
                ' Pictures are added before the tax step, so a failure there also ends the request
                ' through the catch below.
                da = getProductPictures(DBLcn, da)
            End If
            ' Prices are adjusted to the requested tax basis before the first table is turned into
            ' JSON.
            da = adjustGST(DBLcn, HostIP, da, IncExTax)
            sData = convertDatatableToJSON(da.Tables(0))
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return sData

    End Function

    ''' <summary>
    ''' Returns the requested fields for a list of part codes, keeping the order given. It flags
    ''' codes that do not exist, optionally adds one customer's price and quantity breaks, and
    ''' optionally copies area fields in. Errors are returned as "!" plus the message.
    ''' </summary>
    Private Function getProductPriceAvail(connKey As String, jsonParts As String, jsonFields As String, WHArea As String, custCode As String, IncExTax As String) As String
        Dim profile As New connectionProfile
        profile = validateDBArray(connKey, False)
        If Mid(profile.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If

        Dim DBLcn As String = profile.DBLcn
        Dim HostIP As String = profile.ServerIP
        Dim sData As String = ""

        Try
            'Validate incoming parameters

            custCode = xTrim(custCode, False)
            WHArea = xTrim(WHArea, True)
            If Not validateCsgnArea(DBLcn, HostIP, WHArea) Then
                Throw New Exception("!Invalid WHArea")
            End If
            IncExTax = xTrim(UCase(IncExTax), True)
            If IncExTax <> "I" And IncExTax <> "X" Then
                Throw New Exception("Invalid Tax Request. Must be I = Include or X = Exclude")
            End If

            'Convert the JSON parts and fields into datatables 
            Dim dp As New DataTable            'parts
            Dim dt As New DataTable            'fields
            If jsonParts > "" Then dp = convertJSONToDatatable(jsonParts)
            If jsonFields > "" Then dt = convertJSONToDatatable(jsonFields)
            ' Both the part list and the field list must have at least one row. An empty JSON
            ' string counts as none.
            If dp.Rows.Count = 0 Then Throw New Exception("No products requested")
            If dt.Rows.Count = 0 Then Throw New Exception("No fields requested")

            'Create an empty data table with the product code column in it
            Dim dr As DataRow
            ' This template table holds one empty-UID row per requested part, in request order,
            ' plus a string column for each accepted product field. GetXDS or GetXDX then fills it
            ' by looking up Part.
            Dim daGet As New DataSet
            daGet.Tables.Add("Product")
            daGet.Tables(0).Columns.Add("UID", Type.GetType("System.String"))
            daGet.Tables(0).Columns.Add("Part", Type.GetType("System.String"))
            For r As Integer = 0 To dp.Rows.Count - 1
                dr = daGet.Tables(0).NewRow
                dr("Part") = xTrim(dp.Rows(r).Item(0), False)
                daGet.Tables(0).Rows.Add(dr)
            Next
            Dim PictReq As Boolean = False
            Dim fldName As String = ""
            For r As Integer = 0 To dt.Rows.Count - 1
                fldName = Trim(dt.Rows(r).Item(0))
                If validField("product", fldName) Then
                    ' Here the picture flag is set only when picturefile passes the product field
                    ' check.
                    If LCase(fldName) = "picturefile" Then PictReq = True
                    ' Duplicate field names add their column only once.
                    If Not daGet.Tables(0).Columns.Contains(fldName) Then
                        daGet.Tables(0).Columns.Add(fldName, Type.GetType("System.String"))
                    End If
                End If
            Next

            'get the product data - enough to check if the product code exists or not
            If HostIP = "" Then
                daGet = GetXDS(daGet, DBLcn & "\Pbs.mdb", "Product", "Part", "")
            Else
                Dim dx As String = CreateDXFromDataTable(daGet.Tables(0), 0, False)
                Dim tbl As String = "Product"
                Dim idx1 As String = "Part"
                Dim idx2 As String = ""
                ' The remote lookup sends the template table encoded by CreateDXFromDataTable,
                ' with Part as the only index.
                Dim params As String = "f=GetXDX&dxData=" & fnWeb(dx) & "&lcn=" & DBLcn & "\\pbs.mdb"
                params = params & "&tablename=" & tbl & "&index1=" & idx1 & "&index2=" & idx2
                daGet = GetServerData(HostIP, params)
            End If
            If Mid(daGet.DataSetName, 1, 1) = "!" Then
                Throw New Exception(daGet.DataSetName)
            End If
            If PictReq Then
                daGet = getProductPictures(DBLcn, daGet)
            End If
            ' A row whose UID is still empty after the lookup is treated as an unknown part. It
            ' stays in the output with ValidPart False, so callers see every code they sent.
            daGet.Tables(0).Columns.Add("ValidPart", Type.GetType("System.Boolean"))
            For r As Integer = 0 To daGet.Tables(0).Rows.Count - 1
                If xTrim(daGet.Tables(0).Rows(r).Item("UID"), False) = "" Then
                    daGet.Tables(0).Rows(r).Item("ValidPart") = False
                Else
                    daGet.Tables(0).Rows(r).Item("ValidPart") = True
                End If
            Next
            'Add the price, qtybreak columns
            If custCode > "" Then
                'CHECK IF CUSTOMER IS VALID
                Dim cSql As String = "Select custcode from Customer where custcode = '" & custCode.Replace("'", "''") & "'"
                Dim da As New DataSet
                ' The customer code must exist in the Customer table before any pricing is
                ' requested. Otherwise the call ends with "Customer not found".
                If HostIP = "" Then
                    da = GetPBSData(cSql, "Customer", DBLcn, "Pbs.mdb", 0, True, "", "", False, "")
                Else
                    Dim db As String = "pbs.mdb"
                    Dim mr As String = "0"
                    Dim td As Boolean = True
                    Dim params As String = "f=getpbsdatadx&sql=" & fnWeb(cSql) & "&lcn=" & DBLcn & "&db=" & db & "&maxrecs=" & mr & "&typeData=" & td
                    da = GetServerData(HostIP, params)
                End If
                If Mid(da.DataSetName, 1, 1) = "!" Then
                    Throw New Exception(da.DataSetName)
                End If
                If da.Tables(0).Rows.Count = 0 Then
                    Throw New Exception("Customer not found")
                End If
                Dim dtPrc As New DataTable
                ' Pricing runs on a copy, so its extra columns do not reach the output. Only
                ' CustomerPrice and PricingLevels are copied back.
                dtPrc = daGet.Tables(0).Copy
                If HostIP = "" Then
                    dtPrc = GetCustomerPricingDT(dtPrc, DBLcn, custCode, False, False, False, "", False, "", False)
                Else
                    Dim dx As String = CreateDXFromDataTable(dtPrc, 0, False)
                    Dim params As String = "f=getcustomerpricingdx&dxproduct=" & fnWeb(dx) & "&lcn=" & DBLcn
                    params = params & "&custcode=" & fnWeb(custCode) & "&rebate=false&promoyn=false&F8Only=false&ServerIP="
                    params = params & "&showQtyPriceYN=false&PricingDate=&FuturePricing=false"
                    Dim ds As DataSet = GetServerData(HostIP, params)
                    ' The remote dataset name is stored first so an error name can reach the check
                    ' below. If a table is returned, that table replaces dtPrc along with its own
                    ' name.
                    dtPrc.TableName = ds.DataSetName
                    If ds.Tables.Count > 0 Then
                        dtPrc = ds.Tables(0)
                    End If
                End If
                If Mid(dtPrc.TableName, 1, 1) = "!" Then
                    Throw New Exception(dtPrc.TableName)
                End If
                daGet.Tables(0).Columns.Add("QtyBreak", Type.GetType("System.String"))
                daGet.Tables(0).Columns.Add("CustomerPrice", Type.GetType("System.Double"))
                ' Pricing rows are paired with output rows by position, so the pricing result must
                ' keep the same row count and order as the copy it was given.
                For r As Integer = 0 To daGet.Tables(0).Rows.Count - 1
                    daGet.Tables(0).Rows(r).Item("CustomerPrice") = xVal(dtPrc.Rows(r).Item("CustomerPrice"))
                    daGet.Tables(0).Rows(r).Item("QtyBreak") = xTrim(dtPrc.Rows(r).Item("PricingLevels"), False)
                Next
            End If

            'Add Area-specific information
            If WHArea > "" Then
                'Work out immediately what the part+area combinations are
                Dim daGet2 As New DataSet
                ' A second template table holds one row per requested part with the trimmed area,
                ' in the same order as the parts.
                daGet2.Tables.Add("ProdCsgn")
                daGet2.Tables(0).Columns.Add("UID", Type.GetType("System.String"))
                daGet2.Tables(0).Columns.Add("Area", Type.GetType("System.String"))
                daGet2.Tables(0).Columns.Add("Part", Type.GetType("System.String"))
                For r As Integer = 0 To dp.Rows.Count - 1
                    dr = daGet2.Tables(0).NewRow
                    dr("Part") = xTrim(dp.Rows(r).Item(0), False)
                    dr("Area") = xTrim(WHArea, False)
                    daGet2.Tables(0).Rows.Add(dr)
                Next
                'Get the fields requested plus UID
                Dim UIDReq As Boolean = False
                For r As Integer = 0 To dt.Rows.Count - 1
                    If validField("prodcsgn", dt.Rows(r).Item(0)) Then
                        ' UIDReq becomes True only when at least one new prodcsgn field column is
                        ' added. With none, the area lookup is skipped entirely.
                        If Not daGet2.Tables(0).Columns.Contains(dt.Rows(r).Item(0)) Then
                            UIDReq = True
                            daGet2.Tables(0).Columns.Add(dt.Rows(r).Item(0), Type.GetType("System.String"))
                        End If
                    End If
                Next
                If UIDReq Then
                    If HostIP = "" Then
                        daGet2 = GetXDS(daGet2, DBLcn & "\Pbs.mdb", "ProdCsgn", "Part", "Area")
                    Else
                        Dim dx2 As String = CreateDXFromDataTable(daGet2.Tables(0), 0, False)
                        Dim tbl2 As String = "ProdCsgn"
                        Dim idx21 As String = "Part"
                        Dim idx22 As String = "Area"
                        Dim params2 As String = "f=GetXDX&dxData=" & fnWeb(dx2) & "&lcn=" & DBLcn & "\\pbs.mdb"
                        params2 = params2 & "&tablename=" & tbl2 & "&index1=" & idx21 & "&index2=" & idx22
                        daGet2 = GetServerData(HostIP, params2)
                    End If
                    If Mid(daGet2.DataSetName, 1, 1) = "!" Then
                        Throw New Exception(daGet2.DataSetName)
                    End If
                    Dim fieldname As String
                    Dim dr2, dm As DataRow
                    ' Area rows are paired by position and copied only when the part codes match.
                    ' Values go only into columns that already exist on the output table, which
                    ' were created for fields that validField accepted for product.
                    For r As Integer = 0 To daGet.Tables(0).Rows.Count - 1
                        dm = daGet.Tables(0).Rows(r)
                        dr2 = daGet2.Tables(0).Rows(r)
                        For col As Integer = 0 To dt.Rows.Count - 1
                            fieldname = dt.Rows(col).Item(0)
                            If validField("prodcsgn", fieldname) Then
                                If xTrim(dm.Item("Part"), False) = xTrim(dr2.Item("Part"), False) Then
                                    If daGet.Tables(0).Columns.Contains(fieldname) Then
                                        dm.Item(fieldname) = xTrim(dr2.Item(fieldname), False)
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            End If

            'remove the UID
            If daGet.Tables(0).Columns.Contains("UID") Then
                ' UID was only needed to detect unknown parts, so it is dropped before output.
                daGet.Tables(0).Columns.Remove("UID")
            End If

            'Adjust the price.
            daGet = adjustGST(DBLcn, HostIP, daGet, IncExTax)

            'set the table name. Availability will be added separately
            daGet.Tables(0).TableName = "Product"
            sData = convertDatatableToJSON(daGet.Tables(0))

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return sData

    End Function

#End Region

#Region "Functions (Public)"
    ''' <summary>
    ''' Converts price columns between tax-inclusive and tax-exclusive values. The company settings
    ''' say whether stored prices already include tax. Values change only when the requested basis
    ''' differs from the stored one; otherwise the dataset is returned unchanged.
    ''' </summary>
    Private Function adjustGST(DBLocation As String, ServerIP As String, ds As DataSet, incExTax As String) As DataSet
        ' A missing settings row raises an exception. Because it happens outside the Try below, it
        ' reaches the caller's catch.
        Dim infoRow As DataRow = getInfoFields(DBLocation, ServerIP)
        If IsNothing(infoRow) Then
            Throw New Exception("Cannot get info settings")
        End If

        Dim taxRate As Double
        ' TaxRateG is a percentage turned into a multiplier. For example, 10 gives (100 + 10) /
        ' 100 = 1.1.
        taxRate = (100 + xVal(infoRow("TaxRateG"))) / 100
        ' Only columns with these names, compared in upper case, are adjusted. Any other column
        ' passes through unchanged.
        Dim getCol As String = "CUSTOMERPRICE,PRICE1,PRICE2,PRICE3,PRICE4,PRICE5,PRICE6,PROMO1,PROMO2,PROMO3,PROMO4,PROMO5,PROMO6,FUTURE1,FUTURE2,FUTURE3,FUTURE4,FUTURE5,FUTURE6"
        Dim getColumns() As String = getCol.Split(",")
        Try
            If incExTax = "I" Then
                If Not fnTrue(infoRow("GSTIncPrice")) Then
                    Dim thisCol As String = ""
                    Dim ri As DataRow
                    For r As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        ri = ds.Tables(0).Rows(r)
                        For col As Integer = 0 To ds.Tables(0).Columns.Count - 1
                            thisCol = UCase(ds.Tables(0).Columns(col).ColumnName)
                            If getColumns.Contains(thisCol) Then
                                ' When tax must be added, each listed value is multiplied and
                                ' rounded to two decimals. For example, 20 × 1.1 gives 22.00.
                                ri(thisCol) = Format(fnVal(xVal(ri(thisCol))) * taxRate, "#.#0")
                            End If
                        Next
                    Next
                End If
            ElseIf incExTax = "X" Then
                If fnTrue(infoRow("GSTIncPrice")) Then
                    Dim thisCol As String = ""
                    Dim ri As DataRow
                    For r As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        ri = ds.Tables(0).Rows(r)
                        For col As Integer = 0 To ds.Tables(0).Columns.Count - 1
                            thisCol = UCase(ds.Tables(0).Columns(col).ColumnName)
                            If getColumns.Contains(thisCol) Then
                                ' When tax must be removed, the value is divided instead. For
                                ' example, 22 ÷ 1.1 gives 20.00.
                                ri(thisCol) = Format(fnVal(xVal(ri(thisCol))) / taxRate, "#.#0")
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            ' An error during conversion stops further changes and is passed on to the caller.
            Dim msg As String = ""
            Throw
        End Try
        Return ds
    End Function

#End Region


End Class
