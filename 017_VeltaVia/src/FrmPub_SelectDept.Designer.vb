<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPub_SelectDept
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
		Me.lblSelDept = New System.Windows.Forms.Label()
		Me.tvDept = New Ocx11.MyTree()
		Me.btnOk = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.SuspendLayout()
		'
		'lblSelDept
		'
		Me.lblSelDept.AutoSize = True
		Me.lblSelDept.BackColor = System.Drawing.Color.Transparent
		Me.lblSelDept.Location = New System.Drawing.Point(12, 18)
		Me.lblSelDept.Name = "lblSelDept"
		Me.lblSelDept.Size = New System.Drawing.Size(65, 12)
		Me.lblSelDept.TabIndex = 0
		Me.lblSelDept.Tag = "3462"
		Me.lblSelDept.Text = "选择单位:"
		'
		'tvDept
		'
		Me.tvDept.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.tvDept.HideSelection = False
		Me.tvDept.ItemHeight = 16
		Me.tvDept.LeafOnly = False
		Me.tvDept.Location = New System.Drawing.Point(14, 45)
		Me.tvDept.MultiSelect = False
		Me.tvDept.Name = "tvDept"
		Me.tvDept.Size = New System.Drawing.Size(387, 280)
		Me.tvDept.TabIndex = 1
		'
		'btnOk
		'
		Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnOk.Enabled = False
		Me.btnOk.Location = New System.Drawing.Point(245, 343)
		Me.btnOk.Name = "btnOk"
		Me.btnOk.Size = New System.Drawing.Size(75, 25)
		Me.btnOk.TabIndex = 2
		Me.btnOk.Tag = "522"
		Me.btnOk.Text = "确认(&O)"
		Me.btnOk.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnCancel.Location = New System.Drawing.Point(326, 343)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(75, 25)
		Me.btnCancel.TabIndex = 3
		Me.btnCancel.Tag = "2202"
		Me.btnCancel.Text = "取消(&C)"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'FrmPub_SelectDept
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(413, 380)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.btnOk)
		Me.Controls.Add(Me.tvDept)
		Me.Controls.Add(Me.lblSelDept)
		Me.Name = "FrmPub_SelectDept"
		Me.Tag = "3422"
		Me.Text = "选择单位"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents lblSelDept As System.Windows.Forms.Label
	Friend WithEvents tvDept As Ocx11.MyTree
	Friend WithEvents btnOk As System.Windows.Forms.Button
	Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
