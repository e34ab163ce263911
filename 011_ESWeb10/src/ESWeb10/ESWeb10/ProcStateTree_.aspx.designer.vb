Option Strict On
Option Explicit On

Namespace ESWeb10.ESWeb10
Partial Public Class ProcStateTree_

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''btnUndo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnUndo As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btnRedo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnRedo As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''hidIsAdmin control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidIsAdmin As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidUserId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidUserId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidWiId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidWiId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidRcId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidRcId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidRepLocked control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidRepLocked As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
End Namespace
