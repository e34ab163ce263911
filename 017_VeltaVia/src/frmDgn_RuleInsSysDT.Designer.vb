<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleInsSysDT
    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents _fra_tab_2 As System.Windows.Forms.GroupBox
    Private WithEvents txtRuleName As System.Windows.Forms.TextBox
    Private WithEvents chkSelectAll As System.Windows.Forms.CheckBox
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents _fra_tab_1 As System.Windows.Forms.GroupBox
    Private WithEvents Picture1 As System.Windows.Forms.Panel
    Private WithEvents cmdGuide As System.Windows.Forms.Button
    Private WithEvents tabs As System.Windows.Forms.TabControl
    Private WithEvents cmdSelTab As System.Windows.Forms.Button
    Private WithEvents cmdWhere As System.Windows.Forms.Button
    Private WithEvents cmdSetManner As System.Windows.Forms.Button
    Private WithEvents rtxRule As System.Windows.Forms.RichTextBox
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdCancle As System.Windows.Forms.Button
    Private WithEvents cmdSaveAs As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents fra_tab As System.Windows.Forms.GroupBox
    'UPGRADE_WARNING: Event optOp.CheckedChanged may fire when form is initialized. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="88B12AE1-6DE0-48A0-86F1-60C0686C026A"'
    Private WithEvents optOp As System.Windows.Forms.RadioButton
    '注意:  以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me._fra_tab_2 = New System.Windows.Forms.GroupBox()
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox()
        Me.txtRuleName = New System.Windows.Forms.TextBox()
        Me._fra_tab_1 = New System.Windows.Forms.GroupBox()
        Me.chkSelectAll = New System.Windows.Forms.CheckBox()
        Me.grd = New Ocx11.MyGrid()
        Me.Picture1 = New System.Windows.Forms.Panel()
        Me._optOp_2 = New System.Windows.Forms.CheckBox()
        Me._optOp_1 = New System.Windows.Forms.CheckBox()
        Me._optOp_0 = New System.Windows.Forms.CheckBox()
        Me.chkAppMenu = New System.Windows.Forms.CheckBox()
        Me.chkAppHide = New System.Windows.Forms.CheckBox()
        Me.cmdGuide = New System.Windows.Forms.Button()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.cmdSelTab = New System.Windows.Forms.Button()
        Me.cmdWhere = New System.Windows.Forms.Button()
        Me.cmdSetManner = New System.Windows.Forms.Button()
        Me.rtxRule = New System.Windows.Forms.RichTextBox()
        Me.cmdCancle = New System.Windows.Forms.Button()
        Me.cmdSaveAs = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.fra_tab = New System.Windows.Forms.GroupBox()
        Me.optOp = New System.Windows.Forms.RadioButton()
        Me._fra_tab_2.SuspendLayout()
        Me._fra_tab_1.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Picture1.SuspendLayout()
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_fra_tab_2
        '
        Me._fra_tab_2.Controls.Add(Me.chkUseIsNull)
        Me._fra_tab_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._fra_tab_2.Location = New System.Drawing.Point(3, 0)
        Me._fra_tab_2.Name = "_fra_tab_2"
        Me._fra_tab_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._fra_tab_2.Size = New System.Drawing.Size(539, 127)
        Me._fra_tab_2.TabIndex = 20
        Me._fra_tab_2.TabStop = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(18, 18)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(321, 21)
        Me.chkUseIsNull.TabIndex = 21
        Me.chkUseIsNull.Tag = "规则依赖数据提交"
        Me.chkUseIsNull.Text = "只有规则依赖的数据完整后才执行此操作"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'txtRuleName
        '
        Me.txtRuleName.Location = New System.Drawing.Point(118, 12)
        Me.txtRuleName.MaxLength = 50
        Me.txtRuleName.Name = "txtRuleName"
        Me.txtRuleName.Size = New System.Drawing.Size(327, 21)
        Me.txtRuleName.TabIndex = 1
        '
        '_fra_tab_1
        '
        Me._fra_tab_1.Controls.Add(Me.chkSelectAll)
        Me._fra_tab_1.Controls.Add(Me.grd)
        Me._fra_tab_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._fra_tab_1.Location = New System.Drawing.Point(0, 3)
        Me._fra_tab_1.Name = "_fra_tab_1"
        Me._fra_tab_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._fra_tab_1.Size = New System.Drawing.Size(545, 127)
        Me._fra_tab_1.TabIndex = 14
        Me._fra_tab_1.TabStop = False
        '
        'chkSelectAll
        '
        Me.chkSelectAll.BackColor = System.Drawing.Color.Transparent
        Me.chkSelectAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSelectAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSelectAll.Location = New System.Drawing.Point(412, 8)
        Me.chkSelectAll.Name = "chkSelectAll"
        Me.chkSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSelectAll.Size = New System.Drawing.Size(89, 19)
        Me.chkSelectAll.TabIndex = 15
        Me.chkSelectAll.Tag = "选择 所有节点"
        Me.chkSelectAll.Text = "全部"
        Me.chkSelectAll.UseVisualStyleBackColor = False
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(8, 8)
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
        Me.grd.Size = New System.Drawing.Size(397, 115)
        Me.grd.TabIndex = 16
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'Picture1
        '
        Me.Picture1.Controls.Add(Me._optOp_2)
        Me.Picture1.Controls.Add(Me._optOp_1)
        Me.Picture1.Controls.Add(Me._optOp_0)
        Me.Picture1.Controls.Add(Me.chkAppMenu)
        Me.Picture1.Controls.Add(Me.chkAppHide)
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(6, 6)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(535, 115)
        Me.Picture1.TabIndex = 17
        Me.Picture1.TabStop = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(7, 52)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(108, 16)
        Me._optOp_2.TabIndex = 45
        Me._optOp_2.Tag = "同时执行以下操作"
        Me._optOp_2.Text = "同时执行以下操作"
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(7, 30)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(222, 16)
        Me._optOp_1.TabIndex = 44
        Me._optOp_1.Tag = "仅当规则依赖的数据都满足时才执行以下操作"
        Me._optOp_1.Text = "仅当规则依赖的数据都满足时才执行以下操作"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        '_optOp_0
        '
        Me._optOp_0.AutoSize = True
        Me._optOp_0.Location = New System.Drawing.Point(7, 8)
        Me._optOp_0.Name = "_optOp_0"
        Me._optOp_0.Size = New System.Drawing.Size(198, 16)
        Me._optOp_0.TabIndex = 43
        Me._optOp_0.Tag = "只要规则依赖的数据满足生成时机即可执行以下操作"
        Me._optOp_0.Text = "只要规则依赖的数据满足生成时机即可执行以下操作"
        Me._optOp_0.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.BackColor = System.Drawing.Color.Transparent
        Me.chkAppMenu.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppMenu.Location = New System.Drawing.Point(23, 94)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppMenu.Size = New System.Drawing.Size(197, 18)
        Me.chkAppMenu.TabIndex = 41
        Me.chkAppMenu.Tag = "显示在应用导航栏菜单中"
        Me.chkAppMenu.Text = "显示在应用导航栏菜单中"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.BackColor = System.Drawing.Color.Transparent
        Me.chkAppHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppHide.Location = New System.Drawing.Point(23, 74)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppHide.Size = New System.Drawing.Size(221, 18)
        Me.chkAppHide.TabIndex = 40
        Me.chkAppHide.Tag = "应用操作成功后自动退出应用"
        Me.chkAppHide.Text = "应用退出后执行本操作"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'cmdGuide
        '
        Me.cmdGuide.BackColor = System.Drawing.SystemColors.Control
        Me.cmdGuide.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdGuide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdGuide.Location = New System.Drawing.Point(458, 8)
        Me.cmdGuide.Name = "cmdGuide"
        Me.cmdGuide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdGuide.Size = New System.Drawing.Size(93, 25)
        Me.cmdGuide.TabIndex = 12
        Me.cmdGuide.Tag = "示意图"
        Me.cmdGuide.Text = "示意图"
        Me.cmdGuide.UseVisualStyleBackColor = True
        Me.cmdGuide.Visible = False
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(8, 276)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(553, 153)
        Me.tabs.TabIndex = 10
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Picture1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(545, 127)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "规则依赖满足是执行本操作的条件"
        Me.TabPage1.Text = "执行条件"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me._fra_tab_1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(545, 127)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "执行本操作所依赖的所有数据表"
        Me.TabPage2.Text = "依赖的表"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me._fra_tab_2)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(545, 127)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "规则依赖满足是执行本操作的条件"
        Me.TabPage3.Text = "提交依赖"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cmdSelTab)
        Me.Frame1.Controls.Add(Me.cmdWhere)
        Me.Frame1.Controls.Add(Me.cmdSetManner)
        Me.Frame1.Controls.Add(Me.rtxRule)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 40)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(553, 229)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "设置规则操作的内容"
        Me.Frame1.Text = "操作内容:"
        '
        'cmdSelTab
        '
        Me.cmdSelTab.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelTab.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTab.Location = New System.Drawing.Point(448, 20)
        Me.cmdSelTab.Name = "cmdSelTab"
        Me.cmdSelTab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTab.Size = New System.Drawing.Size(93, 25)
        Me.cmdSelTab.TabIndex = 9
        Me.cmdSelTab.Tag = "选择数据表"
        Me.cmdSelTab.Text = "数据表..."
        Me.cmdSelTab.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSelTab.UseVisualStyleBackColor = True
        '
        'cmdWhere
        '
        Me.cmdWhere.BackColor = System.Drawing.SystemColors.Control
        Me.cmdWhere.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdWhere.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdWhere.Location = New System.Drawing.Point(448, 52)
        Me.cmdWhere.Name = "cmdWhere"
        Me.cmdWhere.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdWhere.Size = New System.Drawing.Size(93, 25)
        Me.cmdWhere.TabIndex = 8
        Me.cmdWhere.Tag = "设置数据过滤条件"
        Me.cmdWhere.Text = "过滤条件..."
        Me.cmdWhere.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdWhere.UseVisualStyleBackColor = True
        '
        'cmdSetManner
        '
        Me.cmdSetManner.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSetManner.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSetManner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSetManner.Location = New System.Drawing.Point(448, 84)
        Me.cmdSetManner.Name = "cmdSetManner"
        Me.cmdSetManner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSetManner.Size = New System.Drawing.Size(93, 25)
        Me.cmdSetManner.TabIndex = 7
        Me.cmdSetManner.Tag = "设置默认值填入方式"
        Me.cmdSetManner.Text = "默认值..."
        Me.cmdSetManner.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSetManner.UseVisualStyleBackColor = True
        '
        'rtxRule
        '
        Me.rtxRule.BackColor = System.Drawing.SystemColors.Window
        Me.rtxRule.Location = New System.Drawing.Point(12, 20)
        Me.rtxRule.Name = "rtxRule"
        Me.rtxRule.ReadOnly = True
        Me.rtxRule.Size = New System.Drawing.Size(427, 197)
        Me.rtxRule.TabIndex = 11
        Me.rtxRule.Text = ""
        '
        'cmdCancle
        '
        Me.cmdCancle.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancle.Location = New System.Drawing.Point(468, 438)
        Me.cmdCancle.Name = "cmdCancle"
        Me.cmdCancle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancle.Size = New System.Drawing.Size(93, 25)
        Me.cmdCancle.TabIndex = 4
        Me.cmdCancle.Tag = "放弃设置"
        Me.cmdCancle.Text = "取消"
        Me.cmdCancle.UseVisualStyleBackColor = True
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSaveAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSaveAs.Location = New System.Drawing.Point(369, 438)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSaveAs.Size = New System.Drawing.Size(93, 25)
        Me.cmdSaveAs.TabIndex = 3
        Me.cmdSaveAs.Tag = "将当前设置的规则保存为另外一条新的规则"
        Me.cmdSaveAs.Text = "另存..."
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(270, 438)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(93, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Tag = "保存设置"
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
        Me.Label1.Size = New System.Drawing.Size(101, 12)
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
        'frmDgn_RuleInsSysDT
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(570, 472)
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
        Me.Name = "frmDgn_RuleInsSysDT"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "完成记录同步规则的设置"
        Me.Text = "记录同步规则"
        Me._fra_tab_2.ResumeLayout(False)
        Me._fra_tab_1.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Picture1.ResumeLayout(False)
        Me.Picture1.PerformLayout()
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_0 As System.Windows.Forms.CheckBox
End Class
