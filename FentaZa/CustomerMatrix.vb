''' <summary>
''' Page with one declared control field, the server form.
''' </summary>
Public Class CustomerMatrix
    Inherits Global.System.Web.UI.Page

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Bound to Me.Load and empty, so nothing here changes the page on any request.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

End Class
