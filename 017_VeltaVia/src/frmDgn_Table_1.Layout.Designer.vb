Partial Class frmDgn_Table_1
	Inherits BaseDialogForm
#Region "Windows 窗体设计器生成的代码 "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_Table_1))
		Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
		Me.pic_2 = New System.Windows.Forms.PictureBox
		Me.cboTab = New Ocx11.MyCbo
		Me.picHeadMark = New System.Windows.Forms.Panel
		Me._optHeadMark_1 = New System.Windows.Forms.RadioButton
		Me._optHeadMark_0 = New System.Windows.Forms.RadioButton
		Me.Label10 = New System.Windows.Forms.Label
		Me.txtTableName = New System.Windows.Forms.TextBox
		Me.btnSelTable = New System.Windows.Forms.Button
		Me.optAdd = New System.Windows.Forms.RadioButton
		Me.cboRTTab = New Ocx11.MyCbo
		Me.optMap = New System.Windows.Forms.RadioButton
		Me.optNew = New System.Windows.Forms.RadioButton
		Me.pic_1 = New System.Windows.Forms.PictureBox
		Me._txtCells_1 = New System.Windows.Forms.TextBox
		Me.Label9 = New System.Windows.Forms.Label
		Me.Frame2 = New System.Windows.Forms.GroupBox
		Me._txtColNum_1 = New System.Windows.Forms.TextBox
		Me._txtRowNum_1 = New System.Windows.Forms.TextBox
		Me._txtColNum_0 = New System.Windows.Forms.TextBox
		Me._txtRowNum_0 = New System.Windows.Forms.TextBox
		Me._chkToR_1 = New System.Windows.Forms.CheckBox
		Me._chkToD_1 = New System.Windows.Forms.CheckBox
		Me._chkToD_0 = New System.Windows.Forms.CheckBox
		Me._chkToR_0 = New System.Windows.Forms.CheckBox
		Me._btnStyle_0 = New System.Windows.Forms.Button
		Me._btnStyle_1 = New System.Windows.Forms.Button
		Me._btnStyle_2 = New System.Windows.Forms.Button
		Me.Label8 = New System.Windows.Forms.Label
		Me.Label7 = New System.Windows.Forms.Label
		Me.Label5 = New System.Windows.Forms.Label
		Me._Label2_0 = New System.Windows.Forms.Label
		Me.pic_0 = New System.Windows.Forms.PictureBox
		Me.Label4 = New System.Windows.Forms.Label
		Me._txtCells_0 = New System.Windows.Forms.TextBox
		Me._btnName_4 = New System.Windows.Forms.Button
		Me._btnName_2 = New System.Windows.Forms.Button
		Me._btnName_0 = New System.Windows.Forms.Button
		Me._btnName_3 = New System.Windows.Forms.Button
		Me._btnName_1 = New System.Windows.Forms.Button
		Me.Label3 = New System.Windows.Forms.Label
		Me.pic_3 = New System.Windows.Forms.PictureBox
		Me.grd = New Ocx11.MyGrid
		Me.picDataType = New System.Windows.Forms.Panel
		Me.cmdSetDataType = New System.Windows.Forms.Button
		Me.cboDataType = New Ocx11.MyCbo
		Me.Label11 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.btnDown = New System.Windows.Forms.Button
		Me.btnUp = New System.Windows.Forms.Button
		Me.cmdDelete = New System.Windows.Forms.Button
		Me.pic_4 = New System.Windows.Forms.PictureBox
		Me.Label6 = New System.Windows.Forms.Label
		Me._optCreate_0 = New System.Windows.Forms.RadioButton
		Me._optCreate_1 = New System.Windows.Forms.RadioButton
		Me.Label2 = New System.Windows.Forms.Label
		Me.btnName = New System.Windows.Forms.Button
		Me.btnStyle = New System.Windows.Forms.Button
		Me.chkToD = New System.Windows.Forms.CheckBox
		Me.chkToR = New System.Windows.Forms.CheckBox
		Me.optCreate = New System.Windows.Forms.RadioButton
		Me.optHeadMark = New System.Windows.Forms.RadioButton
		Me.picPage = New System.Windows.Forms.Panel
		Me.txtCells = New System.Windows.Forms.TextBox
		Me.txtColNum = New System.Windows.Forms.TextBox
		Me.txtRowNum = New System.Windows.Forms.TextBox
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdNext = New System.Windows.Forms.Button
		Me.cmdPrev = New System.Windows.Forms.Button
		Me.Line2 = New System.Windows.Forms.Label
		CType(Me.pic_2, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pic_2.SuspendLayout()
		Me.picHeadMark.SuspendLayout()
		CType(Me.pic_1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pic_1.SuspendLayout()
		Me.Frame2.SuspendLayout()
		CType(Me.pic_0, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pic_0.SuspendLayout()
		CType(Me.pic_3, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pic_3.SuspendLayout()
		CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.picDataType.SuspendLayout()
		CType(Me.pic_4, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pic_4.SuspendLayout()
		Me.SuspendLayout()
		'
		'pic_2
		'
		Me.pic_2.BackColor = System.Drawing.SystemColors.Control
		Me.pic_2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.pic_2.Controls.Add(Me.cboTab)
		Me.pic_2.Controls.Add(Me.picHeadMark)
		Me.pic_2.Controls.Add(Me.txtTableName)
		Me.pic_2.Controls.Add(Me.btnSelTable)
		Me.pic_2.Controls.Add(Me.optAdd)
		Me.pic_2.Controls.Add(Me.cboRTTab)
		Me.pic_2.Controls.Add(Me.optMap)
		Me.pic_2.Controls.Add(Me.optNew)
		Me.pic_2.Cursor = System.Windows.Forms.Cursors.Default
		Me.pic_2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.pic_2.Location = New System.Drawing.Point(10, 10)
		Me.pic_2.Name = "pic_2"
		Me.pic_2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.pic_2.Size = New System.Drawing.Size(553, 281)
		Me.pic_2.TabIndex = 14
		Me.pic_2.TabStop = False
		'
		'cboTab
		'
		Me.cboTab.DisplayMember = "CBO_TEXT"
		Me.cboTab.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboTab.Enabled = False
		Me.cboTab.ItemData = Nothing
		Me.cboTab.Location = New System.Drawing.Point(48, 206)
		Me.cboTab.Name = "cboTab"
		Me.cboTab.Size = New System.Drawing.Size(321, 20)
		Me.cboTab.TabIndex = 15
		Me.cboTab.ValueMember = "CBO_VALUE"
		'
		'picHeadMark
		'
		Me.picHeadMark.BackColor = System.Drawing.SystemColors.Control
		Me.picHeadMark.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.picHeadMark.Controls.Add(Me._optHeadMark_1)
		Me.picHeadMark.Controls.Add(Me._optHeadMark_0)
		Me.picHeadMark.Controls.Add(Me.Label10)
		Me.picHeadMark.Cursor = System.Windows.Forms.Cursors.Default
		Me.picHeadMark.ForeColor = System.Drawing.SystemColors.ControlText
		Me.picHeadMark.Location = New System.Drawing.Point(48, 150)
		Me.picHeadMark.Name = "picHeadMark"
		Me.picHeadMark.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.picHeadMark.Size = New System.Drawing.Size(445, 27)
		Me.picHeadMark.TabIndex = 48
		Me.picHeadMark.TabStop = True
		'
		'_optHeadMark_1
		'
		Me._optHeadMark_1.BackColor = System.Drawing.Color.Transparent
		Me._optHeadMark_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._optHeadMark_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optHeadMark_1.Location = New System.Drawing.Point(212, 0)
		Me._optHeadMark_1.Name = "_optHeadMark_1"
		Me._optHeadMark_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optHeadMark_1.Size = New System.Drawing.Size(173, 21)
		Me._optHeadMark_1.TabIndex = 51
		Me._optHeadMark_1.TabStop = True
		Me._optHeadMark_1.Tag = "2"
		Me._optHeadMark_1.Text = "SQL语句"
		Me._optHeadMark_1.UseVisualStyleBackColor = False
		'
		'_optHeadMark_0
		'
		Me._optHeadMark_0.BackColor = System.Drawing.Color.Transparent
		Me._optHeadMark_0.Checked = True
		Me._optHeadMark_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._optHeadMark_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optHeadMark_0.Location = New System.Drawing.Point(64, 0)
		Me._optHeadMark_0.Name = "_optHeadMark_0"
		Me._optHeadMark_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optHeadMark_0.Size = New System.Drawing.Size(139, 21)
		Me._optHeadMark_0.TabIndex = 49
		Me._optHeadMark_0.TabStop = True
		Me._optHeadMark_0.Tag = "0"
		Me._optHeadMark_0.Text = "固定标识"
		Me._optHeadMark_0.UseVisualStyleBackColor = False
		'
		'Label10
		'
		Me.Label10.AutoSize = True
		Me.Label10.BackColor = System.Drawing.Color.Transparent
		Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label10.Location = New System.Drawing.Point(4, 4)
		Me.Label10.Name = "Label10"
		Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label10.Size = New System.Drawing.Size(41, 12)
		Me.Label10.TabIndex = 50
		Me.Label10.Tag = "1"
		Me.Label10.Text = "标识："
		'
		'txtTableName
		'
		Me.txtTableName.ImeMode = System.Windows.Forms.ImeMode.NoControl
		Me.txtTableName.Location = New System.Drawing.Point(48, 62)
		Me.txtTableName.Name = "txtTableName"
		Me.txtTableName.Size = New System.Drawing.Size(321, 21)
		Me.txtTableName.TabIndex = 16
		'
		'btnSelTable
		'
		Me.btnSelTable.BackColor = System.Drawing.SystemColors.Control
		Me.btnSelTable.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnSelTable.Enabled = False
		Me.btnSelTable.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnSelTable.Location = New System.Drawing.Point(376, 205)
		Me.btnSelTable.Name = "btnSelTable"
		Me.btnSelTable.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnSelTable.Size = New System.Drawing.Size(50, 21)
		Me.btnSelTable.TabIndex = 56
		Me.btnSelTable.Tag = "1"
		Me.btnSelTable.Text = "选择"
		Me.btnSelTable.UseVisualStyleBackColor = True
		'
		'optAdd
		'
		Me.optAdd.BackColor = System.Drawing.Color.Transparent
		Me.optAdd.Cursor = System.Windows.Forms.Cursors.Default
		Me.optAdd.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optAdd.Location = New System.Drawing.Point(32, 102)
		Me.optAdd.Name = "optAdd"
		Me.optAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optAdd.Size = New System.Drawing.Size(337, 19)
		Me.optAdd.TabIndex = 20
		Me.optAdd.TabStop = True
		Me.optAdd.Tag = "1"
		Me.optAdd.Text = "创建对存储过程数据记录的添加"
		Me.optAdd.UseVisualStyleBackColor = False
		'
		'cboRTTab
		'
		Me.cboRTTab.DisplayMember = "CBO_TEXT"
		Me.cboRTTab.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboRTTab.ItemData = Nothing
		Me.cboRTTab.Location = New System.Drawing.Point(48, 126)
		Me.cboRTTab.Name = "cboRTTab"
		Me.cboRTTab.Size = New System.Drawing.Size(321, 20)
		Me.cboRTTab.TabIndex = 19
		Me.cboRTTab.ValueMember = "CBO_VALUE"
		'
		'optMap
		'
		Me.optMap.BackColor = System.Drawing.Color.Transparent
		Me.optMap.Cursor = System.Windows.Forms.Cursors.Default
		Me.optMap.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optMap.Location = New System.Drawing.Point(32, 182)
		Me.optMap.Name = "optMap"
		Me.optMap.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optMap.Size = New System.Drawing.Size(337, 19)
		Me.optMap.TabIndex = 18
		Me.optMap.TabStop = True
		Me.optMap.Tag = "1"
		Me.optMap.Text = "创建对已有数据表数据的覆盖"
		Me.optMap.UseVisualStyleBackColor = False
		'
		'optNew
		'
		Me.optNew.BackColor = System.Drawing.Color.Transparent
		Me.optNew.Checked = True
		Me.optNew.Cursor = System.Windows.Forms.Cursors.Default
		Me.optNew.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optNew.Location = New System.Drawing.Point(32, 38)
		Me.optNew.Name = "optNew"
		Me.optNew.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optNew.Size = New System.Drawing.Size(337, 19)
		Me.optNew.TabIndex = 17
		Me.optNew.TabStop = True
		Me.optNew.Tag = "1"
		Me.optNew.Text = "创建新的数据表"
		Me.optNew.UseVisualStyleBackColor = False
		'
		'pic_1
		'
		Me.pic_1.BackColor = System.Drawing.SystemColors.Control
		Me.pic_1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.pic_1.Controls.Add(Me._txtCells_1)
		Me.pic_1.Controls.Add(Me.Label9)
		Me.pic_1.Controls.Add(Me.Frame2)
		Me.pic_1.Cursor = System.Windows.Forms.Cursors.Default
		Me.pic_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.pic_1.Location = New System.Drawing.Point(10, 12)
		Me.pic_1.Name = "pic_1"
		Me.pic_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.pic_1.Size = New System.Drawing.Size(553, 281)
		Me.pic_1.TabIndex = 29
		Me.pic_1.TabStop = False
		'
		'_txtCells_1
		'
		Me._txtCells_1.Location = New System.Drawing.Point(128, 14)
		Me._txtCells_1.Name = "_txtCells_1"
		Me._txtCells_1.ReadOnly = True
		Me._txtCells_1.Size = New System.Drawing.Size(137, 21)
		Me._txtCells_1.TabIndex = 46
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.BackColor = System.Drawing.Color.Transparent
		Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label9.Location = New System.Drawing.Point(32, 16)
		Me.Label9.Name = "Label9"
		Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label9.Size = New System.Drawing.Size(95, 12)
		Me.Label9.TabIndex = 47
		Me.Label9.Tag = "1"
		Me.Label9.Text = "设置单元格名称"
		'
		'Frame2
		'
		Me.Frame2.BackColor = System.Drawing.SystemColors.Control
		Me.Frame2.Controls.Add(Me._txtColNum_1)
		Me.Frame2.Controls.Add(Me._txtRowNum_1)
		Me.Frame2.Controls.Add(Me._txtColNum_0)
		Me.Frame2.Controls.Add(Me._txtRowNum_0)
		Me.Frame2.Controls.Add(Me._chkToR_1)
		Me.Frame2.Controls.Add(Me._chkToD_1)
		Me.Frame2.Controls.Add(Me._chkToD_0)
		Me.Frame2.Controls.Add(Me._chkToR_0)
		Me.Frame2.Controls.Add(Me._btnStyle_0)
		Me.Frame2.Controls.Add(Me._btnStyle_1)
		Me.Frame2.Controls.Add(Me._btnStyle_2)
		Me.Frame2.Controls.Add(Me.Label8)
		Me.Frame2.Controls.Add(Me.Label7)
		Me.Frame2.Controls.Add(Me.Label5)
		Me.Frame2.Controls.Add(Me._Label2_0)
		Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame2.Location = New System.Drawing.Point(9, 40)
		Me.Frame2.Name = "Frame2"
		Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame2.Size = New System.Drawing.Size(537, 233)
		Me.Frame2.TabIndex = 30
		Me.Frame2.TabStop = False
		Me.Frame2.Tag = "1"
		Me.Frame2.Text = "单元格定位类型"
		'
		'_txtColNum_1
		'
		Me._txtColNum_1.Location = New System.Drawing.Point(324, 194)
		Me._txtColNum_1.Name = "_txtColNum_1"
		Me._txtColNum_1.Size = New System.Drawing.Size(29, 21)
		Me._txtColNum_1.TabIndex = 40
		Me._txtColNum_1.Text = "1"
		'
		'_txtRowNum_1
		'
		Me._txtRowNum_1.Location = New System.Drawing.Point(324, 170)
		Me._txtRowNum_1.Name = "_txtRowNum_1"
		Me._txtRowNum_1.Size = New System.Drawing.Size(29, 21)
		Me._txtRowNum_1.TabIndex = 38
		Me._txtRowNum_1.Text = "0"
		'
		'_txtColNum_0
		'
		Me._txtColNum_0.Location = New System.Drawing.Point(324, 112)
		Me._txtColNum_0.Name = "_txtColNum_0"
		Me._txtColNum_0.Size = New System.Drawing.Size(29, 21)
		Me._txtColNum_0.TabIndex = 36
		Me._txtColNum_0.Text = "0"
		'
		'_txtRowNum_0
		'
		Me._txtRowNum_0.Location = New System.Drawing.Point(324, 44)
		Me._txtRowNum_0.Name = "_txtRowNum_0"
		Me._txtRowNum_0.Size = New System.Drawing.Size(29, 21)
		Me._txtRowNum_0.TabIndex = 37
		Me._txtRowNum_0.Text = "0"
		'
		'_chkToR_1
		'
		Me._chkToR_1.BackColor = System.Drawing.Color.Transparent
		Me._chkToR_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._chkToR_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._chkToR_1.Location = New System.Drawing.Point(376, 197)
		Me._chkToR_1.Name = "_chkToR_1"
		Me._chkToR_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._chkToR_1.Size = New System.Drawing.Size(153, 19)
		Me._chkToR_1.TabIndex = 41
		Me._chkToR_1.Tag = "1"
		Me._chkToR_1.Text = "列数为内容自动延伸"
		Me._chkToR_1.UseVisualStyleBackColor = False
		'
		'_chkToD_1
		'
		Me._chkToD_1.BackColor = System.Drawing.Color.Transparent
		Me._chkToD_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._chkToD_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._chkToD_1.Location = New System.Drawing.Point(376, 171)
		Me._chkToD_1.Name = "_chkToD_1"
		Me._chkToD_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._chkToD_1.Size = New System.Drawing.Size(153, 19)
		Me._chkToD_1.TabIndex = 39
		Me._chkToD_1.Tag = "1"
		Me._chkToD_1.Text = "行数为内容自动延伸"
		Me._chkToD_1.UseVisualStyleBackColor = False
		'
		'_chkToD_0
		'
		Me._chkToD_0.BackColor = System.Drawing.Color.Transparent
		Me._chkToD_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._chkToD_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._chkToD_0.Location = New System.Drawing.Point(376, 45)
		Me._chkToD_0.Name = "_chkToD_0"
		Me._chkToD_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._chkToD_0.Size = New System.Drawing.Size(153, 19)
		Me._chkToD_0.TabIndex = 35
		Me._chkToD_0.Tag = "1"
		Me._chkToD_0.Text = "行数为内容自动延伸"
		Me._chkToD_0.UseVisualStyleBackColor = False
		'
		'_chkToR_0
		'
		Me._chkToR_0.BackColor = System.Drawing.Color.Transparent
		Me._chkToR_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._chkToR_0.Enabled = False
		Me._chkToR_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._chkToR_0.Location = New System.Drawing.Point(376, 113)
		Me._chkToR_0.Name = "_chkToR_0"
		Me._chkToR_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._chkToR_0.Size = New System.Drawing.Size(153, 19)
		Me._chkToR_0.TabIndex = 34
		Me._chkToR_0.Tag = "1"
		Me._chkToR_0.Text = "列数为内容自动延伸"
		Me._chkToR_0.UseVisualStyleBackColor = False
		'
		'_btnStyle_0
		'
		Me._btnStyle_0.BackColor = System.Drawing.SystemColors.Control
		Me._btnStyle_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnStyle_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnStyle_0.Image = CType(resources.GetObject("_btnStyle_0.Image"), System.Drawing.Image)
		Me._btnStyle_0.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me._btnStyle_0.Location = New System.Drawing.Point(16, 27)
		Me._btnStyle_0.Name = "_btnStyle_0"
		Me._btnStyle_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnStyle_0.Size = New System.Drawing.Size(54, 54)
		Me._btnStyle_0.TabIndex = 33
		Me._btnStyle_0.Tag = "1"
		Me._btnStyle_0.Text = "绝对定位单元格"
		Me._btnStyle_0.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me._btnStyle_0.UseVisualStyleBackColor = True
		'
		'_btnStyle_1
		'
		Me._btnStyle_1.BackColor = System.Drawing.SystemColors.Control
		Me._btnStyle_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnStyle_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnStyle_1.Image = CType(resources.GetObject("_btnStyle_1.Image"), System.Drawing.Image)
		Me._btnStyle_1.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me._btnStyle_1.Location = New System.Drawing.Point(16, 94)
		Me._btnStyle_1.Name = "_btnStyle_1"
		Me._btnStyle_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnStyle_1.Size = New System.Drawing.Size(54, 54)
		Me._btnStyle_1.TabIndex = 32
		Me._btnStyle_1.Tag = "1"
		Me._btnStyle_1.Text = "相对定位单元格"
		Me._btnStyle_1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me._btnStyle_1.UseVisualStyleBackColor = True
		'
		'_btnStyle_2
		'
		Me._btnStyle_2.BackColor = System.Drawing.SystemColors.Control
		Me._btnStyle_2.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnStyle_2.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnStyle_2.Image = CType(resources.GetObject("_btnStyle_2.Image"), System.Drawing.Image)
		Me._btnStyle_2.ImageAlign = System.Drawing.ContentAlignment.TopCenter
		Me._btnStyle_2.Location = New System.Drawing.Point(16, 160)
		Me._btnStyle_2.Name = "_btnStyle_2"
		Me._btnStyle_2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnStyle_2.Size = New System.Drawing.Size(54, 54)
		Me._btnStyle_2.TabIndex = 31
		Me._btnStyle_2.Tag = "1"
		Me._btnStyle_2.Text = "无边线相对单元格"
		Me._btnStyle_2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
		Me._btnStyle_2.UseVisualStyleBackColor = True
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.BackColor = System.Drawing.Color.Transparent
		Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label8.Location = New System.Drawing.Point(112, 115)
		Me.Label8.Name = "Label8"
		Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label8.Size = New System.Drawing.Size(83, 12)
		Me.Label8.TabIndex = 45
		Me.Label8.Tag = "1"
		Me.Label8.Text = "表格排列方式"
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.BackColor = System.Drawing.Color.Transparent
		Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label7.Location = New System.Drawing.Point(112, 47)
		Me.Label7.Name = "Label7"
		Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label7.Size = New System.Drawing.Size(83, 12)
		Me.Label7.TabIndex = 44
		Me.Label7.Tag = "1"
		Me.Label7.Text = "表格排列方式"
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.BackColor = System.Drawing.Color.Transparent
		Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label5.Location = New System.Drawing.Point(112, 173)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(83, 12)
		Me.Label5.TabIndex = 43
		Me.Label5.Tag = "1"
		Me.Label5.Text = "表格排列方式"
		'
		'_Label2_0
		'
		Me._Label2_0.AutoSize = True
		Me._Label2_0.BackColor = System.Drawing.Color.Transparent
		Me._Label2_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._Label2_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._Label2_0.Location = New System.Drawing.Point(112, 197)
		Me._Label2_0.Name = "_Label2_0"
		Me._Label2_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._Label2_0.Size = New System.Drawing.Size(83, 12)
		Me._Label2_0.TabIndex = 42
		Me._Label2_0.Tag = "1"
		Me._Label2_0.Text = "表格排列方式"
		'
		'pic_0
		'
		Me.pic_0.BackColor = System.Drawing.SystemColors.Control
		Me.pic_0.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.pic_0.Controls.Add(Me.Label4)
		Me.pic_0.Controls.Add(Me._txtCells_0)
		Me.pic_0.Controls.Add(Me._btnName_4)
		Me.pic_0.Controls.Add(Me._btnName_2)
		Me.pic_0.Controls.Add(Me._btnName_0)
		Me.pic_0.Controls.Add(Me._btnName_3)
		Me.pic_0.Controls.Add(Me._btnName_1)
		Me.pic_0.Controls.Add(Me.Label3)
		Me.pic_0.Cursor = System.Windows.Forms.Cursors.Default
		Me.pic_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me.pic_0.Location = New System.Drawing.Point(10, 10)
		Me.pic_0.Name = "pic_0"
		Me.pic_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.pic_0.Size = New System.Drawing.Size(553, 281)
		Me.pic_0.TabIndex = 5
		Me.pic_0.TabStop = False
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.BackColor = System.Drawing.Color.Transparent
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label4.Location = New System.Drawing.Point(32, 40)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(77, 12)
		Me.Label4.TabIndex = 12
		Me.Label4.Tag = "1"
		Me.Label4.Text = "设置单元格："
		'
		'_txtCells_0
		'
		Me._txtCells_0.Location = New System.Drawing.Point(144, 37)
		Me._txtCells_0.Name = "_txtCells_0"
		Me._txtCells_0.ReadOnly = True
		Me._txtCells_0.Size = New System.Drawing.Size(257, 21)
		Me._txtCells_0.TabIndex = 8
		'
		'_btnName_4
		'
		Me._btnName_4.BackColor = System.Drawing.SystemColors.Control
		Me._btnName_4.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnName_4.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnName_4.Location = New System.Drawing.Point(304, 184)
		Me._btnName_4.Name = "_btnName_4"
		Me._btnName_4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnName_4.Size = New System.Drawing.Size(49, 49)
		Me._btnName_4.TabIndex = 7
		Me._btnName_4.Tag = "-"
		Me._btnName_4.Text = "未定位"
		Me._btnName_4.UseVisualStyleBackColor = True
		'
		'_btnName_2
		'
		Me._btnName_2.BackColor = System.Drawing.SystemColors.ActiveBorder
		Me._btnName_2.CausesValidation = False
		Me._btnName_2.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnName_2.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnName_2.Location = New System.Drawing.Point(352, 136)
		Me._btnName_2.Name = "_btnName_2"
		Me._btnName_2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnName_2.Size = New System.Drawing.Size(49, 49)
		Me._btnName_2.TabIndex = 6
		Me._btnName_2.Tag = "S"
		Me._btnName_2.Text = "单元格"
		Me._btnName_2.UseVisualStyleBackColor = True
		'
		'_btnName_0
		'
		Me._btnName_0.BackColor = System.Drawing.SystemColors.Control
		Me._btnName_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnName_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnName_0.Location = New System.Drawing.Point(304, 136)
		Me._btnName_0.Name = "_btnName_0"
		Me._btnName_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnName_0.Size = New System.Drawing.Size(49, 49)
		Me._btnName_0.TabIndex = 9
		Me._btnName_0.Tag = "<"
		Me._btnName_0.Text = "向左涵盖"
		Me._btnName_0.UseVisualStyleBackColor = True
		'
		'_btnName_3
		'
		Me._btnName_3.BackColor = System.Drawing.SystemColors.Control
		Me._btnName_3.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnName_3.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnName_3.Location = New System.Drawing.Point(304, 88)
		Me._btnName_3.Name = "_btnName_3"
		Me._btnName_3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnName_3.Size = New System.Drawing.Size(49, 49)
		Me._btnName_3.TabIndex = 11
		Me._btnName_3.Tag = "^"
		Me._btnName_3.Text = "向上涵盖"
		Me._btnName_3.UseVisualStyleBackColor = True
		'
		'_btnName_1
		'
		Me._btnName_1.BackColor = System.Drawing.SystemColors.Control
		Me._btnName_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._btnName_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._btnName_1.Location = New System.Drawing.Point(256, 136)
		Me._btnName_1.Name = "_btnName_1"
		Me._btnName_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._btnName_1.Size = New System.Drawing.Size(49, 49)
		Me._btnName_1.TabIndex = 10
		Me._btnName_1.Tag = ">"
		Me._btnName_1.Text = "向右涵盖"
		Me._btnName_1.UseVisualStyleBackColor = True
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.Color.Transparent
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(32, 88)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(185, 57)
		Me.Label3.TabIndex = 13
		Me.Label3.Tag = "1"
		Me.Label3.Text = "可用于设置单元格在横向或纵向表格中的类型为：涵盖单元格或被涵盖单元格。"
		'
		'pic_3
		'
		Me.pic_3.BackColor = System.Drawing.SystemColors.Control
		Me.pic_3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.pic_3.Controls.Add(Me.grd)
		Me.pic_3.Controls.Add(Me.picDataType)
		Me.pic_3.Controls.Add(Me.Label1)
		Me.pic_3.Controls.Add(Me.btnDown)
		Me.pic_3.Controls.Add(Me.btnUp)
		Me.pic_3.Controls.Add(Me.cmdDelete)
		Me.pic_3.Cursor = System.Windows.Forms.Cursors.Default
		Me.pic_3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.pic_3.Location = New System.Drawing.Point(12, 10)
		Me.pic_3.Name = "pic_3"
		Me.pic_3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.pic_3.Size = New System.Drawing.Size(553, 281)
		Me.pic_3.TabIndex = 21
		Me.pic_3.TabStop = False
		'
		'grd
		'
		Me.grd.AllowUserToAddRows = False
		Me.grd.AllowUserToDeleteRows = False
		DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
		Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
		Me.grd.AutoSort = True
		Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
		Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.grd.ChkMultiSelect = False
		Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
		DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
		DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
		DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
		Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
		Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
		Me.grd.ImageValue = Nothing
		Me.grd.ImeMode = System.Windows.Forms.ImeMode.NoControl
		Me.grd.Location = New System.Drawing.Point(0, 28)
		Me.grd.MultiSelect = False
		Me.grd.MultiSelectChecked = False
		Me.grd.Name = "grd"
		DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
		DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
		Me.grd.RowHeadersWidth = 30
		DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
		Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle4
		Me.grd.RowTemplate.Height = 23
		Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
		Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
		Me.grd.Size = New System.Drawing.Size(481, 249)
		Me.grd.TabIndex = 23
		Me.grd.Value = Nothing
		Me.grd.ValueIsIcon = False
		'
		'picDataType
		'
		Me.picDataType.BackColor = System.Drawing.SystemColors.Control
		Me.picDataType.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.picDataType.Controls.Add(Me.cmdSetDataType)
		Me.picDataType.Controls.Add(Me.cboDataType)
		Me.picDataType.Controls.Add(Me.Label11)
		Me.picDataType.Cursor = System.Windows.Forms.Cursors.Default
		Me.picDataType.ForeColor = System.Drawing.SystemColors.ControlText
		Me.picDataType.Location = New System.Drawing.Point(84, 0)
		Me.picDataType.Name = "picDataType"
		Me.picDataType.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.picDataType.Size = New System.Drawing.Size(397, 27)
		Me.picDataType.TabIndex = 52
		Me.picDataType.TabStop = True
		'
		'cmdSetDataType
		'
		Me.cmdSetDataType.BackColor = System.Drawing.SystemColors.Control
		Me.cmdSetDataType.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdSetDataType.Enabled = False
		Me.cmdSetDataType.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdSetDataType.Location = New System.Drawing.Point(292, 1)
		Me.cmdSetDataType.Name = "cmdSetDataType"
		Me.cmdSetDataType.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdSetDataType.Size = New System.Drawing.Size(101, 23)
		Me.cmdSetDataType.TabIndex = 55
		Me.cmdSetDataType.Tag = "1"
		Me.cmdSetDataType.Text = "应用到选中行"
		Me.cmdSetDataType.UseVisualStyleBackColor = True
		'
		'cboDataType
		'
		Me.cboDataType.DisplayMember = "CBO_TEXT"
		Me.cboDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cboDataType.ItemData = Nothing
		Me.cboDataType.Location = New System.Drawing.Point(110, 2)
		Me.cboDataType.Name = "cboDataType"
		Me.cboDataType.Size = New System.Drawing.Size(179, 20)
		Me.cboDataType.TabIndex = 54
		Me.cboDataType.ValueMember = "CBO_VALUE"
		'
		'Label11
		'
		Me.Label11.AutoSize = True
		Me.Label11.BackColor = System.Drawing.Color.Transparent
		Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label11.Location = New System.Drawing.Point(28, 6)
		Me.Label11.Name = "Label11"
		Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label11.Size = New System.Drawing.Size(65, 12)
		Me.Label11.TabIndex = 53
		Me.Label11.Tag = "1"
		Me.Label11.Text = "数据类型："
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.BackColor = System.Drawing.Color.Transparent
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(4, 8)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(65, 12)
		Me.Label1.TabIndex = 22
		Me.Label1.Tag = "1"
		Me.Label1.Text = "字段属性："
		'
		'btnDown
		'
		Me.btnDown.Location = New System.Drawing.Point(487, 101)
		Me.btnDown.Name = "btnDown"
		Me.btnDown.Size = New System.Drawing.Size(61, 23)
		Me.btnDown.TabIndex = 35
		Me.btnDown.Tag = "1"
		Me.btnDown.Text = "向下"
		Me.btnDown.UseVisualStyleBackColor = True
		'
		'btnUp
		'
		Me.btnUp.Location = New System.Drawing.Point(487, 71)
		Me.btnUp.Name = "btnUp"
		Me.btnUp.Size = New System.Drawing.Size(61, 23)
		Me.btnUp.TabIndex = 34
		Me.btnUp.Tag = "1"
		Me.btnUp.Text = "向上"
		Me.btnUp.UseVisualStyleBackColor = True
		'
		'cmdDelete
		'
		Me.cmdDelete.BackColor = System.Drawing.SystemColors.Control
		Me.cmdDelete.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdDelete.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdDelete.Location = New System.Drawing.Point(486, 40)
		Me.cmdDelete.Name = "cmdDelete"
		Me.cmdDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdDelete.Size = New System.Drawing.Size(61, 25)
		Me.cmdDelete.TabIndex = 28
		Me.cmdDelete.Tag = "1"
		Me.cmdDelete.Text = "删除"
		Me.cmdDelete.UseVisualStyleBackColor = True
		'
		'pic_4
		'
		Me.pic_4.BackColor = System.Drawing.SystemColors.Control
		Me.pic_4.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.pic_4.Controls.Add(Me.Label6)
		Me.pic_4.Controls.Add(Me._optCreate_0)
		Me.pic_4.Controls.Add(Me._optCreate_1)
		Me.pic_4.Cursor = System.Windows.Forms.Cursors.Default
		Me.pic_4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.pic_4.Location = New System.Drawing.Point(10, 10)
		Me.pic_4.Name = "pic_4"
		Me.pic_4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.pic_4.Size = New System.Drawing.Size(553, 281)
		Me.pic_4.TabIndex = 24
		Me.pic_4.TabStop = False
		Me.pic_4.Visible = False
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.BackColor = System.Drawing.Color.Transparent
		Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label6.Location = New System.Drawing.Point(16, 24)
		Me.Label6.Name = "Label6"
		Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label6.Size = New System.Drawing.Size(377, 12)
		Me.Label6.TabIndex = 27
		Me.Label6.Tag = "1"
		Me.Label6.Text = "重复红色框的行（上下两行为一组）可作为一组数据多次重复添加到数据库中。"
		'
		'_optCreate_0
		'
		Me._optCreate_0.BackColor = System.Drawing.Color.Transparent
		Me._optCreate_0.Checked = True
		Me._optCreate_0.Cursor = System.Windows.Forms.Cursors.Default
		Me._optCreate_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optCreate_0.Location = New System.Drawing.Point(48, 64)
		Me._optCreate_0.Name = "_optCreate_0"
		Me._optCreate_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optCreate_0.Size = New System.Drawing.Size(209, 19)
		Me._optCreate_0.TabIndex = 26
		Me._optCreate_0.TabStop = True
		Me._optCreate_0.Tag = "1"
		Me._optCreate_0.Text = "创建单份记录，可不再添加新记录"
		Me._optCreate_0.UseVisualStyleBackColor = False
		'
		'_optCreate_1
		'
		Me._optCreate_1.BackColor = System.Drawing.Color.Transparent
		Me._optCreate_1.Cursor = System.Windows.Forms.Cursors.Default
		Me._optCreate_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me._optCreate_1.Location = New System.Drawing.Point(48, 92)
		Me._optCreate_1.Name = "_optCreate_1"
		Me._optCreate_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._optCreate_1.Size = New System.Drawing.Size(490, 58)
		Me._optCreate_1.TabIndex = 25
		Me._optCreate_1.TabStop = True
		Me._optCreate_1.Tag = "1"
		Me._optCreate_1.Text = "创建多份记录，可在数据中上下增加相同的行，此为第一行（此行数据将作为记录一），" & _
			"下面设置增加新记录时信息。"
		Me._optCreate_1.UseVisualStyleBackColor = False
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(0, 0)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(100, 23)
		Me.Label2.TabIndex = 0
		'
		'btnName
		'
		Me.btnName.Location = New System.Drawing.Point(0, 0)
		Me.btnName.Name = "btnName"
		Me.btnName.Size = New System.Drawing.Size(75, 23)
		Me.btnName.TabIndex = 0
		'
		'btnStyle
		'
		Me.btnStyle.Location = New System.Drawing.Point(0, 0)
		Me.btnStyle.Name = "btnStyle"
		Me.btnStyle.Size = New System.Drawing.Size(75, 23)
		Me.btnStyle.TabIndex = 0
		'
		'chkToD
		'
		Me.chkToD.Location = New System.Drawing.Point(0, 0)
		Me.chkToD.Name = "chkToD"
		Me.chkToD.Size = New System.Drawing.Size(104, 24)
		Me.chkToD.TabIndex = 0
		'
		'chkToR
		'
		Me.chkToR.Location = New System.Drawing.Point(0, 0)
		Me.chkToR.Name = "chkToR"
		Me.chkToR.Size = New System.Drawing.Size(104, 24)
		Me.chkToR.TabIndex = 0
		'
		'optCreate
		'
		Me.optCreate.Location = New System.Drawing.Point(0, 0)
		Me.optCreate.Name = "optCreate"
		Me.optCreate.Size = New System.Drawing.Size(104, 24)
		Me.optCreate.TabIndex = 0
		'
		'optHeadMark
		'
		Me.optHeadMark.Location = New System.Drawing.Point(0, 0)
		Me.optHeadMark.Name = "optHeadMark"
		Me.optHeadMark.Size = New System.Drawing.Size(104, 24)
		Me.optHeadMark.TabIndex = 0
		'
		'picPage
		'
		Me.picPage.Location = New System.Drawing.Point(0, 0)
		Me.picPage.Name = "picPage"
		Me.picPage.Size = New System.Drawing.Size(200, 100)
		Me.picPage.TabIndex = 0
		'
		'txtCells
		'
		Me.txtCells.Location = New System.Drawing.Point(0, 0)
		Me.txtCells.Name = "txtCells"
		Me.txtCells.Size = New System.Drawing.Size(100, 21)
		Me.txtCells.TabIndex = 0
		'
		'txtColNum
		'
		Me.txtColNum.Location = New System.Drawing.Point(0, 0)
		Me.txtColNum.Name = "txtColNum"
		Me.txtColNum.Size = New System.Drawing.Size(100, 21)
		Me.txtColNum.TabIndex = 0
		'
		'txtRowNum
		'
		Me.txtRowNum.Location = New System.Drawing.Point(0, 0)
		Me.txtRowNum.Name = "txtRowNum"
		Me.txtRowNum.Size = New System.Drawing.Size(100, 21)
		Me.txtRowNum.TabIndex = 0
		'
		'cmdCancel
		'
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(485, 317)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(80, 25)
		Me.cmdCancel.TabIndex = 32
		Me.cmdCancel.Tag = "1"
		Me.cmdCancel.Text = "取消"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdNext
		'
		Me.cmdNext.BackColor = System.Drawing.SystemColors.Control
		Me.cmdNext.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdNext.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdNext.Location = New System.Drawing.Point(399, 317)
		Me.cmdNext.Name = "cmdNext"
		Me.cmdNext.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdNext.Size = New System.Drawing.Size(80, 25)
		Me.cmdNext.TabIndex = 31
		Me.cmdNext.Tag = "1"
		Me.cmdNext.Text = "下一步"
		Me.cmdNext.UseVisualStyleBackColor = True
		'
		'cmdPrev
		'
		Me.cmdPrev.BackColor = System.Drawing.SystemColors.Control
		Me.cmdPrev.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdPrev.Enabled = False
		Me.cmdPrev.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdPrev.Location = New System.Drawing.Point(317, 317)
		Me.cmdPrev.Name = "cmdPrev"
		Me.cmdPrev.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdPrev.Size = New System.Drawing.Size(80, 25)
		Me.cmdPrev.TabIndex = 30
		Me.cmdPrev.Tag = "1"
		Me.cmdPrev.Text = "上一步"
		Me.cmdPrev.UseVisualStyleBackColor = True
		'
		'Line2
		'
		Me.Line2.BackColor = System.Drawing.SystemColors.Window
		Me.Line2.Location = New System.Drawing.Point(8, 304)
		Me.Line2.Name = "Line2"
		Me.Line2.Size = New System.Drawing.Size(563, 1)
		Me.Line2.TabIndex = 33
		'
		'frmDgn_Table_1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(580, 353)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdNext)
		Me.Controls.Add(Me.cmdPrev)
		Me.Controls.Add(Me.Line2)
		Me.Controls.Add(Me.pic_0)
		Me.Controls.Add(Me.pic_1)
		Me.Controls.Add(Me.pic_2)
		Me.Controls.Add(Me.pic_3)
		Me.Controls.Add(Me.pic_4)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.KeyPreview = False
		Me.Location = New System.Drawing.Point(3, 22)
		Me.Name = "frmDgn_Table_1"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Tag = "1"
		Me.Text = "插入对话框 Dialog"
		CType(Me.pic_2, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pic_2.ResumeLayout(False)
		Me.pic_2.PerformLayout()
		Me.picHeadMark.ResumeLayout(False)
		Me.picHeadMark.PerformLayout()
		CType(Me.pic_1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pic_1.ResumeLayout(False)
		Me.pic_1.PerformLayout()
		Me.Frame2.ResumeLayout(False)
		Me.Frame2.PerformLayout()
		CType(Me.pic_0, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pic_0.ResumeLayout(False)
		Me.pic_0.PerformLayout()
		CType(Me.pic_3, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pic_3.ResumeLayout(False)
		Me.pic_3.PerformLayout()
		CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
		Me.picDataType.ResumeLayout(False)
		Me.picDataType.PerformLayout()
		CType(Me.pic_4, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pic_4.ResumeLayout(False)
		Me.pic_4.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region 
End Class
