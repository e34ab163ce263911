<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpClass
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
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpDefClassic = New System.Windows.Forms.GroupBox
        Me.btnBrowser = New System.Windows.Forms.Button
        Me.txtSuper = New System.Windows.Forms.TextBox
        Me.lblMarkUpClass = New System.Windows.Forms.Label
        Me.txtSortName = New System.Windows.Forms.TextBox
        Me.lblMarkClassicName = New System.Windows.Forms.Label
        Me.grpDefClassic.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnOK.Location = New System.Drawing.Point(267, 166)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Tag = "5050"
        Me.btnOK.Text = "确定"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(348, 166)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Tag = "5247"
        Me.btnCancel.Text = "取消"
        '
        'grpDefClassic
        '
        Me.grpDefClassic.Controls.Add(Me.btnBrowser)
        Me.grpDefClassic.Controls.Add(Me.txtSuper)
        Me.grpDefClassic.Controls.Add(Me.lblMarkUpClass)
        Me.grpDefClassic.Controls.Add(Me.txtSortName)
        Me.grpDefClassic.Controls.Add(Me.lblMarkClassicName)
        Me.grpDefClassic.Location = New System.Drawing.Point(12, 12)
        Me.grpDefClassic.Name = "grpDefClassic"
        Me.grpDefClassic.Size = New System.Drawing.Size(411, 135)
        Me.grpDefClassic.TabIndex = 1
        Me.grpDefClassic.TabStop = False
        Me.grpDefClassic.Tag = "4322"
        Me.grpDefClassic.Text = "定额分类"
        '
        'btnBrowser
        '
        Me.btnBrowser.Location = New System.Drawing.Point(374, 71)
        Me.btnBrowser.Name = "btnBrowser"
        Me.btnBrowser.Size = New System.Drawing.Size(31, 21)
        Me.btnBrowser.TabIndex = 4
        Me.btnBrowser.Text = "..."
        Me.btnBrowser.UseVisualStyleBackColor = True
        '
        'txtSuper
        '
        Me.txtSuper.Location = New System.Drawing.Point(93, 71)
        Me.txtSuper.Name = "txtSuper"
        Me.txtSuper.ReadOnly = True
        Me.txtSuper.Size = New System.Drawing.Size(275, 21)
        Me.txtSuper.TabIndex = 3
        '
        'lblMarkUpClass
        '
        Me.lblMarkUpClass.AutoSize = True
        Me.lblMarkUpClass.Location = New System.Drawing.Point(21, 74)
        Me.lblMarkUpClass.Name = "lblMarkUpClass"
        Me.lblMarkUpClass.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkUpClass.TabIndex = 2
        Me.lblMarkUpClass.Tag = "202"
        Me.lblMarkUpClass.Text = "上级定额分类(&U):"
        '
        'txtSortName
        '
        Me.txtSortName.Location = New System.Drawing.Point(93, 37)
        Me.txtSortName.MaxLength = 50
        Me.txtSortName.Name = "txtSortName"
        Me.txtSortName.Size = New System.Drawing.Size(275, 21)
        Me.txtSortName.TabIndex = 1
        '
        'lblMarkClassicName
        '
        Me.lblMarkClassicName.AutoSize = True
        Me.lblMarkClassicName.Location = New System.Drawing.Point(21, 40)
        Me.lblMarkClassicName.Name = "lblMarkClassicName"
        Me.lblMarkClassicName.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkClassicName.TabIndex = 0
        Me.lblMarkClassicName.Tag = "1125"
        Me.lblMarkClassicName.Text = "定额分类名称(&C):"
        '
        'frmDgn_TmpClass
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(435, 204)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.grpDefClassic)
        Me.Name = "frmDgn_TmpClass"
        Me.ShowInTaskbar = False
        Me.Tag = "1002"
        Me.Text = "定额分类"
        Me.grpDefClassic.ResumeLayout(False)
        Me.grpDefClassic.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents grpDefClassic As System.Windows.Forms.GroupBox
    Private WithEvents lblMarkUpClass As System.Windows.Forms.Label
    Private WithEvents lblMarkClassicName As System.Windows.Forms.Label
    Private WithEvents txtSuper As System.Windows.Forms.TextBox
    Private WithEvents btnBrowser As System.Windows.Forms.Button
    Private WithEvents txtSortName As System.Windows.Forms.TextBox
End Class
