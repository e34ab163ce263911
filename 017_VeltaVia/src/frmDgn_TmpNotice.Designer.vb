<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpNotice
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'窗体重写 dispose，以清理组件列表。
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
    Private WithEvents txtDay As System.Windows.Forms.TextBox
    Private WithEvents chkDate As System.Windows.Forms.CheckBox
    Private WithEvents txtFilter As System.Windows.Forms.TextBox
    Private WithEvents cmdExpress As System.Windows.Forms.Button
    Private WithEvents cboName As Ocx11.MyCbo
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents TabStrip1 As System.Windows.Forms.TabControl
    Private WithEvents cmdClose As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button

    Private WithEvents TabPage1 As System.Windows.Forms.TabPage

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtDay = New System.Windows.Forms.TextBox
        Me.chkDate = New System.Windows.Forms.CheckBox
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.cmdExpress = New System.Windows.Forms.Button
        Me.cboName = New Ocx11.MyCbo
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TabStrip1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.cmdClose = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.TabStrip1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtDay
        '
        Me.txtDay.Location = New System.Drawing.Point(31, 241)
        Me.txtDay.Name = "txtDay"
        Me.txtDay.Size = New System.Drawing.Size(65, 21)
        Me.txtDay.TabIndex = 9
        '
        'chkDate
        '
        Me.chkDate.BackColor = System.Drawing.Color.Transparent
        Me.chkDate.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDate.Location = New System.Drawing.Point(12, 216)
        Me.chkDate.Name = "chkDate"
        Me.chkDate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDate.Size = New System.Drawing.Size(144, 21)
        Me.chkDate.TabIndex = 7
        Me.chkDate.Tag = "4"
        Me.chkDate.Text = "未读信息末次读取时间"
        Me.chkDate.UseVisualStyleBackColor = False
        '
        'txtFilter
        '
        Me.txtFilter.Enabled = False
        Me.txtFilter.Location = New System.Drawing.Point(12, 75)
        Me.txtFilter.Multiline = True
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtFilter.Size = New System.Drawing.Size(461, 137)
        Me.txtFilter.TabIndex = 6
        '
        'cmdExpress
        '
        Me.cmdExpress.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExpress.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExpress.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExpress.Location = New System.Drawing.Point(380, 40)
        Me.cmdExpress.Name = "cmdExpress"
        Me.cmdExpress.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdExpress.Size = New System.Drawing.Size(93, 25)
        Me.cmdExpress.TabIndex = 5
        Me.cmdExpress.Tag = "0"
        Me.cmdExpress.Text = "条件(&F)... "
        Me.cmdExpress.UseVisualStyleBackColor = True
        '
        'cboName
        '
        Me.cboName.DisplayMember = "Text"
        Me.cboName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboName.Enabled = False
        Me.cboName.ItemData = Nothing
        Me.cboName.Location = New System.Drawing.Point(148, 15)
        Me.cboName.Name = "cboName"
        Me.cboName.Size = New System.Drawing.Size(325, 20)
        Me.cboName.TabIndex = 12
        Me.cboName.ValueMember = "Value"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(10, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(132, 16)
        Me.Label1.TabIndex = 11
        Me.Label1.Tag = "0"
        Me.Label1.Text = "临时提醒信息名称(&N):"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(102, 245)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(106, 17)
        Me.Label3.TabIndex = 8
        Me.Label3.Tag = "0"
        Me.Label3.Text = "天后停止提醒"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(10, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(364, 26)
        Me.Label2.TabIndex = 4
        Me.Label2.Tag = "0"
        Me.Label2.Text = "符合该条件的信息将被永久提醒，在临时提醒中移除了该类信息方停止提醒"
        '
        'TabStrip1
        '
        Me.TabStrip1.Controls.Add(Me.TabPage1)
        Me.TabStrip1.Location = New System.Drawing.Point(8, 12)
        Me.TabStrip1.Name = "TabStrip1"
        Me.TabStrip1.SelectedIndex = 0
        Me.TabStrip1.Size = New System.Drawing.Size(493, 301)
        Me.TabStrip1.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.txtDay)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.chkDate)
        Me.TabPage1.Controls.Add(Me.cboName)
        Me.TabPage1.Controls.Add(Me.txtFilter)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.cmdExpress)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(485, 275)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClose.Location = New System.Drawing.Point(416, 328)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClose.Size = New System.Drawing.Size(85, 25)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Tag = "0"
        Me.cmdClose.Text = "取消"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(326, 328)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(85, 25)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Tag = "0"
        Me.cmdOk.Text = "确认"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'frmDgn_TmpNotice
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(510, 364)
        Me.Controls.Add(Me.TabStrip1)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdOk)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_TmpNotice"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "0"
        Me.Text = "临时提醒信息"
        Me.TabStrip1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
