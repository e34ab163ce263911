<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_Exp_Input
    Inherits VeltaVia.BaseDialogForm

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
        Me.Label1 = New System.Windows.Forms.Label
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cboType = New Ocx11.MyCbo
        Me.OKButton = New System.Windows.Forms.Button
        Me.CnlButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(47, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "3608"
        Me.Label1.Text = "名称(&N):"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(96, 21)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(274, 21)
        Me.TextBox1.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 55)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Tag = "3609"
        Me.Label2.Text = "导出类型(&T):"
        '
        'cboType
        '
        Me.cboType.AutoSize = False
        Me.cboType.DisplayMember = "msg"
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.FormattingEnabled = True
        Me.cboType.ItemData = Nothing
        Me.cboType.Location = New System.Drawing.Point(96, 52)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(274, 20)
        Me.cboType.TabIndex = 3
        Me.cboType.ValueMember = "frm"
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(214, 96)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(75, 25)
        Me.OKButton.TabIndex = 4
        Me.OKButton.Tag = "102"
        Me.OKButton.Text = "确定(&O)"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CnlButton
        '
        Me.CnlButton.Location = New System.Drawing.Point(295, 96)
        Me.CnlButton.Name = "CnlButton"
        Me.CnlButton.Size = New System.Drawing.Size(75, 25)
        Me.CnlButton.TabIndex = 5
        Me.CnlButton.Tag = "103"
        Me.CnlButton.Text = "取消(&C)"
        Me.CnlButton.UseVisualStyleBackColor = True
        '
        'frmDgn_Exp_Input
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(380, 136)
        Me.Controls.Add(Me.CnlButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmDgn_Exp_Input"
        Me.Tag = "104"
        Me.Text = "输入试题库名称、导出类型"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents TextBox1 As System.Windows.Forms.TextBox
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents cboType As Ocx11.MyCbo
    Private WithEvents OKButton As System.Windows.Forms.Button
    Private WithEvents CnlButton As System.Windows.Forms.Button
End Class
