<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_selectTmpClass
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
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.lblSelTmpClassic = New System.Windows.Forms.Label
        Me.btnAdd = New System.Windows.Forms.Button
        Me.Trv = New Ocx11.MyNewTree
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(331, 317)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Tag = "btnCancel|确定"
        Me.btnCancel.Text = "取消(&C)"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(250, 317)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Tag = "btnOK|确认"
        Me.btnOK.Text = "确认(&O)"
        '
        'lblSelTmpClassic
        '
        Me.lblSelTmpClassic.AutoSize = True
        Me.lblSelTmpClassic.BackColor = System.Drawing.Color.Transparent
        Me.lblSelTmpClassic.Location = New System.Drawing.Point(12, 20)
        Me.lblSelTmpClassic.Name = "lblSelTmpClassic"
        Me.lblSelTmpClassic.Size = New System.Drawing.Size(125, 12)
        Me.lblSelTmpClassic.TabIndex = 1
        Me.lblSelTmpClassic.Tag = "lblSelTmpClassic|请选择模板类别"
        Me.lblSelTmpClassic.Text = "请选择所属的模板类别"
        '
        'btnAdd
        '
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Location = New System.Drawing.Point(14, 317)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 25)
        Me.btnAdd.TabIndex = 3
        Me.btnAdd.Tag = "btnAdd|新增"
        Me.btnAdd.Text = "新增(&N)"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'Trv
        '
        Me.Trv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Trv.CreateNewTree = False
        Me.Trv.ImgTreeList = Nothing
        Me.Trv.Location = New System.Drawing.Point(0, 2)
        Me.Trv.Name = "Trv"
        Me.Trv.Scrollable = False
        Me.Trv.SelectedNode = Nothing
        Me.Trv.Size = New System.Drawing.Size(394, 267)
        Me.Trv.TabIndex = 5
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.Trv)
        Me.Panel1.Location = New System.Drawing.Point(12, 44)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(394, 267)
        Me.Panel1.TabIndex = 6
        '
        'frmDgn_selectTmpClass
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(418, 353)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.lblSelTmpClassic)
        Me.MaximizeBox = True
        Me.Name = "frmDgn_selectTmpClass"
        Me.ShowInTaskbar = False
        Me.Tag = "frmDgn_selectTmpClass|选择打印模板类别"
        Me.Text = "选择打印模板类别"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents lblSelTmpClassic As System.Windows.Forms.Label
    Private WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents Trv As Ocx11.MyNewTree
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
End Class
