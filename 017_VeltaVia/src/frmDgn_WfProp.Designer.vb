<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_WfProp
    Inherits BaseDialogForm

    Private WithEvents chkSelf As System.Windows.Forms.CheckBox
    Private WithEvents btnDelRole As System.Windows.Forms.Button
    Private WithEvents btnAddUser As System.Windows.Forms.Button
    Private WithEvents btnAddRole As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents grd As Ocx11.MyGrid

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components Is Nothing = False Then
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.grd = New Ocx11.MyGrid
        Me.chkSelf = New System.Windows.Forms.CheckBox
        Me.btnDelRole = New System.Windows.Forms.Button
        Me.btnAddUser = New System.Windows.Forms.Button
        Me.btnAddRole = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        'grd
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        Me.grd.AutoSort = False
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font(ResourceControl.LoadResString(134516), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(12, 34)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font(ResourceControl.LoadResString(134524), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.RowHeadersWidth = 30
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(475, 237)
        Me.grd.TabIndex = 0
        Me.grd.ValueIsIcon = False
        'chkSelf
        Me.chkSelf.AutoSize = True
        Me.chkSelf.Location = New System.Drawing.Point(12, 12)
        Me.chkSelf.Name = ResourceControl.LoadResString(134581)
        Me.chkSelf.Size = New System.Drawing.Size(156, 16)
        Me.chkSelf.TabIndex = 1
        Me.chkSelf.Tag = ResourceControl.LoadResString(135040)
        Me.chkSelf.Text = ResourceControl.LoadResString(135041)
        Me.chkSelf.UseVisualStyleBackColor = True
        'btnDelRole
        Me.btnDelRole.Location = New System.Drawing.Point(493, 92)
        Me.btnDelRole.Name = ResourceControl.LoadResString(134603)
        Me.btnDelRole.Size = New System.Drawing.Size(75, 23)
        Me.btnDelRole.TabIndex = 4
        Me.btnDelRole.Tag = ResourceControl.LoadResString(135042)
        Me.btnDelRole.Text = ResourceControl.LoadResString(135043)
        Me.btnDelRole.UseVisualStyleBackColor = True
        'btnAddUser
        Me.btnAddUser.Location = New System.Drawing.Point(493, 63)
        Me.btnAddUser.Name = ResourceControl.LoadResString(134649)
        Me.btnAddUser.Size = New System.Drawing.Size(75, 23)
        Me.btnAddUser.TabIndex = 3
        Me.btnAddUser.Tag = ResourceControl.LoadResString(135044)
        Me.btnAddUser.Text = ResourceControl.LoadResString(135045)
        Me.btnAddUser.UseVisualStyleBackColor = True
        'btnAddRole
        Me.btnAddRole.Location = New System.Drawing.Point(493, 34)
        Me.btnAddRole.Name = ResourceControl.LoadResString(134685)
        Me.btnAddRole.Size = New System.Drawing.Size(75, 23)
        Me.btnAddRole.TabIndex = 2
        Me.btnAddRole.Tag = ResourceControl.LoadResString(135046)
        Me.btnAddRole.Text = ResourceControl.LoadResString(135047)
        Me.btnAddRole.UseVisualStyleBackColor = True
        'btnCancel
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(493, 249)
        Me.btnCancel.Name = ResourceControl.LoadResString(135081)
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Tag = ResourceControl.LoadResString(135048)
        Me.btnCancel.Text = ResourceControl.LoadResString(135049)
        'btnOk
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(493, 220)
        Me.btnOk.Name = ResourceControl.LoadResString(135098)
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 5
        Me.btnOk.Tag = ResourceControl.LoadResString(135050)
        Me.btnOk.Text = ResourceControl.LoadResString(135051)
        'frmDgn_WfProp
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(573, 279)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnDelRole)
        Me.Controls.Add(Me.btnAddUser)
        Me.Controls.Add(Me.btnAddRole)
        Me.Controls.Add(Me.chkSelf)
        Me.Controls.Add(Me.grd)
        Me.Name = ResourceControl.LoadResString(135099)
        Me.Tag = ResourceControl.LoadResString(135139)
        Me.Text = ResourceControl.LoadResString(135170)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
