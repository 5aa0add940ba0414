' Three read-only lookups return JSON built from database data. The first gives a product's full
' control record with seven related sections, the second a stock transaction product search with
' embedded JSON columns, and the third a customer record limited to approved fields. Each one
' validates the connection key with validateDBArray. It then calls its data helper directly when
' ServerIP is empty, or sends the same parameters to the server as a query string. Helpers signal
' failure with a leading "!", which is turned into an exception and returned to the caller as "!"
' plus the message.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns {"productcontrol":{...}} for one part. It holds a product section and seven related
    ''' sections, each an array of row objects whose values are all strings.
    ''' </summary>
    Private Function GetProductControlData(ByVal connKey As String, ByVal productcontrolfields As String, ByVal part As String, ByVal Area As String) As String
        Dim connProfile As New connectionProfile
        connProfile = validateDBArray(connKey, False)
        If Mid(connProfile.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"
        Dim dbLcn, serverIP, callString As String
        dbLcn = connProfile.DBLcn
        serverIP = connProfile.ServerIP
        Dim fnReturn As String = ""
        Try
            Dim lcDtaProduct, lcDtaPartLoc, lcDtaAlt, lcDtaCsgn, lcDtaGrph, lcDtaPDF, lcDtaPack, lcDtaKit As DataTable

            If part = "" Then Throw New Exception("Need PartNo")
            ' An empty field list falls back to the token "[productcontrolfields]", which is
            ' passed on unchanged. The picture alias is then appended, whatever the caller
            ' supplied.
            If productcontrolfields = "" Then productcontrolfields = "[productcontrolfields]"
            productcontrolfields &= ",picturefile as piclist" '   - productcontrolfields includes piclist field

            ' Fixed arguments: no navigation, no buffered records, all three optional sections
            ' requested, and no update, table or filter.
            Dim navigate, buffRecs As Integer
            navigate = 0 : buffRecs = 0 : Dim prodAltYN, prodCsgnYN, prodGrphYN As Boolean
            prodAltYN = True : prodCsgnYN = True : prodGrphYN = True
            Dim filterSQL, dxUpdate, dxTable, dbChoice As String
            filterSQL = "" : dxUpdate = "" : dxTable = "" : dbChoice = "pbs.mdb"

            Dim dx As String = ""
            If serverIP = "" Then
                dx = GetProductDataDX(productcontrolfields, part, navigate, buffRecs, dbLcn, dbChoice, Area, prodAltYN, prodCsgnYN, prodGrphYN, dxUpdate, dxTable, filterSQL)
            Else
                callString = "f=GetProductDataDX&productcontrolfields=" & fnWeb(productcontrolfields) & "&part=" & fnWeb(part) & _
                             "&navigate=" & navigate & "&bufferRecords=" & buffRecs & "&DBLocation=" & dbLcn & "&db=" & dbChoice & "&Area=" & fnWeb(Area) & _
                             "&ProdAlt=" & prodAltYN & "&ProdCsgn=" & prodCsgnYN & "&ProdGrph=" & _
                             prodGrphYN & "&dxUpdate=" & dxUpdate & "&dxTable=" & dxTable & "&filterSQL=" & filterSQL
                dx = getWebDataCall(serverIP, callString)
            End If
            If Mid(dx, 1, 1) = "!" Then Throw New Exception(dx)

            '------------
            'dx spliting 
            '------------
            Dim dxSep1 As String = ChrW(31) : Dim dxSep2 As String = ChrW(30) : Dim dxSep3 As String = ChrW(29)
            ' The result is a single string of eight sections, and "~~" is normalised to ChrW(31)
            ' before splitting. Sections are read by position in the order product, alt, csgn,
            ' grph, partloc, pdf, pack, kit. A result with fewer than eight sections raises an
            ' index error, which comes back as a "!" message.
            dx = dx.Replace("~~", dxSep1)
            Dim dxlclsProductDetails, dxlclsPartLoc, dxlclsAlt, dxlclsCsgn, dxlclsGrph, dxlclsKit, dxlclsPack, dxlclsPDF As String
            dxlclsProductDetails = dx.Split(dxSep1)(0)
            dxlclsAlt = dx.Split(dxSep1)(1)
            dxlclsCsgn = dx.Split(dxSep1)(2)
            dxlclsGrph = dx.Split(dxSep1)(3)
            dxlclsPartLoc = dx.Split(dxSep1)(4)
            dxlclsPDF = dx.Split(dxSep1)(5)
            dxlclsPack = dx.Split(dxSep1)(6)
            dxlclsKit = dx.Split(dxSep1)(7)


            lcDtaProduct = New DataTable
            lcDtaProduct = CreateDataTableFromDX(dxlclsProductDetails)


            '------------
            ' get pictures
            '------------
            For r As Integer = 0 To lcDtaProduct.Rows.Count - 1
                Dim newDR As DataRow = lcDtaProduct.Rows(r)
                newDR.Item("picturefile") = xTrim(newDR.Item("picturefileaspiclist"), False)
            Next
            lcDtaProduct.Columns.Remove("picturefileaspiclist")

            ' Only the product table goes through getProductPictures. The seven other sections are
            ' converted as they arrive.
            lcDtaProduct = getProductPictures(dbLcn, lcDtaProduct)

            lcDtaAlt = New DataTable
            lcDtaAlt = CreateDataTableFromDX(dxlclsAlt)
            lcDtaCsgn = New DataTable
            lcDtaCsgn = CreateDataTableFromDX(dxlclsCsgn)
            lcDtaGrph = New DataTable
            lcDtaGrph = CreateDataTableFromDX(dxlclsGrph)
            lcDtaPartLoc = New DataTable
            lcDtaPartLoc = CreateDataTableFromDX(dxlclsPartLoc)
            lcDtaPDF = New DataTable
            lcDtaPDF = CreateDataTableFromDX(dxlclsPDF)
            lcDtaPack = New DataTable
            lcDtaPack = CreateDataTableFromDX(dxlclsPack)
            lcDtaKit = New DataTable
            lcDtaKit = CreateDataTableFromDX(dxlclsKit)

            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            js.MaxJsonLength = 999999999
            Dim json As String
            Dim sb As New StringBuilder("")
            Dim alt, csgn, grph, locn, pdf, pack, kit, json_product As String
            json = ""
            json_product = ""
            alt = ""
            csgn = ""
            grph = ""

            locn = ""
            pdf = ""
            pack = ""
            kit = ""

            sb.Clear()
            ' Each section is serialized the same way: one dictionary per row, keyed by column
            ' name with ToString values, then passed through cleanText. The same block repeats for
            ' the seven related sections. A table with no rows serializes as an empty array.
            json = js.Serialize(
                From dr As DataRow In lcDtaProduct.Rows
                Select lcDtaProduct.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            json_product = json
            sb.Clear()
            json = js.Serialize(
                From dr3 As DataRow In lcDtaAlt.Rows
                Select lcDtaAlt.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr3(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            alt = json
            sb.Clear()
            json = js.Serialize(
                From dr4 As DataRow In lcDtaCsgn.Rows
                Select lcDtaCsgn.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr4(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            csgn = json
            sb.Clear()
            json = js.Serialize(
                From dr5 As DataRow In lcDtaGrph.Rows
                Select lcDtaGrph.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr5(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            grph = json

            sb.Clear()
            json = js.Serialize(
            From dr6 As DataRow In lcDtaPartLoc.Rows
            Select lcDtaPartLoc.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr6(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            locn = json

            sb.Clear()
            json = js.Serialize(
            From dr7 As DataRow In lcDtaPDF.Rows
            Select lcDtaPDF.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr7(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            pdf = json

            sb.Clear()
            json = js.Serialize(
            From dr8 As DataRow In lcDtaPack.Rows
            Select lcDtaPack.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr8(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            pack = json

            sb.Clear()
            json = js.Serialize(
                From dr9 As DataRow In lcDtaKit.Rows
                Select lcDtaKit.Columns.Cast(Of DataColumn)().ToDictionary(Function(col) col.ColumnName, Function(col) dr9(col.ColumnName).ToString())
            )
            sb.Append(cleanText(json))

            json = sb.ToString
            kit = json

            sb.Clear()

            ' Sections are concatenated as raw JSON, not re-serialized, in the same order as the
            ' split above. Each fragment must already be valid JSON for the wrapper to parse.
            sb.Append("{""productcontrol"":{")
            sb.Append("""product"":" & json_product & ",")
            sb.Append("""prodalt"":" & alt & ",")
            sb.Append("""prodcsgn"":" & csgn & ",")
            sb.Append("""prodgrph"":" & grph & ",")
            sb.Append("""prodlcn"":" & locn & ",")
            sb.Append("""prodpdf"":" & pdf & ",")
            sb.Append("""prodpack"":" & pack & ",")
            sb.Append("""prodkit"":" & kit & "")

            sb.Append("}}")
            fnReturn = sb.ToString()

        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return fnReturn
    End Function

    ''' <summary>
    ''' Searches stock transaction products by ID and returns the rows as JSON. Three columns hold
    ''' JSON text, and they are emitted as nested JSON rather than as strings.
    ''' </summary>
    Private Function GetStktransProdData(ByVal connKey As String, ByVal srchID As String, ByVal WHArea As String) As String

        Dim connProfile As New connectionProfile
        connProfile = validateDBArray(connKey, False)
        If Mid(connProfile.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"
        Dim dbLcn, serverIP, callString As String
        dbLcn = connProfile.DBLcn
        serverIP = connProfile.ServerIP
        Dim fnReturn As String = ""
        Try
            If srchID = "" Then Throw New Exception("Need search ID")
            Dim AreaDetailsYN As Boolean = False
            ' Any non-empty area turns on area details in the lookup.
            If WHArea > "" Then AreaDetailsYN = True

            Dim dx As String = ""
            If serverIP = "" Then
                dx = GetStktransProductDX(srchID, WHArea, dbLcn, AreaDetailsYN)
            Else
                callString = "f=getstktransproductdx&srchID=" & fnWeb(srchID) & "&WHArea=" & fnWeb(WHArea) & _
                             "&DBLocation=" & dbLcn & "&AreaDetailsYN=" & AreaDetailsYN
                dx = getWebDataCall(serverIP, callString)
            End If
            If Mid(dx, 1, 1) = "!" Then Throw New Exception(dx)
            ' An empty result, as opposed to a "!" error, is reported as the search ID not being
            ' found.
            If dx = "" Then Throw New Exception(srchID & " not found")

            Dim dta As New DataTable
            dta = CreateDataTableFromDX(dx)

            dta = getProductPictures(dbLcn, dta)

            ' Two placeholder characters protect the JSON columns during conversion. dxSep1 stands
            ' in for each double quote, and dxSep2 marks both ends of the value.
            Dim dxSep1 As String = Chr(255) : Dim dxSep2 As String = Chr(254)

            Dim bangDoubleQuote As String = """"
            Dim bangDoublePipe As String = dxSep2 + "[]" + dxSep2
            Dim bangDoubleCurly As String = dxSep2 + "{}" + dxSep2
            For r As Integer = 0 To dta.Rows.Count - 1
                Dim newDR As DataRow = dta.Rows(r)

                ' Empty PackingDetails becomes {}, and empty AreaDetails or LocationList become
                ' [], so each column always carries a JSON value. All three columns must exist in
                ' the result.
                If xTrim(newDR.Item("PackingDetails"), False) = "" Then
                    newDR.Item("PackingDetails") = bangDoubleCurly
                Else
                    ' Quotes are replaced first so the converter has none to escape. For example,
                    ' {"Qty":"2"} is stored with each quote as dxSep1 and with dxSep2 at both
                    ' ends.
                    newDR.Item("PackingDetails") = dxSep2 & newDR.Item("PackingDetails").replace(bangDoubleQuote, dxSep1) & dxSep2
                End If

                If xTrim(newDR.Item("AreaDetails"), False) = "" Then
                    newDR.Item("AreaDetails") = bangDoublePipe
                Else
                    newDR.Item("AreaDetails") = dxSep2 & newDR.Item("AreaDetails").replace(bangDoubleQuote, dxSep1) & dxSep2
                End If

                If xTrim(newDR.Item("LocationList"), False) = "" Then
                    newDR.Item("LocationList") = bangDoublePipe
                Else
                    newDR.Item("LocationList") = dxSep2 & newDR.Item("LocationList").replace(bangDoubleQuote, dxSep1) & dxSep2
                End If

            Next

            fnReturn = convertDatatableToJSON(dta)
            ' Undoes the wrapping in order. Placeholders turn back into quotes, then a quote
            ' followed by dxSep2 and a dxSep2 followed by a quote are removed. Where the converter
            ' wrote the wrapped value inside quotes, this strips those quotes too, so
            ' "PackingDetails":"{...}" ends as "PackingDetails":{...}.
            fnReturn = fnReturn.Replace(dxSep1, bangDoubleQuote)
            fnReturn = fnReturn.Replace(bangDoubleQuote + dxSep2, "")
            fnReturn = fnReturn.Replace(dxSep2 + """", "")
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return fnReturn

    End Function


    ''' <summary>
    ''' Returns one customer as JSON, selecting custcode plus any requested fields that validField
    ''' allows for "CustomerGet".
    ''' </summary>
    Private Function getCustomerDetails(ByVal connKey As String, ByVal custCode As String, ByVal jsonFields As String) As String

        Dim connProfile As New connectionProfile
        connProfile = validateDBArray(connKey, False)
        If Mid(connProfile.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"
        Dim dbLcn, serverIP, callString As String
        dbLcn = connProfile.DBLcn
        serverIP = connProfile.ServerIP

        Dim fnretun As String = ""
        Try
            ' The code is trimmed before the empty check, so a value of spaces only is rejected.
            custCode = Trim(custCode)
            If custCode = "" Then Throw New Exception("CustCode not provided")

            Dim dtaFields As New DataTable
            Dim jsonSQL As String = ""
            If jsonFields > "" Then dtaFields = convertJSONToDatatable(jsonFields)

            ' jsonFields is read as rows whose first column is a field name, and names that
            ' validField refuses are skipped without error. For example, fields name and bogus
            ' with only name allowed give "customer.custcode,customer.name". With none allowed,
            ' the query selects customer.custcode alone.
            For r As Integer = 0 To dtaFields.Rows.Count - 1
                If validField("CustomerGet", CStr(dtaFields.Rows(r).Item(0))) = True Then
                    If jsonSQL > "" Then jsonSQL &= ","
                    jsonSQL = jsonSQL & "customer." & dtaFields.Rows(r).Item(0)
                End If
            Next
            If jsonSQL > "" Then
                ' custcode is added at the front only when the list does not already mention it,
                ' compared case-insensitively.
                If InStr(LCase(jsonSQL), "customer.custcode") = 0 Then
                    jsonSQL = "customer.custcode," & jsonSQL
                End If
            Else
                jsonSQL = "customer.custcode"
            End If

            Dim strSQL As String = ""
            strSQL = "Select  " & jsonSQL & " "
            ' Single quotes in the code are doubled so it stays one SQL string literal. For
            ' example, O'Neil becomes O''Neil.
            strSQL &= "from Customer where customer.custcode = '" & custCode.Replace("'", "''") & "'"
            Dim dsA As New DataSet
            If serverIP = "" Then
                dsA = GetPBSData(strSQL, "Customer", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
            Else
                callString = "f=getpbsdatadx&sql=" & fnWeb(strSQL) & "&lcn=" & dbLcn & _
                             "&db=" & "pbs.mdb" & "&maxrecs=" & "0" & "&typeData=" & True
                dsA = GetServerData(serverIP, callString)
                ' The local path names the table "Customer" through its argument, and the server
                ' result is renamed to match.
                If dsA.Tables.Count > 0 Then dsA.Tables(0).TableName = "Customer"
            End If
            If Mid(dsA.DataSetName, 1, 1) = "!" Then Throw New Exception(dsA.DataSetName)
            If dsA.Tables.Count = 0 Then Throw New Exception("No Tables generated")
            ' A query that runs but returns no rows is reported as the customer not being found.
            If dsA.Tables(0).Rows.Count = 0 Then Throw New Exception("Customer Not Found")

            fnretun = convertDatatableToJSON(dsA.Tables(0))
        Catch ex As Exception
            Return "!" + ex.Message
        End Try
        Return fnretun
    End Function

End Class
