''' <summary>
''' The three result tables of a product multi-search, and the row converters the JSON replies use.
''' </summary>
Friend Class picks
    Public ProductDT As DataTable
    Public AlternateDT As DataTable
    Public ReferenceDT As DataTable
End Class

Partial Public Class PeachAPI

    Private Function toJson(ByVal dr As DataRow) As Dictionary(Of String, String)
        Return dr.Table.Columns.Cast(Of DataColumn).ToDictionary(Function(col) col.ColumnName, Function(col) xTrim(dr(col), False))
    End Function

    Private Function ConvertRowToDictionary_INT_TEXT(ByVal dr As DataRow) As Dictionary(Of String, String)
        Return toJson(dr)
    End Function

End Class
