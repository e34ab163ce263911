<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleType
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'Windows 窗体重写 dispose 以清理组件列表。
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
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents optType As System.Windows.Forms.RadioButton
    Private WithEvents _optType_7 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_6 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_5 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_4 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_3 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_1 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_2 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_8 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents _optType_11 As System.Windows.Forms.RadioButton
    Friend WithEvents _optType_12 As System.Windows.Forms.RadioButton
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_RuleType))
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.optType = New System.Windows.Forms.RadioButton
        Me._optType_7 = New System.Windows.Forms.RadioButton
        Me._optType_0 = New System.Windows.Forms.RadioButton
        Me._optType_6 = New System.Windows.Forms.RadioButton
        Me._optType_5 = New System.Windows.Forms.RadioButton
        Me._optType_4 = New System.Windows.Forms.RadioButton
        Me._optType_3 = New System.Windows.Forms.RadioButton
        Me._optType_1 = New System.Windows.Forms.RadioButton
        Me._optType_2 = New System.Windows.Forms.RadioButton
        Me._optType_8 = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me._optType_11 = New System.Windows.Forms.RadioButton
        Me._optType_12 = New System.Windows.Forms.RadioButton
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(431, 474)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Tag = "1"
        Me.cmdCancel.Text = "度量衡"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(350, 474)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Tag = "1"
        Me.cmdOk.Text = "度量衡"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'optType
        '
        Me.optType.Location = New System.Drawing.Point(0, 0)
        Me.optType.Name = "optType"
        Me.optType.Size = New System.Drawing.Size(104, 24)
        Me.optType.TabIndex = 0
        '
        '_optType_7
        '
        Me._optType_7.BackColor = System.Drawing.SystemColors.Control
        Me._optType_7.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_7.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_7.Location = New System.Drawing.Point(17, 213)
        Me._optType_7.Name = "_optType_7"
        Me._optType_7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_7.Size = New System.Drawing.Size(458, 27)
        Me._optType_7.TabIndex = 13
        Me._optType_7.TabStop = True
        Me._optType_7.Tag = "1"
        Me._optType_7.Text = "Option1"
        Me._optType_7.UseVisualStyleBackColor = False
        '
        '_optType_0
        '
        Me._optType_0.BackColor = System.Drawing.SystemColors.Control
        Me._optType_0.Checked = True
        Me._optType_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_0.Location = New System.Drawing.Point(17, 36)
        Me._optType_0.Name = "_optType_0"
        Me._optType_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_0.Size = New System.Drawing.Size(365, 27)
        Me._optType_0.TabIndex = 14
        Me._optType_0.TabStop = True
        Me._optType_0.Tag = "1"
        Me._optType_0.Text = "Option1"
        Me._optType_0.UseVisualStyleBackColor = False
        '
        '_optType_6
        '
        Me._optType_6.BackColor = System.Drawing.SystemColors.Control
        Me._optType_6.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_6.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_6.Location = New System.Drawing.Point(17, 286)
        Me._optType_6.Name = "_optType_6"
        Me._optType_6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_6.Size = New System.Drawing.Size(365, 27)
        Me._optType_6.TabIndex = 15
        Me._optType_6.TabStop = True
        Me._optType_6.Tag = "1"
        Me._optType_6.Text = "Option1"
        Me._optType_6.UseVisualStyleBackColor = False
        '
        '_optType_5
        '
        Me._optType_5.BackColor = System.Drawing.SystemColors.Control
        Me._optType_5.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_5.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_5.Location = New System.Drawing.Point(17, 249)
        Me._optType_5.Name = "_optType_5"
        Me._optType_5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_5.Size = New System.Drawing.Size(365, 27)
        Me._optType_5.TabIndex = 16
        Me._optType_5.TabStop = True
        Me._optType_5.Tag = "1"
        Me._optType_5.Text = "Option1"
        Me._optType_5.UseVisualStyleBackColor = False
        '
        '_optType_4
        '
        Me._optType_4.BackColor = System.Drawing.SystemColors.Control
        Me._optType_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_4.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_4.Location = New System.Drawing.Point(17, 140)
        Me._optType_4.Name = "_optType_4"
        Me._optType_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_4.Size = New System.Drawing.Size(365, 27)
        Me._optType_4.TabIndex = 17
        Me._optType_4.TabStop = True
        Me._optType_4.Tag = "1"
        Me._optType_4.Text = "Option1"
        Me._optType_4.UseVisualStyleBackColor = False
        '
        '_optType_3
        '
        Me._optType_3.BackColor = System.Drawing.SystemColors.Control
        Me._optType_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_3.Location = New System.Drawing.Point(17, 107)
        Me._optType_3.Name = "_optType_3"
        Me._optType_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_3.Size = New System.Drawing.Size(365, 27)
        Me._optType_3.TabIndex = 18
        Me._optType_3.TabStop = True
        Me._optType_3.Tag = "1"
        Me._optType_3.Text = "Option1"
        Me._optType_3.UseVisualStyleBackColor = False
        '
        '_optType_1
        '
        Me._optType_1.BackColor = System.Drawing.SystemColors.Control
        Me._optType_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_1.Location = New System.Drawing.Point(17, 74)
        Me._optType_1.Name = "_optType_1"
        Me._optType_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_1.Size = New System.Drawing.Size(410, 27)
        Me._optType_1.TabIndex = 19
        Me._optType_1.TabStop = True
        Me._optType_1.Tag = "1"
        Me._optType_1.Text = "Option1"
        Me._optType_1.UseVisualStyleBackColor = False
        '
        '_optType_2
        '
        Me._optType_2.BackColor = System.Drawing.SystemColors.Control
        Me._optType_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_2.Location = New System.Drawing.Point(17, 176)
        Me._optType_2.Name = "_optType_2"
        Me._optType_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_2.Size = New System.Drawing.Size(365, 27)
        Me._optType_2.TabIndex = 20
        Me._optType_2.TabStop = True
        Me._optType_2.Tag = "1"
        Me._optType_2.Text = "Option1"
        Me._optType_2.UseVisualStyleBackColor = False
        '
        '_optType_8
        '
        Me._optType_8.BackColor = System.Drawing.SystemColors.Control
        Me._optType_8.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_8.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_8.Location = New System.Drawing.Point(17, 361)
        Me._optType_8.Name = "_optType_8"
        Me._optType_8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_8.Size = New System.Drawing.Size(365, 27)
        Me._optType_8.TabIndex = 21
        Me._optType_8.TabStop = True
        Me._optType_8.Text = "Option1"
        Me._optType_8.UseVisualStyleBackColor = False
        Me._optType_8.Visible = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me._optType_12)
        Me.GroupBox1.Controls.Add(Me._optType_11)
        Me.GroupBox1.Controls.Add(Me._optType_0)
        Me.GroupBox1.Controls.Add(Me._optType_8)
        Me.GroupBox1.Controls.Add(Me._optType_1)
        Me.GroupBox1.Controls.Add(Me._optType_3)
        Me.GroupBox1.Controls.Add(Me._optType_2)
        Me.GroupBox1.Controls.Add(Me._optType_4)
        Me.GroupBox1.Controls.Add(Me._optType_6)
        Me.GroupBox1.Controls.Add(Me._optType_5)
        Me.GroupBox1.Controls.Add(Me._optType_7)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(496, 442)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "1"
        Me.GroupBox1.Text = "选项类型"
        '
        '_optType_11
        '
        Me._optType_11.AutoSize = True
        Me._optType_11.Location = New System.Drawing.Point(17, 329)
        Me._optType_11.Name = "_optType_11"
        Me._optType_11.Size = New System.Drawing.Size(203, 16)
        Me._optType_11.TabIndex = 22
        Me._optType_11.TabStop = True
        Me._optType_11.Text = "人脸自动抓拍对比，身份证替换"
        Me._optType_11.UseVisualStyleBackColor = True
        '
        '_optType_12
        '
        Me._optType_12.AutoSize = True
        Me._optType_12.Location = New System.Drawing.Point(17, 403)
        Me._optType_12.Name = "_optType_12"
        Me._optType_12.Size = New System.Drawing.Size(251, 16)
        Me._optType_12.TabIndex = 22
        Me._optType_12.TabStop = True
        Me._optType_12.Text = "所有办理中的业务，统一热点号码预约"
        Me._optType_12.UseVisualStyleBackColor = True
        '
        'frmDgn_RuleType
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(520, 532)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.HelpButton = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmDgn_RuleType"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "2"
        Me.Text = "选择业务规则"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
