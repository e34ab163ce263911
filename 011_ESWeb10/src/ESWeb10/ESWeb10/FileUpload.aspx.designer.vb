Option Strict On
Option Explicit On


Namespace ESWeb10.ESWeb10
    Partial Public Class FileUpload

        '''<summary>
        '''UploadForm 控件。
        '''</summary>
        '''<remarks>
        '''自动生成的字段。
        '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
        '''</remarks>
        Protected WithEvents UploadForm As Global.System.Web.UI.HtmlControls.HtmlForm

        '''<summary>
        '''File1 控件。
        '''</summary>
        '''<remarks>
        '''自动生成的字段。
        '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
        '''</remarks>
        Protected WithEvents File1 As Global.System.Web.UI.HtmlControls.HtmlInputFile

        '''<summary>
        '''hidUrl 控件。
        '''</summary>
        '''<remarks>
        '''自动生成的字段。
        '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
        '''</remarks>
        Protected WithEvents hidUrl As Global.System.Web.UI.HtmlControls.HtmlInputHidden

        '''<summary>
        '''ExtraParas 控件。
        '''</summary>
        '''<remarks>
        '''自动生成的字段。
        '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
        '''</remarks>
        Protected WithEvents ExtraParas As Global.System.Web.UI.HtmlControls.HtmlInputHidden

        '''<summary>
        '''hidFldId 控件。
        '''</summary>
        '''<remarks>
        '''自动生成的字段。
        '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
        '''</remarks>
        Protected WithEvents hidFldId As Global.System.Web.UI.HtmlControls.HtmlInputHidden

        '''<summary>
        '''OpType 控件。
        '''</summary>
        '''<remarks>
        '''自动生成的字段。
        '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
        '''</remarks>
        Protected WithEvents OpType As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    End Class
End Namespace
