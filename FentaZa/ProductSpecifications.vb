''' <summary>
''' Page whose only declared element is its server form.
''' </summary>
Public Class ProductSpecifications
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
    ''' Handles Me.Load, so it runs on every request including postbacks; its body is empty.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

End Class
