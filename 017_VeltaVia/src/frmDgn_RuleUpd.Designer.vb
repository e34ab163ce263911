<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleUpd
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
    Private WithEvents txtRuleName As System.Windows.Forms.TextBox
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
    Private WithEvents optOp As System.Windows.Forms.RadioButton
    
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle23 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle24 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.txtRuleName = New System.Windows.Forms.TextBox
        Me.cmdGuide = New System.Windows.Forms.Button
        Me.tabs = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me._optOp_3 = New System.Windows.Forms.CheckBox
        Me._optOp_2 = New System.Windows.Forms.CheckBox
        Me._optOp_1 = New System.Windows.Forms.CheckBox
        Me.chkAppMenu = New System.Windows.Forms.CheckBox
        Me.chkAppHide = New System.Windows.Forms.CheckBox
        Me.chkOpUpd = New System.Windows.Forms.CheckBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.grd = New Ocx11.MyGrid
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.ChkNotTriggerWi = New System.Windows.Forms.CheckBox
        Me.chkUpdWfHisData = New System.Windows.Forms.CheckBox
        Me.chkUpdTmpCase = New System.Windows.Forms.CheckBox
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.cmdCond = New System.Windows.Forms.Button
        Me.cmdSelTab = New System.Windows.Forms.Button
        Me.cmdWhere = New System.Windows.Forms.Button
        Me.cmdSetManner = New System.Windows.Forms.Button
        Me.rtxRule = New System.Windows.Forms.RichTextBox
        Me.cmdCancle = New System.Windows.Forms.Button
        Me.cmdSaveAs = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.fra_tab = New System.Windows.Forms.GroupBox
        Me.optOp = New System.Windows.Forms.RadioButton
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtRuleName
        '
        Me.txtRuleName.Location = New System.Drawing.Point(118, 12)
        Me.txtRuleName.MaxLength = 100
        Me.txtRuleName.Name = "txtRuleName"
        Me.txtRuleName.Size = New System.Drawing.Size(327, 21)
        Me.txtRuleName.TabIndex = 1
        '
        'cmdGuide
        '
        Me.cmdGuide.BackColor = System.Drawing.SystemColors.Control
        Me.cmdGuide.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdGuide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdGuide.Location = New System.Drawing.Point(458, 10)
        Me.cmdGuide.Name = "cmdGuide"
        Me.cmdGuide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdGuide.Size = New System.Drawing.Size(97, 25)
        Me.cmdGuide.TabIndex = 13
        Me.cmdGuide.Tag = "1"
        Me.cmdGuide.Text = "向导(0)..."
        Me.cmdGuide.UseVisualStyleBackColor = True
        Me.cmdGuide.Visible = False
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(8, 279)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(553, 174)
        Me.tabs.TabIndex = 10
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me._optOp_3)
        Me.TabPage1.Controls.Add(Me._optOp_2)
        Me.TabPage1.Controls.Add(Me._optOp_1)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Controls.Add(Me.chkOpUpd)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(545, 148)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "TabPage"
        Me.TabPage1.Text = "动作"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(12, 79)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(72, 16)
        Me._optOp_3.TabIndex = 29
        Me._optOp_3.Tag = "3"
        Me._optOp_3.Text = "删除(&3)"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(12, 31)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(186, 16)
        Me._optOp_2.TabIndex = 28
        Me._optOp_2.Tag = "2"
        Me._optOp_2.Text = "更新/新建，匹配才更新(&2)"
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(12, 9)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(222, 16)
        Me._optOp_1.TabIndex = 27
        Me._optOp_1.Tag = "1"
        Me._optOp_1.Text = "更新/新建，匹配才允许/禁止(&1)"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.AutoSize = True
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.Location = New System.Drawing.Point(30, 122)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.Size = New System.Drawing.Size(108, 16)
        Me.chkAppMenu.TabIndex = 26
        Me.chkAppMenu.Tag = "app_menu"
        Me.chkAppMenu.Text = "菜单允许使用"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.AutoSize = True
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.Location = New System.Drawing.Point(30, 101)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.Size = New System.Drawing.Size(96, 16)
        Me.chkAppHide.TabIndex = 25
        Me.chkAppHide.Tag = "app_hide"
        Me.chkAppHide.Text = "表单禁止使用"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'chkOpUpd
        '
        Me.chkOpUpd.BackColor = System.Drawing.Color.Transparent
        Me.chkOpUpd.Checked = True
        Me.chkOpUpd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOpUpd.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkOpUpd.Enabled = False
        Me.chkOpUpd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkOpUpd.Location = New System.Drawing.Point(30, 55)
        Me.chkOpUpd.Name = "chkOpUpd"
        Me.chkOpUpd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOpUpd.Size = New System.Drawing.Size(321, 21)
        Me.chkOpUpd.TabIndex = 23
        Me.chkOpUpd.Tag = "op_upd"
        Me.chkOpUpd.Text = "总是更新（匹配，则更新；不匹配，则新建）"
        Me.chkOpUpd.UseVisualStyleBackColor = False
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(545, 148)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "TabPage"
        Me.TabPage2.Text = "流程"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = True
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(6, 6)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle23.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle23.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle23.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle23.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle23.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle23
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle24.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle24
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(534, 115)
        Me.grd.TabIndex = 17
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.ChkNotTriggerWi)
        Me.TabPage3.Controls.Add(Me.chkUpdWfHisData)
        Me.TabPage3.Controls.Add(Me.chkUpdTmpCase)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(545, 148)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "TabPage"
        Me.TabPage3.Text = "其他"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'ChkNotTriggerWi
        '
        Me.ChkNotTriggerWi.BackColor = System.Drawing.Color.Transparent
        Me.ChkNotTriggerWi.Cursor = System.Windows.Forms.Cursors.Default
        Me.ChkNotTriggerWi.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ChkNotTriggerWi.Location = New System.Drawing.Point(12, 95)
        Me.ChkNotTriggerWi.Name = "ChkNotTriggerWi"
        Me.ChkNotTriggerWi.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ChkNotTriggerWi.Size = New System.Drawing.Size(505, 21)
        Me.ChkNotTriggerWi.TabIndex = 24
        Me.ChkNotTriggerWi.Tag = "not_trigger_wi"
        Me.ChkNotTriggerWi.Text = "不触发" & ChrW(&H201C) & "工作" & ChrW(&H201D) & "事件" & ChrW(&H201D)
        Me.ChkNotTriggerWi.UseVisualStyleBackColor = False
        '
        'chkUpdWfHisData
        '
        Me.chkUpdWfHisData.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdWfHisData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdWfHisData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdWfHisData.Location = New System.Drawing.Point(12, 68)
        Me.chkUpdWfHisData.Name = "chkUpdWfHisData"
        Me.chkUpdWfHisData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdWfHisData.Size = New System.Drawing.Size(505, 21)
        Me.chkUpdWfHisData.TabIndex = 23
        Me.chkUpdWfHisData.Tag = "upd_w_data"
        Me.chkUpdWfHisData.Text = "对工作历史数据操作"
        Me.chkUpdWfHisData.UseVisualStyleBackColor = False
        '
        'chkUpdTmpCase
        '
        Me.chkUpdTmpCase.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdTmpCase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdTmpCase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdTmpCase.Location = New System.Drawing.Point(12, 41)
        Me.chkUpdTmpCase.Name = "chkUpdTmpCase"
        Me.chkUpdTmpCase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdTmpCase.Size = New System.Drawing.Size(515, 21)
        Me.chkUpdTmpCase.TabIndex = 23
        Me.chkUpdTmpCase.Tag = "upd_case"
        Me.chkUpdTmpCase.Text = "同时操作工作中登记的对应数据({0}/临时数据)"
        Me.chkUpdTmpCase.UseVisualStyleBackColor = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(12, 14)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(515, 21)
        Me.chkUseIsNull.TabIndex = 23
        Me.chkUseIsNull.Tag = "dt_notnull"
        Me.chkUseIsNull.Text = "不匹配时，更新stlb表的动作说明内容"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cmdCond)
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
        Me.Frame1.Tag = "登记动作"
        Me.Frame1.Text = "规则描述"
        '
        'cmdCond
        '
        Me.cmdCond.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCond.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCond.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCond.Location = New System.Drawing.Point(448, 192)
        Me.cmdCond.Name = "cmdCond"
        Me.cmdCond.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCond.Size = New System.Drawing.Size(99, 25)
        Me.cmdCond.TabIndex = 14
        Me.cmdCond.Tag = "登记条件"
        Me.cmdCond.Text = "登记条件(0)"
        Me.cmdCond.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCond.UseVisualStyleBackColor = True
        '
        'cmdSelTab
        '
        Me.cmdSelTab.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelTab.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTab.Location = New System.Drawing.Point(448, 20)
        Me.cmdSelTab.Name = "cmdSelTab"
        Me.cmdSelTab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTab.Size = New System.Drawing.Size(99, 25)
        Me.cmdSelTab.TabIndex = 9
        Me.cmdSelTab.Tag = "选择表"
        Me.cmdSelTab.Text = "选择表(0)..."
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
        Me.cmdWhere.Size = New System.Drawing.Size(99, 25)
        Me.cmdWhere.TabIndex = 8
        Me.cmdWhere.Tag = "条件"
        Me.cmdWhere.Text = "条件(0)..."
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
        Me.cmdSetManner.Size = New System.Drawing.Size(99, 25)
        Me.cmdSetManner.TabIndex = 7
        Me.cmdSetManner.Tag = "更改方式"
        Me.cmdSetManner.Text = "赋值方式(0)..."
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
        Me.rtxRule.TabIndex = 12
        Me.rtxRule.Text = ""
        '
        'cmdCancle
        '
        Me.cmdCancle.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancle.Location = New System.Drawing.Point(468, 459)
        Me.cmdCancle.Name = "cmdCancle"
        Me.cmdCancle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancle.Size = New System.Drawing.Size(93, 25)
        Me.cmdCancle.TabIndex = 4
        Me.cmdCancle.Tag = "取消"
        Me.cmdCancle.Text = "取消(&C)"
        Me.cmdCancle.UseVisualStyleBackColor = True
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSaveAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSaveAs.Location = New System.Drawing.Point(369, 459)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSaveAs.Size = New System.Drawing.Size(93, 25)
        Me.cmdSaveAs.TabIndex = 3
        Me.cmdSaveAs.Tag = "另存为"
        Me.cmdSaveAs.Text = "另存为(&S)"
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(270, 459)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(93, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Tag = "确定"
        Me.cmdOk.Text = "确定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(16, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(101, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "expression builder"
        Me.Label1.Text = "动作名称(&N)..."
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
        'frmDgn_RuleUpd
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(570, 496)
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
        Me.Location = New System.Drawing.Point(6, 22)
        Me.Name = "frmDgn_RuleUpd"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "1"
        Me.Text = "更新工作流程：流程名称..."
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents chkOpUpd As System.Windows.Forms.CheckBox
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Friend WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents cmdCond As System.Windows.Forms.Button
    Private WithEvents chkUpdTmpCase As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdWfHisData As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Private WithEvents ChkNotTriggerWi As System.Windows.Forms.CheckBox
End Class
