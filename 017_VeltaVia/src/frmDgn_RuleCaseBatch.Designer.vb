Option Compare Text
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleCaseBatch
    Inherits BaseDialogForm

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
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
        Me._optOp_2 = New System.Windows.Forms.CheckBox
        Me._optOp_3 = New System.Windows.Forms.CheckBox
        Me._optOp_1 = New System.Windows.Forms.CheckBox
        Me._optOp_0 = New System.Windows.Forms.CheckBox
        Me.chkAppMenu = New System.Windows.Forms.CheckBox
        Me.chkAppHide = New System.Windows.Forms.CheckBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.grd = New Ocx11.MyGrid
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.chkDistinctFromSelf = New System.Windows.Forms.CheckBox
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
        Me.chkTriggers.Location = New System.Drawing.Point(13, 12)
        Me.chkTriggers.Name = "chkTriggers"
        Me.chkTriggers.Size = New System.Drawing.Size(72, 16)
        Me.chkTriggers.TabIndex = 0
        Me.chkTriggers.Tag = "1000"
        Me.chkTriggers.Text = "激发条件"
        Me.chkTriggers.UseVisualStyleBackColor = True
        '
        'chkWorkFlowTask
        '
        Me.chkWorkFlowTask.AutoSize = True
        Me.chkWorkFlowTask.Location = New System.Drawing.Point(121, 12)
        Me.chkWorkFlowTask.Name = "chkWorkFlowTask"
        Me.chkWorkFlowTask.Size = New System.Drawing.Size(84, 16)
        Me.chkWorkFlowTask.TabIndex = 1
        Me.chkWorkFlowTask.Tag = "880078"
        Me.chkWorkFlowTask.Text = "相关工作流"
        Me.chkWorkFlowTask.UseVisualStyleBackColor = True
        '
        'chkAdvanced
        '
        Me.chkAdvanced.AutoSize = True
        Me.chkAdvanced.Location = New System.Drawing.Point(243, 12)
        Me.chkAdvanced.Name = "chkAdvanced"
        Me.chkAdvanced.Size = New System.Drawing.Size(48, 16)
        Me.chkAdvanced.TabIndex = 2
        Me.chkAdvanced.Tag = "10000288"
        Me.chkAdvanced.Text = "选项"
        Me.chkAdvanced.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(13, 34)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(501, 189)
        Me.tabs.TabIndex = 3
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me._optOp_2)
        Me.TabPage1.Controls.Add(Me._optOp_3)
        Me.TabPage1.Controls.Add(Me._optOp_1)
        Me.TabPage1.Controls.Add(Me._optOp_0)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(493, 163)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "1000"
        Me.TabPage1.Text = "激发条件"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(19, 123)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(96, 16)
        Me._optOp_2.TabIndex = 8
        Me._optOp_2.Tag = "880083"
        Me._optOp_2.Text = "当创建新记录时"
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(19, 55)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(108, 16)
        Me._optOp_3.TabIndex = 6
        Me._optOp_3.Tag = "22000032"
        Me._optOp_3.Text = "当点按钮时执行"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(19, 33)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(120, 16)
        Me._optOp_1.TabIndex = 7
        Me._optOp_1.Tag = "22025048"
        Me._optOp_1.Text = "当修改记录时执行"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        '_optOp_0
        '
        Me._optOp_0.AutoSize = True
        Me._optOp_0.Location = New System.Drawing.Point(19, 11)
        Me._optOp_0.Name = "_optOp_0"
        Me._optOp_0.Size = New System.Drawing.Size(120, 16)
        Me._optOp_0.TabIndex = 6
        Me._optOp_0.Tag = "22025047"
        Me._optOp_0.Text = "当保存记录时执行"
        Me._optOp_0.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.AutoSize = True
        Me.chkAppMenu.Location = New System.Drawing.Point(40, 101)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.Size = New System.Drawing.Size(108, 16)
        Me.chkAppMenu.TabIndex = 4
        Me.chkAppMenu.Tag = "2005788"
        Me.chkAppMenu.Text = "加入到工具菜单"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.AutoSize = True
        Me.chkAppHide.Location = New System.Drawing.Point(40, 78)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.Size = New System.Drawing.Size(96, 16)
        Me.chkAppHide.TabIndex = 3
        Me.chkAppHide.Tag = "2000557"
        Me.chkAppHide.Text = "执行后隐藏"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(493, 163)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "880078"
        Me.TabPage2.Text = "相关工作流"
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
        Me.grd.Location = New System.Drawing.Point(7, 7)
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
        Me.grd.Size = New System.Drawing.Size(480, 150)
        Me.grd.TabIndex = 0
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.chkDistinctFromSelf)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(493, 163)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "10000288"
        Me.TabPage3.Text = "选项"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkDistinctFromSelf
        '
        Me.chkDistinctFromSelf.AutoSize = True
        Me.chkDistinctFromSelf.Location = New System.Drawing.Point(18, 37)
        Me.chkDistinctFromSelf.Name = "chkDistinctFromSelf"
        Me.chkDistinctFromSelf.Size = New System.Drawing.Size(204, 16)
        Me.chkDistinctFromSelf.TabIndex = 1
        Me.chkDistinctFromSelf.Tag = "10041088"
        Me.chkDistinctFromSelf.Text = "新建记录时,排除新建记录自身"
        Me.chkDistinctFromSelf.UseVisualStyleBackColor = True
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.AutoSize = True
        Me.chkUseIsNull.Location = New System.Drawing.Point(18, 14)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.Size = New System.Drawing.Size(192, 16)
        Me.chkUseIsNull.TabIndex = 0
        Me.chkUseIsNull.Tag = "10041089"
        Me.chkUseIsNull.Text = "使用NULL值时，条件不再有效"
        Me.chkUseIsNull.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(354, 229)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(435, 229)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Tag = "1002466"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDgn_RuleCaseBatch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(526, 258)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.chkAdvanced)
        Me.Controls.Add(Me.chkWorkFlowTask)
        Me.Controls.Add(Me.chkTriggers)
        Me.Name = "frmDgn_RuleCaseBatch"
        Me.Text = "批量设置"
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
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Friend WithEvents grd As Ocx11.MyGrid
    Friend WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Friend WithEvents chkDistinctFromSelf As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_0 As System.Windows.Forms.CheckBox
End Class
