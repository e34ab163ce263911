Namespace ESWeb10.ESWeb10
Partial Public Class index

    '''<summary>
    '''form1控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Panel1控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''p控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents p As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''trDBServer控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents trDBServer As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''hidServerName控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents hidServerName As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''txtServerName控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtServerName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trDBServer1控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents trDBServer1 As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Requiredfieldvalidator1控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Requiredfieldvalidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''trDB控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents trDB As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtDB控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtDB As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trDB1控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents trDB1 As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''Requiredfieldvalidator2控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Requiredfieldvalidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''txtUid控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtUid As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''rfvUid控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rfvUid As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''txtPwd控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtPwd As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trSmsVerCode控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents trSmsVerCode As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''txtSmsVerCode控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtSmsVerCode As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''rtfSmsVerCode控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents rtfSmsVerCode As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''pnlVerifyCode控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents pnlVerifyCode As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlUseOtpAuth控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents pnlUseOtpAuth As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''chkOtpAuth控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents chkOtpAuth As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txtOtpAuth控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtOtpAuth As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''trChkWorkByReplacer控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents trChkWorkByReplacer As Global.System.Web.UI.HtmlControls.HtmlTableRow

    '''<summary>
    '''chkWorkByReplacer控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents chkWorkByReplacer As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''btnSubmit控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents btnSubmit As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''lblStatus控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPrompt控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblPrompt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''pList控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents pList As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''pnlNoticeList控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents pnlNoticeList As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''lblNotice控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents lblNotice As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtUidMatchedByFp控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtUidMatchedByFp As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''txtAdditionalInfo控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致完全未知的结果。
    '''要修改请将该文件从项目中排除，
    '''然后移动到代码隐藏文件。
    '''</remarks>
    Protected WithEvents txtAdditionalInfo As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
End Namespace
