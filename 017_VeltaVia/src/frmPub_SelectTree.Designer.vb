<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmPub_SelectTree
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private WithEvents cboTree As Ocx11.MyCbo
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cboTreeFld As Ocx11.MyCbo
    Private WithEvents cboFldType As Ocx11.MyCbo
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它
    '不要使用代码编辑器修改它
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cboTree = New Ocx11.MyCbo
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cboTreeFld = New Ocx11.MyCbo
        Me.cboFldType = New Ocx11.MyCbo
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'cboTree
        '
        Me.cboTree.AutoSize = False
        Me.cboTree.DisplayMember = "Disp"
        Me.cboTree.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTree.ItemData = Nothing
        Me.cboTree.Location = New System.Drawing.Point(101, 18)
        Me.cboTree.Name = "cboTree"
        Me.cboTree.Size = New System.Drawing.Size(267, 20)
        Me.cboTree.TabIndex = 2
        Me.cboTree.ValueMember = "Val"
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.Color.Transparent
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(212, 87)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Tag = "OK"
        Me.cmdOk.Text = "确认"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(293, 87)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Tag = "CANCEL"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cboTreeFld
        '
        Me.cboTreeFld.AutoSize = False
        Me.cboTreeFld.DisplayMember = "Disp"
        Me.cboTreeFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTreeFld.Enabled = False
        Me.cboTreeFld.ItemData = Nothing
        Me.cboTreeFld.Location = New System.Drawing.Point(212, 48)
        Me.cboTreeFld.Name = "cboTreeFld"
        Me.cboTreeFld.Size = New System.Drawing.Size(156, 20)
        Me.cboTreeFld.TabIndex = 5
        Me.cboTreeFld.ValueMember = "Val"
        '
        'cboFldType
        '
        Me.cboFldType.AutoSize = False
        Me.cboFldType.DisplayMember = "Disp"
        Me.cboFldType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFldType.ItemData = Nothing
        Me.cboFldType.Location = New System.Drawing.Point(101, 48)
        Me.cboFldType.Name = "cboFldType"
        Me.cboFldType.Size = New System.Drawing.Size(105, 20)
        Me.cboFldType.TabIndex = 6
        Me.cboFldType.ValueMember = "Val"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(10, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(79, 17)
        Me.Label2.TabIndex = 4
        Me.Label2.Tag = "字段类型:"
        Me.Label2.Text = "字段类型:"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(10, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(92, 17)
        Me.Label1.TabIndex = 3
        Me.Label1.Tag = "选择字段:"
        Me.Label1.Text = "选择字段:"
        '
        'frmPub_SelectTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(378, 119)
        Me.Controls.Add(Me.cboTree)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cboTreeFld)
        Me.Controls.Add(Me.cboFldType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmPub_SelectTree"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "选择字典"
        Me.Text = "选择字典"
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
