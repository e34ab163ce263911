<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataGridViewPopButtonEditingControl
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnl = New System.Windows.Forms.Panel
        Me.btnPop = New System.Windows.Forms.Button
        Me.btnClear = New System.Windows.Forms.Button
        Me.txt = New System.Windows.Forms.TextBox
        Me.pnl.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnl
        '
        Me.pnl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnl.Controls.Add(Me.btnPop)
        Me.pnl.Controls.Add(Me.btnClear)
        Me.pnl.Location = New System.Drawing.Point(200, 0)
        Me.pnl.Name = "pnl"
        Me.pnl.Size = New System.Drawing.Size(46, 23)
        Me.pnl.TabIndex = 0
        '
        'btnPop
        '
        Me.btnPop.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPop.Font = New System.Drawing.Font("宋体", 5.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(134, Byte))
        Me.btnPop.Location = New System.Drawing.Point(23, 0)
        Me.btnPop.Name = "btnPop"
        Me.btnPop.Size = New System.Drawing.Size(23, 23)
        Me.btnPop.TabIndex = 1
        Me.btnPop.Text = "..."
        Me.btnPop.UseVisualStyleBackColor = True
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Location = New System.Drawing.Point(0, 0)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(23, 23)
        Me.btnClear.TabIndex = 0
        Me.btnClear.Text = "-"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'txt
        '
        Me.txt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txt.BackColor = System.Drawing.SystemColors.Window
        Me.txt.Location = New System.Drawing.Point(0, 1)
        Me.txt.Name = "txt"
        Me.txt.Size = New System.Drawing.Size(200, 21)
        Me.txt.TabIndex = 1
        '
        'DataGridViewPopButtonEditingControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txt)
        Me.Controls.Add(Me.pnl)
        Me.Name = "DataGridViewPopButtonEditingControl"
        Me.Size = New System.Drawing.Size(246, 23)
        Me.pnl.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnPop As System.Windows.Forms.Button
    Private WithEvents pnl As System.Windows.Forms.Panel
    Private WithEvents btnClear As System.Windows.Forms.Button
    Private WithEvents txt As System.Windows.Forms.TextBox

End Class
