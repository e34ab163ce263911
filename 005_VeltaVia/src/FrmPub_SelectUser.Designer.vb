<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPub_SelectUser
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tvDept = New Ocx11.MyTree()
        Me.lblDept = New System.Windows.Forms.Label()
        Me.grdUser = New Ocx11.MyGrid()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtUsers = New System.Windows.Forms.TextBox()
        Me.uo_Search = New Ocx11.SearchBoxControl()
        CType(Me.grdUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tvDept
        '
        Me.tvDept.HideSelection = False
        Me.tvDept.ItemHeight = 16
        Me.tvDept.LeafOnly = False
        Me.tvDept.Location = New System.Drawing.Point(12, 28)
        Me.tvDept.MultiSelect = False
        Me.tvDept.Name = "tvDept"
        Me.tvDept.Size = New System.Drawing.Size(209, 403)
        Me.tvDept.TabIndex = 0
        '
        'lblDept
        '
        Me.lblDept.AutoSize = True
        Me.lblDept.BackColor = System.Drawing.Color.Transparent
        Me.lblDept.Location = New System.Drawing.Point(12, 13)
        Me.lblDept.Margin = New System.Windows.Forms.Padding(0)
        Me.lblDept.Name = "lblDept"
        Me.lblDept.Size = New System.Drawing.Size(65, 12)
        Me.lblDept.TabIndex = 1
        Me.lblDept.Tag = "部门："
        Me.lblDept.Text = "所属部门："
        '
        'grdUser
        '
        Me.grdUser.AllowUserToAddRows = False
        Me.grdUser.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdUser.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdUser.AutoSort = True
        Me.grdUser.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdUser.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdUser.ChkMultiSelect = True
        Me.grdUser.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdUser.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdUser.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdUser.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdUser.ImageValue = Nothing
        Me.grdUser.Location = New System.Drawing.Point(227, 52)
        Me.grdUser.MultiSelectChecked = False
        Me.grdUser.Name = "grdUser"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdUser.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdUser.RowHeadersVisible = False
        Me.grdUser.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdUser.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdUser.RowTemplate.Height = 23
        Me.grdUser.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdUser.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdUser.Size = New System.Drawing.Size(326, 379)
        Me.grdUser.TabIndex = 2
        Me.grdUser.Value = Nothing
        Me.grdUser.ValueIsIcon = False
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(390, 489)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 3
        Me.btnOk.Tag = "确定(&O)"
        Me.btnOk.Text = "确定(&O)"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(478, 489)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Tag = "取消(&C)"
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(12, 441)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(101, 12)
        Me.Label2.TabIndex = 6
        Me.Label2.Tag = "人员照片："
        Me.Label2.Text = "已选人员列表："
        '
        'txtUsers
        '
        Me.txtUsers.Location = New System.Drawing.Point(12, 456)
        Me.txtUsers.Name = "txtUsers"
        Me.txtUsers.ReadOnly = True
        Me.txtUsers.Size = New System.Drawing.Size(541, 21)
        Me.txtUsers.TabIndex = 7
        '
        'uo_Search
        '
        Me.uo_Search.BackColor = System.Drawing.SystemColors.Control
        Me.uo_Search.Cursor = System.Windows.Forms.Cursors.Default
        Me.uo_Search.Grid = Nothing
        Me.uo_Search.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.uo_Search.Location = New System.Drawing.Point(227, 28)
        Me.uo_Search.Margin = New System.Windows.Forms.Padding(0)
        Me.uo_Search.Name = "uo_Search"
        Me.uo_Search.Size = New System.Drawing.Size(326, 21)
        Me.uo_Search.TabIndex = 8
        '
        'FrmPub_SelectUser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(565, 525)
        Me.Controls.Add(Me.uo_Search)
        Me.Controls.Add(Me.tvDept)
        Me.Controls.Add(Me.txtUsers)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.grdUser)
        Me.Controls.Add(Me.lblDept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "FrmPub_SelectUser"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = ""
        Me.Text = "选择用户"
        CType(Me.grdUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents tvDept As Ocx11.MyTree
    Private WithEvents lblDept As System.Windows.Forms.Label
    Private WithEvents grdUser As Ocx11.MyGrid
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents txtUsers As System.Windows.Forms.TextBox
    Friend WithEvents uo_Search As Ocx11.SearchBoxControl
End Class
