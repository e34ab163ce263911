Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
Partial Public Class externalLink_preMain
    
    '''<summary>
    '''Form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    
    '''<summary>
    '''hidUserLogin 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidUserLogin As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidPwd 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidPwd As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidVerify 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidVerify As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidDB 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidDB As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidOP 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidOP As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidwiid 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidwiid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidrcid 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidrcid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidrtid 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidrtid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidrepName 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidrepName As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    
    '''<summary>
    '''hidrepId 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidrepId As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
End Namespace
