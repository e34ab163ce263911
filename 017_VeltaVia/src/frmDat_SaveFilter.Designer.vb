<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDat_SaveFilter
    Inherits BaseDialogForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblType = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboType = New Ocx11.MyCbo
        Me.txtName = New System.Windows.Forms.TextBox
        Me.txtDesc = New System.Windows.Forms.TextBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblType
        '
        Me.lblType.BackColor = System.Drawing.Color.Transparent
        Me.lblType.Location = New System.Drawing.Point(19, 13)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(55, 16)
        Me.lblType.TabIndex = 0
        Me.lblType.Tag = "4701"
        Me.lblType.Text = "类型"
        Me.lblType.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.Color.Transparent
        Me.lblName.Location = New System.Drawing.Point(5, 40)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(69, 16)
        Me.lblName.TabIndex = 1
        Me.lblName.Tag = "2466"
        Me.lblName.Text = "名称"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(5, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Tag = "2672"
        Me.Label1.Text = "描述"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cboType
        '
        Me.cboType.AutoSize = False
        Me.cboType.DisplayMember = "Text"
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.FormattingEnabled = True
        Me.cboType.ItemData = Nothing
        Me.cboType.Location = New System.Drawing.Point(80, 11)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(194, 20)
        Me.cboType.TabIndex = 3
        Me.cboType.ValueMember = "Value"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(80, 37)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(358, 21)
        Me.txtName.TabIndex = 4
        '
        'txtDesc
        '
        Me.txtDesc.Location = New System.Drawing.Point(80, 63)
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.Size = New System.Drawing.Size(358, 67)
        Me.txtDesc.TabIndex = 5
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(226, 136)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Tag = "1036"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(145, 136)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 6
        Me.btnOk.Tag = "1035"
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'frmDat_SaveFilter
        '
        Me.ClientSize = New System.Drawing.Size(445, 164)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.txtDesc)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblType)
        Me.Name = "frmDatSaveFilter"
        Me.Tag = "45870"
        Me.Text = "保存过滤条件"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblType As System.Windows.Forms.Label
    Private WithEvents lblName As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents cboType As Ocx11.MyCbo
    Private WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents txtDesc As System.Windows.Forms.TextBox
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOk As System.Windows.Forms.Button
End Class
