Partial Class frmDgn_TmpProp
    Inherits BaseDialogForm

    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents txtSort As System.Windows.Forms.TextBox
    Private WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents txtNum As System.Windows.Forms.TextBox
    Private WithEvents lblCrtTime As System.Windows.Forms.Label
    Private WithEvents lblCreator As System.Windows.Forms.Label
    Private WithEvents lblLstUptTime As System.Windows.Forms.Label
    Private WithEvents lblLstUpt As System.Windows.Forms.Label
    Private WithEvents chkSolidWork As System.Windows.Forms.CheckBox
    Private WithEvents chkProE As System.Windows.Forms.CheckBox
    Private WithEvents chkAutoCAD As System.Windows.Forms.CheckBox
    Private WithEvents rboDoc As System.Windows.Forms.RadioButton
    Private WithEvents btnCpyAuth As System.Windows.Forms.Button
    Private WithEvents btnDsnAuth As System.Windows.Forms.Button
    Private WithEvents btnAdvAuth As System.Windows.Forms.Button
    Private WithEvents btnDelItem As System.Windows.Forms.Button
    Private WithEvents btnAddUser As System.Windows.Forms.Button
    Private WithEvents btnAddRole As System.Windows.Forms.Button
    Private WithEvents chkOnProChnCell As System.Windows.Forms.CheckBox
    Private WithEvents chkOnProExcelFml As System.Windows.Forms.CheckBox
    Private WithEvents chkOnProSltCell As System.Windows.Forms.CheckBox
    Private WithEvents txtProCode As System.Windows.Forms.TextBox
    Private WithEvents chkProCode As System.Windows.Forms.CheckBox
    Private WithEvents rboProSome As System.Windows.Forms.RadioButton
    Private WithEvents rboProAll As System.Windows.Forms.RadioButton
    Private WithEvents rboNoPro As System.Windows.Forms.RadioButton
    Private WithEvents chkFlActpstCtt As System.Windows.Forms.CheckBox
    Private WithEvents chkFlActFbnPst As System.Windows.Forms.CheckBox
    Private WithEvents chkSvCpy As System.Windows.Forms.CheckBox
    Private WithEvents chkAftSvAutoClose As System.Windows.Forms.CheckBox
    Private WithEvents chkOnSvPopWin As System.Windows.Forms.CheckBox
    Private WithEvents chkPreSvSvxls As System.Windows.Forms.CheckBox
    Private WithEvents chkPreSvChkDttp As System.Windows.Forms.CheckBox
    Private WithEvents chkPreSvChkCell As System.Windows.Forms.CheckBox
    Private WithEvents txtFormat As System.Windows.Forms.TextBox
    Private WithEvents rboCustomer As System.Windows.Forms.RadioButton
    Private WithEvents rboDefault As System.Windows.Forms.RadioButton
    Private WithEvents tvDigestitem As Ocx11.MyTree
    Private WithEvents chkPromptNext As System.Windows.Forms.CheckBox
    Private WithEvents GrdAuth As Ocx11.MyGrid
    Private WithEvents btnClass As System.Windows.Forms.Button
    Private WithEvents chkCanDownload As System.Windows.Forms.CheckBox

End Class
