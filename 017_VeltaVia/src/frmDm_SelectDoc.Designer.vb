<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_SelectDoc
    Inherits BaseDialogForm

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
        Me.btnSearch = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.UoData = New uo_DmsData()
        Me.cboRelaType = New Ocx11.MyCbo()
        Me.SuspendLayout()
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(12, 12)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(75, 25)
        Me.btnSearch.TabIndex = 1
        Me.btnSearch.Tag = "1063"
        Me.btnSearch.Text = "搜索..."
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(562, 12)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 2
        Me.btnOk.Tag = "20"
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(649, 12)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Tag = "21"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'UoData
        '
        Me.UoData.BackColor = System.Drawing.SystemColors.Window
        Me.UoData.Location = New System.Drawing.Point(6, 43)
        Me.UoData.Name = "UoData"
        Me.UoData.ShowSubDirFile = True
        Me.UoData.ShowToolBar = False
        Me.UoData.Size = New System.Drawing.Size(725, 490)
        Me.UoData.TabIndex = 4
        '
        'cboRelaType
        '
        Me.cboRelaType.DisplayMember = "DisplayMember"
        Me.cboRelaType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRelaType.FormattingEnabled = True
        Me.cboRelaType.ItemData = Nothing
        Me.cboRelaType.Location = New System.Drawing.Point(411, 15)
        Me.cboRelaType.Name = "cboRelaType"
        Me.cboRelaType.Size = New System.Drawing.Size(121, 20)
        Me.cboRelaType.TabIndex = 5
        Me.cboRelaType.ValueMember = "ValueMember"
        '
        'frmDm_SelectDoc
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(733, 541)
        Me.Controls.Add(Me.cboRelaType)
        Me.Controls.Add(Me.UoData)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnSearch)
        Me.Name = "frmDm_SelectDoc"
        Me.Tag = "1063"
        Me.Text = "文档选择"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents UoData As uo_DmsData
    Private WithEvents btnSearch As System.Windows.Forms.Button
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cboRelaType As Ocx11.MyCbo
End Class
