<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpNew
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form 重写 Dispose，以清理组件列表。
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
	Private WithEvents txtClass As System.Windows.Forms.TextBox
	Private WithEvents txtName As System.Windows.Forms.TextBox
	Private WithEvents txtNo As System.Windows.Forms.TextBox
	Private WithEvents cmdSelectClass As System.Windows.Forms.Button
	Private WithEvents cmdCancel As System.Windows.Forms.Button
	Private WithEvents cmdOk As System.Windows.Forms.Button
	Private WithEvents txtFileName As System.Windows.Forms.TextBox
	Private WithEvents cmdFile As System.Windows.Forms.Button
	Private WithEvents Frame1 As System.Windows.Forms.GroupBox
	Private WithEvents Label1 As System.Windows.Forms.Label
	Private WithEvents Label2 As System.Windows.Forms.Label
	Private WithEvents Label3 As System.Windows.Forms.Label
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtClass = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.txtNo = New System.Windows.Forms.TextBox()
        Me.cmdSelectClass = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.optLayout0 = New System.Windows.Forms.RadioButton()
        Me.optLayout1 = New System.Windows.Forms.RadioButton()
        Me.txtFileName = New System.Windows.Forms.TextBox()
        Me.cmdFile = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtClass
        '
        Me.txtClass.Location = New System.Drawing.Point(128, 92)
        Me.txtClass.Name = "txtClass"
        Me.txtClass.ReadOnly = True
        Me.txtClass.Size = New System.Drawing.Size(345, 21)
        Me.txtClass.TabIndex = 12
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(128, 60)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(345, 21)
        Me.txtName.TabIndex = 1
        '
        'txtNo
        '
        Me.txtNo.Location = New System.Drawing.Point(128, 28)
        Me.txtNo.Name = "txtNo"
        Me.txtNo.Size = New System.Drawing.Size(345, 21)
        Me.txtNo.TabIndex = 0
        '
        'cmdSelectClass
        '
        Me.cmdSelectClass.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelectClass.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelectClass.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelectClass.Location = New System.Drawing.Point(476, 92)
        Me.cmdSelectClass.Name = "cmdSelectClass"
        Me.cmdSelectClass.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelectClass.Size = New System.Drawing.Size(31, 21)
        Me.cmdSelectClass.TabIndex = 11
        Me.cmdSelectClass.Text = "..."
        Me.cmdSelectClass.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(440, 274)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(77, 25)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Tag = "1"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(353, 274)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 25)
        Me.cmdOk.TabIndex = 3
        Me.cmdOk.Tag = "1"
        Me.cmdOk.Text = "确定(&S)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.optLayout0)
        Me.Frame1.Controls.Add(Me.optLayout1)
        Me.Frame1.Controls.Add(Me.txtFileName)
        Me.Frame1.Controls.Add(Me.cmdFile)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(12, 128)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(505, 129)
        Me.Frame1.TabIndex = 9
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "版面" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.Frame1.Text = "版面"
        '
        'optLayout0
        '
        Me.optLayout0.BackColor = System.Drawing.Color.Transparent
        Me.optLayout0.Checked = True
        Me.optLayout0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optLayout0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optLayout0.Location = New System.Drawing.Point(24, 30)
        Me.optLayout0.Name = "optLayout0"
        Me.optLayout0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optLayout0.Size = New System.Drawing.Size(249, 21)
        Me.optLayout0.TabIndex = 17
        Me.optLayout0.TabStop = True
        Me.optLayout0.Tag = "使用系统默认模板"
        Me.optLayout0.Text = "使用系统默认模板"
        Me.optLayout0.UseVisualStyleBackColor = False
        '
        'optLayout1
        '
        Me.optLayout1.BackColor = System.Drawing.Color.Transparent
        Me.optLayout1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optLayout1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optLayout1.Location = New System.Drawing.Point(24, 56)
        Me.optLayout1.Name = "optLayout1"
        Me.optLayout1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optLayout1.Size = New System.Drawing.Size(249, 21)
        Me.optLayout1.TabIndex = 16
        Me.optLayout1.TabStop = True
        Me.optLayout1.Tag = "使用Excel制作的模板"
        Me.optLayout1.Text = "使用Excel制作的模板"
        Me.optLayout1.UseVisualStyleBackColor = False
        '
        'txtFileName
        '
        Me.txtFileName.Location = New System.Drawing.Point(41, 83)
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.ReadOnly = True
        Me.txtFileName.Size = New System.Drawing.Size(420, 21)
        Me.txtFileName.TabIndex = 10
        '
        'cmdFile
        '
        Me.cmdFile.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFile.Enabled = False
        Me.cmdFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFile.Location = New System.Drawing.Point(464, 83)
        Me.cmdFile.Name = "cmdFile"
        Me.cmdFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFile.Size = New System.Drawing.Size(31, 21)
        Me.cmdFile.TabIndex = 2
        Me.cmdFile.Text = "..."
        Me.cmdFile.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(24, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(93, 17)
        Me.Label1.TabIndex = 8
        Me.Label1.Tag = "标准编号"
        Me.Label1.Text = "标准编号:"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(24, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(89, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Tag = "标准名称"
        Me.Label2.Text = "标准名称:"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(24, 92)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(85, 21)
        Me.Label3.TabIndex = 6
        Me.Label3.Tag = "所属对象"
        Me.Label3.Text = "所属对象:"
        '
        'frmDgn_TmpNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(530, 311)
        Me.Controls.Add(Me.txtClass)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.txtNo)
        Me.Controls.Add(Me.cmdSelectClass)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label3)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_TmpNew"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "新建标准"
        Me.Text = "新建标准"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents optLayout0 As System.Windows.Forms.RadioButton
    Private WithEvents optLayout1 As System.Windows.Forms.RadioButton
#End Region
End Class
