<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_RuleCase
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
    Private WithEvents txtRuleName As System.Windows.Forms.TextBox
    Private WithEvents cmdGuide As System.Windows.Forms.Button
    Private WithEvents tabs As System.Windows.Forms.TabControl
    Private WithEvents cmdAdv As System.Windows.Forms.Button
    Private WithEvents cmdSetManner As System.Windows.Forms.Button
    Private WithEvents cmdSelTmp As System.Windows.Forms.Button
    Private WithEvents cmdWhere As System.Windows.Forms.Button
    Private WithEvents rtxRule As System.Windows.Forms.RichTextBox
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdCancle As System.Windows.Forms.Button
    Private WithEvents cmdSaveAs As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents fra_tab As System.Windows.Forms.GroupBox
    Private WithEvents optOp As System.Windows.Forms.RadioButton
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim CellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.txtRuleName = New System.Windows.Forms.TextBox()
        Me.cmdGuide = New System.Windows.Forms.Button()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me._optOp_2 = New System.Windows.Forms.CheckBox()
        Me._optOp_3 = New System.Windows.Forms.CheckBox()
        Me._optOp_1 = New System.Windows.Forms.CheckBox()
        Me._optOp_0 = New System.Windows.Forms.CheckBox()
        Me.chkAppMenu = New System.Windows.Forms.CheckBox()
        Me.chkAppHide = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.grd = New Ocx11.MyGrid()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.chkDistinctFromSelf = New System.Windows.Forms.CheckBox()
        Me.LblAutoCommit = New System.Windows.Forms.Label()
        Me.frmAfterNewCase = New System.Windows.Forms.GroupBox()
        Me.optAutoCommit = New System.Windows.Forms.RadioButton()
        Me.optTemp = New System.Windows.Forms.RadioButton()
        Me.chkQuickOpen = New System.Windows.Forms.CheckBox()
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.cmdAdv = New System.Windows.Forms.Button()
        Me.cmdSetManner = New System.Windows.Forms.Button()
        Me.cmdSelTmp = New System.Windows.Forms.Button()
        Me.cmdWhere = New System.Windows.Forms.Button()
        Me.rtxRule = New System.Windows.Forms.RichTextBox()
        Me.cmdCancle = New System.Windows.Forms.Button()
        Me.cmdSaveAs = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.fra_tab = New System.Windows.Forms.GroupBox()
        Me.optOp = New System.Windows.Forms.RadioButton()
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.frmAfterNewCase.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtRuleName
        '
        Me.txtRuleName.Location = New System.Drawing.Point(118, 10)
        Me.txtRuleName.MaxLength = 100
        Me.txtRuleName.Name = "txtRuleName"
        Me.txtRuleName.Size = New System.Drawing.Size(391, 21)
        Me.txtRuleName.TabIndex = 1
        '
        'cmdGuide
        '
        Me.cmdGuide.BackColor = System.Drawing.SystemColors.Control
        Me.cmdGuide.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdGuide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdGuide.Location = New System.Drawing.Point(522, 10)
        Me.cmdGuide.Name = "cmdGuide"
        Me.cmdGuide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdGuide.Size = New System.Drawing.Size(93, 25)
        Me.cmdGuide.TabIndex = 12
        Me.cmdGuide.Tag = "清晰原则或重定目标表时，需要清除条件"
        Me.cmdGuide.Text = "化简"
        Me.cmdGuide.UseVisualStyleBackColor = True
        Me.cmdGuide.Visible = False
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(9, 271)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(623, 179)
        Me.tabs.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Transparent
        Me.TabPage1.Controls.Add(Me._optOp_2)
        Me.TabPage1.Controls.Add(Me._optOp_3)
        Me.TabPage1.Controls.Add(Me._optOp_1)
        Me.TabPage1.Controls.Add(Me._optOp_0)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(615, 153)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "目的表是菜单按钮时，不适用"
        Me.TabPage1.Text = "操作控制"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(10, 125)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(96, 16)
        Me._optOp_2.TabIndex = 52
        Me._optOp_2.Tag = "目的表是菜单按钮时，不适用"
        Me._optOp_2.Text = "不可以化简"
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(10, 59)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(108, 16)
        Me._optOp_3.TabIndex = 51
        Me._optOp_3.Tag = "目的表是菜单按钮时，不适用"
        Me._optOp_3.Text = "可能能化简"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(10, 37)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(120, 16)
        Me._optOp_1.TabIndex = 50
        Me._optOp_1.Tag = "目的表是菜单按钮时，不适用"
        Me._optOp_1.Text = "允许重定目标表"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        '_optOp_0
        '
        Me._optOp_0.AutoSize = True
        Me._optOp_0.Location = New System.Drawing.Point(10, 15)
        Me._optOp_0.Name = "_optOp_0"
        Me._optOp_0.Size = New System.Drawing.Size(120, 16)
        Me._optOp_0.TabIndex = 49
        Me._optOp_0.Tag = "目的表是菜单按钮时，不适用"
        Me._optOp_0.Text = "需要清晰原则"
        Me._optOp_0.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.BackColor = System.Drawing.Color.Transparent
        Me.chkAppMenu.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppMenu.Location = New System.Drawing.Point(27, 101)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppMenu.Size = New System.Drawing.Size(197, 18)
        Me.chkAppMenu.TabIndex = 47
        Me.chkAppMenu.Tag = "目的表是菜单按钮时，不适用"
        Me.chkAppMenu.Text = "且可以从主菜单中快捷打开"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.BackColor = System.Drawing.Color.Transparent
        Me.chkAppHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppHide.Location = New System.Drawing.Point(27, 81)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppHide.Size = New System.Drawing.Size(221, 18)
        Me.chkAppHide.TabIndex = 46
        Me.chkAppHide.Tag = "目的表是菜单按钮时，不适用"
        Me.chkAppHide.Text = "且不可以被本用户隐藏"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Transparent
        Me.TabPage2.Controls.Add(Me.grd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(615, 153)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "目的表是菜单按钮时，不适用"
        Me.TabPage2.Text = "触发工作流"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        CellStyle13.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = CellStyle13
        Me.grd.AutoSort = False
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = True
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        CellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        CellStyle14.BackColor = System.Drawing.SystemColors.Control
        CellStyle14.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        CellStyle14.ForeColor = System.Drawing.SystemColors.WindowText
        CellStyle14.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CellStyle14.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = CellStyle14
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(7, 7)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        CellStyle15.BackColor = System.Drawing.SystemColors.Control
        CellStyle15.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        CellStyle15.ForeColor = System.Drawing.SystemColors.WindowText
        CellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = CellStyle15
        Me.grd.RowHeadersWidth = 30
        CellStyle16.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = CellStyle16
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(601, 143)
        Me.grd.TabIndex = 18
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.Transparent
        Me.TabPage3.Controls.Add(Me.chkDistinctFromSelf)
        Me.TabPage3.Controls.Add(Me.LblAutoCommit)
        Me.TabPage3.Controls.Add(Me.frmAfterNewCase)
        Me.TabPage3.Controls.Add(Me.chkQuickOpen)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(615, 153)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "目的表是菜单按钮时，不适用"
        Me.TabPage3.Text = "其他选项"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkDistinctFromSelf
        '
        Me.chkDistinctFromSelf.AutoSize = True
        Me.chkDistinctFromSelf.Location = New System.Drawing.Point(16, 30)
        Me.chkDistinctFromSelf.Name = "chkDistinctFromSelf"
        Me.chkDistinctFromSelf.Size = New System.Drawing.Size(204, 16)
        Me.chkDistinctFromSelf.TabIndex = 32
        Me.chkDistinctFromSelf.Tag = "和本张表的已有案件不重复"
        Me.chkDistinctFromSelf.Text = "和本表的已有案件不重复"
        Me.chkDistinctFromSelf.UseVisualStyleBackColor = True
        '
        'LblAutoCommit
        '
        Me.LblAutoCommit.AutoSize = True
        Me.LblAutoCommit.ForeColor = System.Drawing.Color.Red
        Me.LblAutoCommit.Location = New System.Drawing.Point(14, 129)
        Me.LblAutoCommit.Name = "LblAutoCommit"
        Me.LblAutoCommit.Size = New System.Drawing.Size(329, 12)
        Me.LblAutoCommit.TabIndex = 31
        Me.LblAutoCommit.Tag = "为前面的规则设置了工作流案件自动生效（且没有设置工作流案件不生效），此处不可再选择案件不自动生效"
        Me.LblAutoCommit.Text = "前面已经设置了工作流案件自动生效，所以新增工作流案件也自动生效"
        Me.LblAutoCommit.Visible = False
        '
        'frmAfterNewCase
        '
        Me.frmAfterNewCase.Controls.Add(Me.optAutoCommit)
        Me.frmAfterNewCase.Controls.Add(Me.optTemp)
        Me.frmAfterNewCase.Location = New System.Drawing.Point(10, 73)
        Me.frmAfterNewCase.Name = "frmAfterNewCase"
        Me.frmAfterNewCase.Size = New System.Drawing.Size(215, 53)
        Me.frmAfterNewCase.TabIndex = 30
        Me.frmAfterNewCase.TabStop = False
        '
        'optAutoCommit
        '
        Me.optAutoCommit.AutoSize = True
        Me.optAutoCommit.Location = New System.Drawing.Point(6, 31)
        Me.optAutoCommit.Name = "optAutoCommit"
        Me.optAutoCommit.Size = New System.Drawing.Size(107, 16)
        Me.optAutoCommit.TabIndex = 31
        Me.optAutoCommit.TabStop = True
        Me.optAutoCommit.Tag = "如果本规则生成的是工作流案件，那么就算不是从邮件中进来，也直接生效"
        Me.optAutoCommit.Text = "案件自动生效"
        Me.optAutoCommit.UseVisualStyleBackColor = True
        '
        'optTemp
        '
        Me.optTemp.AutoSize = True
        Me.optTemp.Location = New System.Drawing.Point(6, 9)
        Me.optTemp.Name = "optTemp"
        Me.optTemp.Size = New System.Drawing.Size(107, 16)
        Me.optTemp.TabIndex = 30
        Me.optTemp.TabStop = True
        Me.optTemp.Tag = "如果规则内容包含了工作流信息，那么生成了工作流案件后，还需要提交审批以后才能生效"
        Me.optTemp.Text = "案件暂存不生效"
        Me.optTemp.UseVisualStyleBackColor = True
        '
        'chkQuickOpen
        '
        Me.chkQuickOpen.BackColor = System.Drawing.Color.Transparent
        Me.chkQuickOpen.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkQuickOpen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkQuickOpen.Location = New System.Drawing.Point(16, 55)
        Me.chkQuickOpen.Name = "chkQuickOpen"
        Me.chkQuickOpen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkQuickOpen.Size = New System.Drawing.Size(411, 21)
        Me.chkQuickOpen.TabIndex = 27
        Me.chkQuickOpen.Tag = "生成工作流案件后，不打开案件编辑界面，直接创建"
        Me.chkQuickOpen.Text = "产生案件后直接创建，不打开编辑界面"
        Me.chkQuickOpen.UseVisualStyleBackColor = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(16, 6)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(321, 21)
        Me.chkUseIsNull.TabIndex = 25
        Me.chkUseIsNull.Tag = "表2和表4使用到的文件系统才生效"
        Me.chkUseIsNull.Text = "表2和表4使用到的文件系统才生效"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cmdAdv)
        Me.Frame1.Controls.Add(Me.cmdSetManner)
        Me.Frame1.Controls.Add(Me.cmdSelTmp)
        Me.Frame1.Controls.Add(Me.cmdWhere)
        Me.Frame1.Controls.Add(Me.rtxRule)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(9, 40)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(623, 225)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "规则描述"
        Me.Frame1.Text = "规则描述"
        '
        'cmdAdv
        '
        Me.cmdAdv.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdv.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdv.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdv.Location = New System.Drawing.Point(512, 116)
        Me.cmdAdv.Name = "cmdAdv"
        Me.cmdAdv.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdv.Size = New System.Drawing.Size(93, 25)
        Me.cmdAdv.TabIndex = 14
        Me.cmdAdv.Tag = "对生成的案件进行高级设置"
        Me.cmdAdv.Text = "高级"
        Me.cmdAdv.UseVisualStyleBackColor = True
        '
        'cmdSetManner
        '
        Me.cmdSetManner.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSetManner.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSetManner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSetManner.Location = New System.Drawing.Point(512, 85)
        Me.cmdSetManner.Name = "cmdSetManner"
        Me.cmdSetManner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSetManner.Size = New System.Drawing.Size(93, 25)
        Me.cmdSetManner.TabIndex = 13
        Me.cmdSetManner.Tag = "设置目的表中，生成案件时填充的字段"
        Me.cmdSetManner.Text = "填充方法"
        Me.cmdSetManner.UseVisualStyleBackColor = True
        '
        'cmdSelTmp
        '
        Me.cmdSelTmp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelTmp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTmp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTmp.Location = New System.Drawing.Point(512, 22)
        Me.cmdSelTmp.Name = "cmdSelTmp"
        Me.cmdSelTmp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTmp.Size = New System.Drawing.Size(93, 25)
        Me.cmdSelTmp.TabIndex = 8
        Me.cmdSelTmp.Tag = "选择本规则控制的目标表"
        Me.cmdSelTmp.Text = "重定目标表"
        Me.cmdSelTmp.UseVisualStyleBackColor = True
        '
        'cmdWhere
        '
        Me.cmdWhere.BackColor = System.Drawing.SystemColors.Control
        Me.cmdWhere.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdWhere.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdWhere.Location = New System.Drawing.Point(512, 54)
        Me.cmdWhere.Name = "cmdWhere"
        Me.cmdWhere.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdWhere.Size = New System.Drawing.Size(93, 25)
        Me.cmdWhere.TabIndex = 7
        Me.cmdWhere.Tag = "设置本规则的表达式条件"
        Me.cmdWhere.Text = "表达式"
        Me.cmdWhere.UseVisualStyleBackColor = True
        '
        'rtxRule
        '
        Me.rtxRule.BackColor = System.Drawing.SystemColors.Window
        Me.rtxRule.Location = New System.Drawing.Point(14, 22)
        Me.rtxRule.Name = "rtxRule"
        Me.rtxRule.ReadOnly = True
        Me.rtxRule.Size = New System.Drawing.Size(487, 191)
        Me.rtxRule.TabIndex = 11
        Me.rtxRule.Text = ""
        '
        'cmdCancle
        '
        Me.cmdCancle.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancle.Location = New System.Drawing.Point(539, 456)
        Me.cmdCancle.Name = "cmdCancle"
        Me.cmdCancle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancle.Size = New System.Drawing.Size(93, 25)
        Me.cmdCancle.TabIndex = 4
        Me.cmdCancle.Tag = "退出，不创建规则"
        Me.cmdCancle.Text = "放弃"
        Me.cmdCancle.UseVisualStyleBackColor = True
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSaveAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSaveAs.Location = New System.Drawing.Point(440, 456)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSaveAs.Size = New System.Drawing.Size(93, 25)
        Me.cmdSaveAs.TabIndex = 3
        Me.cmdSaveAs.Tag = "使用本规则的条件另存一个规则"
        Me.cmdSaveAs.Text = "另存为..."
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(341, 456)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(93, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Tag = "创建规则"
        Me.cmdOk.Text = "确定"
        Me.cmdOk.UseVisualStyleBackColor = True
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
        Me.Label1.Size = New System.Drawing.Size(95, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "规则名称"
        Me.Label1.Text = "规则名称"
        '
        'fra_tab
        '
        Me.fra_tab.Location = New System.Drawing.Point(0, 0)
        Me.fra_tab.Name = "fra_tab"
        Me.fra_tab.Size = New System.Drawing.Size(200, 100)
        Me.fra_tab.TabIndex = 0
        Me.fra_tab.TabStop = False
        '
        'optOp
        '
        Me.optOp.Location = New System.Drawing.Point(0, 0)
        Me.optOp.Name = "optOp"
        Me.optOp.Size = New System.Drawing.Size(104, 24)
        Me.optOp.TabIndex = 0
        '
        'frmDgn_RuleCase
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(640, 493)
        Me.Controls.Add(Me.txtRuleName)
        Me.Controls.Add(Me.cmdGuide)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdCancle)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_RuleCase"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "规则控制案件"
        Me.Text = "规则控制案件"
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.frmAfterNewCase.ResumeLayout(False)
        Me.frmAfterNewCase.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents chkQuickOpen As System.Windows.Forms.CheckBox
    Friend WithEvents frmAfterNewCase As System.Windows.Forms.GroupBox
    Friend WithEvents optAutoCommit As System.Windows.Forms.RadioButton
    Friend WithEvents optTemp As System.Windows.Forms.RadioButton
    Friend WithEvents LblAutoCommit As System.Windows.Forms.Label
    Friend WithEvents chkDistinctFromSelf As System.Windows.Forms.CheckBox
    Private WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_0 As System.Windows.Forms.CheckBox
#End Region
End Class
