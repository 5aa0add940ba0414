Public Class GenerateStatistics
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The handler is empty, so the page loads with no processing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
