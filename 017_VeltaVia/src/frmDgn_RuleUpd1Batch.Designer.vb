<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleUpd1Batch
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '请不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.chkTriggers = New System.Windows.Forms.CheckBox
        Me.chkWorkFlowTask = New System.Windows.Forms.CheckBox
        Me.chkAdvanced = New System.Windows.Forms.CheckBox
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
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkTriggers
        '
        Me.chkTriggers.AutoSize = True
        Me.chkTriggers.Location = New System.Drawing.Point(16, 23)
        Me.chkTriggers.Name = "chkTriggers"
        Me.chkTriggers.Size = New System.Drawing.Size(72, 16)
        Me.chkTriggers.TabIndex = 0
        Me.chkTriggers.Tag = "2156"
        Me.chkTriggers.Text = "改变操作"
        Me.chkTriggers.UseVisualStyleBackColor = True
        '
        'chkWorkFlowTask
        '
        Me.chkWorkFlowTask.AutoSize = True
        Me.chkWorkFlowTask.Location = New System.Drawing.Point(148, 23)
        Me.chkWorkFlowTask.Name = "chkWorkFlowTask"
        Me.chkWorkFlowTask.Size = New System.Drawing.Size(84, 16)
        Me.chkWorkFlowTask.TabIndex = 1
        Me.chkWorkFlowTask.Tag = "928"
        Me.chkWorkFlowTask.Text = "工作流任务"
        Me.chkWorkFlowTask.UseVisualStyleBackColor = True
        '
        'chkAdvanced
        '
        Me.chkAdvanced.AutoSize = True
        Me.chkAdvanced.Location = New System.Drawing.Point(292, 23)
        Me.chkAdvanced.Name = "chkAdvanced"
        Me.chkAdvanced.Size = New System.Drawing.Size(48, 16)
        Me.chkAdvanced.TabIndex = 2
        Me.chkAdvanced.Tag = "17024"
        Me.chkAdvanced.Text = "高级"
        Me.chkAdvanced.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(12, 54)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(528, 188)
        Me.tabs.TabIndex = 3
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
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(520, 162)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "2156"
        Me.TabPage1.Text = "改变操作"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(18, 84)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(72, 16)
        Me._optOp_3.TabIndex = 8
        Me._optOp_3.Tag = "W=1 C=1"
        Me._optOp_3.Text = "由系统删除"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(18, 38)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(156, 16)
        Me._optOp_2.TabIndex = 7
        Me._optOp_2.Tag = "计算属性值(性能差)"
        Me._optOp_2.Text = "计算属性值(性能差)"
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(18, 16)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(192, 16)
        Me._optOp_1.TabIndex = 6
        Me._optOp_1.Tag = "处于当前网络环境的客户端"
        Me._optOp_1.Text = "处于当前网络环境的客户端"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.AutoSize = True
        Me.chkAppMenu.Location = New System.Drawing.Point(42, 129)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.Size = New System.Drawing.Size(108, 16)
        Me.chkAppMenu.TabIndex = 5
        Me.chkAppMenu.Tag = "添加菜单命令"
        Me.chkAppMenu.Text = "添加菜单命令"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.AutoSize = True
        Me.chkAppHide.Location = New System.Drawing.Point(42, 106)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.Size = New System.Drawing.Size(96, 16)
        Me.chkAppHide.TabIndex = 4
        Me.chkAppHide.Tag = "初始隐蔽"
        Me.chkAppHide.Text = "初始隐蔽图标"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'chkOpUpd
        '
        Me.chkOpUpd.AutoSize = True
        Me.chkOpUpd.Checked = True
        Me.chkOpUpd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOpUpd.Location = New System.Drawing.Point(42, 61)
        Me.chkOpUpd.Name = "chkOpUpd"
        Me.chkOpUpd.Size = New System.Drawing.Size(204, 16)
        Me.chkOpUpd.TabIndex = 2
        Me.chkOpUpd.Text = "尽可能使用更新语句完成计算操作"
        Me.chkOpUpd.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(520, 162)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "928"
        Me.TabPage2.Text = "工作流任务"
        Me.TabPage2.UseVisualStyleBackColor = True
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
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(6, 6)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(508, 129)
        Me.grd.TabIndex = 0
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
        Me.TabPage3.Size = New System.Drawing.Size(520, 162)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "17024"
        Me.TabPage3.Text = "高级"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'ChkNotTriggerWi
        '
        Me.ChkNotTriggerWi.BackColor = System.Drawing.Color.Transparent
        Me.ChkNotTriggerWi.Cursor = System.Windows.Forms.Cursors.Default
        Me.ChkNotTriggerWi.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ChkNotTriggerWi.Location = New System.Drawing.Point(17, 93)
        Me.ChkNotTriggerWi.Name = "ChkNotTriggerWi"
        Me.ChkNotTriggerWi.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ChkNotTriggerWi.Size = New System.Drawing.Size(422, 21)
        Me.ChkNotTriggerWi.TabIndex = 26
        Me.ChkNotTriggerWi.Tag = "14945"
        Me.ChkNotTriggerWi.Text = "不要触发工作流相关联事件"
        Me.ChkNotTriggerWi.UseVisualStyleBackColor = False
        '
        'chkUpdWfHisData
        '
        Me.chkUpdWfHisData.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdWfHisData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdWfHisData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdWfHisData.Location = New System.Drawing.Point(17, 66)
        Me.chkUpdWfHisData.Name = "chkUpdWfHisData"
        Me.chkUpdWfHisData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdWfHisData.Size = New System.Drawing.Size(397, 21)
        Me.chkUpdWfHisData.TabIndex = 25
        Me.chkUpdWfHisData.Tag = "合并多个工作流历史记录"
        Me.chkUpdWfHisData.Text = "合并多个工作流历史记录"
        Me.chkUpdWfHisData.UseVisualStyleBackColor = False
        '
        'chkUpdTmpCase
        '
        Me.chkUpdTmpCase.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdTmpCase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdTmpCase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdTmpCase.Location = New System.Drawing.Point(17, 39)
        Me.chkUpdTmpCase.Name = "chkUpdTmpCase"
        Me.chkUpdTmpCase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdTmpCase.Size = New System.Drawing.Size(321, 21)
        Me.chkUpdTmpCase.TabIndex = 24
        Me.chkUpdTmpCase.Tag = "设置临时案卷为永久案卷"
        Me.chkUpdTmpCase.Text = "设置临时案卷为永久案卷"
        Me.chkUpdTmpCase.UseVisualStyleBackColor = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.AutoSize = True
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Location = New System.Drawing.Point(17, 17)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.Size = New System.Drawing.Size(192, 16)
        Me.chkUseIsNull.TabIndex = 0
        Me.chkUseIsNull.Tag = "提交空值(不推荐使用)"
        Me.chkUseIsNull.Text = "计算操作提交空值(不推荐使用)"
        Me.chkUseIsNull.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(380, 249)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Tag = "2061"
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(461, 249)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Tag = "2001"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDgn_RuleUpd1Batch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(552, 284)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.chkAdvanced)
        Me.Controls.Add(Me.chkWorkFlowTask)
        Me.Controls.Add(Me.chkTriggers)
        Me.Name = "frmDgn_RuleUpd1Batch"
        Me.Tag = ""
        Me.Text = "修改文件夹规则"
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkTriggers As System.Windows.Forms.CheckBox
    Friend WithEvents chkWorkFlowTask As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdvanced As System.Windows.Forms.CheckBox
    Friend WithEvents tabs As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents chkOpUpd As System.Windows.Forms.CheckBox
    Friend WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Friend WithEvents grd As Ocx11.MyGrid
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdTmpCase As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdWfHisData As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Private WithEvents ChkNotTriggerWi As System.Windows.Forms.CheckBox
End Class
