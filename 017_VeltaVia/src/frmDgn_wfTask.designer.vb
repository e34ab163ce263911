Option Compare Text

Partial Class frmDgn_wfTask
    Inherits BaseDialogForm
#Region "Windows 窗体设计器生成的代码 "
    Private WithEvents chkBackData As System.Windows.Forms.CheckBox
    Private WithEvents chkSendBack As System.Windows.Forms.CheckBox
    Private WithEvents chkReadOnly As System.Windows.Forms.CheckBox
    Private WithEvents chkCommitByData As System.Windows.Forms.CheckBox
    Private WithEvents chkSaveRetData As System.Windows.Forms.CheckBox
    Private WithEvents Frame5 As System.Windows.Forms.GroupBox
    Private WithEvents chkQuickOpen As System.Windows.Forms.CheckBox
    Private WithEvents cboTransTask As Ocx11.MyCbo
    Private WithEvents Label12 As System.Windows.Forms.Label
    Private WithEvents Label13 As System.Windows.Forms.Label
    Private WithEvents frTrans As System.Windows.Forms.GroupBox
    Private WithEvents txtTaskName As System.Windows.Forms.TextBox
    Private WithEvents P0 As System.Windows.Forms.TabPage
    Private WithEvents chkExceptCom As System.Windows.Forms.CheckBox
    Private WithEvents cboAuthType As Ocx11.MyCbo
    Private WithEvents txtRoleNames As System.Windows.Forms.TextBox
    Private WithEvents cboFlds As Ocx11.MyCbo
    Private WithEvents _chkRelation_0 As System.Windows.Forms.CheckBox
    Private WithEvents _chkRelation_1 As System.Windows.Forms.CheckBox
    Private WithEvents _chkRelation_2 As System.Windows.Forms.CheckBox
    Private WithEvents _chkRelation_3 As System.Windows.Forms.CheckBox
    Private WithEvents _Line1_3 As System.Windows.Forms.Label
    Private WithEvents _Line1_2 As System.Windows.Forms.Label
    Private WithEvents Picture2 As System.Windows.Forms.Panel
    Private WithEvents _Line1_1 As System.Windows.Forms.Label
    Private WithEvents _Line1_0 As System.Windows.Forms.Label
    Private WithEvents Picture1 As System.Windows.Forms.Panel
    Private WithEvents cboActorType As Ocx11.MyCbo
    Private WithEvents _chkAuthType_2 As System.Windows.Forms.CheckBox
    Private WithEvents _chkAuthType_1 As System.Windows.Forms.CheckBox
    Private WithEvents _chkAuthType_0 As System.Windows.Forms.CheckBox
    Private WithEvents cmdSelectJob As System.Windows.Forms.Button
    Private WithEvents CboMean As Ocx11.MyCbo
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents FrmAuths As System.Windows.Forms.GroupBox
    Private WithEvents Frame4 As System.Windows.Forms.GroupBox
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents P1 As System.Windows.Forms.TabPage
    Private WithEvents chkAutoSubmit As System.Windows.Forms.CheckBox
    Private WithEvents _optRemind_1 As System.Windows.Forms.RadioButton
    Private WithEvents _optRemind_0 As System.Windows.Forms.RadioButton
    Private WithEvents _txtRemind_1 As System.Windows.Forms.TextBox
    Private WithEvents _cboRemind_1 As Ocx11.MyCbo
    Private WithEvents Picture4 As System.Windows.Forms.Panel
    Private WithEvents _txtRemind_0 As System.Windows.Forms.TextBox
    Private WithEvents chkRemind As System.Windows.Forms.CheckBox
    Private WithEvents _cboRemind_0 As Ocx11.MyCbo
    Private WithEvents Frame3 As System.Windows.Forms.GroupBox
    Private WithEvents Frame6 As System.Windows.Forms.GroupBox
    Private WithEvents P2 As System.Windows.Forms.TabPage
    Private WithEvents txtData As System.Windows.Forms.TextBox
    Private WithEvents grdFlds As Ocx11.MyGrid
    Private WithEvents cmdMultiFill As System.Windows.Forms.Button
    Private WithEvents P3 As System.Windows.Forms.TabPage
#End Region 
End Class
