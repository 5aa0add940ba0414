Option Compare Text

Imports System.Data.OleDb
Imports System.Web.HttpContext

Partial Public Class GenerateReport


#Region "Housekeeping"

    ''' <summary>
    ''' Fills the product_ columns of dt in place: it builds a lookup table of part numbers, fetches
    ''' matching product rows from the local database or the server, then copies values back row by
    ''' row.
    ''' </summary>
    Public Function getProductFields(ByVal dt As DataTable, ByVal ServerIP As String, ByVal pbsDB As String) As DataTable
        Dim t1 As New DataTable
        t1 = dt.Copy
        Dim col As DataColumn
        Dim tb As Object
        Dim c2 = ""
        Dim ds As DataSet
        ' Iterates dt, not t1, so removing columns from the copy leaves only the part column to
        ' send as keys.
        For Each col In dt.Columns
            c2 = LCase(t1.Columns(col.ColumnName).ToString)
            If c2 <> "part" Then
                t1.Columns.Remove(col.ColumnName)
            End If
        Next
        ds = New DataSet
        t1.TableName = "Product"
        For Each col In dt.Columns
            c2 = LCase(dt.Columns(col.ColumnName).ToString)
            If InStr(c2, "product_") > 0 Then
                ' The column name is the text after the first underscore, so "product_desc" asks
                ' for "desc".
                t1.Columns.Add(c2.Split("_")(1))
            End If
        Next
        ' Requests the two stock quantities that product_localqty is computed from further down.
        If dt.Columns.Contains("product_localqty") Then
            If Not t1.Columns.Contains("instkqty") Then t1.Columns.Add("instkqty")
            If Not t1.Columns.Contains("custordqty") Then t1.Columns.Add("custordqty")
        End If

        Dim dx As String = ""
        dx = NetObj.CreateDXFromDataTable(t1, 0)
        ' Replaces & and < so the data cannot break the &-separated request string built below.
        dx = dx.Replace("&", "^")
        dx = dx.Replace("<", "`")

        Dim index1 As String = "Part"
        Dim index2 As String = ""
        ' An empty ServerIP means reading pbs.mdb from the pbsDB folder directly.
        If ServerIP = "" Then
            ds.Tables.Add(t1)
            ds = NetObj.GetXDS(ds, pbsDB & "\pbs.mdb", "Product", index1, index2)
        Else
            Dim s As String = "f=GetXDX" & "&dxData=" & dx & "&lcn=" & pbsDB & "&tablename=" & t1.TableName & "&index1=" & index1 & "&index2=" & index2
            ds = NetObj.GetServerData(ServerIP, s)
        End If
        Try
            For x As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' Result rows are matched to dt rows by position, so row x must hold the same
                ' part, and blank parts are skipped.
                If Trim(ds.Tables(0).Rows(x)("Part") & "") = dt.Rows(x)("Part") And dt.Rows(x)("Part") > "." Then
                    For Each col In dt.Columns
                        c2 = LCase(dt.Columns(col.ColumnName).ToString)
                        If InStr(c2, "product_") > 0 Then
                            tb = ds.Tables(0).Rows(x)(c2.Split("_")(1))
                            If InStr(col.DataType.ToString, "Double") > 0 Then
                                ' Val turns empty or non-numeric values into 0 for Double columns.
                                tb = Val(ds.Tables(0).Rows(x)(c2.Split("_")(1)) & "")
                            End If
                            If InStr(c2, "product_note") > 0 Then
                                ' A single pass of the double-space replace, so "a" CR LF "b"
                                ' becomes "a b".
                                tb = Trim((tb & "").replace(ControlChars.Lf, " ").replace(ControlChars.Cr, " ").replace("  ", " "))
                            End If
                            dt.Rows(x)(c2) = tb
                        End If
                        If c2 = "product_localqty" Then
                            ' Replaces the copied value, for example 10 in stock minus 3 on order
                            ' gives 7.
                            dt.Rows(x)(c2) = Val(ds.Tables(0).Rows(x)("instkqty") & "") - Val(ds.Tables(0).Rows(x)("custordqty") & "")
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the copy, and rows already filled are kept.
            Dim msg As String = ex.Message
        End Try
        Return dt
    End Function

#End Region

End Class
