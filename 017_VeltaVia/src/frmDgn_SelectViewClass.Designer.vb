<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_SelectViewClass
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
        Me.lblSelectViewClass = New System.Windows.Forms.Label
        Me.tv = New Ocx11.MyTree
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblSelectViewClass
        '
        Me.lblSelectViewClass.AutoSize = True
        Me.lblSelectViewClass.Location = New System.Drawing.Point(12, 20)
        Me.lblSelectViewClass.Name = "lblSelectViewClass"
        Me.lblSelectViewClass.Size = New System.Drawing.Size(89, 12)
        Me.lblSelectViewClass.TabIndex = 0
        Me.lblSelectViewClass.Tag = "HideBingo"
        Me.lblSelectViewClass.Text = "请选择视图分类："
        '
        'tv
        '
        Me.tv.CheckBoxes = True
        Me.tv.HideSelection = False
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(12, 45)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.Size = New System.Drawing.Size(392, 263)
        Me.tv.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(250, 317)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Tag = "责任管理员"
        Me.btnOK.Text = "责任管理员"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(331, 317)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Tag = "取消"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(14, 317)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 25)
        Me.btnAdd.TabIndex = 3
        Me.btnAdd.Tag = "新增分类"
        Me.btnAdd.Text = "新增分类"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'frmDgn_SelectViewClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(418, 353)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tv)
        Me.Controls.Add(Me.lblSelectViewClass)
        Me.Name = "frmDgn_SelectViewClass"
        Me.Tag = "HideBingo"
        Me.Text = "选择视图分类"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSelectViewClass As System.Windows.Forms.Label
    Friend WithEvents tv As Ocx11.MyTree
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
End Class
