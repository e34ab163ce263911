Option Strict On
Option Explicit On

Namespace ESWeb10.ESWeb10
Partial Public Class frmAutoFill
    
    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''hidId 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidSchedule 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidSchedule As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidTmpIds 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidTmpIds As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidScheduleDesc 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidScheduleDesc As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidTmpNames 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidTmpNames As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidName 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidName As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
End Namespace
