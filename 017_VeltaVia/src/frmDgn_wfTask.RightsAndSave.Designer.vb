Partial Class frmDgn_wfTask
    Inherits VeltaVia.BaseDialogForm

    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents Label9 As System.Windows.Forms.Label
    Private WithEvents grdRuleRead As Ocx11.MyGrid
    Private WithEvents grdRuleWrite As Ocx11.MyGrid
    Private WithEvents chkAllRead As System.Windows.Forms.CheckBox
    Private WithEvents chkAllWrite As System.Windows.Forms.CheckBox
    Private WithEvents P4 As System.Windows.Forms.TabPage
    Private WithEvents grdTrans As Ocx11.MyGrid
    Private WithEvents P5 As System.Windows.Forms.TabPage
    Private WithEvents chkLogout As System.Windows.Forms.CheckBox
    Private WithEvents txtSavePrompt As System.Windows.Forms.TextBox
    Private WithEvents txtSaveCaption As System.Windows.Forms.TextBox
    Private WithEvents cmdSelPrompt As System.Windows.Forms.Button
    Private WithEvents chkSavePrompt As System.Windows.Forms.CheckBox
    Private WithEvents chkSaveCaption As System.Windows.Forms.CheckBox
    Private WithEvents P6 As System.Windows.Forms.TabPage
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents Line1 As System.Windows.Forms.Label
    Private WithEvents cboDlUnit As Ocx11.MyCbo
    Private WithEvents cboRemind As Ocx11.MyCbo
    Private WithEvents chkAuthType As System.Windows.Forms.CheckBox
    Private WithEvents chkRelation As System.Windows.Forms.CheckBox
    Private WithEvents optDlType As System.Windows.Forms.RadioButton
    Private WithEvents optFlag As System.Windows.Forms.RadioButton
    Private WithEvents optRemind As System.Windows.Forms.RadioButton
    Private WithEvents picDlTi As System.Windows.Forms.Panel
    Private WithEvents txtDlNum As System.Windows.Forms.TextBox
    Private WithEvents txtRemind As System.Windows.Forms.TextBox
End Class
