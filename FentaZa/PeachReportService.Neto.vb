Partial Public Class PeachReportService

    ' The store's warehouses, as updateNetoProducts reads them from GetWarehouse.
    Private wareHouseData As New DataTable

    ''' <summary>
    ''' The store's WarehouseID for a warehouse ID, reference or name (any case); "" leaves the entry out.
    ''' </summary>
    Private Function fnNetoWrhRef(ByVal warehouse As String) As String
        If Trim(warehouse) = "" Or Not wareHouseData.Columns.Contains("WarehouseID") Then Return ""
        For Each r As DataRow In wareHouseData.Rows
            For Each c As DataColumn In wareHouseData.Columns
                If "|warehouseid|warehousereference|warehousename|".Contains("|" & LCase(c.ColumnName) & "|") And
                    LCase(Trim(r(c) & "")) = LCase(Trim(warehouse)) Then Return Trim(r("WarehouseID") & "")
            Next
        Next
        Return ""
    End Function

End Class
