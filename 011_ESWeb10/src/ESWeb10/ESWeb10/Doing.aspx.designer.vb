Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class Appfunc_Doing

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''btnRollBack 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnRollBack As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''dbGrid1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dbGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''lblRecordNum 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblRecordNum As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnFirst 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnFirst As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblFirst 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblFirst As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnPre 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnPre As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblPre 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblPre As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnNext 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnNext As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblNext 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblNext As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnLast 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnLast As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblLast 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblLast As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCurPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblCurPage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPageNum 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblPageNum As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCurPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtCurPage As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnGo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnGo As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''txtSortField 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件内移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtSortField As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
End Namespace
