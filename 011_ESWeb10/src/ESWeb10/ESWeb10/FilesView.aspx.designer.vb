Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class FilesView

    '''<summary>
    '''form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''hidExtraParas control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidExtraParas As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hidKK control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidKK As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hidFid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidFid As Global.System.Web.UI.WebControls.HiddenField
End Class
End Namespace
