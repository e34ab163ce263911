Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_saveByXl

    '''<summary>
    '''txtConnId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtConnId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtUserId control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtUserId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidK control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidK As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidBookXml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidBookXml As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidFsXml0 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidFsXml0 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hidFsXml control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidFsXml As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''l1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents l1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''l2 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents l2 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''myFile1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents myFile1 As Global.System.Web.UI.HtmlControls.HtmlInputFile

    '''<summary>
    '''l3 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents l3 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''l4 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents l4 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''l5 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents l5 As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''hidUrl1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hidUrl1 As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
End Namespace
