Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Data.Odbc
Imports System.Text
Imports System.Web.UI.WebControls
Imports PeachOnlineServer
Imports FentaZa
Imports System.Uri
Imports System.Web.Script.Serialization
Imports System.Math
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Xml.XPath


Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

#Region "transaction module"

    ''' <summary>
    ''' Builds a query over pbstrans, and optionally its stktrans lines, from JSON lists of
    ''' requested fields and filters. It runs the query locally or through the remote data server
    ''' and returns the rows as JSON. The connection key is checked first. The date, transaction
    ''' type, field lists and filters are then turned into SQL fragments that both output layouts
    ''' share. With splitHF, one row per transaction comes back and a second query supplies stock
    ''' lines, which are nested into a Details column. Otherwise a single joined query yields one
    ''' row per stock line, and any failure returns "!" followed by the message.
    ''' </summary>
    Private Function filterTransactionRange(connKey As String, trnType As String, transDate As String, jsonPbsFields As String, jsonStkFields As String, jsonFilters As String, splitHF As Boolean) As String
        'fields (if blank then defaults to pbstrans.id, pbstrans.duedate)
        'NOTE: filters will be vertical "," will be used for OR and AND will be implied

        Dim conn = New connectionProfile

        ' Validation reports failure through an ErrorMsg starting with "!"; the caller only
        ' receives a generic message, not that detail.
        conn = validateDBArray(connKey, False)

        If Mid(conn.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"

        ' DBLcn is passed to every query, and an empty ServerIP means the databases are read
        ' locally; otherwise each query is sent to that server.
        Dim dbLcn = conn.DBLcn
        Dim serverIP = conn.ServerIP
        Dim jsonString = ""
        Dim maxRecs = 0
        Try
            'check transDate
            If xTrim(transDate) = "" Then
                ' With no date, no date condition is added, and the header query is capped at 100
                ' rows; the cap is used only where the splitHF query is built.
                maxRecs = 100
            Else
                If Not (IsDate(transDate)) Then Throw New Exception("Invalid TransDate")
                ' The month is written as a word, which keeps day and month unambiguous when the
                ' date is embedded between # delimiters in the SQL.
                transDate = Format(CType(transDate, Date), "dd/MMM/yyyy")
                If Not (IsDate(transDate)) Then Throw New Exception("Invalid TransDate conversion to dd/MMM/yyyy")
            End If

            trnType = UCase(Trim(trnType))
            ' Only these three codes get past this check, so trnType can be placed directly in the
            ' SQL below.
            If trnType <> "CO" And trnType <> "IE" And trnType <> "SO" Then Throw New Exception("TrnType must be CO for Order or IE for Invoice or SO for Supplier Order")

            Dim fldTable As New DataTable("fields")
            Dim fldTable2 As New DataTable("fields")
            Dim filterTable As New DataTable("filters")

            Dim pbsTransFields = ""
            Dim stkTransFields = ""
            Dim pbsTransFilters = ""

            'extract dt
            If jsonPbsFields > "" Then fldTable = convertJSONToDatatable(jsonPbsFields) Else pbsTransFields = "pbstrans.id,pbstrans.duedate"

            ' Each row's first column names a field; names that validField rejects are dropped
            ' silently, and a name already in the list is not added again. TransTime is read from
            ' the pbstime column and aliased back, giving pbstrans.pbstime as TransTime.
            For r = 0 To fldTable.Rows.Count - 1
                Dim pbsTransFld = xTrim(fldTable.Rows(r)(0))
                If validField("PBSTRANSFLD", pbsTransFld) Then
                    If InStr(LCase(pbsTransFields), "pbstrans." & pbsTransFld) = 0 Then
                        If LCase(pbsTransFld) = "transtime" Then pbsTransFld = "pbstime as " & pbsTransFld
                        If pbsTransFields > "" Then pbsTransFields = pbsTransFields & ","
                        pbsTransFields = pbsTransFields & "pbstrans." & pbsTransFld
                    End If
                End If
            Next

            ' The id is always selected because the split layout matches stock lines to their
            ' header rows by it.
            If InStr(LCase(pbsTransFields), "pbstrans.id") = 0 Then
                If pbsTransFields > "" Then pbsTransFields = pbsTransFields & ","
                pbsTransFields = pbsTransFields & "pbstrans.id"
            End If

            ' Stock fields follow the same rules; when none are given, stkTransFields stays empty
            ' and neither layout joins stktrans.
            If jsonStkFields > "" Then fldTable2 = convertJSONToDatatable(jsonStkFields)
            For r = 0 To fldTable2.Rows.Count - 1
                'stock transaction fields
                If validField("STKTRANSFLD", fldTable2.Rows(r)(0)) Then
                    If InStr(LCase(stkTransFields), "stktrans." & fldTable2.Rows(r)(0)) = 0 Then
                        If stkTransFields > "" Then stkTransFields = stkTransFields & ","
                        stkTransFields = stkTransFields & "stktrans." & fldTable2.Rows(r)(0)
                    End If
                End If
            Next

            'add stktrans.id if necessary
            If fldTable2.Rows.Count > 0 Then
                ' Once any stock field row exists, stktrans.id is appended, even if validField
                ' rejected every requested name.
                If InStr(LCase(stkTransFields), "stktrans.id") = 0 Then
                    If stkTransFields > "" Then stkTransFields = stkTransFields & ","
                    stkTransFields = stkTransFields & "stktrans.id"
                End If
            End If

            'extract filters/convert to SQL
            If jsonFilters > "" Then
                ' The filter JSON is read as one object: each key is a column and only row 0 is
                ' used. For example {"CustCode":"A1,B2","BatchNo":"7"} becomes
                ' (pbstrans.CUSTCODE='A1' or pbstrans.CUSTCODE='B2') and pbstrans.BATCHNO=7; keys
                ' that fail validField and empty values are skipped.
                filterTable = convertJSONToDatatable(jsonFilters)
                Dim fName = ""
                For f = 0 To filterTable.Columns.Count - 1
                    fName = UCase(filterTable.Columns(f).ColumnName)
                    If validField("PBSTRANSFILT", fName) Then
                        Dim filts As String = filterTable.Rows(0)(filterTable.Columns(f).ColumnName)
                        If filts > "" Then
                            If pbsTransFilters > "" Then pbsTransFilters = pbsTransFilters & " and "
                            If InStr(filts, ",") > 0 Then
                                Dim fType = filts.Split(",")
                                Dim flts = ""
                                For ft = 0 To fType.Length - 1
                                    If flts > "" Then flts = flts & " or "
                                    ' BATCHNO values go through Val unquoted, so a non-numeric
                                    ' value becomes 0; other values are quoted, with any single
                                    ' quote doubled.
                                    If fName = "BATCHNO" Then
                                        flts = flts & "pbstrans." & fName & "=" & Val(fType(ft)) & ""
                                    Else
                                        flts = flts & "pbstrans." & fName & "='" & fType(ft).Replace("'", "''") & "'"
                                    End If
                                Next
                                pbsTransFilters = pbsTransFilters & "(" & flts & ")"
                            Else
                                'single filter
                                If fName = "BATCHNO" Then
                                    pbsTransFilters = pbsTransFilters & "pbstrans." & fName & "=" & Val(filts) & ""
                                Else
                                    pbsTransFilters = pbsTransFilters & "pbstrans." & fName & "='" & filts.Replace("'", "''") & "'"
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' IE reads pbs.mdb, while CO and SO read pbo.mdb.
            Dim dbFile = "pbs.mdb"
            If trnType = "CO" Then dbFile = "pbo.mdb"
            If trnType = "SO" Then dbFile = "pbo.mdb"

            If splitHF Then
                'Header Line format picked up dynamically by tokens
                Dim sSQL = "Select " & pbsTransFields
                ' Top applies only when no date was given, limiting the undated header list to 100
                ' transactions.
                If maxRecs > 0 Then sSQL = "Select Top " & maxRecs & " " & pbsTransFields
                sSQL = sSQL & " from pbstrans "
                ' The internet column is taken from the customer table, so the field is renamed
                ' and a join on custcode is added.
                If InStr(LCase(sSQL), "pbstrans.internet") > 0 Then
                    sSQL = Replace(sSQL, "pbstrans.internet", "customer.internet", , , CompareMethod.Text)
                    sSQL = sSQL & " inner join pbs.customer on pbstrans.custcode = customer.custcode "
                End If
                sSQL = sSQL & " where "
                If transDate > "" Then sSQL = sSQL & " pbstrans.duedate =#" & transDate & "# and "

                ' Conditions follow where in the order date, type, filters; the date part ends
                ' with "and", and the filters are prefixed with "and", so the clause stays valid
                ' whichever parts are present.
                sSQL = sSQL & " pbstrans.trntype = '" & trnType & "' "

                If pbsTransFilters > "" Then sSQL = sSQL & "and " & pbsTransFilters

                Dim ds As New DataSet
                If serverIP = "" Then
                    ds = GetPBSData(sSQL, "Pbstrans", dbLcn, dbFile, 0, True, "", "", False, "")
                Else
                    Dim pDBName = "0"
                    Dim typeData = True
                    Dim stringData As String
                    ' The remote request names getpbsdatadx and sends the SQL after fnWeb, the
                    ' location, the database file, a maxrecs of 0 and typeData, which concatenates
                    ' as True.
                    stringData = "f=getpbsdatadx&sql=" & fnWeb(sSQL) & "&lcn=" & dbLcn & "&db=" & dbFile & "&maxrecs=" & pDBName & "&typeData=" & typeData
                    ds = GetServerData(serverIP, stringData)
                End If
                ' Both data paths signal errors by a DataSetName starting with "!", which is
                ' rethrown so the message reaches the "!" result.
                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
                If ds.Tables.Count = 0 Then Throw New Exception("No Table Generated")

                If stkTransFields > "" Then
                    Dim sSQL2 = "Select " & stkTransFields
                    ' The stock query repeats the header's date, type and filter conditions,
                    ' ordered by id then line number, so each transaction's lines arrive together.
                    sSQL2 = sSQL2 & " from pbstrans inner join stktrans on pbstrans.id = stktrans.id where "
                    If transDate > "" Then sSQL2 = sSQL2 & " pbstrans.duedate =#" & transDate & "# and "
                    sSQL2 = sSQL2 & " pbstrans.trntype = '" & trnType & "' "
                    If pbsTransFilters > "" Then sSQL2 = sSQL2 & " and " & pbsTransFilters
                    sSQL2 = sSQL2 & " order by pbstrans.id, stktrans.lne"

                    Dim cr = New DataSet
                    If serverIP = "" Then
                        cr = GetPBSData(sSQL2, "Stktrans", dbLcn, dbFile, 0, True, "", "", False, "")
                    Else
                        Dim pDBName = "0"
                        Dim typeData = True
                        Dim stringData As String
                        stringData = "f=getpbsdatadx&sql=" & fnWeb(sSQL2) & "&lcn=" & dbLcn & "&db=" & dbFile & "&maxrecs=" & pDBName & "&typeData=" & typeData
                        cr = GetServerData(serverIP, stringData)
                    End If
                    If Mid(cr.DataSetName, 1, 1) = "!" Then Throw New Exception(cr.DataSetName)

                    'repeat through pbs table and add details line which will contain all the Stktransactions
                    ds.Tables(0).Columns.Add("Details", System.Type.GetType("System.String"))
                    ' For each header row, the matching stock lines are selected by id, serialised
                    ' to a JSON array through ConvertRowToDictionary_INT_TEXT and cleanText, and
                    ' stored as text in Details. A transaction with no stock lines serialises as
                    ' an empty array before cleanText.
                    Dim sbString = New StringBuilder("")
                    For Each dRow As DataRow In ds.Tables(0).Rows
                        ' Select compares id as quoted text against the stock table's id column.
                        Dim crSel As String = "id = '" & dRow("id") & "'"
                        Dim crData As DataRow() = cr.Tables(0).Select(crSel)

                        sbString.Clear()
                        Dim jsonSerialiser = New JavaScriptSerializer
                        ' The limit is raised far above the serializer's default so a transaction
                        ' with many lines does not throw.
                        jsonSerialiser.MaxJsonLength = 999999999
                        Dim cJSON As String = ""

                        cJSON = jsonSerialiser.Serialize(
                        From row In crData
                        Select ConvertRowToDictionary_INT_TEXT(row)
                        )
                        sbString.Append(cleanText(cJSON))

                        cJSON = sbString.ToString
                        dRow("Details") = cJSON
                    Next
                End If

                Dim pbsDT As New DataTable("Header")
                ' The table is renamed Header before cleanDuplicateDTHeaders, and that function's
                ' result, not the empty pbsDT created above, is the table converted.
                ds.Tables(0).TableName = "Header"
                pbsDT = cleanDuplicateDTHeaders(ds.Tables(0))
                jsonString = convertDatatableToJSON(pbsDT)
            Else
                'vertical
                '2) put in ORDERBY clause

                Dim sSQL = "Select " & pbsTransFields
                ' The joined form repeats the header columns on every stock line. Access-style SQL
                ' needs each extra join parenthesised, so the outer bracket is closed after the
                ' customer join or on its own.
                If stkTransFields > "" Then
                    sSQL = sSQL & "," & stkTransFields
                    sSQL = sSQL & " from ((pbstrans inner join stktrans on pbstrans.id = stktrans.id) "
                    If InStr(LCase(sSQL), "pbstrans.internet") > 0 Then
                        sSQL = Replace(sSQL, "pbstrans.internet", "customer.internet", , , CompareMethod.Text)
                        sSQL = sSQL & " inner join pbs.customer on pbstrans.custcode = customer.custcode)"
                    Else
                        sSQL = sSQL & ") "
                    End If
                    sSQL = sSQL & " where "
                    If transDate > "" Then sSQL = sSQL & " pbstrans.duedate =#" & transDate & "# and "
                    sSQL = sSQL & " pbstrans.trntype = '" & trnType & "' "
                    If pbsTransFilters > "" Then sSQL = sSQL & "and " & pbsTransFilters
                    ' Ordering by id then line keeps each transaction's lines together and in
                    ' sequence.
                    sSQL = sSQL & " order by pbstrans.id, stktrans.lne"
                Else
                    ' Without stock fields, one row per transaction is returned, ordered by id; no
                    ' Top is applied here even when the date is empty.
                    sSQL = sSQL & " from pbstrans "
                    If InStr(LCase(sSQL), "pbstrans.internet") > 0 Then
                        sSQL = Replace(sSQL, "pbstrans.internet", "customer.internet", , , CompareMethod.Text)
                        sSQL = sSQL & " inner join pbs.customer on pbstrans.custcode = customer.custcode"
                    End If
                    sSQL = sSQL & " where "
                    If transDate > "" Then sSQL = sSQL & " pbstrans.duedate =#" & transDate & "# and "
                    sSQL = sSQL & " pbstrans.trntype = '" & trnType & "' "
                    If pbsTransFilters > "" Then sSQL = sSQL & "and " & pbsTransFilters
                    sSQL = sSQL & " order by pbstrans.id"
                End If

                Dim ds As New DataSet
                If serverIP = "" Then
                    ds = GetPBSData(sSQL, "Pbstrans", dbLcn, dbFile, 0, True, "", "", False, "")
                Else
                    Dim pDBName = "0"
                    Dim typeData = True
                    Dim stringData As String
                    stringData = "f=getpbsdatadx&sql=" & fnWeb(sSQL) & "&lcn=" & dbLcn & "&db=" & dbFile & "&maxrecs=" & pDBName & "&typeData=" & typeData
                    ds = GetServerData(serverIP, stringData)
                End If
                If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
                If ds.Tables.Count = 0 Then Throw New Exception("No Table Generated")
                ' Naming the table Transaction here gives the vertical output a different table
                ' name from the Header used by the split layout.
                ds.Tables(0).TableName = "Transaction"
                Dim pbsDT As New DataTable("Transaction")
                pbsDT = cleanDuplicateDTHeaders(ds.Tables(0))

                jsonString = convertDatatableToJSON(pbsDT)

            End If

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return jsonString

    End Function


#Region "validate transaction"

    ''' <summary>
    ''' Looks up each comma-separated reference as the orderNo of an IE transaction, running one
    ''' query per reference. It returns one row per entry in input order, including blanks and
    ''' duplicates. Unmatched or blank entries keep PBS_ID as Not Found, with an empty date and
    ''' total. A single failed query aborts the whole list with a "!" message.
    ''' </summary>
    Private Function validateTransactionList(connKey As String, transIDList As String) As String

        Dim conn = New connectionProfile

        conn = validateDBArray(connKey, False)

        If Mid(conn.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"

        Dim dbLcn = conn.DBLcn
        Dim serverIP = conn.ServerIP
        Dim jsonString = ""

        Try

            Dim ds As New DataSet
            Dim validDT As New DataTable("ValidateTransaction")

            validDT.Columns.Add("ReqID")
            validDT.Columns.Add("PBS_ID")
            validDT.Columns.Add("PBS_Date")
            validDT.Columns.Add("PBS_Total")

            Dim selSQL = ""

            Dim tIDList = transIDList.Split(",")
            For t = 0 To tIDList.Count - 1
                Dim reqID = xTrim(tIDList(t))
                Dim id = "Not Found"
                Dim dDate = ""
                Dim total = ""

                If reqID > "" Then
                    ' Top 1 returns only one invoice per reference, even when several share the
                    ' same orderNo.
                    selSQL = "Select top 1 ID, DueDate, Total from Pbstrans where trntype = 'IE' and orderNo = '" & reqID.Replace("'", "''") & "' "
                    If serverIP = "" Then
                        ds = GetPBSData(selSQL, "Pbstrans", dbLcn, "Pbs.mdb", 0, True, "", "", False, "")
                    Else
                        Dim dbFile = "pbs.mdb"
                        Dim pDBName = "0"
                        Dim typeData = True
                        Dim stringData As String
                        stringData = "f=getpbsdatadx&sql=" & fnWeb(selSQL) & "&lcn=" & dbLcn & "&db=" & dbFile & "&maxrecs=" & pDBName & "&typeData=" & typeData
                        ds = GetServerData(serverIP, stringData)
                    End If
                    ' A failure here is thrown out of the loop, so rows already built for earlier
                    ' references are discarded.
                    If Mid(ds.DataSetName, 1, 1) = "!" Then Throw New Exception(ds.DataSetName)
                    If ds.Tables.Count = 0 Then Throw New Exception("No Tables generated")

                    If ds.Tables(0).Rows.Count > 0 Then
                        'found this order
                        id = xTrim(ds.Tables(0).Rows(0)("ID"))
                        dDate = xTrim(ds.Tables(0).Rows(0)("DueDate"))
                        ' Total is formatted with two decimals and no forced leading digit: 1234.5
                        ' gives 1234.50 and 0.5 gives .50.
                        total = Format(fnVal(ds.Tables(0).Rows(0)("Total")), ".00")
                    End If
                End If

                Dim newRow As DataRow
                newRow = validDT.NewRow
                newRow("ReqID") = reqID
                newRow("PBS_ID") = id
                newRow("PBS_Date") = dDate
                newRow("PBS_Total") = total
                validDT.Rows.Add(newRow)

            Next

            jsonString = convertDatatableToJSON(validDT)

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return jsonString

    End Function

    ''' <summary>
    ''' Lists the csgnarea rows that are neither transfer-only nor excluded, ordered by area. It
    ''' marks the one matching the CsgnWH info setting as primary. The CsgnYN setting must be true,
    ''' or an error is returned.
    ''' </summary>
    Private Function getWarehouseList(connKey As String) As String

        Dim conn = New connectionProfile

        conn = validateDBArray(connKey, False)

        If Mid(conn.ErrorMsg, 1, 1) = "!" Then Return "!Validation failed"

        Dim dbLcn = conn.DBLcn
        Dim serverIP = conn.ServerIP
        Dim rJson = ""
        Dim defaultArea = ""
        Try
            Dim pbsI As DataRow
            ' getInfoFields supplies one settings row; Nothing means the settings could not be
            ' read.
            pbsI = getInfoFields(dbLcn, serverIP)
            If IsNothing(pbsI) Then Throw New Exception("Cannot get info settings")

            If Not fnTrue(pbsI("CsgnYN")) Then Throw New Exception("Warehouse system not enabled")
            defaultArea = UCase(xTrim(pbsI("CsgnWH")))

            Dim pbsSQL = ""
            pbsSQL = "select area,name,branchname,branchaddress1,branchaddress2,branchaddress3,branchphone,branchfax,branchemail from csgnarea "
            ' The condition area > '' drops rows with a blank area.
            pbsSQL = pbsSQL & "where area > '' and (transferonly = false and exclude = false) order by area"

            Dim dbFile = "pbs.mdb"

            Dim sDS As New DataSet
            If serverIP = "" Then
                sDS = GetPBSData(pbsSQL, "Warehouse", dbLcn, dbFile, 0, True, "", "", False, "")
            Else
                Dim pDBName = "0"
                Dim typeData = True
                Dim stringData As String
                stringData = "f=getpbsdatadx&sql=" & fnWeb(pbsSQL) & "&lcn=" & dbLcn & "&db=" & dbFile & "&maxrecs=" & pDBName & "&typeData=" & typeData
                sDS = GetServerData(serverIP, stringData)
                ' The local call names the table through its argument, while the remote result is
                ' renamed here.
                If sDS.Tables.Count > 0 Then sDS.Tables(0).TableName = "Warehouse"
            End If
            If Mid(sDS.DataSetName, 1, 1) = "!" Then Throw New Exception(sDS.DataSetName)
            If sDS.Tables.Count = 0 Then Throw New Exception("No Table Generated")

            ' No type is given, so the column is a string column, and the True and False assigned
            ' below are stored as text.
            sDS.Tables(0).Columns.Add("isprimary")

            Dim dRow As DataRow
            Dim colName = ""

            For r = 0 To sDS.Tables(0).Rows.Count - 1
                dRow = sDS.Tables(0).Rows(r)

                dRow("isprimary") = False
                ' Both sides are trimmed and uppercased, so the match ignores case and padding; if
                ' CsgnWH matches no area, no row is primary.
                If defaultArea = UCase(xTrim(dRow("Area"))) Then dRow("isprimary") = True

                ' Every column, isprimary included, is trimmed in place before the table is
                ' converted to JSON.
                For c = 0 To sDS.Tables(0).Columns.Count - 1
                    colName = sDS.Tables(0).Columns(c).ColumnName
                    dRow(colName) = xTrim(dRow(colName))
                Next

            Next

            rJson = convertDatatableToJSON(sDS.Tables(0))

        Catch ex As Exception
            Return "!" & ex.Message
        End Try

        Return rJson
    End Function


#End Region

#End Region


End Class
