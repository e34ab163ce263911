Partial Class frmDgn_PrintProp
	Inherits BaseDialogForm
	
	Private WithEvents Label1 As System.Windows.Forms.Label
	Private WithEvents Label4 As System.Windows.Forms.Label
	Private WithEvents CommandSetFooter As System.Windows.Forms.Button
	Private WithEvents CommandRemoveFooter As System.Windows.Forms.Button
	Private WithEvents txtFooter As System.Windows.Forms.TextBox
	Private WithEvents CommandRemoveHeader As System.Windows.Forms.Button
	Private WithEvents txtHeader As System.Windows.Forms.TextBox
	Private WithEvents CommandSetHeader As System.Windows.Forms.Button
	Private WithEvents _Line1_1 As System.Windows.Forms.Label
	Private WithEvents _Line1_0 As System.Windows.Forms.Label
	Private WithEvents Picture1 As System.Windows.Forms.Panel
	Private WithEvents _Line1_2 As System.Windows.Forms.Label
	Private WithEvents _Line1_3 As System.Windows.Forms.Label
	Private WithEvents Picture2 As System.Windows.Forms.Panel
	Private WithEvents CommandCellSelectorHeader As System.Windows.Forms.Button
	Private WithEvents CommandCellSelectorFooter As System.Windows.Forms.Button
	Private WithEvents chkFooterFixed As System.Windows.Forms.CheckBox
	Private WithEvents chkRptFooterFixed As System.Windows.Forms.CheckBox
	Private WithEvents HeaderAndFooter As System.Windows.Forms.TabPage
	Private WithEvents LabelPrintVar As System.Windows.Forms.Label
	Private WithEvents GridVars As Ocx11.MyGrid
	Private WithEvents Expression As System.Windows.Forms.TabPage
	Private WithEvents chkOverprint As System.Windows.Forms.CheckBox
	Private WithEvents cmdSelRng As System.Windows.Forms.Button
	Private WithEvents txtPrintFlds As System.Windows.Forms.RichTextBox
	Private WithEvents fraPrintFlds As System.Windows.Forms.GroupBox
	Private WithEvents TblInvoice As System.Windows.Forms.TabPage
	Private WithEvents Label5 As System.Windows.Forms.Label
	Private WithEvents cmdSelFldsNotPrint As System.Windows.Forms.Button
	Private WithEvents cboNotPrintArea As Ocx11.MyCbo
	Private WithEvents txtFldsNotPrint As System.Windows.Forms.TextBox
	Private WithEvents hiddenFlds As System.Windows.Forms.TabPage
	Private WithEvents txtWebFooter As System.Windows.Forms.TextBox
	Private WithEvents txtWebHeader As System.Windows.Forms.TextBox
	Private WithEvents Label14 As System.Windows.Forms.Label
	Private WithEvents Label13 As System.Windows.Forms.Label
	Private WithEvents Frame4 As System.Windows.Forms.GroupBox
	Private WithEvents chkRefreshHeight As System.Windows.Forms.CheckBox
	Private WithEvents Frame2 As System.Windows.Forms.GroupBox
	Private WithEvents Advanced As System.Windows.Forms.TabPage
	Private WithEvents SSTab As System.Windows.Forms.TabControl
End Class
