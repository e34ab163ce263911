<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdm_StdClass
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
        Me.grpStdClass = New System.Windows.Forms.GroupBox
        Me.btnBrowser = New System.Windows.Forms.Button
        Me.txtSuper = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblSuperClass = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpStdClass.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpStdClass
        '
        Me.grpStdClass.Controls.Add(Me.btnBrowser)
        Me.grpStdClass.Controls.Add(Me.txtSuper)
        Me.grpStdClass.Controls.Add(Me.txtName)
        Me.grpStdClass.Controls.Add(Me.lblSuperClass)
        Me.grpStdClass.Controls.Add(Me.lblName)
        Me.grpStdClass.Location = New System.Drawing.Point(12, 12)
        Me.grpStdClass.Name = "grpStdClass"
        Me.grpStdClass.Size = New System.Drawing.Size(411, 135)
        Me.grpStdClass.TabIndex = 0
        Me.grpStdClass.TabStop = False
        Me.grpStdClass.Tag = "3521"
        Me.grpStdClass.Text = "3522"
        '
        'btnBrowser
        '
        Me.btnBrowser.Location = New System.Drawing.Point(374, 71)
        Me.btnBrowser.Name = "btnBrowser"
        Me.btnBrowser.Size = New System.Drawing.Size(26, 23)
        Me.btnBrowser.TabIndex = 2
        Me.btnBrowser.Text = "..."
        Me.btnBrowser.UseVisualStyleBackColor = True
        '
        'txtSuper
        '
        Me.txtSuper.Enabled = False
        Me.txtSuper.Location = New System.Drawing.Point(93, 71)
        Me.txtSuper.Name = "txtSuper"
        Me.txtSuper.Size = New System.Drawing.Size(267, 21)
        Me.txtSuper.TabIndex = 1
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(93, 37)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(267, 21)
        Me.txtName.TabIndex = 1
        '
        'lblSuperClass
        '
        Me.lblSuperClass.AutoSize = True
        Me.lblSuperClass.Location = New System.Drawing.Point(21, 74)
        Me.lblSuperClass.Name = "lblSuperClass"
        Me.lblSuperClass.Size = New System.Drawing.Size(59, 12)
        Me.lblSuperClass.TabIndex = 0
        Me.lblSuperClass.Tag = "3552"
        Me.lblSuperClass.Text = "3554"
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(21, 40)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(59, 12)
        Me.lblName.TabIndex = 0
        Me.lblName.Tag = "3572"
        Me.lblName.Text = "3574"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(267, 166)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Tag = "1503"
        Me.btnOK.Text = "4016"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(348, 166)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Tag = "1504"
        Me.btnCancel.Text = "4017"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmAdm_StdClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(435, 204)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.grpStdClass)
        Me.Name = "frmAdm_StdClass"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "frmAdm_StdClass"
        Me.grpStdClass.ResumeLayout(False)
        Me.grpStdClass.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpStdClass As System.Windows.Forms.GroupBox
    Friend WithEvents btnBrowser As System.Windows.Forms.Button
    Friend WithEvents txtSuper As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblSuperClass As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
