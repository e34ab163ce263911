<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleNewWord
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    Private WithEvents txtRuleName As System.Windows.Forms.TextBox
    Private WithEvents cmdGuide As System.Windows.Forms.Button
    Private WithEvents tabs As System.Windows.Forms.TabControl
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.txtRuleName = New System.Windows.Forms.TextBox()
        Me.cmdGuide = New System.Windows.Forms.Button()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me._optOp_3 = New System.Windows.Forms.CheckBox()
        Me._optOp_1 = New System.Windows.Forms.CheckBox()
        Me._optOp_0 = New System.Windows.Forms.CheckBox()
        Me.chkAppMenu = New System.Windows.Forms.CheckBox()
        Me.chkAppHide = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.grd = New Ocx11.MyGrid()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.chkDistinctFromSelf = New System.Windows.Forms.CheckBox()
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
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
        Me.cmdGuide.Tag = "111"
        Me.cmdGuide.Text = "向导(&G)"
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
        Me.TabPage1.Tag = "0"
        Me.TabPage1.Text = "运算方式"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(10, 62)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(108, 16)
        Me._optOp_3.TabIndex = 54
        Me._optOp_3.Tag = "2"
        Me._optOp_3.Text = "不产生业务对象"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(10, 40)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(120, 16)
        Me._optOp_1.TabIndex = 53
        Me._optOp_1.Tag = "2"
        Me._optOp_1.Text = "增加新的业务对象"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        '_optOp_0
        '
        Me._optOp_0.AutoSize = True
        Me._optOp_0.Location = New System.Drawing.Point(10, 18)
        Me._optOp_0.Name = "_optOp_0"
        Me._optOp_0.Size = New System.Drawing.Size(120, 16)
        Me._optOp_0.TabIndex = 52
        Me._optOp_0.Tag = "0"
        Me._optOp_0.Text = "更新已有业务对象"
        Me._optOp_0.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.BackColor = System.Drawing.Color.Transparent
        Me.chkAppMenu.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppMenu.Location = New System.Drawing.Point(28, 105)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppMenu.Size = New System.Drawing.Size(197, 18)
        Me.chkAppMenu.TabIndex = 47
        Me.chkAppMenu.Tag = "0"
        Me.chkAppMenu.Text = "不在用户级菜单中显示"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.BackColor = System.Drawing.Color.Transparent
        Me.chkAppHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppHide.Location = New System.Drawing.Point(28, 85)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppHide.Size = New System.Drawing.Size(221, 18)
        Me.chkAppHide.TabIndex = 46
        Me.chkAppHide.Tag = "0"
        Me.chkAppHide.Text = "应用展现业务对象的隐藏信息"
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
        Me.TabPage2.Tag = "20"
        Me.TabPage2.Text = "任务设置"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grd.AutoSort = False
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = True
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(7, 7)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle7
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
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(615, 153)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "40"
        Me.TabPage3.Text = "数据处理"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkDistinctFromSelf
        '
        Me.chkDistinctFromSelf.AutoSize = True
        Me.chkDistinctFromSelf.Location = New System.Drawing.Point(16, 30)
        Me.chkDistinctFromSelf.Name = "chkDistinctFromSelf"
        Me.chkDistinctFromSelf.Size = New System.Drawing.Size(204, 16)
        Me.chkDistinctFromSelf.TabIndex = 32
        Me.chkDistinctFromSelf.Tag = "42"
        Me.chkDistinctFromSelf.Text = "去除与一起执行的业务对象重复数据"
        Me.chkDistinctFromSelf.UseVisualStyleBackColor = True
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
        Me.chkUseIsNull.Tag = "41"
        Me.chkUseIsNull.Text = "将 null 与空字符串或 0 同等对待，更新时判断过滤条件"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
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
        Me.Frame1.Tag = "1"
        Me.Frame1.Text = "数据去向"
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
        Me.cmdSetManner.Tag = "0"
        Me.cmdSetManner.Text = "填充方式(&F)"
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
        Me.cmdSelTmp.Tag = "1"
        Me.cmdSelTmp.Text = "模板(&T)"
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
        Me.cmdWhere.Tag = "0"
        Me.cmdWhere.Text = "过滤条件(&W)"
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
        Me.cmdCancle.Tag = "0"
        Me.cmdCancle.Text = "取消(&C)"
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
        Me.cmdSaveAs.Tag = "1"
        Me.cmdSaveAs.Text = "另存为...(&A)"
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
        Me.cmdOk.Tag = "0"
        Me.cmdOk.Text = "确定(&O)"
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
        Me.Label1.Tag = "0"
        Me.Label1.Text = "词汇更新规则名称"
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
        'frmDgn_RuleNewWord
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
        Me.Name = "frmDgn_RuleNewWord"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "0"
        Me.Text = "词汇更新规则"
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Friend WithEvents chkDistinctFromSelf As System.Windows.Forms.CheckBox
    Private WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_0 As System.Windows.Forms.CheckBox
End Class
