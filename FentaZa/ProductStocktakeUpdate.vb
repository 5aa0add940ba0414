''' <summary>
''' Page class whose sole declared control field is form1.
''' </summary>
Public Class ProductStocktakeUpdate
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
    ''' Called on first loads and postbacks alike because of Handles Me.Load; the body is empty.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

End Class
