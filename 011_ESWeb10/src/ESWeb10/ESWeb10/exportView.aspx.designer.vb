Namespace ESWeb10.ESWeb10
Partial Public Class exportView

    '''<summary>
    '''Form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''rdoFileType0 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rdoFileType0 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rdoFileType2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rdoFileType2 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rdoFileType1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rdoFileType1 As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rdoCurrentPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rdoCurrentPage As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''rdoAll 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rdoAll As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''txtFileName 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtFileName As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''tdOk 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents tdOk As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''rcIds 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rcIds As Global.System.Web.UI.WebControls.HiddenField
End Class
End Namespace
