<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_SelSysVar
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
        '该调用是 Windows 窗体设计器所必需的。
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
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOK As System.Windows.Forms.Button
    Private WithEvents lstSys As System.Windows.Forms.ListBox
	'注意:  以下过程是 Windows 窗体设计器所必需的
	'可以使用 Windows 窗体设计器修改它。
	'不要使用代码编辑器修改它。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lstSys = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(232, 176)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(65, 21)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Tag = "1"
        Me.cmdCancel.Text = "取消( &C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(160, 176)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(65, 21)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Tag = "1"
        Me.cmdOK.Text = "确定(&O)"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lstSys
        '
        Me.lstSys.BackColor = System.Drawing.SystemColors.Window
        Me.lstSys.Cursor = System.Windows.Forms.Cursors.Default
        Me.lstSys.ForeColor = System.Drawing.SystemColors.WindowText
        Me.lstSys.ItemHeight = 12
        Me.lstSys.Location = New System.Drawing.Point(8, 8)
        Me.lstSys.Name = "lstSys"
        Me.lstSys.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lstSys.Size = New System.Drawing.Size(289, 160)
        Me.lstSys.TabIndex = 2
        '
        'frmDgn_SelSysVar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(304, 203)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lstSys)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_SelSysVar"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "20"
        Me.Text = "选择系统变量"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
