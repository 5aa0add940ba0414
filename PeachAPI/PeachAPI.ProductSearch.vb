' Product search and product detail lookups for the API page, each returning JSON text. Each entry
' point validates the connection key, then fetches delimited DX data: it calls the local DX
' builder when the profile has no server IP, and otherwise sends the same parameters to that
' server with getWebDataCall or GetServerData. A leading "!" marks an error on the validation
' message, on the fetched text and on a returned DataSet's name, and any failure goes back to the
' caller as "!" plus the message rather than as an exception. Product detail results are passed
' through getProductPictures, which adds a pipe-joined list of picture modification dates to each
' row, read from the pics folder under the database location.
Imports PeachOnlineServer
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports FentaZa

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Wraps the table in a new DataSet so the DataSet overload does the work, then returns that
    ''' set's first table. The table must not already belong to another DataSet, because Tables.Add
    ''' rejects such a table.
    ''' </summary>
    Private Function getProductPictures(DBLocation As String, dt As DataTable) As DataTable
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Return getProductPictures(DBLocation, ds).Tables(0)
    End Function

    ''' <summary>
    ''' Fills a picturefilelist column on the first table, one value per row. Any exception is
    ''' swallowed and the set is returned with whatever rows were already filled, so callers never
    ''' see a failure from here.
    ''' </summary>
    Private Function getProductPictures(DBLocation As String, ds As DataSet) As DataSet
        Try
            ' Without both source columns there is nothing to look up, so the set goes back
            ' untouched and gets no picturefilelist column.
            If Not ds.Tables(0).Columns.Contains("part") Or _
                Not ds.Tables(0).Columns.Contains("picturefile") Then
                Return ds
            End If

            If Not ds.Tables(0).Columns.Contains("picturefilelist") Then ds.Tables(0).Columns.Add("picturefilelist")

            Dim location As String = DBLocation
            ' The pictures folder is resolved from the location with "\testsystem" removed, and
            ' the whole path is lower-cased as a side effect. For example, "D:\Data\testsystem"
            ' becomes "d:\data".
            If InStr(location, "\testsystem") > 0 Then
                location = LCase(location).Replace("\testsystem", "")
            End If

            ' The trailing backslash lets file names be appended directly to build full paths.
            Dim picDir As String = location & "\peachonline\pics\"
            ' Exit Try jumps straight to Return ds. The picturefilelist column has already been
            ' added by this point, so it stays empty for every row.
            If Not Directory.Exists(picDir) Then Exit Try

            Dim partNo As String = "", partFN As String = ""
            Dim allExtensions As New List(Of String), picModDates As New List(Of String)
            ' Entries are lower case and are compared with a lower-cased extension, so ".JPG" is
            ' accepted as well.
            allExtensions.AddRange(".jpg,.png,.jpeg".Split(","c))

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                'iterate through product details to add a 'picturefilelist' field to the output
                picModDates.Clear()
                ' picModDates is cleared at the start of each row, so each row's list holds only
                ' its own files.
                Dim dr As DataRow = ds.Tables(0).Rows(i)
                partNo = xTrim(dr.Item("Part"), False)
                ' The part's own pictures are checked in the fixed order jpg, jpeg, png, and each
                ' file that exists adds one getFileModDate value.
                If File.Exists(picDir & partNo & ".jpg") Then picModDates.Add(getFileModDate(picDir & partNo & ".jpg", True, True))
                If File.Exists(picDir & partNo & ".jpeg") Then picModDates.Add(getFileModDate(picDir & partNo & ".jpeg", True, True))
                If File.Exists(picDir & partNo & ".png") Then picModDates.Add(getFileModDate(picDir & partNo & ".png", True, True))

                ' picturefile holds a comma-separated list of extra file names, and each name is
                ' checked against the same pics folder.
                If xTrim(dr.Item("picturefile"), False) > "" Then
                    'Need to add in the supplier part pictures
                    For Each fn As String In xTrim(dr.Item("picturefile"), False).Split(","c)
                        partFN = LCase(Path.GetFileNameWithoutExtension(fn))
                        Dim ext = LCase(Path.GetExtension(fn))
                        ' A name whose base equals the part number is skipped because that file
                        ' was already picked up above. For example, for part "ab1" and picturefile
                        ' "AB1.jpg,ab1-side.png", only ab1-side.png is considered.
                        If allExtensions.Contains(ext) And partFN <> LCase(partNo) Then
                            'now add file mod date to the pictureFile list
                            If System.IO.File.Exists(picDir & xTrim(fn, False)) Then
                                picModDates.Add(getFileModDate(picDir & xTrim(fn, False), True, True))
                            End If
                        End If
                    Next
                End If

                'added completed system picture file list
                dr.Item("picturefilelist") = String.Join("|", picModDates)
            Next

        Catch ex As Exception
            'exit quietly
        End Try
        ' This is reached both on success and after a swallowed exception.
        Return ds
    End Function

    ''' <summary>
    ''' Searches products, alternates and references for strSrch and returns
    ''' {"search":{"product":[...],"alternate":[...],"reference":[...]}}, or "!" plus a message on
    ''' failure.
    ''' </summary>
    Private Function GetProductMultiSearch( _
            ByVal connKey As String, _
            ByVal strSrch As String, _
            ByVal sqlWhere As String, _
            ByVal productsYN As Boolean, _
            ByVal alternatesYN As Boolean, _
            ByVal referenceYN As Boolean, _
            ByVal WHArea As String, _
            Optional ByVal CustCode As String = "", _
            Optional ByVal SuppCode As String = "", _
            Optional ByVal SuppressHidden As Boolean = False) As String

        Dim conn As New connectionProfile
        conn = validateDBArray(connKey, False) 'This version reports up rather than resubmitting requests

        ' The caller gets only a generic message, and the validation text is not passed on.
        If Mid(conn.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If

        Dim location As String = conn.DBLcn, returnData As String = "", ServerIP As String = conn.ServerIP
        Try
            Dim results As New picks
            ' This is thrown inside the Try, so an empty search returns "!Need Search String".
            If strSrch = "" Then Throw New Exception("Need Search String")

            Dim DBName As String = "pbs.mdb"

            ' The same limit of 100 records goes to both the local and the remote call.
            Dim serverData As String = "", maxrecs As Integer = 100 ' <<<< Or whatever you set as the number of records coming back here
            ' When ServerIP is empty the DX search runs in-process. Otherwise the parameters are
            ' sent in a query string: text values are passed through fnWeb, while location, the
            ' booleans and maxrecs are appended as they are.
            If ServerIP = "" Then
                serverData = GetProductMultiSearchDX(strSrch, sqlWhere, productsYN, alternatesYN, referenceYN, WHArea, location, maxrecs, CustCode, SuppCode, False, 1, "", "", False, False)
            Else
                serverData = getWebDataCall(ServerIP, "f=getproductmultisearchdx&strSrch=" & fnWeb(strSrch) & _
                                                "&sqlWhere=" & fnWeb(sqlWhere) & _
                                                "&productsYN=" & productsYN & _
                                                "&alternatesYN=" & alternatesYN & _
                                                "&referenceYN=" & referenceYN & _
                                                "&WHArea=" & fnWeb(WHArea) & _
                                                "&DBLocation=" & location & _
                                                "&maxRec=" & maxrecs & _
                                                "&CustCode=" & fnWeb(CustCode) & _
                                                "&SuppCode=" & fnWeb(SuppCode) & _
                                                "&Rebate=false&PriceQty=1")
            End If

            ' The error text is rethrown and then prefixed again in the Catch, so a remote "!msg"
            ' reaches the caller as "!!msg".
            If Mid(serverData, 1, 1) = "!" Then Throw New Exception(serverData)

            Const recordSplit As String = "~~" 'the dX function splits records with ~~

            ' "~~" is collapsed to one character so String.Split(Char) can cut the segments.
            Dim RecordSplitChar As String = ChrW(31)
            Dim fieldSplitChar As String = Chr(151)
            Dim entitySplitChar As String = Chr(155)
            serverData = serverData.Replace(recordSplit, RecordSplitChar)

            ' The DX text must have at least five segments, in the order product, alternate,
            ' reference, break and supplier. With fewer, the index fails and the error is returned
            ' as "!" text.
            Dim prodDX As String = serverData.Split(RecordSplitChar)(0)
            Dim altDX As String = serverData.Split(RecordSplitChar)(1)
            Dim refDX As String = serverData.Split(RecordSplitChar)(2)
            Dim breakDX As String = serverData.Split(RecordSplitChar)(3)
            Dim suppDX As String = serverData.Split(RecordSplitChar)(4)

            results.ProductDT = New DataTable
            ' CreateTypedDataTableFromDX is used here, unlike the untyped conversion in
            ' GetProductDetailsList.
            results.ProductDT = CreateTypedDataTableFromDX(prodDX)
            results.AlternateDT = New DataTable
            results.AlternateDT = CreateTypedDataTableFromDX(altDX)
            results.ReferenceDT = New DataTable
            results.ReferenceDT = CreateTypedDataTableFromDX(refDX)

            Dim serializer As New JavaScriptSerializer
            ' The limit is raised so that large result sets do not exceed the serializer's default
            ' maximum.
            serializer.MaxJsonLength = 999999999

            'Send back the results
            'We now have dataset of results.   
            Dim outputString As New StringBuilder("")
            Dim jsonProductString As String = "", productJson As String = "", refJson As String = "", alternateJson As String = ""

            outputString.Clear()
            ' Each row is mapped through toJson and the list is serialized as a JSON array.
            ' cleanText then undoes the serializer's escaping. The two blocks below repeat this
            ' for alternates and references.
            jsonProductString = serializer.Serialize(results.ProductDT.Rows.Cast(Of DataRow)().[Select](AddressOf toJson).ToList())
            outputString.Append(cleanText(jsonProductString))
            jsonProductString = outputString.ToString
            productJson = jsonProductString

            outputString.Clear()
            jsonProductString = serializer.Serialize(results.AlternateDT.Rows.Cast(Of DataRow)().[Select](AddressOf toJson).ToList())
            outputString.Append(cleanText(jsonProductString))
            jsonProductString = outputString.ToString
            alternateJson = jsonProductString

            outputString.Clear()
            jsonProductString = serializer.Serialize(results.ReferenceDT.Rows.Cast(Of DataRow)().[Select](AddressOf toJson).ToList())
            outputString.Append(cleanText(jsonProductString))
            jsonProductString = outputString.ToString
            refJson = jsonProductString


            outputString.Clear()
            ' The envelope is built by hand, so each of the three parts must already be a valid
            ' JSON array.
            outputString.Append("{""search"":{")
            outputString.Append("""product"":" & productJson & ",")
            outputString.Append("""alternate"":" & alternateJson & ",")
            outputString.Append("""reference"":" & refJson)
            outputString.Append("}}")

            returnData = outputString.ToString
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return returnData
    End Function

    ''' <summary>
    ''' Looks up details for a JSON list of parts, priced for a customer or else a supplier, and
    ''' returns the rows as JSON with an added picturefilelist field.
    ''' </summary>
    Private Function GetProductDetailsList( _
            ByVal connKey As String, _
            ByVal jsonParts As String, _
            ByVal WHArea As String, _
            ByVal CustCode As String, _
            ByVal SuppCode As String, _
            Optional ByVal ExtraProductFields As String = "", _
            Optional ByVal pricingDate As String = "", _
            Optional ByVal FuturePricing As Boolean = False, _
            Optional altSuppCode As String = "") As String

        Dim conn As New connectionProfile
        conn = validateDBArray(connKey, False) 'This version reports up rather than resubmitting requests

        If Mid(conn.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If

        Dim location As String = conn.DBLcn, returnData As String = "", ServerIP As String = conn.ServerIP
        Dim DBName As String = "pbs.mdb"
        Dim output As String = ""

        Try
            ' An empty list returns "!Need Parts List".
            If jsonParts = "" Then Throw New Exception("Need Parts List")
            Dim inputData As New DataTable
            ' jsonParts must be an object whose first key holds an array of row objects, as read
            ' by convertJSONToDatatable.
            If jsonParts > "" Then inputData = convertJSONToDatatable(jsonParts)
            ' The input must not already contain refpart or qty, or Columns.Add throws and the
            ' call returns an error.
            inputData.Columns.Add("refpart")
            inputData.Columns.Add("qty")
            Dim dxProd As String = "", dr As DataRow
            dxProd = CreateDXFromDataTable(inputData, 0, False)

            ' The customer must exist. Once it is confirmed, SuppCode is cleared, so the supplier
            ' check is skipped and details are fetched for the customer alone.
            If CustCode > "" Then
                Dim sql As String = "Select custcode from Customer where custcode = '" & CustCode.Replace("'", "''") & "'"
                Dim custds As New DataSet
                If ServerIP = "" Then
                    custds = GetPBSData(sql, "Customer", location, "Pbs.mdb", 0, True, "", "", False, "")
                Else
                    custds = GetServerData(ServerIP, "f=getpbsdatadx&sql=" & _
                                fnWeb(sql) & "&lcn=" & location & _
                                "&db=" & DBName & "&maxrecs=0&typeData=True")
                End If
                ' A DataSet name starting with "!" carries the error from either data path.
                If Mid(custds.DataSetName, 1, 1) = "!" Then Throw New Exception(custds.DataSetName)
                If custds.Tables(0).Rows.Count = 0 Then Throw New Exception("Customer not found")
                SuppCode = ""
            End If

            If SuppCode > "" Then
                Dim sql As String = "Select suppcode from Supplier where SuppCode = '" & SuppCode.Replace("'", "''") & "'"
                Dim suppcheck As New DataSet
                If ServerIP = "" Then
                    suppcheck = GetPBSData(sql, "Supplier", location, "Pbs.mdb", 0, True, "", "", False, "")
                Else
                    suppcheck = GetServerData(ServerIP, "f=getpbsdatadx&sql=" & _
                                fnWeb(sql) & "&lcn=" & location & _
                                "&db=" & DBName & "&maxrecs=0&typeData=True")
                End If
                If Mid(suppcheck.DataSetName, 1, 1) = "!" Then Throw New Exception(suppcheck.DataSetName)
                If suppcheck.Tables(0).Rows.Count = 0 Then Throw New Exception("Supplier not found")
            End If

            ' PictureFile is always requested so the picture step has a source column. For
            ' example, "Colour,Size" becomes "Colour,Size,PictureFile".
            If ExtraProductFields > "" Then
                ExtraProductFields += ",PictureFile"
            Else
                ExtraProductFields = "PictureFile"
            End If

            ' Rebate is fixed at False for both the local and the remote call.
            Dim Rebate As Boolean = False, products As String = "", maxrecs As Integer = 100 ' <<<< Or whatever you set as the number of records coming back here
            If ServerIP = "" Then
                products = GetProductDetailsDX(dxProd, WHArea, CustCode, SuppCode, location, Rebate, ExtraProductFields, pricingDate, FuturePricing, altSuppCode)
            Else
                products = getWebDataCall(ServerIP, "f=GetProductDetailsDX&dxProd=" & fnWeb(dxProd) & _
                                                "&WHArea=" & fnWeb(WHArea) & _
                                                "&CustCode=" & fnWeb(CustCode) & _
                                                "&SuppCode=" & fnWeb(SuppCode) & _
                                                "&DBLocation=" & location & _
                                                "&Rebate=" & Rebate & _
                                                "&ExtraProductFields=" & fnWeb(ExtraProductFields) & _
                                                "&pricingDate=" & fnWeb(pricingDate) & _
                                                "&FuturePricing=" & FuturePricing & _
                                                "&altSuppCode=" & fnWeb(altSuppCode))
            End If

            If Mid(products, 1, 1) = "!" Then Throw New Exception(products)

            Dim results As New DataTable

            results = CreateDataTableFromDX(products)

            'PEAK-13480 change pic mod dates - also added a wrapper function (getProductPictures) to enhance this functionality
            For i As Integer = 0 To results.Rows.Count - 1
                dr = results.Rows(i)
                dr.Item("picturefile") = xTrim(dr.Item("PictureFile"), False)
            Next
            results.Columns.Remove("PictureFile")

            ' Picture dates are looked up under the unmodified database location, and
            ' getProductPictures removes any "\testsystem" part itself.
            results = getProductPictures(location, results)

            ' The result is wrapped under the table's name, or under "datatable" when the name is
            ' empty.
            output = convertDatatableToJSON(results)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return output
    End Function

End Class
