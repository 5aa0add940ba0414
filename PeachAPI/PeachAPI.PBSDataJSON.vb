' Exposes read and write operations on the pbs database and on delimited text files. Each method
' takes a connection key, which validateDBArray turns into a database location and an optional
' server address. Every method follows the same path: check the key, check the input, then call
' the local helper when ServerIP is empty, or send the same request to the server as a query
' string through GetServerData. Failures surface as a string beginning with "!". The helpers
' report their own errors the same way, so callers only need to test the first character.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports FentaZa
Imports Bradavex

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs one SELECT and returns its first result table as JSON. Results are capped at 10000 rows
    ''' on both the local path and the server path.
    ''' </summary>
    Private Function getPBSDataJSON(connKey As String, sqlData As String) As String
        Dim ocon As New connectionProfile
        ocon = validateDBArray(connKey, False)
        ' A "!" prefix on the profile's ErrorMsg rejects the key before any parameter is looked
        ' at. The same check opens every method here.
        If Mid$(ocon.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If
        Dim strDBLcn As String = ocon.DBLcn
        Dim strServerIP As String = ocon.ServerIP
        Dim strOut As String = ""
        Try
            If sqlData = "" Then
                Throw New System.Exception("Parameter not provided")
            End If
            ' Only the first six characters are compared, lower-cased. So "SELECT a FROM t"
            ' passes, but a query with leading spaces or one opening with a WITH clause is
            ' rejected.
            If Mid$(LCase(sqlData), 1, 6) <> "select" Then
                Throw New System.Exception("Request String not correct format")
            End If
            Dim strDatabaseName As String = "pbs.mdb"
            Dim dtSet As New DataSet
            Dim intMaxRows As Integer = 10000
            If strServerIP = "" Then
                dtSet = GetPBSData(sqlData, "Data", strDBLcn, strDatabaseName, intMaxRows, True, "", "", False, "")
            Else
                ' Implicit conversion turns 10000 into "10000", and the Boolean below concatenates
                ' as "True" in the server call string.
                Dim strMaxRows As String = intMaxRows
                Dim blTypeData As Boolean = True
                Dim strParameters As String = "f=getpbsdatadx&sql=" & Share.fnWeb(sqlData) & "&lcn=" & strDBLcn & "&db=" & strDatabaseName & "&maxrecs=" & strMaxRows & "&typeData=" & blTypeData
                dtSet = GetServerData(strServerIP, strParameters)
            End If
            If Mid$(dtSet.DataSetName, 1, 1) = "!" Then
                Throw New System.Exception(dtSet.DataSetName)
            End If
            If dtSet.Tables.Count = 0 Then
                Throw New System.Exception("No Table Generated")
            End If
            ' The first table is renamed "Data" before conversion, whatever name the lookup gave
            ' it.
            dtSet.Tables(0).TableName = "Data"
            strOut = convertDatatableToJSON(dtSet.Tables(0))
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return strOut
    End Function
    ''' <summary>
    ''' Runs several SELECT statements separated by "~~" and returns {"Data":[...]}. Each element is
    ''' the row array of one query, in request order.
    ''' </summary>
    Private Function getPBSDataJSONMulti(connKey As String, sqlData As String) As String
        Dim ocon As New connectionProfile
        ocon = validateDBArray(connKey, False)
        If Mid$(ocon.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If
        Dim strDBLcn As String = ocon.DBLcn
        Dim strServerIP As String = ocon.ServerIP
        Dim strOut As String = ""
        Try
            If sqlData = "" Then
                Throw New System.Exception("Parameter not provided")
            End If

            Dim strDLM As String = Chr(149)
            Dim strRow As String = Chr(151)
            Dim strCol As String = Chr(155)
            ' The "~~" separator is swapped for a single character so Split can cut on it. For
            ' example, "select a from t~~select b from u" yields two queries. A trailing "~~"
            ' produces an empty query, which then fails the select check.
            sqlData = sqlData.Replace("~~", strDLM)
            Dim arrQuery As New List(Of String)
            Dim arrResults As New List(Of String)
            arrQuery.AddRange(sqlData.Split(CChar(strDLM)))
            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            serializer.MaxJsonLength = 999999999
            For i As Integer = 0 To arrQuery.Count - 1
                Dim strSql As String = arrQuery(i)
                ' Each query is checked just before it runs. A bad later query therefore discards
                ' results already fetched, and the whole call returns one "!" message.
                If Mid$(LCase(strSql), 1, 6) <> "select" Then
                    Throw New System.Exception("Request String not correct format")
                End If
                Dim strDatabaseName As String = "pbs.mdb"
                Dim dtSet As New DataSet
                Dim intMaxRows As Integer = 10000
                If strServerIP = "" Then
                    dtSet = GetPBSData(strSql, "Data", strDBLcn, strDatabaseName, intMaxRows, True, "", "", False, "")
                Else
                    Dim strMaxRows As String = intMaxRows
                    Dim blTypeData As Boolean = True
                    Dim strParameters As String = "f=getpbsdatadx&sql=" & Share.fnWeb(strSql) & "&lcn=" & strDBLcn & "&db=" & strDatabaseName & "&maxrecs=" & strMaxRows & "&typeData=" & blTypeData
                    dtSet = GetServerData(strServerIP, strParameters)
                End If
                If Mid$(dtSet.DataSetName, 1, 1) = "!" Then
                    Throw New System.Exception(dtSet.DataSetName)
                End If
                If dtSet.Tables.Count = 0 Then
                    Throw New System.Exception("No Table Generated")
                End If
                Dim strData As String = ""
                ' Each row becomes a dictionary of column name to ToString value, so numbers,
                ' dates and nulls all arrive as strings (DBNull gives an empty string). Only the
                ' first table of each result is used.
                strData = serializer.Serialize((From dr As DataRow In dtSet.Tables(0).Rows Select dr.Table.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ColumnName, Function(col) dr(col).ToString())).ToArray)
                arrResults.Add(cleanText(strData))
            Next
            Dim dtaOut As New System.Text.StringBuilder("")
            ' Arrays are joined with commas inside a hand-built wrapper, so two queries give
            ' {"Data":[[...],[...]]}.
            dtaOut.Append("{""Data"":[")
            dtaOut.Append(String.Join(",", arrResults))
            dtaOut.Append("]}")
            strOut = dtaOut.ToString
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
        Return strOut
    End Function
    ''' <summary>
    ''' Writes one or more tables described by a JSON object through UpdatePbsDataDX. Each key names
    ''' a table, and its value is either one row object or an array of row objects. A key such as
    ''' "stock.Items" sends table Items to stock.mdb.
    ''' </summary>
    Private Function updatePBSDataJSON(connKey As String, jsonData As String) As String
        Dim ocon As New connectionProfile
        ocon = validateDBArray(connKey, False)
        If Mid$(ocon.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If
        Dim strDBLcn As String = ocon.DBLcn
        Dim strServerIP As String = ocon.ServerIP
        Dim strOut As String = ""
        Try
            If jsonData = "" Then
                Throw New System.Exception("Parameter not provided")
            End If

            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
            serializer.MaxJsonLength = 999999999
            Dim jsonObj As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(jsonData)
            Dim dbName As String = ""
            Dim tables As New List(Of String)
            Dim noTables As Integer = jsonObj.Count
            Dim dataSet As New DataSet
            For Each item As KeyValuePair(Of String, Object) In jsonObj
                Dim strTbl As String = item.Key
                ' The database name is overwritten by each dotted key. When keys name different
                ' databases, only the last one is used for all tables. Keys without a dot leave
                ' the name unchanged.
                If InStr(strTbl, ".") > 0 Then
                    dbName = strTbl.Split("."c)(0)
                    strTbl = strTbl.Split("."c)(1)
                End If
                tables.Add(strTbl)

                Dim dt As New DataTable
                dt.TableName = strTbl
                Dim noFields As Integer = item.Value.count
                Dim strType As String = item.Value.GetType.Name
                If strType = "ArrayList" Then
                    For i As Integer = 0 To noFields - 1
                        Dim row As DataRow = dt.NewRow
                        ' Every value is stored as a string, and the columns are the union of
                        ' fields across rows. A row missing a field keeps DBNull there.
                        For Each itm In item.Value(i)
                            Dim key As String = itm.Key
                            Dim value As String = itm.Value
                            If Not dt.Columns.Contains(key) Then
                                dt.Columns.Add(key)
                            End If
                            row(key) = value
                        Next
                        dt.Rows.Add(row)
                    Next
                Else
                    Dim row As DataRow = dt.NewRow
                    For Each itm In item.Value
                        Dim key As String = itm.Key
                        Dim value As String = itm.Value
                        If Not dt.Columns.Contains(key) Then
                            dt.Columns.Add(key)
                        End If
                        row(key) = value
                    Next
                    dt.Rows.Add(row)
                End If
                ' UID is moved to the first column. A table without it stops the request before
                ' anything is written.
                If dt.Columns.Contains("UID") Then
                    dt.Columns("UID").SetOrdinal(0)
                Else
                    Throw New System.Exception(strTbl & " requires UID")
                End If
                dataSet.Tables.Add(dt)
            Next
            Dim strTables As String = ""
            Dim strDXData As String = ""
            ' Table names are joined with "~~" in the same order the tables were added to the
            ' DataSet, so positions in both must stay aligned.
            strTables = String.Join("~~", tables)
            strDXData = CreateDXFromDataSet(dataSet)
            Dim strDatabaseName As String = "pbs.mdb"
            If dbName > "" Then
                strDatabaseName = dbName & ".mdb"
            End If
            Dim strReturn As String = ""
            If strServerIP = "" Then
                strReturn = UpdatePbsDataDX(strDXData, strTables, strDBLcn, strDatabaseName, "", False, "")
            Else
                Dim strParameters As String = "f=updatepbsdatadx&dx=" & Share.fnWeb(strDXData) & "&tbl=" & strTables & "&lcn=" & strDBLcn & "&db=" & strDatabaseName
                strReturn = GetServerData(strServerIP, strParameters).DataSetName
            End If
            If Mid$(strReturn, 1, 1) = "!" Then
                Throw New System.Exception(strReturn)
            End If
            strOut = strReturn
        Catch ex As Exception
            strOut = "!" & ex.Message
        End Try
        Return strOut
    End Function
    ''' <summary>
    ''' Appends text to a file, either raw text or lines built from JSON rows, and returns the
    ''' helper's result string.
    ''' </summary>
    Private Function updateRemoteFileData(connKey As String, RemoteLogFolder As String, RemoteFileName As String, strHeader As String, strDetails As String, delimiter As String) As String
        Dim ocon As New connectionProfile
        ocon = validateDBArray(connKey, False)
        If Mid$(ocon.ErrorMsg, 1, 1) = "!" Then
            Return "!Validation failed"
        End If
        Dim strDBLcn As String = ocon.DBLcn
        Dim strServerIP As String = ocon.ServerIP
        Dim strOut As String = ""
        Try
            If RemoteFileName = "" Then
                Throw New System.Exception("FileName not provided")
            End If
            If strDetails = "" Then
                Throw New System.Exception("Details not provided")
            End If

            Dim arrExt As New List(Of String)
            ' Only these five extensions are accepted, compared in lower case. CInt of a Boolean
            ' gives -1 for True and 0 for False, so the test fails when the extension is not in
            ' the list. For example, "notes.TXT" passes, while "notes.exe" or a name with no
            ' extension does not.
            arrExt.AddRange(".txt,.csv,.log,.ini,.dat".Split(CChar(",")))
            Dim ext As String = LCase(Path.GetExtension(RemoteFileName))
            If CInt(arrExt.Contains(ext)) = 0 Then
                Throw New System.Exception("File Extension not valid")
            End If

            Dim strRawDetails As String = strDetails
            ' With a delimiter, the details are JSON rows converted to a DataTable and then to
            ' delimited lines. Without one, they are raw text passed through ReplaceTxt with the
            ' literal text vbcrlf and a real line break.
            If delimiter > "" Then
                Dim dt As New DataTable
                dt = convertJSONToDatatable(strDetails)
                ' convertJSONToDatatable reports failure through a "!" TableName.
                If Mid$(dt.TableName, 1, 1) = "!" Then
                    Throw New System.Exception(dt.TableName)
                End If
                strRawDetails = createCSVFromDataTable(dt, delimiter, False)
            Else
                strRawDetails = Share.ReplaceTxt(strRawDetails, "vbcrlf", vbCrLf)
            End If
            ' A "./db" prefix is replaced with the database location. For example, "./db/Export"
            ' becomes the DBLcn folder followed by "/Export".
            RemoteLogFolder = RemoteLogFolder.Replace("./db", strDBLcn)
            ' A folder is kept only if it contains "./" or ":\" or starts with "/". Anything else,
            ' such as "Logs", falls back to "./Logs/PeachAPI", and so does an empty value.
            If InStr(RemoteLogFolder, "./") = 0 And InStr(RemoteLogFolder, ":\") = 0 And Mid(RemoteLogFolder, 1, 1) <> "/" Then
                RemoteLogFolder = ""
            End If
            If RemoteLogFolder = "" Then
                RemoteLogFolder = "./Logs/PeachAPI"
            End If
            'add new item
            Dim strReturn As String = ""
            If strServerIP = "" Then
                strReturn = updateFileDataDelimited(RemoteLogFolder, RemoteFileName, strHeader, strRawDetails)
            Else
                Dim strParameters As String = "f=updateFileDataDelimited&fld=" & Share.fnWeb(RemoteLogFolder) & "&fle=" & Share.fnWeb(RemoteFileName) & "&head=" & Share.fnWeb(strHeader) & "&det=" & Share.fnWeb(strRawDetails)
                strReturn = GetServerData(strServerIP, strParameters).DataSetName
            End If
            If Mid$(strReturn, 1, 1) = "!" Then
                Throw New System.Exception(strReturn)
            End If
            strOut = strReturn
        Catch ex As Exception
            strOut = "!" & ex.Message
        End Try
        Return strOut
    End Function
End Class
