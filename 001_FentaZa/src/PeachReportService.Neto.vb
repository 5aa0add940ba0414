Partial Public Class PeachReportService

    ''' <summary>
    ''' The store's warehouse for a stock field's warehouse name; "" leaves the entry out.
    ''' </summary>
    Private Function fnNetoWrhRef(ByVal warehouse As String) As String
        Return Trim(warehouse)
    End Function

End Class
