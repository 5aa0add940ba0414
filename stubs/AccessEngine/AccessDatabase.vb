' Stand-in for the Microsoft Access database engine (Jet/ACE OLE DB), which can't run here.
' Each .mdb file is an SQLite database opened through Mono.Data.Sqlite: sibling .mdb files named as prefixes
' in the SQL are attached, the Access-only SQL forms are rewritten for SQLite and Access functions are
' registered as SQLite functions (AccessFunctions.vb).
Public Module AccessDatabase
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly TokenRx As New Regex("'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|#[^#'""\r\n]*#")
    Private ReadOnly FromRx As New Regex("\G\bfrom\b", RegexOptions.IgnoreCase)
    Private ReadOnly IsoRx As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")
    Private ReadOnly DateFormats As String() = MakeDateFormats()
    ' A balanced (...) and an operand of & (a name, literal, call, (...) or ?): Access's & reads Null as ''.
    Private Const Parens As String = "\((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!))\)"
    Private Const Operand As String = "(?<![\w.\x02])(?:(?:\x01\d+\x02|\w+)(?:\s*\.\s*(?:\x01\d+\x02|\w+))*(?:\s*" & Parens & ")?|" & Parens & "|\?)"
    Private Registered As Boolean

    Public Function Fill(mdbFile As String, sql As String, tableName As String, Optional maxRecords As Integer = 0, Optional args As Object() = Nothing) As DataTable
        Dim cn As SqliteConnection = Nothing
        Try
            Dim t As String = Prepare(mdbFile, sql, cn)
            Dim pivot As Match = Regex.Match(t, "^\s*transform\s+(\w+)\s*\((.*?)\)(?:\s+as\s+(?:\[[^\]]*\]|\S+))?\s+(select\s.*?)\s+pivot\s+(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim named As New List(Of SqliteParameter)
            If pivot.Success Then t = Crosstab(cn, pivot, args, named)
            Using cmd As SqliteCommand = Command(cn, t, args), r As SqliteDataReader = AddNamed(cmd, named).ExecuteReader()
                Return Load(r, tableName, maxRecords)
            End Using
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

    Public Function Execute(mdbFile As String, sql As String, ParamArray args As Object()) As Integer
        Dim cn As SqliteConnection = Nothing
        Try
            Dim t As String = Prepare(mdbFile, sql, cn), n As Integer = 0, used As Integer = 0
            ' Each ";"-separated statement runs as its own command with its share of the "?"
            ' arguments, so one call can run several statements; the Access engine runs one
            ' statement per command and rejects text after the first.
            For Each m As Match In Regex.Matches(t, "(?:'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|[^;'""\[])+")
                If m.Value.Trim() = "" Then Continue For
                Dim count As Integer = TokenRx.Replace(m.Value, "").Count(Function(c) c = "?"c)
                Dim part As Object() = If(args, New Object() {}).Skip(used).Take(count).ToArray()
                used += count
                Using cmd As SqliteCommand = Command(cn, m.Value, part)
                    n += cmd.ExecuteNonQuery()
                End Using
            Next
            Return n
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
    End Function

    ' Access SQL to SQLite. ownName is the opened file's base name (its prefix means the main database);
    ' other prefixes found are added to prefixes.
    Public Function Translate(sql As String, ownName As String, Optional prefixes As List(Of String) = Nothing) As String
        Dim lits As New List(Of String)
        Dim t As String = TokenRx.Replace(sql, Function(m)
                                                   Dim v As String = m.Value
                                                   If v.StartsWith("#") Then
                                                       v = "'" & ParseDate(v.Trim("#"c)).ToString("yyyy-MM-dd HH:mm:ss", Inv) & "'"
                                                   ElseIf v.StartsWith("""") Then
                                                       v = "'" & v.Substring(1, v.Length - 2).Replace("""""", """").Replace("'", "''") & "'"
                                                   End If
                                                   lits.Add(v)
                                                   Return ChrW(1) & (lits.Count - 1) & ChrW(2)
                                               End Function)
        Const I As RegexOptions = RegexOptions.IgnoreCase
        t = Regex.Replace(t, "\bdistinctrow\b", "", I)
        t = Regex.Replace(t, "\bdelete\s+(\S+\.)?\*\s*from\b", "delete from", I)
        t = Regex.Replace(t, "\btrue\b", "1", I)
        t = Regex.Replace(t, "\bfalse\b", "0", I)
        t = Regex.Replace(t, "\bmod\b", "%", I)
        t = Regex.Replace(t, "(?<=&\s*)" & Operand & "|" & Operand & "(?=\s*&)", "ifnull($0, '')").Replace("&", "||")
        t = Regex.Replace(t, "\b(left|right)\s*\(", "[$1](", I)
        t = Regex.Replace(t, "(?:<>|<=|>=|=|<|>)\s*(?:\x01(\d+)\x02|\?|\w+\s*" & Parens & ")", Function(m) If(m.Groups(1).Success AndAlso Not lits(CInt(m.Groups(1).Value)).StartsWith("'"), m.Value, m.Value & " COLLATE access"))
        t = Regex.Replace(t, "(?<![\w.\x02])([A-Za-z_]\w*)\s*\.(?=\s*[A-Za-z_\x01])", Function(m)
                                                                                         Dim p As String = m.Groups(1).Value
                                                                                         If String.Equals(p, ownName, StringComparison.OrdinalIgnoreCase) Then Return "main."
                                                                                         If prefixes IsNot Nothing Then prefixes.Add(p)
                                                                                         Return m.Value
                                                                                     End Function)
        Dim top As Match = Regex.Match(t, "\bselect\s+(distinct\s+)?top\s+(\d+)\s+", I)
        While top.Success
            Dim e As Integer = top.Index + top.Length, depth As Integer = 0
            While e < t.Length AndAlso Not (t(e) = ")"c AndAlso depth = 0)
                If t(e) = "("c Then depth += 1
                If t(e) = ")"c Then depth -= 1
                e += 1
            End While
            Dim body As String = t.Substring(top.Index + top.Length, e - top.Index - top.Length).TrimEnd().TrimEnd(";"c).TrimEnd()
            ' LIMIT keeps exactly n rows, whereas Access's TOP n with ORDER BY also returns the
            ' rows tied with the last one.
            t = t.Substring(0, top.Index) & "select " & top.Groups(1).Value & body & " limit " & top.Groups(2).Value & t.Substring(e)
            top = Regex.Match(t, "\bselect\s+(distinct\s+)?top\s+(\d+)\s+", I)
        End While
        For Each sm As Match In Regex.Matches(t, "\bselect\s", I).Cast(Of Match)().Reverse()
            t = InlineAliases(t, sm.Index + sm.Length)
        Next
        Return Regex.Replace(t, "\x01(\d+)\x02", Function(m) lits(CInt(m.Groups(1).Value)))
    End Function

    ' Access lets a select item use an earlier item's alias (sum(a) as x, x * 2 as y): put the expression in its place.
    Private Function InlineAliases(t As String, start As Integer) As String
        Dim items As New List(Of String), k As Integer = start, from As Integer = start, depth As Integer = 0
        While k < t.Length AndAlso Not (depth = 0 AndAlso (t(k) = ")"c OrElse FromRx.IsMatch(t, k)))
            If t(k) = "("c Then depth += 1
            If t(k) = ")"c Then depth -= 1
            If t(k) = ","c AndAlso depth = 0 Then
                items.Add(t.Substring(from, k - from))
                from = k + 1
            End If
            k += 1
        End While
        items.Add(t.Substring(from, k - from))
        Dim aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For n As Integer = 0 To items.Count - 1
            For Each a As KeyValuePair(Of String, String) In aliases
                items(n) = Regex.Replace(items(n), "(?<![\w.\x02])" & a.Key & "(?![\w.]|\s*\()", "(" & a.Value & ")", RegexOptions.IgnoreCase)
            Next
            Dim m As Match = Regex.Match(items(n), "^\s*(?:distinct\s+)?(.*)\s+as\s+(\w+)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success AndAlso Not aliases.ContainsKey(m.Groups(2).Value) Then aliases.Add(m.Groups(2).Value, m.Groups(1).Value)
        Next
        Return t.Substring(0, start) & String.Join(",", items) & t.Substring(k)
    End Function

    ' TRANSFORM agg(x) SELECT cols FROM ... GROUP BY g PIVOT p  ->  one agg(CASE WHEN p = value THEN x END) column per value.
    Private Function Crosstab(cn As SqliteConnection, m As Match, args As Object(), named As List(Of SqliteParameter)) As String
        Dim sel As Match = Regex.Match(m.Groups(3).Value, "^select\s+(.*?)\s+(from\s.*?)(?:\s+group\s+by\s+(.*))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim pv As String = "(" & m.Groups(4).Value & ")", cols As New StringBuilder(sel.Groups(1).Value)
        Using cmd As SqliteCommand = Command(cn, "select distinct " & pv & " " & sel.Groups(2).Value & " order by 1", args), r As SqliteDataReader = cmd.ExecuteReader()
            While r.Read()
                Dim v As Object = r.GetValue(0), name As String = If(v Is DBNull.Value, "<>", Convert.ToString(v, Inv))
                Dim cond As String = pv & " is null"
                If v IsNot DBNull.Value Then
                    named.Add(New SqliteParameter("@pv" & named.Count, v))
                    cond = pv & " = @pv" & (named.Count - 1)
                End If
                If named.Count + sel.Groups(1).Value.Split(","c).Length > 255 Then Throw New Exception("Too many crosstab column headers (" & named.Count & ").")
                cols.Append(", " & m.Groups(1).Value & "(case when " & cond & " then " & m.Groups(2).Value & " end) as """ & name.Replace("""", """""") & """")
            End While
        End Using
        Dim grp As String = sel.Groups(3).Value
        Return "select " & cols.ToString() & " " & sel.Groups(2).Value & If(grp = "", "", " group by " & grp & " order by " & grp)
    End Function

    Private Function Prepare(mdbFile As String, sql As String, ByRef cn As SqliteConnection) As String
        Dim dbFile As String = FindFile(mdbFile)
        If dbFile Is Nothing Then Throw New FileNotFoundException("Could not find file '" & mdbFile & "'", mdbFile)
        SyncLock DateFormats
            If Not Registered Then
                For Each tp As Type In GetType(AccessDatabase).Assembly.GetTypes().Where(Function(x) GetType(SqliteFunction).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
                    SqliteFunction.RegisterFunction(tp)
                Next
                Registered = True
            End If
        End SyncLock
        Dim prefixes As New List(Of String)
        Dim t As String = Translate(sql, Path.GetFileNameWithoutExtension(dbFile), prefixes)
        cn = New SqliteConnection("Data Source=" & dbFile)
        cn.Open()
        For Each p As String In prefixes.Distinct(StringComparer.OrdinalIgnoreCase)
            Dim sibling As String = FindFile(Path.Combine(Path.GetDirectoryName(dbFile), p & ".mdb"))
            If sibling IsNot Nothing Then
                Using cmd As SqliteCommand = Command(cn, "attach database ? as [" & p & "]", {sibling})
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        Return t
    End Function

    ' The real path of a file, matching each part of the name without case; Nothing when there is none.
    Private Function FindFile(name As String) As String
        Dim cur As String = "/"
        For Each part As String In Path.GetFullPath(name.Replace("\", "/")).Split("/"c).Where(Function(x) x <> "")
            If Not Directory.Exists(cur) Then Return Nothing
            Dim hit As String = Directory.GetFileSystemEntries(cur).Select(Function(x) Path.GetFileName(x)).OrderBy(Function(x) If(x = part, 0, 1)).FirstOrDefault(Function(x) String.Equals(x, part, StringComparison.OrdinalIgnoreCase))
            If hit Is Nothing Then Return Nothing
            cur = Path.Combine(cur, hit)
        Next
        Return If(File.Exists(cur), cur, Nothing)
    End Function

    Private Function Command(cn As SqliteConnection, sql As String, args As Object()) As SqliteCommand
        Dim cmd As SqliteCommand = cn.CreateCommand()
        cmd.CommandText = sql
        For Each a As Object In If(args, New Object() {})
            cmd.Parameters.Add(New SqliteParameter() With {.Value = If(a, DBNull.Value)})
        Next
        Return cmd
    End Function

    Private Function AddNamed(cmd As SqliteCommand, named As List(Of SqliteParameter)) As SqliteCommand
        For Each p As SqliteParameter In named
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    ' Rows to a DataTable typed from the declared column types; expression columns take the type of their values.
    Private Function Load(r As SqliteDataReader, tableName As String, maxRecords As Integer) As DataTable
        Dim n As Integer = r.FieldCount, types(n - 1) As Type, decl(n - 1) As String, rows As New List(Of Object())
        For i As Integer = 0 To n - 1
            decl(i) = UCase(r.GetDataTypeName(i) & "")
            types(i) = r.GetFieldType(i)
        Next
        While (maxRecords <= 0 OrElse rows.Count < maxRecords) AndAlso r.Read()
            Dim vals(n - 1) As Object
            r.GetValues(vals)
            rows.Add(vals)
        End While
        Dim dt As New DataTable(tableName)
        For i As Integer = 0 To n - 1
            Dim d As String = decl(i), c As Integer = i
            If d.Contains("DATE") OrElse d.Contains("TIME") Then
                types(i) = GetType(DateTime)
            ElseIf Regex.IsMatch(d, "BOOL|^BIT$|YESNO|LOGICAL") Then
                types(i) = GetType(Boolean)
            ElseIf Regex.IsMatch(d, "DOUB|REAL|FLOA|CURR|SINGLE|MONEY|NUMERIC|DECIMAL") Then
                types(i) = GetType(Double)
            ElseIf Regex.IsMatch(d, "CHAR|TEXT|MEMO|CLOB|STRING|NOTE") Then
                types(i) = GetType(String)
            ElseIf d = "" OrElse types(i) Is GetType(Object) Then
                types(i) = TypeOfValues(rows.Select(Function(x) x(c)).Where(Function(x) x IsNot DBNull.Value).ToList(), types(i))
            End If
            Dim name As String = r.GetName(i)
            If dt.Columns.Contains(name) Then name &= i
            dt.Columns.Add(name, types(i))
        Next
        dt.BeginLoadData()
        For Each vals As Object() In rows
            For i As Integer = 0 To n - 1
                If vals(i) IsNot DBNull.Value AndAlso vals(i).GetType() IsNot types(i) Then vals(i) = ConvertTo(vals(i), types(i))
            Next
            dt.Rows.Add(vals)
        Next
        dt.EndLoadData()
        dt.AcceptChanges()
        Return dt
    End Function

    Private Function TypeOfValues(vs As List(Of Object), given As Type) As Type
        If vs.Count = 0 Then Return If(given Is GetType(Object), GetType(String), given)
        If vs.All(Function(x) TypeOf x Is Long OrElse TypeOf x Is Integer) Then Return GetType(Long)
        If vs.All(Function(x) TypeOf x Is Long OrElse TypeOf x Is Integer OrElse TypeOf x Is Double) Then Return GetType(Double)
        If vs.All(Function(x) IsIsoDate(x)) Then Return GetType(DateTime)
        Return If(vs.All(Function(x) x.GetType() Is vs(0).GetType()), vs(0).GetType(), GetType(String))
    End Function

    Private Function ConvertTo(v As Object, tp As Type) As Object
        If tp Is GetType(DateTime) Then Return ToDate(v)
        If tp Is GetType(String) Then Return Convert.ToString(v, Inv)
        If tp Is GetType(Boolean) AndAlso TypeOf v Is String Then Return CBool(v)
        Return Convert.ChangeType(v, tp, Inv)
    End Function

    ' A date from a stored value: 'yyyy-MM-dd HH:mm:ss' text, an Access date text, or an Access date number.
    Friend Function ToDate(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return v
        If TypeOf v Is String Then Return ParseDate(v)
        Return DateTime.FromOADate(Convert.ToDouble(v, Inv))
    End Function

    ' Access reads a date as month/day/year when it can, otherwise as day/month/year; "Jun." (Mono's en-AU MMM) reads as "Jun".
    Friend Function ParseDate(s As String) As DateTime
        Dim d As DateTime
        s = Regex.Replace(s, "(?<=[A-Za-z])\.", "")
        If DateTime.TryParseExact(s.Trim(), DateFormats, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        If DateTime.TryParse(s, Inv, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Throw New Exception("Syntax error in date in query expression '#" & s & "#'.")
    End Function

    Private Function MakeDateFormats() As String()
        Dim dates As String() = {"M/d/yyyy", "d/M/yyyy", "d/MMM/yyyy", "d-MMM-yyyy", "d MMM yyyy", "d MMMM yyyy", "MMMM d, yyyy", "yyyy-M-d", "yyyy/M/d", "M/d/yy", "d/M/yy", "d/MMM/yy"}
        Dim times As String() = {"", " H:mm:ss", " H:mm", " h:mm:ss tt", " h:mm tt", " H:mm:ss.FFFFFFF"}
        Return (From d In dates From t In times Select d & t).ToArray()
    End Function

    Friend Function IsIsoDate(v As Object) As Boolean
        Return TypeOf v Is String AndAlso IsoRx.IsMatch(v)
    End Function
End Module
