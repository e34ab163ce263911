<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_SelectStdClass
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
        Me.trv = New Ocx11.MyTree
        Me.lblSelectStdClass = New System.Windows.Forms.Label
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument
        Me.SuspendLayout()
        '
        'trv
        '
        Me.trv.CheckBoxes = True
        Me.trv.HideSelection = False
        Me.trv.ItemHeight = 16
        Me.trv.LeafOnly = False
        Me.trv.Location = New System.Drawing.Point(12, 45)
        Me.trv.MultiSelect = False
        Me.trv.Name = "trv"
        Me.trv.Size = New System.Drawing.Size(392, 263)
        Me.trv.TabIndex = 0
        '
        'lblSelectStdClass
        '
        Me.lblSelectStdClass.AutoSize = True
        Me.lblSelectStdClass.Location = New System.Drawing.Point(12, 20)
        Me.lblSelectStdClass.Name = "lblSelectStdClass"
        Me.lblSelectStdClass.Size = New System.Drawing.Size(107, 12)
        Me.lblSelectStdClass.TabIndex = 1
        Me.lblSelectStdClass.Tag = "旧的部分"
        Me.lblSelectStdClass.Text = "选择/新增标准分类："
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(14, 317)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 25)
        Me.btnAdd.TabIndex = 2
        Me.btnAdd.Tag = "旧的部分"
        Me.btnAdd.Text = "新增..."
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(250, 317)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Tag = "旧的部分"
        Me.btnOK.Text = "确定"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(331, 317)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Tag = "旧的部分"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmDgn_SelectStdClass
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(418, 353)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.lblSelectStdClass)
        Me.Controls.Add(Me.trv)
        Me.Name = "frmDgn_SelectStdClass"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "旧的部分"
        Me.Text = "选择标准分类"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents trv As Ocx11.MyTree
    Friend WithEvents lblSelectStdClass As System.Windows.Forms.Label
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
End Class
