<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun_SelectNextUser
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()
	End Sub
	'窗体重写 Dispose，以清理组件列表。
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Windows 窗体设计器所必需的
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cboType As Ocx11.MyCbo
	Public WithEvents cmdUnselAll As System.Windows.Forms.Button
	Public WithEvents cmdSelAll As System.Windows.Forms.Button
	Public WithEvents cmdUnsel As System.Windows.Forms.Button
	Public WithEvents cmdSel As System.Windows.Forms.Button
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdOk As System.Windows.Forms.Button
	Public WithEvents cboDepts As Ocx11.MyCbo
	Public WithEvents chkTree As System.Windows.Forms.CheckBox
	Public WithEvents tv As Ocx11.MyTree
	Public WithEvents grdBUsers As Ocx11.MyGrid
	Public WithEvents Frame1 As System.Windows.Forms.GroupBox
	Public WithEvents grdYUsers As Ocx11.MyGrid
	Public WithEvents Frame2 As System.Windows.Forms.GroupBox
	Public WithEvents imlTreeIcons As System.Windows.Forms.ImageList
	Public WithEvents Label1 As System.Windows.Forms.Label
	'注意:以下过程是 Windows 窗体设计器所必需的
	'可以使用 Windows 窗体设计器修改它。
	'不要使用代码编辑器修改它。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRun_SelectNextUser))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cboType = New Ocx11.MyCbo
        Me.cmdUnselAll = New System.Windows.Forms.Button
        Me.cmdSelAll = New System.Windows.Forms.Button
        Me.cmdUnsel = New System.Windows.Forms.Button
        Me.cmdSel = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.btnTreeToggle = New System.Windows.Forms.Button
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.cboDepts = New Ocx11.MyCbo
        Me.chkTree = New System.Windows.Forms.CheckBox
        Me.tv = New Ocx11.MyTree
        Me.grdBUsers = New Ocx11.MyGrid
        Me.Frame2 = New System.Windows.Forms.GroupBox
        Me.grdYUsers = New Ocx11.MyGrid
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmdFilter = New System.Windows.Forms.Button
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.Frame1.SuspendLayout()
        CType(Me.grdBUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame2.SuspendLayout()
        CType(Me.grdYUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cboType
        '
        Me.cboType.DisplayMember = "Name"
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.ItemData = Nothing
        Me.cboType.Location = New System.Drawing.Point(100, 8)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(195, 20)
        Me.cboType.TabIndex = 11
        Me.cboType.ValueMember = "Id"
        '
        'cmdUnselAll
        '
        Me.cmdUnselAll.BackColor = System.Drawing.Color.Transparent
        Me.cmdUnselAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUnselAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUnselAll.Location = New System.Drawing.Point(350, 252)
        Me.cmdUnselAll.Name = "cmdUnselAll"
        Me.cmdUnselAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUnselAll.Size = New System.Drawing.Size(53, 25)
        Me.cmdUnselAll.TabIndex = 6
        Me.cmdUnselAll.Text = "<<"
        Me.cmdUnselAll.UseVisualStyleBackColor = False
        '
        'cmdSelAll
        '
        Me.cmdSelAll.BackColor = System.Drawing.Color.Transparent
        Me.cmdSelAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelAll.Location = New System.Drawing.Point(350, 180)
        Me.cmdSelAll.Name = "cmdSelAll"
        Me.cmdSelAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelAll.Size = New System.Drawing.Size(53, 25)
        Me.cmdSelAll.TabIndex = 5
        Me.cmdSelAll.Text = ">>"
        Me.cmdSelAll.UseVisualStyleBackColor = False
        '
        'cmdUnsel
        '
        Me.cmdUnsel.BackColor = System.Drawing.Color.Transparent
        Me.cmdUnsel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUnsel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUnsel.Location = New System.Drawing.Point(350, 216)
        Me.cmdUnsel.Name = "cmdUnsel"
        Me.cmdUnsel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUnsel.Size = New System.Drawing.Size(53, 25)
        Me.cmdUnsel.TabIndex = 4
        Me.cmdUnsel.Text = "<"
        Me.cmdUnsel.UseVisualStyleBackColor = False
        '
        'cmdSel
        '
        Me.cmdSel.BackColor = System.Drawing.Color.Transparent
        Me.cmdSel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSel.Location = New System.Drawing.Point(350, 144)
        Me.cmdSel.Name = "cmdSel"
        Me.cmdSel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSel.Size = New System.Drawing.Size(53, 25)
        Me.cmdSel.TabIndex = 3
        Me.cmdSel.Text = ">"
        Me.cmdSel.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(464, 416)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Tag = "0"
        Me.cmdCancel.Text = "取 消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(377, 416)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 25)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Tag = "0"
        Me.cmdOk.Text = "确 定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.btnTreeToggle)
        Me.Frame1.Controls.Add(Me.cboDepts)
        Me.Frame1.Controls.Add(Me.chkTree)
        Me.Frame1.Controls.Add(Me.tv)
        Me.Frame1.Controls.Add(Me.grdBUsers)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 32)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(337, 375)
        Me.Frame1.TabIndex = 7
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "0"
        Me.Frame1.Text = "待选用户"
        '
        'btnTreeToggle
        '
        Me.btnTreeToggle.FlatAppearance.BorderSize = 0
        Me.btnTreeToggle.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTreeToggle.ImageKey = "Close.ico"
        Me.btnTreeToggle.ImageList = Me.imlTreeIcons
        Me.btnTreeToggle.Location = New System.Drawing.Point(124, 18)
        Me.btnTreeToggle.Margin = New System.Windows.Forms.Padding(0)
        Me.btnTreeToggle.Name = "btnTreeToggle"
        Me.btnTreeToggle.Size = New System.Drawing.Size(79, 23)
        Me.btnTreeToggle.TabIndex = 16
        Me.btnTreeToggle.Tag = "470,34"
        Me.btnTreeToggle.Text = "展 开(&G)"
        Me.btnTreeToggle.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnTreeToggle.UseVisualStyleBackColor = True
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ImageStream = CType(resources.GetObject("imlTreeIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlTreeIcons.Images.SetKeyName(0, "Close.ico")
        Me.imlTreeIcons.Images.SetKeyName(1, "Open.ico")
        Me.imlTreeIcons.Images.SetKeyName(2, "Item.ico")
        '
        'cboDepts
        '
        Me.cboDepts.DisplayMember = "Name"
        Me.cboDepts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDepts.ItemData = Nothing
        Me.cboDepts.Location = New System.Drawing.Point(208, 16)
        Me.cboDepts.Name = "cboDepts"
        Me.cboDepts.Size = New System.Drawing.Size(121, 20)
        Me.cboDepts.TabIndex = 15
        Me.cboDepts.ValueMember = "Id"
        '
        'chkTree
        '
        Me.chkTree.BackColor = System.Drawing.Color.Transparent
        Me.chkTree.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTree.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTree.Location = New System.Drawing.Point(8, 20)
        Me.chkTree.Name = "chkTree"
        Me.chkTree.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTree.Size = New System.Drawing.Size(69, 21)
        Me.chkTree.TabIndex = 10
        Me.chkTree.Tag = "423"
        Me.chkTree.Text = "全 选"
        Me.chkTree.UseVisualStyleBackColor = False
        '
        'tv
        '
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.imlTreeIcons
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(4, 44)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(201, 325)
        Me.tv.TabIndex = 8
        '
        'grdBUsers
        '
        Me.grdBUsers.AllowUserToAddRows = False
        Me.grdBUsers.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdBUsers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdBUsers.AutoSort = True
        Me.grdBUsers.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdBUsers.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdBUsers.ChkMultiSelect = False
        Me.grdBUsers.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdBUsers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdBUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdBUsers.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdBUsers.ImageValue = Nothing
        Me.grdBUsers.Location = New System.Drawing.Point(208, 44)
        Me.grdBUsers.MultiSelectChecked = False
        Me.grdBUsers.Name = "grdBUsers"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdBUsers.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdBUsers.RowHeadersVisible = False
        Me.grdBUsers.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdBUsers.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdBUsers.RowTemplate.Height = 23
        Me.grdBUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdBUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdBUsers.Size = New System.Drawing.Size(121, 322)
        Me.grdBUsers.TabIndex = 13
        Me.grdBUsers.Value = Nothing
        Me.grdBUsers.ValueIsIcon = False
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.grdYUsers)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(408, 32)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(137, 375)
        Me.Frame2.TabIndex = 9
        Me.Frame2.TabStop = False
        Me.Frame2.Tag = "0"
        Me.Frame2.Text = "已选用户"
        '
        'grdYUsers
        '
        Me.grdYUsers.AllowUserToAddRows = False
        Me.grdYUsers.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdYUsers.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdYUsers.AutoSort = True
        Me.grdYUsers.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdYUsers.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdYUsers.ChkMultiSelect = False
        Me.grdYUsers.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdYUsers.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdYUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdYUsers.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdYUsers.ImageValue = Nothing
        Me.grdYUsers.Location = New System.Drawing.Point(8, 44)
        Me.grdYUsers.MultiSelectChecked = False
        Me.grdYUsers.Name = "grdYUsers"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdYUsers.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdYUsers.RowHeadersVisible = False
        Me.grdYUsers.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.grdYUsers.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.grdYUsers.RowTemplate.Height = 23
        Me.grdYUsers.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdYUsers.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdYUsers.Size = New System.Drawing.Size(121, 321)
        Me.grdYUsers.TabIndex = 14
        Me.grdYUsers.Value = Nothing
        Me.grdYUsers.ValueIsIcon = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(14, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(65, 12)
        Me.Label1.TabIndex = 12
        Me.Label1.Tag = "407"
        Me.Label1.Text = "选择方式："
        '
        'cmdFilter
        '
        Me.cmdFilter.Location = New System.Drawing.Point(437, 6)
        Me.cmdFilter.Name = "cmdFilter"
        Me.cmdFilter.Size = New System.Drawing.Size(108, 23)
        Me.cmdFilter.TabIndex = 13
        Me.cmdFilter.Tag = "212"
        Me.cmdFilter.Text = "筛选(&F)"
        Me.cmdFilter.UseVisualStyleBackColor = True
        '
        'txtFilter
        '
        Me.txtFilter.Location = New System.Drawing.Point(302, 7)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(129, 21)
        Me.txtFilter.TabIndex = 14
        '
        'frmRun_SelectNextUser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(554, 453)
        Me.Controls.Add(Me.txtFilter)
        Me.Controls.Add(Me.cmdFilter)
        Me.Controls.Add(Me.cboType)
        Me.Controls.Add(Me.cmdUnselAll)
        Me.Controls.Add(Me.cmdSelAll)
        Me.Controls.Add(Me.cmdUnsel)
        Me.Controls.Add(Me.cmdSel)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmRun_SelectNextUser"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "469"
        Me.Text = "选择后继用户"
        Me.TopMost = True
        Me.Frame1.ResumeLayout(False)
        CType(Me.grdBUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame2.ResumeLayout(False)
        CType(Me.grdYUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdFilter As System.Windows.Forms.Button
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents btnTreeToggle As System.Windows.Forms.Button
#End Region
End Class
