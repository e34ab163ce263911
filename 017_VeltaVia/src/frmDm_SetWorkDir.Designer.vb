<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_SetWorkDir
    Inherits VeltaVia.BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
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
        Me.lblSetWorkDir = New System.Windows.Forms.Label
        Me.txtWorkDir = New System.Windows.Forms.TextBox
        Me.btnSelWorkDir = New System.Windows.Forms.Button
        Me.lblWorkDirDesc = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblSetWorkDir
        '
        Me.lblSetWorkDir.AutoSize = True
        Me.lblSetWorkDir.Location = New System.Drawing.Point(12, 28)
        Me.lblSetWorkDir.Name = "lblSetWorkDir"
        Me.lblSetWorkDir.Size = New System.Drawing.Size(113, 12)
        Me.lblSetWorkDir.TabIndex = 0
        Me.lblSetWorkDir.Tag = "1000121"
        Me.lblSetWorkDir.Text = "请设置工作目录："
        '
        'txtWorkDir
        '
        Me.txtWorkDir.Location = New System.Drawing.Point(14, 50)
        Me.txtWorkDir.Name = "txtWorkDir"
        Me.txtWorkDir.Size = New System.Drawing.Size(320, 21)
        Me.txtWorkDir.TabIndex = 1
        '
        'btnSelWorkDir
        '
        Me.btnSelWorkDir.Location = New System.Drawing.Point(340, 49)
        Me.btnSelWorkDir.Name = "btnSelWorkDir"
        Me.btnSelWorkDir.Size = New System.Drawing.Size(31, 21)
        Me.btnSelWorkDir.TabIndex = 2
        Me.btnSelWorkDir.Text = "..."
        Me.btnSelWorkDir.UseVisualStyleBackColor = True
        '
        'lblWorkDirDesc
        '
        Me.lblWorkDirDesc.AutoSize = True
        Me.lblWorkDirDesc.Location = New System.Drawing.Point(12, 82)
        Me.lblWorkDirDesc.Name = "lblWorkDirDesc"
        Me.lblWorkDirDesc.Size = New System.Drawing.Size(281, 12)
        Me.lblWorkDirDesc.TabIndex = 3
        Me.lblWorkDirDesc.Tag = "1000123"
        Me.lblWorkDirDesc.Text = "（工作目录用于保存下载的成果，转换过程中的中间文件，导出文件等）"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(215, 122)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Tag = "1000009"
        Me.btnOK.Text = "确定"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(296, 122)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Tag = "1000010"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDm_SetWorkDir
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 159)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblWorkDirDesc)
        Me.Controls.Add(Me.btnSelWorkDir)
        Me.Controls.Add(Me.txtWorkDir)
        Me.Controls.Add(Me.lblSetWorkDir)
        Me.Name = "frmDm_SetWorkDir"
        Me.Tag = "1000120"
        Me.Text = "设置工作目录"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSetWorkDir As System.Windows.Forms.Label
    Friend WithEvents txtWorkDir As System.Windows.Forms.TextBox
    Friend WithEvents btnSelWorkDir As System.Windows.Forms.Button
    Friend WithEvents lblWorkDirDesc As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
