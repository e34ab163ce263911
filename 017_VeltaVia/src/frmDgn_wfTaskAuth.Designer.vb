Option Strict Off
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_wfTaskAuth
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'窗体重写 Dispose，以清理组件列表。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			Static fTerminateCalled As Boolean
			If Not fTerminateCalled Then
				fTerminateCalled = True
			End If
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需的
	Private components As System.ComponentModel.IContainer
	Private WithEvents grd As Ocx11.MyGrid
	Private WithEvents cmdDeleteRoles As System.Windows.Forms.Button
	Private WithEvents cmdAddRoles As System.Windows.Forms.Button
	Private WithEvents cmdCancel As System.Windows.Forms.Button
	Private WithEvents cmdOk As System.Windows.Forms.Button
	'注意: 以下过程是 Windows 窗体设计器所必需的
	'可以使用 Windows 窗体设计器修改它。
	'不要使用代码编辑器修改它。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Me.grd = New Ocx11.MyGrid
		Me.cmdDeleteRoles = New System.Windows.Forms.Button
		Me.cmdAddRoles = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdOk = New System.Windows.Forms.Button
		CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'grd
		'
		Me.grd.AllowUserToAddRows = False
		Me.grd.AllowUserToDeleteRows = False
		Me.grd.AutoSort = True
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
		Me.grd.ImageValue = Nothing
		Me.grd.Location = New System.Drawing.Point(8, 40)
		Me.grd.MultiSelectChecked = False
		Me.grd.Name = "grd"
		DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
		DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
		Me.grd.RowHeadersVisible = False
		Me.grd.RowHeadersWidth = 30
		Me.grd.RowTemplate.Height = 23
		Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
		Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
		Me.grd.Size = New System.Drawing.Size(485, 245)
		Me.grd.TabIndex = 5
		Me.grd.ValueIsIcon = False
		'
		'cmdDeleteRoles
		'
		Me.cmdDeleteRoles.BackColor = System.Drawing.SystemColors.Control
		Me.cmdDeleteRoles.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdDeleteRoles.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdDeleteRoles.Location = New System.Drawing.Point(416, 10)
		Me.cmdDeleteRoles.Name = "cmdDeleteRoles"
		Me.cmdDeleteRoles.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdDeleteRoles.Size = New System.Drawing.Size(77, 23)
		Me.cmdDeleteRoles.TabIndex = 4
		Me.cmdDeleteRoles.Tag = "E证通-客户端-流程-ICO-打开"
		Me.cmdDeleteRoles.Text = "删除(&D)"
		Me.cmdDeleteRoles.UseVisualStyleBackColor = True
		'
		'cmdAddRoles
		'
		Me.cmdAddRoles.BackColor = System.Drawing.SystemColors.Control
		Me.cmdAddRoles.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAddRoles.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAddRoles.Location = New System.Drawing.Point(332, 10)
		Me.cmdAddRoles.Name = "cmdAddRoles"
		Me.cmdAddRoles.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAddRoles.Size = New System.Drawing.Size(77, 23)
		Me.cmdAddRoles.TabIndex = 3
		Me.cmdAddRoles.Tag = "E证通-客户端-流程-ICO-退回"
		Me.cmdAddRoles.Text = "增加(&A)"
		Me.cmdAddRoles.UseVisualStyleBackColor = True
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(420, 292)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
		Me.cmdCancel.TabIndex = 1
		Me.cmdCancel.Tag = "E证通-客户端-流程-ICO-取消"
		Me.cmdCancel.Text = "取消(&C)"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdOk
		'
		Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOk.Location = New System.Drawing.Point(341, 292)
		Me.cmdOk.Name = "cmdOk"
		Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOk.Size = New System.Drawing.Size(73, 25)
		Me.cmdOk.TabIndex = 0
		Me.cmdOk.Tag = "E证通-客户端-流程-ICO-确认"
		Me.cmdOk.Text = "确认(&O)"
		Me.cmdOk.UseVisualStyleBackColor = True
		'
		'frmDgn_wfTaskAuth
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(501, 332)
		Me.Controls.Add(Me.grd)
		Me.Controls.Add(Me.cmdDeleteRoles)
		Me.Controls.Add(Me.cmdAddRoles)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOk)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.KeyPreview = False
		Me.Location = New System.Drawing.Point(3, 22)
		Me.Name = "frmDgn_wfTaskAuth"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Tag = "E证通-客户端-流程-ICO-保存"
		Me.Text = "工作流向操作者授权"
		CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
