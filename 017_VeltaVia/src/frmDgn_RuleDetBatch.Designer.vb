<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleDetBatch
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
    '不要使用代码编辑器修改它。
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
        Me._optOp_4 = New System.Windows.Forms.CheckBox
        Me._optOp_2 = New System.Windows.Forms.CheckBox
        Me._optOp_3 = New System.Windows.Forms.CheckBox
        Me._optOp_1 = New System.Windows.Forms.CheckBox
        Me._optOp_0 = New System.Windows.Forms.CheckBox
        Me.chkOpUpd = New System.Windows.Forms.CheckBox
        Me.chkAppMenu = New System.Windows.Forms.CheckBox
        Me.chkAppHide = New System.Windows.Forms.CheckBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.grd = New Ocx11.MyGrid
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.chkUpdWfHisData = New System.Windows.Forms.CheckBox
        Me.chkUpdTmpCase = New System.Windows.Forms.CheckBox
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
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
        Me.chkTriggers.Location = New System.Drawing.Point(16, 35)
        Me.chkTriggers.Name = "chkTriggers"
        Me.chkTriggers.Size = New System.Drawing.Size(72, 16)
        Me.chkTriggers.TabIndex = 0
        Me.chkTriggers.Tag = "妫昏Е"
        Me.chkTriggers.Text = "妫昏Е"
        Me.chkTriggers.UseVisualStyleBackColor = True
        '
        'chkWorkFlowTask
        '
        Me.chkWorkFlowTask.AutoSize = True
        Me.chkWorkFlowTask.Location = New System.Drawing.Point(115, 35)
        Me.chkWorkFlowTask.Name = "chkWorkFlowTask"
        Me.chkWorkFlowTask.Size = New System.Drawing.Size(84, 16)
        Me.chkWorkFlowTask.TabIndex = 1
        Me.chkWorkFlowTask.Tag = "宸ヤ綔娴佷换鍔"
        Me.chkWorkFlowTask.Text = "宸ヤ綔娴佷换鍔"
        Me.chkWorkFlowTask.UseVisualStyleBackColor = True
        '
        'chkAdvanced
        '
        Me.chkAdvanced.AutoSize = True
        Me.chkAdvanced.Location = New System.Drawing.Point(226, 35)
        Me.chkAdvanced.Name = "chkAdvanced"
        Me.chkAdvanced.Size = New System.Drawing.Size(48, 16)
        Me.chkAdvanced.TabIndex = 2
        Me.chkAdvanced.Tag = "楂樼骇"
        Me.chkAdvanced.Text = "楂樼骇"
        Me.chkAdvanced.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(13, 62)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(596, 198)
        Me.tabs.TabIndex = 3
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me._optOp_4)
        Me.TabPage1.Controls.Add(Me._optOp_2)
        Me.TabPage1.Controls.Add(Me._optOp_3)
        Me.TabPage1.Controls.Add(Me._optOp_1)
        Me.TabPage1.Controls.Add(Me._optOp_0)
        Me.TabPage1.Controls.Add(Me.chkOpUpd)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(588, 172)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "妫昏Е灞炴€"
        Me.TabPage1.Text = "妫昏Е灞炴€"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_4
        '
        Me._optOp_4.AutoSize = True
        Me._optOp_4.Location = New System.Drawing.Point(209, 19)
        Me._optOp_4.Name = "_optOp_4"
        Me._optOp_4.Size = New System.Drawing.Size(108, 16)
        Me._optOp_4.TabIndex = 53
        Me._optOp_4.Tag = "鍚屾椂鏇存柊浣滃簾璁板綍"
        Me._optOp_4.Text = "鍚屾椂鏇存柊浣滃簾璁板綍"
        Me._optOp_4.UseVisualStyleBackColor = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(23, 130)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(60, 16)
        Me._optOp_2.TabIndex = 52
        Me._optOp_2.Tag = "鑱斿姩("
        Me._optOp_2.Text = "鑱斿姩("
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(23, 63)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(72, 16)
        Me._optOp_3.TabIndex = 51
        Me._optOp_3.Tag = "鎵撳紑POP"
        Me._optOp_3.Text = "鎵撳紑POP"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(23, 40)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(90, 16)
        Me._optOp_1.TabIndex = 50
        Me._optOp_1.Tag = "鎻愮ず鏄惁鎵ц"
        Me._optOp_1.Text = "鎻愮ず鏄惁鎵ц"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        '_optOp_0
        '
        Me._optOp_0.AutoSize = True
        Me._optOp_0.Location = New System.Drawing.Point(23, 17)
        Me._optOp_0.Name = "_optOp_0"
        Me._optOp_0.Size = New System.Drawing.Size(84, 16)
        Me._optOp_0.TabIndex = 49
        Me._optOp_0.Tag = "涓嶆彁绀哄苟鎵ц"
        Me._optOp_0.Text = "涓嶆彁绀哄苟鎵ц"
        Me._optOp_0.UseVisualStyleBackColor = True
        '
        'chkOpUpd
        '
        Me.chkOpUpd.BackColor = System.Drawing.Color.Transparent
        Me.chkOpUpd.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkOpUpd.Enabled = False
        Me.chkOpUpd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkOpUpd.Location = New System.Drawing.Point(44, 148)
        Me.chkOpUpd.Name = "chkOpUpd"
        Me.chkOpUpd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOpUpd.Size = New System.Drawing.Size(321, 21)
        Me.chkOpUpd.TabIndex = 47
        Me.chkOpUpd.Tag = "杩涜Update鎿嶄綔鏃鏌ヨOleDB鐨処RowsetUpdate"
        Me.chkOpUpd.Text = "杩涜Update鎿嶄綔鏃鏌ヨOleDB鐨処RowsetUpdate"
        Me.chkOpUpd.UseVisualStyleBackColor = False
        '
        'chkAppMenu
        '
        Me.chkAppMenu.AutoSize = True
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.Location = New System.Drawing.Point(44, 108)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.Size = New System.Drawing.Size(108, 16)
        Me.chkAppMenu.TabIndex = 4
        Me.chkAppMenu.Tag = "POP闅愬墠鐩撮€滱DI鑿滃崟"
        Me.chkAppMenu.Text = "POP闅愬墠鐩撮€滱DI鑿滃崟"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.AutoSize = True
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.Location = New System.Drawing.Point(44, 85)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.Size = New System.Drawing.Size(96, 16)
        Me.chkAppHide.TabIndex = 3
        Me.chkAppHide.Tag = "POP鐣岄潰闅愬墠鐩撮€滱DI"
        Me.chkAppHide.Text = "POP鐣岄潰闅愬墠鐩撮€滱DI"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(588, 172)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "宸ヤ綔娴佷换鍔"
        Me.TabPage2.Text = "宸ヤ綔娴佷换鍔"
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
        DataGridViewCellStyle2.Font = New System.Drawing.Font("瀹嬩綋", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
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
        DataGridViewCellStyle3.Font = New System.Drawing.Font("瀹嬩綋", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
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
        Me.grd.Size = New System.Drawing.Size(575, 159)
        Me.grd.TabIndex = 0
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.chkUpdWfHisData)
        Me.TabPage3.Controls.Add(Me.chkUpdTmpCase)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(588, 172)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "楂樼骇"
        Me.TabPage3.Text = "楂樼骇"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkUpdWfHisData
        '
        Me.chkUpdWfHisData.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdWfHisData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdWfHisData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdWfHisData.Location = New System.Drawing.Point(25, 67)
        Me.chkUpdWfHisData.Name = "chkUpdWfHisData"
        Me.chkUpdWfHisData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdWfHisData.Size = New System.Drawing.Size(321, 21)
        Me.chkUpdWfHisData.TabIndex = 26
        Me.chkUpdWfHisData.Tag = "鍚屾椂鏇存柊宸ヤ綔娴佸巻鍙叉暟鎹〃涓殑鏁版嵁鍙婃湰娴佺▼鏁版嵁"
        Me.chkUpdWfHisData.Text = "鍚屾椂鏇存柊宸ヤ綔娴佸巻鍙叉暟鎹〃涓殑鏁版嵁鍙婃湰娴佺▼鏁版嵁"
        Me.chkUpdWfHisData.UseVisualStyleBackColor = False
        '
        'chkUpdTmpCase
        '
        Me.chkUpdTmpCase.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdTmpCase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdTmpCase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdTmpCase.Location = New System.Drawing.Point(25, 40)
        Me.chkUpdTmpCase.Name = "chkUpdTmpCase"
        Me.chkUpdTmpCase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdTmpCase.Size = New System.Drawing.Size(321, 21)
        Me.chkUpdTmpCase.TabIndex = 25
        Me.chkUpdTmpCase.Tag = "鍚屾椂鏇存柊鏆傚瓨琛ㄤ腑鐨勬暟鎹〃涓殑鏁版嵁"
        Me.chkUpdTmpCase.Text = "鍚屾椂鏇存柊鏆傚瓨琛ㄤ腑鐨勬暟鎹〃涓殑鏁版嵁"
        Me.chkUpdTmpCase.UseVisualStyleBackColor = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.AutoSize = True
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Location = New System.Drawing.Point(25, 18)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.Size = New System.Drawing.Size(192, 16)
        Me.chkUseIsNull.TabIndex = 0
        Me.chkUseIsNull.Tag = "鍙綔鐢ㄤ簬鏉′欢涓殑鏄惁涓庣┖涓""""杩涜姣旇緝"
        Me.chkUseIsNull.Text = "鍙綔鐢ㄤ簬鏉′欢涓殑鏄惁涓庣┖涓""""杩涜姣旇緝"
        Me.chkUseIsNull.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(137, 12)
        Me.Label1.TabIndex = 4
        Me.Label1.Tag = "剰瑷€浣跨敤鐨勫紩鎿庢爣绾"
        Me.Label1.Text = "剰瑷€浣跨敤鐨勫紩鎿庢爣绾"
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(453, 266)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Tag = "纭畾(&O)"
        Me.btnOk.Text = "纭畾(&O)"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(534, 266)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Tag = "鍙栨秷(&C)"
        Me.btnCancel.Text = "鍙栨秷(&C)"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDgn_RuleDetBatch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(621, 296)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.chkAdvanced)
        Me.Controls.Add(Me.chkWorkFlowTask)
        Me.Controls.Add(Me.chkTriggers)
        Me.Name = "frmDgn_RuleDetBatch"
        Me.Text = "鎵归噺璁剧疆瑙勫垯灞炴€"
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
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Friend WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Friend WithEvents grd As Ocx11.MyGrid
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents chkOpUpd As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdTmpCase As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdWfHisData As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_4 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_0 As System.Windows.Forms.CheckBox
End Class
