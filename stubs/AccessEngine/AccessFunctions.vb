' Access functions as SQLite functions: each class registers one name; AccessFunction.Invoke works by the class name.
Public MustInherit Class AccessFunction
    Inherits SqliteFunction

    Public Overrides Function Invoke(a As Object()) As Object
        Dim name As String = LCase(Me.GetType().Name.Substring(2))
        ' Every function here except Nz gives Null for a Null first argument, whereas in Access,
        ' Val, CDbl, CInt, CLng and CStr raise "Invalid use of Null" instead.
        If a.Length > 0 AndAlso a(0) Is DBNull.Value AndAlso name <> "nz" Then Return DBNull.Value
        Select Case name
            Case "like" : Return If(a(1) Is DBNull.Value, DBNull.Value, CObj(Regex.IsMatch(CStr(a(1)), LikePattern(CStr(a(0))), RegexOptions.IgnoreCase Or RegexOptions.Singleline)))
            Case "nz" : Return If(a(0) Is DBNull.Value, If(a.Length > 1, a(1), ""), a(0))
            Case "datevalue" : Return ToDate(a(0)).Date
            Case "cdate" : Return ToDate(a(0))
            Case "year" : Return ToDate(a(0)).Year
            Case "month" : Return ToDate(a(0)).Month
            Case "day" : Return ToDate(a(0)).Day
            Case "now" : Return DateTime.Now
            Case "date" : Return DateTime.Today
            Case "dateserial" : Return DateSerial(CInt(a(0)), CInt(a(1)), CInt(a(2)))
            Case "dateadd" : Return DateAdd(CStr(a(0)), CDbl(a(1)), ToDate(a(2)))
            Case "datediff" : Return DateDiff(CStr(a(0)), ToDate(a(1)), ToDate(a(2)))
            Case "format" : Return FormatValue(a)
            Case "mid" : Return If(a.Length > 2, Mid(CStr(a(0)), CInt(a(1)), CInt(a(2))), Mid(CStr(a(0)), CInt(a(1))))
            Case "left" : Return Left(CStr(a(0)), CInt(a(1)))
            Case "right" : Return Right(CStr(a(0)), CInt(a(1)))
            Case "len" : Return Len(CStr(a(0)))
            Case "ucase" : Return UCase(CStr(a(0)))
            Case "lcase" : Return LCase(CStr(a(0)))
            Case "instr" : Return If(a.Length > 2, InStr(CInt(a(0)), a(1) & "", a(2) & "", CompareMethod.Text), InStr(CStr(a(0)), a(1) & "", CompareMethod.Text))
            Case "space" : Return Space(CInt(a(0)))
            ' ChrW takes a Unicode code point, while Access's Chr reads codes 128 to 255 through
            ' the system ANSI code page, so those codes can give other characters.
            Case "chr" : Return ChrW(CInt(a(0))).ToString()
            Case "val" : Return Val(CStr(a(0)))
            Case "cdbl" : Return CDbl(a(0))
            Case "cint" : Return CInt(a(0))
            Case "clng" : Return CLng(a(0))
            Case "cstr" : Return CStr(a(0))
            Case "int" : Return Int(CDbl(a(0)))
        End Select
        Throw New NotSupportedException(name)
    End Function

    ' Access Like: * ? # [list] [!list]; % and _ as well, as the OLE DB provider reads them.
    Private Shared Function LikePattern(p As String) As String
        Dim sb As New StringBuilder("^"), i As Integer = 0
        While i < p.Length
            Dim c As Char = p(i), close As Integer = p.IndexOf("]"c, i + 1)
            If c = "*"c OrElse c = "%"c Then
                sb.Append(".*")
            ElseIf c = "?"c OrElse c = "_"c Then
                sb.Append(".")
            ElseIf c = "#"c Then
                sb.Append("\d")
            ElseIf c = "["c AndAlso close > i Then
                Dim body As String = p.Substring(i + 1, close - i - 1).Replace("\", "\\").Replace("^", "\^").Replace("[", "\[")
                sb.Append(If(body.StartsWith("!"), "[^" & body.Substring(1), "[" & body) & "]")
                i = close
            Else
                sb.Append(Regex.Escape(c))
            End If
            i += 1
        End While
        Return sb.Append("$").ToString()
    End Function

    ' Format(value[, format]) with Access date tokens (m month, n minute, h hour) turned into .NET ones.
    Private Shared Function FormatValue(a As Object()) As Object
        Dim v As Object = a(0), f As String = If(a.Length > 1, a(1) & "", "")
        If IsIsoDate(v) Then
            v = ToDate(v)
        ElseIf TypeOf v Is String AndAlso IsNumeric(v) Then
            v = CDbl(v)
        End If
        If f = "" Then Return CStr(v)
        If TypeOf v Is DateTime AndAlso Not Regex.IsMatch(f, "^(general|long|medium|short) (date|time)$", RegexOptions.IgnoreCase) Then
            f = Regex.Replace(f, "[mnhMNH]", Function(m) If(LCase(m.Value) = "m", "M", If(LCase(m.Value) = "n", "m", "H")))
        End If
        Return Format(v, f)
    End Function
End Class

<SqliteFunction(Name:="like", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnLike : Inherits AccessFunction : End Class
<SqliteFunction(Name:="nz", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnNz : Inherits AccessFunction : End Class
<SqliteFunction(Name:="datevalue", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnDateValue : Inherits AccessFunction : End Class
<SqliteFunction(Name:="cdate", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnCDate : Inherits AccessFunction : End Class
<SqliteFunction(Name:="year", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnYear : Inherits AccessFunction : End Class
<SqliteFunction(Name:="month", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnMonth : Inherits AccessFunction : End Class
<SqliteFunction(Name:="day", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnDay : Inherits AccessFunction : End Class
<SqliteFunction(Name:="now", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnNow : Inherits AccessFunction : End Class
<SqliteFunction(Name:="date", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnDate : Inherits AccessFunction : End Class
<SqliteFunction(Name:="dateserial", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnDateSerial : Inherits AccessFunction : End Class
<SqliteFunction(Name:="dateadd", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnDateAdd : Inherits AccessFunction : End Class
<SqliteFunction(Name:="datediff", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnDateDiff : Inherits AccessFunction : End Class
<SqliteFunction(Name:="format", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnFormat : Inherits AccessFunction : End Class
<SqliteFunction(Name:="mid", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnMid : Inherits AccessFunction : End Class
<SqliteFunction(Name:="left", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnLeft : Inherits AccessFunction : End Class
<SqliteFunction(Name:="right", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnRight : Inherits AccessFunction : End Class
<SqliteFunction(Name:="len", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnLen : Inherits AccessFunction : End Class
<SqliteFunction(Name:="ucase", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnUCase : Inherits AccessFunction : End Class
<SqliteFunction(Name:="lcase", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnLCase : Inherits AccessFunction : End Class
<SqliteFunction(Name:="instr", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnInStr : Inherits AccessFunction : End Class
<SqliteFunction(Name:="space", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnSpace : Inherits AccessFunction : End Class
<SqliteFunction(Name:="chr", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnChr : Inherits AccessFunction : End Class
<SqliteFunction(Name:="val", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnVal : Inherits AccessFunction : End Class
<SqliteFunction(Name:="cdbl", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnCDbl : Inherits AccessFunction : End Class
<SqliteFunction(Name:="cint", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnCInt : Inherits AccessFunction : End Class
<SqliteFunction(Name:="clng", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnCLng : Inherits AccessFunction : End Class
<SqliteFunction(Name:="cstr", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnCStr : Inherits AccessFunction : End Class
<SqliteFunction(Name:="int", Arguments:=-1, FuncType:=FunctionType.Scalar)> Public Class FnInt : Inherits AccessFunction : End Class

' The collation of compared literals and function results: Access compares a date with a date text as dates, other text
' without case.
<SqliteFunction(Name:="access", FuncType:=FunctionType.Collation)>
Public Class FnAccessCompare
    Inherits SqliteFunction
    Public Overrides Function Compare(a As String, b As String) As Integer
        If IsIsoDate(a) Xor IsIsoDate(b) Then
            Try
                Return ToDate(a).CompareTo(ToDate(b))
            Catch ex As Exception
            End Try
        End If
        Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

' First and Last: the group's value from its first or last row.
<SqliteFunction(Name:="first", Arguments:=1, FuncType:=FunctionType.Aggregate)>
Public Class FnFirst
    Inherits SqliteFunction
    Public Overrides Sub [Step](args As Object(), stepNumber As Integer, ByRef contextData As Object)
        If stepNumber = 1 OrElse TypeOf Me Is FnLast Then contextData = args(0)
    End Sub
    Public Overrides Function Final(contextData As Object) As Object
        Return contextData
    End Function
End Class

<SqliteFunction(Name:="last", Arguments:=1, FuncType:=FunctionType.Aggregate)> Public Class FnLast : Inherits FnFirst : End Class
