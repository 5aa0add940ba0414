' The data members both sites call: queries and updates on a company's database files, the DX text form of
' DataTables and DataSets, and requests to a remote server's peachonlineserver.aspx.
' The database files are reached only through the Access engine's stand-in (AccessEngine.AccessDatabase).
Public Module NetObj

    Public Function GetPBSData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0,
               Optional ByVal TypedData As Boolean = False, Optional ByVal RemoteServerIP As String = "", Optional ByVal pageField As String = "",
               Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        If RemoteServerIP > "" Then
            Return GetServerData(RemoteServerIP, "f=getpbsdatadx&sql=" & fnWeb(SrchSQL) & "&lcn=" & DBLocation & "&db=" & db & "&maxrec=" & maxRecords &
                                 "&typData=" & TypedData & "&serverIP=&pagefield=" & pageField & "&ownerlock=" & ownerLock)
        End If
        Dim ds As New DataSet
        Try
            ds.Tables.Add(AccessEngine.AccessDatabase.Fill(DbFile(DBLocation, db), SrchSQL, SrchTbl, maxRecords))
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message
        End Try
        Return ds
    End Function

    Public Function GetPBSDataDS(ByVal SrchSQL As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal maxRecords As Integer = 0,
               Optional ByVal TypedData As Boolean = False, Optional ByVal RemoteServerIP As String = "", Optional ByVal pageField As String = "",
               Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        Return GetPBSData(SrchSQL, "Table", DBLocation, db, maxRecords, TypedData, RemoteServerIP, pageField, ownerLock, key)
    End Function

    Public Function GetVELVATIXData(ByVal SrchSQL As String, ByVal SrchTbl As String, ByVal DBLocation As String, Optional ByVal db As String = "velvatix.mdb", Optional ByVal maxRecords As Integer = 0,
               Optional ByVal TypedData As Boolean = False, Optional ByVal RemoteServerIP As String = "", Optional ByVal pageField As String = "",
               Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As DataSet
        If Trim(db & "") = "" Then db = "velvatix.mdb"
        Return GetPBSData(SrchSQL, SrchTbl, DBLocation, db, maxRecords, TypedData, RemoteServerIP, pageField, ownerLock, key)
    End Function

    ' Returns the number of rows the statement changed, or "!" and the engine's message.
    Public Function UpdateSQL(ByVal sql As String, ByVal DBLocation As String, Optional ByVal db As String = "", Optional ByVal RemoteServerIP As String = "",
               Optional ByVal ownerLock As Boolean = False, Optional ByVal key As String = "") As String
        If RemoteServerIP > "" Then
            Return GetServerDataDX(RemoteServerIP, "f=updatesql&sql=" & fnWeb(sql) & "&lcn=" & DBLocation & "&db=" & db)
        End If
        Try
            Return CStr(AccessEngine.AccessDatabase.Execute(DbFile(DBLocation, db), sql))
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' prs_updatereportdx: runs the SQL it carries against <lcn>/<mdbname> (PeachRpt.mdb when none is given).
    ' The caller passes the mode through without giving it a meaning.
    Public Function prsupdatereportdx(ByVal DBLocation As String, ByVal sql As String, ByVal mode As String, ByVal db As String) As String
        If Trim(db & "") = "" Then db = "peachrpt.mdb"
        Return UpdateSQL(sql, DBLocation, db)
    End Function

    ' Fills the rows of ds.Tables(0) in place, in order, from the rows of TableName matching Index1 (and Index2);
    ' a row with no match keeps its blank UID.
    Public Function GetXDS(ByVal ds As DataSet, ByVal db As String, ByVal TableName As String, ByVal Index1 As String, ByVal Index2 As String) As DataSet
        Try
            Dim t As DataTable = ds.Tables(0)
            Dim keys As New List(Of Object)
            For Each r As DataRow In t.Rows
                Dim k As String = Trim(r(Index1) & "")
                If k > "" AndAlso Not keys.Contains(k) Then keys.Add(k)
            Next
            Dim found As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To keys.Count - 1 Step 500
                Dim part() As Object = keys.Skip(i).Take(500).ToArray()
                Dim sql As String = "select * from [" & TableName & "] where [" & Index1 & "] in (" & String.Join(",", part.Select(Function(x) "?")) & ")"
                For Each r As DataRow In AccessEngine.AccessDatabase.Fill(DbFile(db, ""), sql, TableName, 0, part).Rows
                    Dim k As String = XKey(r, Index1, Index2)
                    If Not found.ContainsKey(k) Then found(k) = r
                Next
            Next
            Dim src As DataRow = Nothing
            For Each r As DataRow In t.Rows
                If found.TryGetValue(XKey(r, Index1, Index2), src) Then
                    For Each c As DataColumn In t.Columns
                        If src.Table.Columns.Contains(c.ColumnName) Then r(c) = src(c.ColumnName)
                    Next
                End If
            Next
        Catch ex As Exception
            ds.DataSetName = "!" & ex.Message
        End Try
        Return ds
    End Function

    Private Function XKey(ByVal r As DataRow, ByVal Index1 As String, ByVal Index2 As String) As String
        If Trim(Index2 & "") = "" Then Return Trim(r(Index1) & "")
        Return Trim(r(Index1) & "") & "~" & Trim(r(Index2) & "")
    End Function

    ' The files in folder matching pattern, as counted DX with one column FileName.
    Public Function GetFileListDX(ByVal folder As String, ByVal pattern As String, Optional ByVal namesOnly As Boolean = True) As String
        Try
            Dim dt As New DataTable("FileList")
            dt.Columns.Add("FileName")
            For Each f As String In Directory.GetFiles(LocalPath(folder), pattern)
                dt.Rows.Add(If(namesOnly, Path.GetFileName(f), f))
            Next
            Return CreateDXFromDataTable(dt)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    Public Function GetCustomerPricingDT(ByVal dtProduct As DataTable, ByVal DBLocation As String, ByVal CustCode As String, ByVal RebateYN As Boolean, ByVal PromoYN As Boolean,
               Optional ByVal F8Only As Boolean = False, Optional ByVal ServerIP As String = "", Optional ByVal showqtypriceYN As Boolean = False,
               Optional ByVal PricingDate As String = "", Optional ByVal FuturePricing As Boolean = False) As DataTable
        Return CustomerPricing.PriceTable(dtProduct, DBLocation, CustCode, ServerIP, PricingDate, FuturePricing)
    End Function

    ' True for Boolean True, any non-zero number (-1, 1, "-1") and "true", "t", "yes", "y" in any case.
    Public Function fnTrue(ByVal value As Object) As Boolean
        If TypeOf value Is Boolean Then Return value
        Dim s As String = LCase(Trim(value & ""))
        If IsNumeric(s) Then Return Val(s) <> 0
        Return s = "true" OrElse s = "t" OrElse s = "yes" OrElse s = "y"
    End Function

    ' The number in value; 0 for Nothing, DBNull or text that holds none. "$" and "," are ignored.
    Public Function fnVal(ByVal value As Object) As Double
        If value Is Nothing OrElse IsDBNull(value) Then Return 0
        If IsNumeric(value) AndAlso Not TypeOf value Is String Then Return CDbl(value)
        Return Val(CStr(value).Replace("$", "").Replace(",", ""))
    End Function

    ' Counted layout: every part starts with an extra cell, the record count in the header (recordCount when
    ' non-zero) and the 1-based row number after. Two rows under A and B give "2~_A~_B~|1~_a1~_b1~|2~_a2~_b2".
    Public Function CreateDXFromDataTable(ByVal dt As DataTable, Optional ByVal recordCount As Integer = 0) As String
        Try
            Dim t(dt.Rows.Count) As String
            Dim c(dt.Columns.Count) As String
            c(0) = If(recordCount = 0, Trim(Str(dt.Rows.Count)), CStr(recordCount))
            For i As Integer = 0 To dt.Columns.Count - 1
                c(i + 1) = dt.Columns(i).ColumnName
            Next
            t(0) = String.Join("~_", c)
            For j As Integer = 0 To dt.Rows.Count - 1
                c(0) = Trim(Str(j + 1))
                For i As Integer = 0 To dt.Columns.Count - 1
                    c(i + 1) = (dt.Rows(j).Item(i) & "").Replace("~", "-")
                Next
                t(j + 1) = String.Join("~_", c)
            Next
            Return String.Join("~|", t)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' The counted layout with a row of field-type codes after the header (1 Boolean, 2 Byte, 3 Integer, 4 Long,
    ' 5 Currency, 6 Single, 7 Double, 8 Date, 10 Text), as CreateTypedDataTableFromDX reads it.
    Public Function CreateTypedDXFromDataTable(ByVal dt As DataTable) As String
        Dim dx As String = CreateDXFromDataTable(dt)
        If Mid(dx, 1, 1) = "!" Then Return dx
        Dim codes(dt.Columns.Count) As String
        codes(0) = ""
        For i As Integer = 0 To dt.Columns.Count - 1
            Select Case Type.GetTypeCode(dt.Columns(i).DataType)
                Case TypeCode.Boolean : codes(i + 1) = "1"
                Case TypeCode.Byte : codes(i + 1) = "2"
                Case TypeCode.Int16 : codes(i + 1) = "3"
                Case TypeCode.Int32, TypeCode.Int64 : codes(i + 1) = "4"
                Case TypeCode.Decimal : codes(i + 1) = "5"
                Case TypeCode.Single : codes(i + 1) = "6"
                Case TypeCode.Double : codes(i + 1) = "7"
                Case TypeCode.DateTime : codes(i + 1) = "8"
                Case Else : codes(i + 1) = "10"
            End Select
        Next
        Dim p As Integer = InStr(dx, "~|")
        Dim typeRow As String = String.Join("~_", codes)
        If p = 0 Then Return dx & "~|" & typeRow
        Return Mid(dx, 1, p - 1) & "~|" & typeRow & Mid(dx, p)
    End Function

    ' Each table in the counted layout, tables joined by "~~".
    Public Function CreateDXFromDataSet(ByVal ds As DataSet) As String
        Dim parts As New List(Of String)
        For Each dt As DataTable In ds.Tables
            Dim dx As String = CreateDXFromDataTable(dt)
            If Mid(dx, 1, 1) = "!" Then Return dx
            parts.Add(dx)
        Next
        Return String.Join("~~", parts)
    End Function

    ' Reverses CreateDXFromDataSet; every column is String. On failure the tables read so far are kept and
    ' DataSetName is "!" and the message.
    Public Function CreateDataSetFromDX(ByVal dx As String) As DataSet
        Dim ds As New DataSet
        Try
            dx = DXMarks(dx)
            For Each xTable As String In dx.Split(ChrW(31))
                Dim dt As New DataTable
                Dim aRows As String() = xTable.Split(ChrW(29))
                Dim aCols As String() = aRows(0).Split(ChrW(30))
                For k As Integer = 1 To aCols.Length - 1
                    dt.Columns.Add(aCols(k), GetType(String))
                Next
                For j As Integer = 1 To aRows.Length - 1
                    Dim aCells As String() = aRows(j).Split(ChrW(30))
                    Dim dr As DataRow = dt.NewRow
                    For k As Integer = 1 To aCells.Length - 1
                        dr(aCols(k)) = Trim(aCells(k) & "")
                    Next
                    dt.Rows.Add(dr)
                Next
                ds.Tables.Add(dt)
            Next
        Catch ex As Exception
            ds.DataSetName = "!" & Mid(ex.Message, 1, 100)
        End Try
        Return ds
    End Function

    ' One table in the counted layout, every column String; blank column names are skipped.
    Public Function CreateDataTableFromDX(ByVal dx As String) As DataTable
        Dim dt As New DataTable("dt")
        Try
            Dim dxArray As String() = DXMarks(dx).Split(ChrW(29))
            Dim colArray As String() = dxArray(0).Split(ChrW(30))
            For s As Integer = 1 To colArray.Length - 1
                If colArray(s) > "" Then dt.Columns.Add(colArray(s), GetType(String))
            Next
            For recCount As Integer = 1 To dxArray.Length - 1
                Dim fields As String() = dxArray(recCount).Split(ChrW(30))
                Dim dr As DataRow = dt.NewRow
                For s As Integer = 1 To fields.Length - 1
                    If colArray(s) > "" Then dr(colArray(s)) = Trim(fields(s) & "")
                Next
                dt.Rows.Add(dr)
            Next
        Catch ex As Exception
            dt.TableName = "!" & Mid(ex.Message, 1, 100)
        End Try
        Return dt
    End Function

    ' One table in the typed layout: header, type-code row, rows. Blank numbers and text that is no date stay DBNull.
    Public Function CreateTypedDataTableFromDX(ByVal dx As String) As DataTable
        Dim dt As New DataTable("dt")
        Try
            Dim aRows As String() = DXMarks(dx).Split(ChrW(29))
            Dim aCols As String() = aRows(0).Split(ChrW(30))
            Dim aTypes As String() = aRows(1).Split(ChrW(30))
            For i As Integer = 1 To aCols.Length - 1
                dt.Columns.Add(aCols(i), DXType(aTypes(i)))
            Next
            For j As Integer = 2 To aRows.Length - 1
                Dim aCells As String() = aRows(j).Split(ChrW(30))
                Dim dr As DataRow = dt.NewRow
                For i As Integer = 1 To aCells.Length - 1
                    Dim ty As Type = DXType(aTypes(i))
                    If ty Is GetType(Boolean) Then
                        dr(i - 1) = fnTrue(aCells(i))
                    ElseIf ty Is GetType(Double) Then
                        If Trim(aCells(i)) > "" Then dr(i - 1) = Val(aCells(i))
                    ElseIf ty Is GetType(DateTime) Then
                        If IsDate(aCells(i)) Then dr(i - 1) = Convert.ToDateTime(aCells(i))
                    Else
                        dr(i - 1) = Trim(aCells(i))
                    End If
                Next
                dt.Rows.Add(dr)
            Next
        Catch ex As Exception
            dt.TableName = "!" & Mid(ex.Message, 1, 100)
        End Try
        Return dt
    End Function

    Private Function DXType(ByVal code As String) As Type
        Select Case Val(code)
            Case 1 : Return GetType(Boolean)
            Case 4, 5, 6, 7 : Return GetType(Double)
            Case 8 : Return GetType(DateTime)
            Case Else : Return GetType(String)
        End Select
    End Function

    ' "~~" (tables), "~_" (cells) and "~|" (rows) become single characters, "~~" first, so Split can cut on them.
    Private Function DXMarks(ByVal dx As String) As String
        Return dx.Replace("~~", ChrW(31)).Replace("~_", ChrW(30)).Replace("~|", ChrW(29))
    End Function

    ' Posts "f=...&..." to the server's peachonlineserver.aspx. A DX reply to a get request becomes the DataSet
    ' (typed when the request asks typData=true); the reply to any other request, or a failure, goes into DataSetName.
    Public Function GetServerData(ByVal ServerIP As String, ByVal postdata As String) As DataSet
        Dim reply As String = GetServerDataDX(ServerIP, postdata)
        Dim p() As String = postdata.Split("&"c)
        Dim ds As New DataSet
        If Mid(reply, 1, 1) = "!" OrElse Not LCase(Mid(p(0), InStr(p(0), "=") + 1)).StartsWith("get") Then
            ds.DataSetName = reply
        ElseIf InStr(LCase(postdata), "&typdata=true") > 0 OrElse InStr(LCase(postdata), "&typedata=true") > 0 Then
            Dim dt As DataTable = CreateTypedDataTableFromDX(reply)
            If Mid(dt.TableName, 1, 1) = "!" Then ds.DataSetName = dt.TableName
            ds.Tables.Add(dt)
        Else
            ds = CreateDataSetFromDX(reply)
        End If
        Return ds
    End Function

    ' As PeachAPI's getWebDataCall: the request with its key appended, ASCII out, UTF-8 back, "!Error: ..." on failure.
    Public Function GetServerDataDX(ByVal ServerIP As String, ByVal postdata As String) As String
        Try
            Dim url As String = If(InStr(LCase(ServerIP), "http") = 1, "", "http://") & ServerIP & "/peachonline/peachonlineserver.aspx"
            Using client As New System.Net.WebClient()
                client.Proxy = Nothing
                client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                Dim response As Byte() = client.UploadData(New Uri(url), "POST", Encoding.ASCII.GetBytes(postdata & AddKey(postdata)))
                Dim result As String = Encoding.UTF8.GetString(response)
                If Mid(result, 1, 1) = "!" Then Throw New Exception(result)
                Return result
            End Using
        Catch ex As Exception
            Return "!Error: " & Replace(ex.Message, "!", "")
        End Try
    End Function

    Private Function AddKey(ByVal strParam As String) As String
        If InStr(LCase(strParam), "&key=") > 0 Then Return ""
        Dim value As Double
        For i As Integer = 1 To Math.Min(Len(strParam), 300)
            value = value + (Asc(Mid(strParam, i, 1)) * i * i)
        Next
        value = (value Mod 10000000) + 90000000
        Return "&key=" & Trim(Str(value))
    End Function

    Friend Function fnWeb(ByVal s As String) As String
        Return (s & "").Replace("&", "^").Replace("<", "`")
    End Function

    ' A folder as the code names it: backslashes turned round, "./x" under the site's base folder.
    Friend Function LocalPath(ByVal folder As String) As String
        Dim p As String = Trim(folder & "").Replace("\", "/")
        While InStr(p, "//") > 0
            p = p.Replace("//", "/")
        End While
        If p = "." OrElse p.StartsWith("./") Then p = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Mid(p, 3))
        Return p
    End Function

    ' location is a company folder or a full .mdb path; db "" means pbs.mdb. The file name is matched without case.
    Friend Function DbFile(ByVal location As String, ByVal db As String) As String
        Dim p As String = LocalPath(location)
        If Not LCase(p).EndsWith(".mdb") Then p = Path.Combine(p, If(Trim(db & "") = "", "pbs.mdb", Trim(db)))
        If File.Exists(p) Then Return p
        Dim dir As String = Path.GetDirectoryName(p)
        If Directory.Exists(dir) Then
            For Each f As String In Directory.GetFiles(dir)
                If String.Compare(Path.GetFileName(f), Path.GetFileName(p), True) = 0 Then Return f
            Next
        End If
        Throw New FileNotFoundException("Could not find file '" & p & "'.")
    End Function

End Module
