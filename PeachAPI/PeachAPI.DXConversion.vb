Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math

Imports System.Web.HttpContext
Imports System.Web.Configuration
Imports System.Data.OleDb
Imports ICSharpCode.SharpZipLib.Zip
Imports PBSPDF

Partial Public Class PeachAPI
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rebuilds a typed DataTable from text in the layout CreateDXFromDataTable writes, with an
    ''' extra second row of numeric type codes. Part 0 holds the column names and part 1 holds the
    ''' type codes. Each later part is one data row. Cell 0 of every part is the count or row-number
    ''' cell and is skipped, so cell i fills column i-1.
    ''' </summary>
    Private Function CreateTypedDataTableFromDX(ByVal dx As String) As DataTable
        Dim sDebug As String = ""
        Dim dt As New DataTable("dt")
        Dim i, j As Integer
        Try
            Dim sCellDelim As String = ChrW(31)
            Dim sRowDelim As String = ChrW(30)
            Dim sTableDelim As String = ChrW(29)
            ' The two-character markers become single characters so Split can cut on them. "~~" is
            ' replaced first, so a run like "~~_" becomes a cell break followed by "_".
            dx = dx.Replace("~~", sCellDelim)
            dx = dx.Replace("~_", sRowDelim)
            dx = dx.Replace("~|", sTableDelim)
            Dim aTables As String() = dx.Split(sTableDelim)
            Dim aCols As String() = aTables(0).Split(sRowDelim) 'column name and datatype
            Dim drCols As String() = aTables(1).Split(sRowDelim)

            ' Val gives 0 for a missing or non-numeric code, so unknown codes fall through to a
            ' String column. For example, a type row of "x~_1~_5~_8~_abc" gives Boolean, Double,
            ' DateTime and String columns.
            For i = 1 To aCols.Length - 1 Step 1
                If Val(drCols(i)) = 1 Then '1 is boolean
                    dt.Columns.Add(aCols(i), Type.GetType("System.Boolean"))
                ElseIf Val(drCols(i)) = 4 Or Val(drCols(i)) = 5 Or Val(drCols(i)) = 6 Or Val(drCols(i)) = 7 Then '4,5,6,7 are numeric
                    dt.Columns.Add(aCols(i), Type.GetType("System.Double"))
                ElseIf Val(drCols(i)) = 8 Then '8 is datetime
                    dt.Columns.Add(aCols(i), Type.GetType("System.DateTime"))
                Else
                    dt.Columns.Add(aCols(i), Type.GetType("System.String"))
                End If
            Next
            For j = 2 To aTables.Length - 1 Step 1
                Dim aCells As String() = aTables(j).Split(sRowDelim)
                Dim dr As DataRow = dt.NewRow
                For i = 1 To aCells.Length - 1 Step 1
                    If Val(drCols(i)) = 1 Then '1 is boolean
                        dr(i - 1) = fnTrue(aCells(i))
                    ElseIf Val(drCols(i)) = 4 Or Val(drCols(i)) = 5 Or Val(drCols(i)) = 6 Or Val(drCols(i)) = 7 Then '4,5,6,7 are numeric
                        ' A blank numeric cell is never assigned, so it stays DBNull rather than
                        ' becoming 0.
                        If Trim(aCells(i)) = "" Then
                        Else
                            dr(i - 1) = Val(aCells(i))
                        End If
                    ElseIf Val(drCols(i)) = 8 Then '8 is datetime
                        ' Text that IsDate rejects is skipped, so the cell stays DBNull.
                        If IsDate(aCells(i)) Then
                            dr(i - 1) = Convert.ToDateTime(aCells(i))
                        End If
                    Else
                        dr(i - 1) = Trim(aCells(i))
                    End If
                Next i
                dt.Rows.Add(dr)
            Next j

            Return dt
        Catch ex As Exception
            ' On any failure the table built so far is still returned, and its name is set to "!"
            ' plus the first 100 characters of the message, which callers can test for.
            sDebug = ex.Message
            dt.TableName = "!" & Mid(sDebug, 1, 100)
            Return dt
        End Try
    End Function

    ''' <summary>
    ''' Writes the column names as the first part and then one part per row, with cells joined by
    ''' "~_" and parts joined by "~|". One column A and one row holding "x~y" gives "A~|x-y".
    ''' </summary>
    Private Function CreateDXFromDataTableWithOutRecCount(ByVal dt As DataTable) As String
        Dim sDebug As String = ""
        Dim j As Integer
        Dim i As Integer
        Try
            Dim s As String = ""
            ' VB array bounds are upper indexes, so t has Rows.Count+1 slots, one for the header
            ' and one for each row.
            Dim t(dt.Rows.Count) As String
            Dim c(dt.Columns.Count - 1) As String
            Dim a, b As Integer
            j = 0
            i = 0
            a = dt.Rows.Count
            b = dt.Columns.Count
            For i = 0 To b - 1 Step 1
                c(i) = dt.Columns(i).ColumnName
            Next
            t(j) = String.Join("~_", c)
            For j = 0 To a - 1 Step 1
                For i = 0 To b - 1 Step 1
                    ' Concatenating with "" turns DBNull into empty text. Any "~" in a value
                    ' becomes "-" so it can't form a delimiter.
                    c(i) = (dt.Rows(j).Item(i) & "").Replace("~", "-")
                Next
                t(j + 1) = String.Join("~_", c)
            Next
            s = String.Join("~|", t)
            Return s
        Catch ex As Exception
            sDebug = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Like the version without a count, but every part starts with an extra cell. In the header
    ''' that cell holds the record count; in each data row it holds the 1-based row number. Two rows
    ''' under columns A and B give "2~_A~_B~|1~_a1~_b1~|2~_a2~_b2".
    ''' </summary>
    Private Function CreateDXFromDataTable(ByVal dt As DataTable, Optional ByVal rowDataCount As Double = 0, Optional ByVal hideRecCountYN As Boolean = False) As String
        Dim sDebug As String = ""
        Dim j As Integer
        Dim i As Integer
        Try
            Dim s As String = ""
            Dim t(dt.Rows.Count) As String
            Dim c(dt.Columns.Count) As String
            Dim a, b As Integer
            j = 0 'Row
            i = 0 'Column
            a = dt.Rows.Count
            b = dt.Columns.Count
            ' A nonzero rowDataCount replaces the real row count in the header, for example a
            ' total when only some rows are sent. With hideRecCountYN, c(0) stays Nothing and Join
            ' writes it as empty, so the header starts with "~_".
            If hideRecCountYN = False Then
                If rowDataCount = 0 Then
                    c(0) = Trim(Str(dt.Rows.Count))
                Else
                    c(0) = rowDataCount
                End If ' count column
            End If
            For i = 0 To b - 1 Step 1
                c(i + 1) = dt.Columns(i).ColumnName
            Next
            t(j) = String.Join("~_", c)
            For j = 0 To a - 1 Step 1
                ' Str puts a leading space before positive numbers, so Trim is needed.
                c(0) = Trim(Str(j + 1))
                For i = 0 To b - 1 Step 1
                    c(i + 1) = (dt.Rows(j).Item(i) & "").Replace("~", "-")
                Next
                t(j + 1) = String.Join("~_", c)
            Next
            s = String.Join("~|", t)
            Return s
        Catch ex As Exception
            sDebug = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Encodes each table in the counted layout of CreateDXFromDataTable and joins the tables with
    ''' "~~", which is the marker CreateDataSetFromDX splits tables on.
    ''' </summary>
    Private Function CreateDXFromDataSet(ByVal ds As DataSet) As String
        Dim sDebug As String = ""
        Dim j As Integer
        Dim i, k As Integer
        Dim dt As DataTable
        Dim sDXTable As String
        Try
            Dim sDataset As String = ""
            For k = 0 To ds.Tables.Count - 1 Step 1
                sDXTable = ""
                dt = ds.Tables(k)
                Dim t(dt.Rows.Count) As String
                Dim c(dt.Columns.Count) As String
                Dim a, b As Integer
                j = 0 'Row
                i = 0 'Column
                a = dt.Rows.Count
                b = dt.Columns.Count
                c(0) = Trim(Str(dt.Rows.Count)) ' count column
                For i = 0 To b - 1 Step 1
                    c(i + 1) = dt.Columns(i).ColumnName
                Next
                t(j) = String.Join("~_", c)
                For j = 0 To a - 1 Step 1
                    c(0) = Trim(Str(j + 1))
                    For i = 0 To b - 1 Step 1
                        c(i + 1) = (dt.Rows(j).Item(i) & "").Replace("~", "-")
                    Next
                    t(j + 1) = String.Join("~_", c)
                Next
                sDXTable = String.Join("~|", t)
                ' Even an empty table writes a count cell, so every table after the first gets a
                ' separator.
                If sDataset > "" Then sDataset &= "~~"
                sDataset &= sDXTable
            Next k
            Return sDataset
        Catch ex As Exception
            sDebug = ex.Message
            Return "!" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reverses CreateDXFromDataSet. Every column comes back as String, because this layout has no
    ''' type row.
    ''' </summary>
    Private Function CreateDataSetFromDX(ByVal dx As String) As DataSet
        Dim sError As String = ""
        Dim ds As New DataSet
        Dim i, j, k As Integer
        Try
            Dim sCellDelim As String = ChrW(31)
            Dim sRowDelim As String = ChrW(30)
            Dim sTableDelim As String = ChrW(29)
            dx = dx.Replace("~~", sCellDelim)
            dx = dx.Replace("~_", sRowDelim)
            dx = dx.Replace("~|", sTableDelim)

            ' "~~" now separates whole tables, and within each table "~|" separates rows and "~_"
            ' separates cells.
            Dim xTable As String() = dx.Split(sCellDelim)
            For i = 0 To xTable.Length - 1 Step 1
                Dim aTables As String = xTable(i)
                Dim dt As New DataTable

                Dim aRows As String() = aTables.Split(sTableDelim)
                Dim aCols As String() = aRows(0).Split(sRowDelim) 'column name and datatype
                ' Starts at 1 to skip the count cell in the header.
                For k = 1 To aCols.Length - 1 Step 1
                    dt.Columns.Add(aCols(k), Type.GetType("System.String"))
                Next

                For j = 1 To aRows.Length - 1 Step 1
                    Dim aCells As String() = aRows(j).Split(sRowDelim)
                    Dim dr As DataRow = dt.NewRow
                    For k = 1 To aCells.Length - 1 Step 1
                        ' Cells are matched to columns by name, skipping the row-number cell. A
                        ' row with more cells than header names throws and ends the whole parse.
                        dr(aCols(k)) = Trim(aCells(k) & "")
                    Next k
                    dt.Rows.Add(dr)
                Next j
                ds.Tables.Add(dt)
            Next i
            Return ds
        Catch ex As Exception
            ' As with the typed reader, the tables finished so far are kept and the DataSet name
            ' carries "!" plus the message.
            sError = ex.Message
            ds.DataSetName = "!" & Mid(sError, 1, 100)
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Makes a new PeachOnlineServer instance on each call and returns whatever text
    ''' GetMobileUserPDXObj gives back. The parameters go in positional order with a fourth slot
    ''' left as Nothing.
    ''' </summary>
    Private Function getMobileUserPDX(ByVal dbLocation As String, ByVal Username As String, ByVal Pwd As String) As String

            Dim myObj As PeachOnlineServer.PeachOnlineServer = New PeachOnlineServer.PeachOnlineServer
            Dim myParams() As Object = {dbLocation, Username, Pwd, Nothing}
            Dim sError As String = ""

            Return myObj.GetMobileUserPDXObj(myParams)

    End Function

    ''' <summary>
    ''' Reads money text as a number. Nothing or "" gives 0.
    ''' </summary>
    Friend Function fnVal(ByVal v As String) As Double
        If IsDBNull(v) Then Return 0
        If v = "" Then Return 0
        ' After "$" and "," are removed, Val reads the leading numeric part, so "$1,234.50" gives
        ' 1234.5 and "12abc" gives 12.
        v = v.Replace("$", "").Replace(",", "")
        Return Val(v)
    End Function
    ''' <summary>
    ''' Boolean values pass straight through, and anything else is read as trimmed text; DBNull
    ''' becomes "".
    ''' </summary>
    Friend Function fnTrue(ByVal value As Object) As Boolean
        If TypeOf (value) Is Boolean Then Return CBool(value)
        value = Trim(value & "")
        ' Only -1, "true", "t", "y" and "yes" in any letter case count as true, so "1" or "on"
        ' returns False.
        If Val(value) = -1 Or LCase(value) = "true" Or LCase(value) = "t" Or LCase(value) = "y" Or LCase(value) = "yes" Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
