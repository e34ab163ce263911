<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleQry
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()

		MyBase.New()

		'此调用是 Windows 窗体设计器所必需的。
		InitializeComponent()

	End Sub
	'窗体重写 Dispose，以清理组件列表。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需的
	Private components As System.ComponentModel.IContainer
    Private WithEvents CAXCbo As Ocx11.MyCbo
    Private WithEvents txtRuleName As System.Windows.Forms.TextBox
    Private WithEvents Command2 As System.Windows.Forms.Button
    Private WithEvents cmdSelTab As System.Windows.Forms.Button
    Private WithEvents cmdFilter As System.Windows.Forms.Button
    Private WithEvents cmdSelFld As System.Windows.Forms.Button
    Private WithEvents cmdExecCon As System.Windows.Forms.Button
    Private WithEvents rtxRule As System.Windows.Forms.RichTextBox
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdCancle As System.Windows.Forms.Button
    Private WithEvents cmdSaveAs As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents tabs As System.Windows.Forms.TabControl
    Private WithEvents CaxLabel As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents chkop As System.Windows.Forms.CheckBox
    Private WithEvents fra_tab As System.Windows.Forms.GroupBox
    Private WithEvents optTop As System.Windows.Forms.RadioButton
    'NOTE: 以下过程是 Windows 窗体设计器所必需的
    'Windows 窗体设计器修改它。请不要使用代码编辑器修改它。
    '
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.CAXCbo = New Ocx11.MyCbo
        Me.txtRuleName = New System.Windows.Forms.TextBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.Command2 = New System.Windows.Forms.Button
        Me.cmdSelTab = New System.Windows.Forms.Button
        Me.cmdFilter = New System.Windows.Forms.Button
        Me.cmdSelFld = New System.Windows.Forms.Button
        Me.cmdExecCon = New System.Windows.Forms.Button
        Me.rtxRule = New System.Windows.Forms.RichTextBox
        Me.cmdCancle = New System.Windows.Forms.Button
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.tabs = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtInterval = New System.Windows.Forms.NumericUpDown
        Me.Label2 = New System.Windows.Forms.Label
        Me.cboInterval = New Ocx11.MyCbo
        Me._chkop_8 = New System.Windows.Forms.CheckBox
        Me.chkAppMenu = New System.Windows.Forms.CheckBox
        Me._chkop_7 = New System.Windows.Forms.CheckBox
        Me.chkAppHide = New System.Windows.Forms.CheckBox
        Me._chkop_0 = New System.Windows.Forms.CheckBox
        Me._chkop_5 = New System.Windows.Forms.CheckBox
        Me._chkop_6 = New System.Windows.Forms.CheckBox
        Me._chkop_4 = New System.Windows.Forms.CheckBox
        Me._chkop_3 = New System.Windows.Forms.CheckBox
        Me._chkop_2 = New System.Windows.Forms.CheckBox
        Me._chkop_1 = New System.Windows.Forms.CheckBox
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.grd = New Ocx11.MyGrid
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me._optTop_0 = New System.Windows.Forms.RadioButton
        Me._optTop_1 = New System.Windows.Forms.RadioButton
        Me.chkDistinct = New System.Windows.Forms.CheckBox
        Me.txtTop = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.txtPageSize = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.optOptimized = New System.Windows.Forms.RadioButton
        Me.LblOptimized = New System.Windows.Forms.Label
        Me.optNormal = New System.Windows.Forms.RadioButton
        Me.CboOptimizedManualSelection = New Ocx11.MyCbo
        Me.chkUsePaging = New System.Windows.Forms.CheckBox
        Me.chkNotAddRcIdRel = New System.Windows.Forms.CheckBox
        Me.ChkDistinctFromSelf = New System.Windows.Forms.CheckBox
        Me.chkUnLock = New System.Windows.Forms.CheckBox
        Me.chkNullLock = New System.Windows.Forms.CheckBox
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox
        Me.CaxLabel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.chkop = New System.Windows.Forms.CheckBox
        Me.fra_tab = New System.Windows.Forms.GroupBox
        Me.optTop = New System.Windows.Forms.RadioButton
        Me.Frame1.SuspendLayout()
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.txtInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'CAXCbo
        '
        Me.CAXCbo.DisplayMember = Global.ChTW.My.appResources.appResources.GetString("appResources.string8")
        Me.CAXCbo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CAXCbo.ItemData = Nothing
        Me.CAXCbo.Location = New System.Drawing.Point(487, 12)
        Me.CAXCbo.Name = "CAXCbo"
        Me.CAXCbo.Size = New System.Drawing.Size(73, 20)
        Me.CAXCbo.TabIndex = 38
        Me.CAXCbo.ValueMember = Global.ChTW.My.appResources.appResources.GetString("appResources.string9")
        Me.CAXCbo.Visible = False
        '
        'txtRuleName
        '
        Me.txtRuleName.Location = New System.Drawing.Point(118, 12)
        Me.txtRuleName.MaxLength = 100
        Me.txtRuleName.Name = "txtRuleName"
        Me.txtRuleName.Size = New System.Drawing.Size(329, 21)
        Me.txtRuleName.TabIndex = 1
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.Command2)
        Me.Frame1.Controls.Add(Me.cmdSelTab)
        Me.Frame1.Controls.Add(Me.cmdFilter)
        Me.Frame1.Controls.Add(Me.cmdSelFld)
        Me.Frame1.Controls.Add(Me.cmdExecCon)
        Me.Frame1.Controls.Add(Me.rtxRule)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 40)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(553, 229)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string10")
        Me.Frame1.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string11")
        '
        'Command2
        '
        Me.Command2.BackColor = System.Drawing.SystemColors.Control
        Me.Command2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Command2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Command2.Location = New System.Drawing.Point(450, 128)
        Me.Command2.Name = "Command2"
        Me.Command2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Command2.Size = New System.Drawing.Size(93, 21)
        Me.Command2.TabIndex = 26
        Me.Command2.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string0")
        Me.Command2.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string1")
        Me.Command2.UseVisualStyleBackColor = True
        Me.Command2.Visible = False
        '
        'cmdSelTab
        '
        Me.cmdSelTab.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelTab.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTab.Location = New System.Drawing.Point(450, 22)
        Me.cmdSelTab.Name = "cmdSelTab"
        Me.cmdSelTab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTab.Size = New System.Drawing.Size(93, 25)
        Me.cmdSelTab.TabIndex = 10
        Me.cmdSelTab.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string12")
        Me.cmdSelTab.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string13")
        Me.cmdSelTab.UseVisualStyleBackColor = True
        '
        'cmdFilter
        '
        Me.cmdFilter.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFilter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFilter.Location = New System.Drawing.Point(450, 52)
        Me.cmdFilter.Name = "cmdFilter"
        Me.cmdFilter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFilter.Size = New System.Drawing.Size(93, 25)
        Me.cmdFilter.TabIndex = 9
        Me.cmdFilter.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string14")
        Me.cmdFilter.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string15")
        Me.cmdFilter.UseVisualStyleBackColor = True
        '
        'cmdSelFld
        '
        Me.cmdSelFld.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelFld.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelFld.Location = New System.Drawing.Point(450, 82)
        Me.cmdSelFld.Name = "cmdSelFld"
        Me.cmdSelFld.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelFld.Size = New System.Drawing.Size(93, 25)
        Me.cmdSelFld.TabIndex = 8
        Me.cmdSelFld.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string16")
        Me.cmdSelFld.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string17")
        Me.cmdSelFld.UseVisualStyleBackColor = True
        '
        'cmdExecCon
        '
        Me.cmdExecCon.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExecCon.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExecCon.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExecCon.Location = New System.Drawing.Point(450, 192)
        Me.cmdExecCon.Name = "cmdExecCon"
        Me.cmdExecCon.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdExecCon.Size = New System.Drawing.Size(93, 25)
        Me.cmdExecCon.TabIndex = 7
        Me.cmdExecCon.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string18")
        Me.cmdExecCon.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string19")
        Me.cmdExecCon.UseVisualStyleBackColor = True
        '
        'rtxRule
        '
        Me.rtxRule.BackColor = System.Drawing.SystemColors.Window
        Me.rtxRule.Location = New System.Drawing.Point(12, 22)
        Me.rtxRule.Name = "rtxRule"
        Me.rtxRule.ReadOnly = True
        Me.rtxRule.Size = New System.Drawing.Size(429, 195)
        Me.rtxRule.TabIndex = 25
        Me.rtxRule.Text = ""
        '
        'cmdCancle
        '
        Me.cmdCancle.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancle.Location = New System.Drawing.Point(468, 479)
        Me.cmdCancle.Name = "cmdCancle"
        Me.cmdCancle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancle.Size = New System.Drawing.Size(93, 25)
        Me.cmdCancle.TabIndex = 4
        Me.cmdCancle.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string2")
        Me.cmdCancle.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string3")
        Me.cmdCancle.UseVisualStyleBackColor = True
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSaveAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSaveAs.Location = New System.Drawing.Point(369, 479)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSaveAs.Size = New System.Drawing.Size(93, 25)
        Me.cmdSaveAs.TabIndex = 3
        Me.cmdSaveAs.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string4")
        Me.cmdSaveAs.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string5")
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(270, 479)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(93, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string6")
        Me.cmdOk.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string7")
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage4)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(8, 275)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(553, 198)
        Me.tabs.TabIndex = 11
        Me.tabs.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string20")
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Transparent
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.txtInterval)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.cboInterval)
        Me.TabPage1.Controls.Add(Me._chkop_8)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me._chkop_7)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Controls.Add(Me._chkop_0)
        Me.TabPage1.Controls.Add(Me._chkop_5)
        Me.TabPage1.Controls.Add(Me._chkop_6)
        Me.TabPage1.Controls.Add(Me._chkop_4)
        Me.TabPage1.Controls.Add(Me._chkop_3)
        Me.TabPage1.Controls.Add(Me._chkop_2)
        Me.TabPage1.Controls.Add(Me._chkop_1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(545, 172)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string21")
        Me.TabPage1.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string22")
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(297, 114)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 12)
        Me.Label4.TabIndex = 50
        Me.Label4.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string23")
        Me.Label4.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string24")
        '
        'txtInterval
        '
        Me.txtInterval.Enabled = False
        Me.txtInterval.Location = New System.Drawing.Point(382, 110)
        Me.txtInterval.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.txtInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(54, 21)
        Me.txtInterval.TabIndex = 49
        Me.txtInterval.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(510, 114)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 12)
        Me.Label2.TabIndex = 48
        Me.Label2.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string25")
        '
        'cboInterval
        '
        Me.cboInterval.DisplayMember = Global.ChTW.My.appResources.appResources.GetString("appResources.string26")
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.Enabled = False
        Me.cboInterval.FormattingEnabled = True
        Me.cboInterval.ItemData = Nothing
        Me.cboInterval.Location = New System.Drawing.Point(442, 111)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(62, 20)
        Me.cboInterval.TabIndex = 47
        Me.cboInterval.ValueMember = Global.ChTW.My.appResources.appResources.GetString("appResources.string27")
        '
        '_chkop_8
        '
        Me._chkop_8.BackColor = System.Drawing.Color.Transparent
        Me._chkop_8.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_8.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_8.Location = New System.Drawing.Point(280, 92)
        Me._chkop_8.Name = "_chkop_8"
        Me._chkop_8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_8.Size = New System.Drawing.Size(243, 19)
        Me._chkop_8.TabIndex = 45
        Me._chkop_8.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string28")
        Me._chkop_8.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string29")
        Me._chkop_8.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.BackColor = System.Drawing.Color.Transparent
        Me.chkAppMenu.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppMenu.Location = New System.Drawing.Point(26, 72)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppMenu.Size = New System.Drawing.Size(197, 18)
        Me.chkAppMenu.TabIndex = 38
        Me.chkAppMenu.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string30")
        Me.chkAppMenu.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string31")
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        '_chkop_7
        '
        Me._chkop_7.BackColor = System.Drawing.Color.Transparent
        Me._chkop_7.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_7.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_7.Location = New System.Drawing.Point(280, 72)
        Me._chkop_7.Name = "_chkop_7"
        Me._chkop_7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_7.Size = New System.Drawing.Size(243, 19)
        Me._chkop_7.TabIndex = 44
        Me._chkop_7.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string32")
        Me._chkop_7.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string33")
        Me._chkop_7.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.BackColor = System.Drawing.Color.Transparent
        Me.chkAppHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppHide.Location = New System.Drawing.Point(26, 52)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppHide.Size = New System.Drawing.Size(221, 18)
        Me.chkAppHide.TabIndex = 37
        Me.chkAppHide.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string34")
        Me.chkAppHide.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string35")
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        '_chkop_0
        '
        Me._chkop_0.BackColor = System.Drawing.Color.Transparent
        Me._chkop_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_0.Location = New System.Drawing.Point(8, 32)
        Me._chkop_0.Name = "_chkop_0"
        Me._chkop_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_0.Size = New System.Drawing.Size(243, 18)
        Me._chkop_0.TabIndex = 36
        Me._chkop_0.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string36")
        Me._chkop_0.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string37")
        Me._chkop_0.UseVisualStyleBackColor = True
        '
        '_chkop_5
        '
        Me._chkop_5.BackColor = System.Drawing.Color.Transparent
        Me._chkop_5.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_5.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_5.Location = New System.Drawing.Point(280, 52)
        Me._chkop_5.Name = "_chkop_5"
        Me._chkop_5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_5.Size = New System.Drawing.Size(241, 19)
        Me._chkop_5.TabIndex = 43
        Me._chkop_5.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string38")
        Me._chkop_5.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string39")
        Me._chkop_5.UseVisualStyleBackColor = True
        '
        '_chkop_6
        '
        Me._chkop_6.BackColor = System.Drawing.Color.Transparent
        Me._chkop_6.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_6.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_6.Location = New System.Drawing.Point(280, 32)
        Me._chkop_6.Name = "_chkop_6"
        Me._chkop_6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_6.Size = New System.Drawing.Size(249, 19)
        Me._chkop_6.TabIndex = 42
        Me._chkop_6.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string40")
        Me._chkop_6.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string41")
        Me._chkop_6.UseVisualStyleBackColor = True
        '
        '_chkop_4
        '
        Me._chkop_4.BackColor = System.Drawing.Color.Transparent
        Me._chkop_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_4.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_4.Location = New System.Drawing.Point(280, 12)
        Me._chkop_4.Name = "_chkop_4"
        Me._chkop_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_4.Size = New System.Drawing.Size(251, 19)
        Me._chkop_4.TabIndex = 41
        Me._chkop_4.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string42")
        Me._chkop_4.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string43")
        Me._chkop_4.UseVisualStyleBackColor = True
        '
        '_chkop_3
        '
        Me._chkop_3.BackColor = System.Drawing.Color.Transparent
        Me._chkop_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_3.Location = New System.Drawing.Point(8, 112)
        Me._chkop_3.Name = "_chkop_3"
        Me._chkop_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_3.Size = New System.Drawing.Size(251, 19)
        Me._chkop_3.TabIndex = 40
        Me._chkop_3.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string44")
        Me._chkop_3.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string45")
        Me._chkop_3.UseVisualStyleBackColor = True
        '
        '_chkop_2
        '
        Me._chkop_2.BackColor = System.Drawing.Color.Transparent
        Me._chkop_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_2.Location = New System.Drawing.Point(8, 92)
        Me._chkop_2.Name = "_chkop_2"
        Me._chkop_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_2.Size = New System.Drawing.Size(241, 18)
        Me._chkop_2.TabIndex = 39
        Me._chkop_2.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string46")
        Me._chkop_2.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string47")
        Me._chkop_2.UseVisualStyleBackColor = True
        '
        '_chkop_1
        '
        Me._chkop_1.BackColor = System.Drawing.Color.Transparent
        Me._chkop_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_1.Location = New System.Drawing.Point(8, 12)
        Me._chkop_1.Name = "_chkop_1"
        Me._chkop_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_1.Size = New System.Drawing.Size(231, 18)
        Me._chkop_1.TabIndex = 35
        Me._chkop_1.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string48")
        Me._chkop_1.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string49")
        Me._chkop_1.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.Color.Transparent
        Me.TabPage4.Controls.Add(Me.grd)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(545, 172)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string50")
        Me.TabPage4.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string51")
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(1, 4)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(542, 165)
        Me.grd.TabIndex = 25
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Transparent
        Me.TabPage2.Controls.Add(Me._optTop_0)
        Me.TabPage2.Controls.Add(Me._optTop_1)
        Me.TabPage2.Controls.Add(Me.chkDistinct)
        Me.TabPage2.Controls.Add(Me.txtTop)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(545, 172)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string52")
        Me.TabPage2.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string53")
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        '_optTop_0
        '
        Me._optTop_0.BackColor = System.Drawing.Color.Transparent
        Me._optTop_0.Checked = True
        Me._optTop_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optTop_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optTop_0.Location = New System.Drawing.Point(8, 14)
        Me._optTop_0.Name = "_optTop_0"
        Me._optTop_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optTop_0.Size = New System.Drawing.Size(471, 21)
        Me._optTop_0.TabIndex = 37
        Me._optTop_0.TabStop = True
        Me._optTop_0.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string54")
        Me._optTop_0.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string55")
        Me._optTop_0.UseVisualStyleBackColor = False
        '
        '_optTop_1
        '
        Me._optTop_1.BackColor = System.Drawing.Color.Transparent
        Me._optTop_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optTop_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optTop_1.Location = New System.Drawing.Point(8, 45)
        Me._optTop_1.Name = "_optTop_1"
        Me._optTop_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optTop_1.Size = New System.Drawing.Size(85, 19)
        Me._optTop_1.TabIndex = 36
        Me._optTop_1.TabStop = True
        Me._optTop_1.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string56")
        Me._optTop_1.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string57")
        Me._optTop_1.UseVisualStyleBackColor = False
        '
        'chkDistinct
        '
        Me.chkDistinct.BackColor = System.Drawing.Color.Transparent
        Me.chkDistinct.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDistinct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDistinct.Location = New System.Drawing.Point(8, 79)
        Me.chkDistinct.Name = "chkDistinct"
        Me.chkDistinct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDistinct.Size = New System.Drawing.Size(321, 21)
        Me.chkDistinct.TabIndex = 35
        Me.chkDistinct.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string58")
        Me.chkDistinct.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string59")
        Me.chkDistinct.UseVisualStyleBackColor = False
        '
        'txtTop
        '
        Me.txtTop.Location = New System.Drawing.Point(99, 42)
        Me.txtTop.MaxLength = 9
        Me.txtTop.Name = "txtTop"
        Me.txtTop.Size = New System.Drawing.Size(85, 21)
        Me.txtTop.TabIndex = 34
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(190, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(125, 12)
        Me.Label3.TabIndex = 38
        Me.Label3.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string60")
        Me.Label3.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string61")
        '
        'TabPage3
        '
        Me.TabPage3.AutoScroll = True
        Me.TabPage3.BackColor = System.Drawing.Color.Transparent
        Me.TabPage3.Controls.Add(Me.txtPageSize)
        Me.TabPage3.Controls.Add(Me.Label5)
        Me.TabPage3.Controls.Add(Me.optOptimized)
        Me.TabPage3.Controls.Add(Me.LblOptimized)
        Me.TabPage3.Controls.Add(Me.optNormal)
        Me.TabPage3.Controls.Add(Me.CboOptimizedManualSelection)
        Me.TabPage3.Controls.Add(Me.chkUsePaging)
        Me.TabPage3.Controls.Add(Me.chkNotAddRcIdRel)
        Me.TabPage3.Controls.Add(Me.ChkDistinctFromSelf)
        Me.TabPage3.Controls.Add(Me.chkUnLock)
        Me.TabPage3.Controls.Add(Me.chkNullLock)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(545, 172)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string62")
        Me.TabPage3.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string63")
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'txtPageSize
        '
        Me.txtPageSize.Enabled = False
        Me.txtPageSize.Location = New System.Drawing.Point(74, 124)
        Me.txtPageSize.MaxLength = 9
        Me.txtPageSize.Name = "txtPageSize"
        Me.txtPageSize.Size = New System.Drawing.Size(60, 21)
        Me.txtPageSize.TabIndex = 45
        Me.txtPageSize.Text = "1000"
        Me.txtPageSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(146, 127)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(113, 12)
        Me.Label5.TabIndex = 46
        Me.Label5.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string64")
        Me.Label5.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string65")
        '
        'optOptimized
        '
        Me.optOptimized.AutoSize = True
        Me.optOptimized.Location = New System.Drawing.Point(458, 151)
        Me.optOptimized.Name = "optOptimized"
        Me.optOptimized.Size = New System.Drawing.Size(47, 16)
        Me.optOptimized.TabIndex = 41
        Me.optOptimized.TabStop = True
        Me.optOptimized.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string66")
        Me.optOptimized.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string67")
        Me.optOptimized.UseVisualStyleBackColor = True
        '
        'LblOptimized
        '
        Me.LblOptimized.AutoSize = True
        Me.LblOptimized.Location = New System.Drawing.Point(6, 153)
        Me.LblOptimized.Name = "LblOptimized"
        Me.LblOptimized.Size = New System.Drawing.Size(227, 12)
        Me.LblOptimized.TabIndex = 43
        Me.LblOptimized.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string68")
        Me.LblOptimized.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string69")
        '
        'optNormal
        '
        Me.optNormal.AutoSize = True
        Me.optNormal.Location = New System.Drawing.Point(405, 151)
        Me.optNormal.Name = "optNormal"
        Me.optNormal.Size = New System.Drawing.Size(47, 16)
        Me.optNormal.TabIndex = 42
        Me.optNormal.TabStop = True
        Me.optNormal.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string70")
        Me.optNormal.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string71")
        Me.optNormal.UseVisualStyleBackColor = True
        '
        'CboOptimizedManualSelection
        '
        Me.CboOptimizedManualSelection.DisplayMember = Global.ChTW.My.appResources.appResources.GetString("appResources.string72")
        Me.CboOptimizedManualSelection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboOptimizedManualSelection.FormattingEnabled = True
        Me.CboOptimizedManualSelection.ItemData = Nothing
        Me.CboOptimizedManualSelection.Location = New System.Drawing.Point(239, 150)
        Me.CboOptimizedManualSelection.Name = "CboOptimizedManualSelection"
        Me.CboOptimizedManualSelection.Size = New System.Drawing.Size(160, 20)
        Me.CboOptimizedManualSelection.TabIndex = 44
        Me.CboOptimizedManualSelection.ValueMember = Global.ChTW.My.appResources.appResources.GetString("appResources.string73")
        '
        'chkUsePaging
        '
        Me.chkUsePaging.AutoSize = True
        Me.chkUsePaging.Location = New System.Drawing.Point(8, 126)
        Me.chkUsePaging.Name = "chkUsePaging"
        Me.chkUsePaging.Size = New System.Drawing.Size(60, 16)
        Me.chkUsePaging.TabIndex = 38
        Me.chkUsePaging.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string74")
        Me.chkUsePaging.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string75")
        Me.chkUsePaging.UseVisualStyleBackColor = True
        '
        'chkNotAddRcIdRel
        '
        Me.chkNotAddRcIdRel.AutoSize = True
        Me.chkNotAddRcIdRel.Location = New System.Drawing.Point(8, 56)
        Me.chkNotAddRcIdRel.Name = "chkNotAddRcIdRel"
        Me.chkNotAddRcIdRel.Size = New System.Drawing.Size(204, 16)
        Me.chkNotAddRcIdRel.TabIndex = 38
        Me.chkNotAddRcIdRel.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string76")
        Me.chkNotAddRcIdRel.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string77")
        Me.chkNotAddRcIdRel.UseVisualStyleBackColor = True
        '
        'ChkDistinctFromSelf
        '
        Me.ChkDistinctFromSelf.AutoSize = True
        Me.ChkDistinctFromSelf.Checked = True
        Me.ChkDistinctFromSelf.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkDistinctFromSelf.Location = New System.Drawing.Point(8, 34)
        Me.ChkDistinctFromSelf.Name = "ChkDistinctFromSelf"
        Me.ChkDistinctFromSelf.Size = New System.Drawing.Size(228, 16)
        Me.ChkDistinctFromSelf.TabIndex = 38
        Me.ChkDistinctFromSelf.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string78")
        Me.ChkDistinctFromSelf.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string79")
        Me.ChkDistinctFromSelf.UseVisualStyleBackColor = True
        '
        'chkUnLock
        '
        Me.chkUnLock.AutoSize = True
        Me.chkUnLock.BackColor = System.Drawing.Color.Transparent
        Me.chkUnLock.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUnLock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUnLock.Location = New System.Drawing.Point(8, 101)
        Me.chkUnLock.Name = "chkUnLock"
        Me.chkUnLock.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUnLock.Size = New System.Drawing.Size(168, 16)
        Me.chkUnLock.TabIndex = 37
        Me.chkUnLock.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string80")
        Me.chkUnLock.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string81")
        Me.chkUnLock.UseVisualStyleBackColor = False
        '
        'chkNullLock
        '
        Me.chkNullLock.AutoSize = True
        Me.chkNullLock.BackColor = System.Drawing.Color.Transparent
        Me.chkNullLock.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNullLock.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNullLock.Location = New System.Drawing.Point(8, 79)
        Me.chkNullLock.Name = "chkNullLock"
        Me.chkNullLock.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNullLock.Size = New System.Drawing.Size(168, 16)
        Me.chkNullLock.TabIndex = 37
        Me.chkNullLock.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string82")
        Me.chkNullLock.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string83")
        Me.chkNullLock.UseVisualStyleBackColor = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(8, 12)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(321, 16)
        Me.chkUseIsNull.TabIndex = 37
        Me.chkUseIsNull.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string84")
        Me.chkUseIsNull.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string85")
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'CaxLabel
        '
        Me.CaxLabel.BackColor = System.Drawing.Color.Transparent
        Me.CaxLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CaxLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CaxLabel.Location = New System.Drawing.Point(456, 14)
        Me.CaxLabel.Name = "CaxLabel"
        Me.CaxLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CaxLabel.Size = New System.Drawing.Size(41, 17)
        Me.CaxLabel.TabIndex = 37
        Me.CaxLabel.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string86")
        Me.CaxLabel.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string87")
        Me.CaxLabel.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(18, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(101, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string88")
        Me.Label1.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string89")
        '
        'chkop
        '
        Me.chkop.Location = New System.Drawing.Point(0, 0)
        Me.chkop.Name = "chkop"
        Me.chkop.Size = New System.Drawing.Size(104, 24)
        Me.chkop.TabIndex = 0
        '
        'fra_tab
        '
        Me.fra_tab.Location = New System.Drawing.Point(0, 0)
        Me.fra_tab.Name = "fra_tab"
        Me.fra_tab.Size = New System.Drawing.Size(200, 100)
        Me.fra_tab.TabIndex = 0
        Me.fra_tab.TabStop = False
        '
        'optTop
        '
        Me.optTop.Location = New System.Drawing.Point(0, 0)
        Me.optTop.Name = "optTop"
        Me.optTop.Size = New System.Drawing.Size(104, 24)
        Me.optTop.TabIndex = 0
        '
        'frmDgn_RuleQry
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(566, 516)
        Me.Controls.Add(Me.CAXCbo)
        Me.Controls.Add(Me.txtRuleName)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdCancle)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.CaxLabel)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_RuleQry"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = Global.ChTW.My.appResources.appResources.GetString("appResources.string90")
        Me.Text = Global.ChTW.My.appResources.appResources.GetString("appResources.string91")
        Me.Frame1.ResumeLayout(False)
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.txtInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents TabPage4 As System.Windows.Forms.TabPage
    Private WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_7 As System.Windows.Forms.CheckBox
    Private WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_0 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_5 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_6 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_4 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_3 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_2 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_1 As System.Windows.Forms.CheckBox
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents _optTop_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optTop_1 As System.Windows.Forms.RadioButton
    Private WithEvents chkDistinct As System.Windows.Forms.CheckBox
    Private WithEvents txtTop As System.Windows.Forms.TextBox
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Friend WithEvents ChkDistinctFromSelf As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_8 As System.Windows.Forms.CheckBox
    Private WithEvents cboInterval As Ocx11.MyCbo
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents txtInterval As System.Windows.Forms.NumericUpDown
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents optNormal As System.Windows.Forms.RadioButton
    Private WithEvents optOptimized As System.Windows.Forms.RadioButton
    Private WithEvents LblOptimized As System.Windows.Forms.Label
    Private WithEvents CboOptimizedManualSelection As Ocx11.MyCbo
    Friend WithEvents chkNotAddRcIdRel As System.Windows.Forms.CheckBox
    Private WithEvents txtPageSize As System.Windows.Forms.TextBox
    Private WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents chkUsePaging As System.Windows.Forms.CheckBox
    Private WithEvents chkUnLock As System.Windows.Forms.CheckBox
    Private WithEvents chkNullLock As System.Windows.Forms.CheckBox
#End Region
End Class
