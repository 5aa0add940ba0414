' The object-array forms of the data members, as PeachAPI calls them: each takes the array its caller fills.
Partial Public Class PeachOnlineServer

    ''' <summary>
    ''' The array needs at least ten slots, each read by position. String slots go through &amp; "",
    ''' so a Nothing slot becomes an empty string; slot 4 goes through fnVal, and slots 5 and 8
    ''' through fnTrue.
    ''' </summary>
    Public Function GetPBSDataObj(ByVal values() As Object) As DataSet
        Return GetPBSData(values(0) & "", values(1) & "", values(2) & "", values(3) & "", fnVal(values(4)), fnTrue(values(5)),
                          values(6) & "", values(7) & "", fnTrue(values(8)), values(9) & "")
    End Function

    Public Function GetServerDataObj(ByVal values() As Object) As DataSet
        Return GetServerData(values(0) & "", values(1) & "")
    End Function

    Public Function GetServerDataDXObj(ByVal values() As Object) As String
        Return GetServerDataDX(values(0) & "", values(1) & "")
    End Function

    Public Function GetXDSObj(ByVal values() As Object) As DataSet
        ' Slot 0 is passed unchanged, as the DataSet whose tables GetXDS fills, as Lookup does in
        ' Pricing.vb; the other four slots become strings.
        Return GetXDS(values(0), values(1) & "", values(2) & "", values(3) & "", values(4) & "")
    End Function

    Public Function RefreshPbsDateObj(ByVal values() As Object) As String
        Try
            ' There is no where clause, so every row of info gets today's date.
            AccessEngine.AccessDatabase.Execute(DbFile(values(0) & "", ""), "update info set PbsDate = ?", Today)
            ' The date always has a two-digit day, an English three-letter month and a four-digit
            ' year, whatever the server's culture.
            Return Today.ToString("dd/MMM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' Failures come back as text starting with "!", the error form that the other members
            ' test with Mid(..., 1, 1).
            Return "!" & ex.Message
        End Try
    End Function

    Public Function UpdatePbsDataDXObj(ByVal values() As Object) As String
        ' Turns ^ back into & and ` back into < in the incoming text, before it is forwarded or
        ' parsed.
        Dim dx As String = (values(0) & "").Replace("^", "&").Replace("`", "<")
        ' A server address in slot 4 sends the whole update to that server as a query string, with
        ' serverip left empty in it, and returns that server's answer unchanged.
        If values(4) & "" > "" Then
            Return GetServerDataDX(values(4), "f=updatepbsdatadx&dx=" & fnWeb(dx) & "&tbl=" & values(1) & "&lcn=" & values(2) & "&db=" & values(3) &
                                   "&serverip=&ownerlock=" & fnTrue(values(5)))
        End If
        Try
            Dim ds As DataSet = CreateDataSetFromDX(dx)
            If Mid(ds.DataSetName, 1, 1) = "!" Then Return ds.DataSetName
            ' Table names are split on "~~" and matched to the DataSet's tables by position. Fewer
            ' names than tables throws, and the message comes back through the catch.
            Dim tables() As String = (values(1) & "").Split({"~~"}, StringSplitOptions.None)
            Dim mdb As String = DbFile(values(2) & "", values(3) & "")
            Dim n As Integer = 0
            For t As Integer = 0 To ds.Tables.Count - 1
                n += WriteRows(mdb, tables(t), ds.Tables(t))
            Next
            ' The count is the sum of rows affected over all tables.
            Return CStr(n)
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    Public Function updateFileDataDelimitedOBJ(ByVal values() As Object) As String
        Try
            Dim folder As String = LocalPath(values(0) & "")
            Directory.CreateDirectory(folder)
            Dim f As String = Path.Combine(folder, values(1) & "")
            Dim text As String = ""
            ' The header line in slot 2 is written only when the file doesn't exist yet and a
            ' header is given. Every call then appends the record in slot 3.
            If Not File.Exists(f) AndAlso values(2) & "" > "" Then text = values(2) & vbCrLf
            File.AppendAllText(f, text & values(3) & vbCrLf)
            Return "Success"
        Catch ex As Exception
            Return "!" & ex.Message
        End Try
    End Function

    ' Writes the DX rows into table: a row with a UID updates that row, a row without one is inserted. Values
    ' take the table's column types. Returns the number of rows written.
    Private Function WriteRows(ByVal mdb As String, ByVal table As String, ByVal dt As DataTable) As Integer
        ' "where 1=0" returns no rows, only the table's columns, whose types DbValue uses.
        Dim schema As DataTable = AccessEngine.AccessDatabase.Fill(mdb, "select * from [" & table & "] where 1=0", table)
        Dim n As Integer = 0
        For Each r As DataRow In dt.Rows
            Dim cols As New List(Of String)
            Dim args As New List(Of Object)
            For Each c As DataColumn In dt.Columns
                If LCase(c.ColumnName) <> "uid" Then
                    cols.Add("[" & c.ColumnName & "]")
                    ' A DX column the table lacks gives Nothing here, so DbValue passes its text
                    ' through unchanged.
                    args.Add(DbValue(r(c) & "", schema.Columns(c.ColumnName)))
                End If
            Next
            Dim uid As String = If(dt.Columns.Contains("UID"), Trim(r("UID") & ""), "")
            ' Val decides the case: "12" updates UID 12, while a blank UID, "0", or text that
            ' doesn't start with a number inserts a new row.
            If Val(uid) <> 0 Then
                ' A row holding only a UID has nothing to set, so it is skipped and not counted.
                If cols.Count = 0 Then Continue For
                ' The UID goes last so that it binds to the where clause's ?, after one ? for each
                ' set column.
                args.Add(uid)
                n += AccessEngine.AccessDatabase.Execute(mdb, "update [" & table & "] set " & String.Join(", ", cols.Select(Function(x) x & " = ?")) & " where UID = ?", args.ToArray())
            Else
                n += AccessEngine.AccessDatabase.Execute(mdb, "insert into [" & table & "] (" & String.Join(", ", cols) & ") values (" & String.Join(", ", cols.Select(Function(x) "?")) & ")", args.ToArray())
            End If
        Next
        Return n
    End Function

    Private Function DbValue(ByVal s As String, ByVal col As DataColumn) As Object
        ' Strings and unknown columns keep the text as given, blank included. Boolean columns go
        ' through fnTrue before the blank check, so only the other types turn blank into DBNull.
        If col Is Nothing OrElse col.DataType Is GetType(String) Then Return s
        If col.DataType Is GetType(Boolean) Then Return fnTrue(s)
        If Trim(s) = "" Then Return DBNull.Value
        ' CDate parses by the server's current culture.
        If col.DataType Is GetType(DateTime) Then Return CDate(s)
        Return fnVal(s)
    End Function

End Class
