Partial Class frmDgn_Tables
    Inherits BaseDialogForm
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_Tables))
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.StatusBar1 = New System.Windows.Forms.StatusStrip
        Me._StatusBar1_Panel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me._StatusBar1_Panel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me._StatusBar1_Panel3 = New System.Windows.Forms.ToolStripStatusLabel
        Me.tb = New System.Windows.Forms.ToolStrip
        Me.back = New System.Windows.Forms.ToolStripButton
        Me._tb_Button3 = New System.Windows.Forms.ToolStripSeparator
        Me.flds = New System.Windows.Forms.ToolStripButton
        Me._tb_Button5 = New System.Windows.Forms.ToolStripSeparator
        Me.prop = New System.Windows.Forms.ToolStripButton
        Me._tb_Button7 = New System.Windows.Forms.ToolStripSeparator
        Me.link = New System.Windows.Forms.ToolStripButton
        Me._tb_Button9 = New System.Windows.Forms.ToolStripSeparator
        Me.up = New System.Windows.Forms.ToolStripButton
        Me._tb_Button11 = New System.Windows.Forms.ToolStripSeparator
        Me.down = New System.Windows.Forms.ToolStripButton
        Me._tb_Button13 = New System.Windows.Forms.ToolStripSeparator
        Me.refInfo = New System.Windows.Forms.ToolStripButton
        Me._tb_Button15 = New System.Windows.Forms.ToolStripSeparator
        Me.delete = New System.Windows.Forms.ToolStripButton
        Me._tb_Button17 = New System.Windows.Forms.ToolStripSeparator
        Me.create = New System.Windows.Forms.ToolStripButton
        Me.unCreate = New System.Windows.Forms.ToolStripButton
        Me._tb_Button19 = New System.Windows.Forms.ToolStripSeparator
        Me.save = New System.Windows.Forms.ToolStripButton
        Me.tabs = New System.Windows.Forms.TabControl
        Me._tabs_TabPage0 = New System.Windows.Forms.TabPage
        Me._fraTab_0 = New System.Windows.Forms.Panel
        Me.frmRequired = New System.Windows.Forms.GroupBox
        Me.chkRequired = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtTableName = New System.Windows.Forms.TextBox
        Me.chkCreated = New System.Windows.Forms.CheckBox
        Me.Frame3 = New System.Windows.Forms.GroupBox
        Me.cboSheetName = New Ocx11.MyCbo
        Me.cboStyle = New Ocx11.MyCbo
        Me.chkExtDown = New System.Windows.Forms.CheckBox
        Me.chkExtRight = New System.Windows.Forms.CheckBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Frame2 = New System.Windows.Forms.GroupBox
        Me.optHidden = New System.Windows.Forms.RadioButton
        Me.optVisible = New System.Windows.Forms.RadioButton
        Me.txtAlias = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me._tabs_TabPage1 = New System.Windows.Forms.TabPage
        Me.chkMultiSelect = New System.Windows.Forms.CheckBox
        Me.SearchBoxFlds = New Ocx11.SearchBoxControl
        Me.lblTabName = New System.Windows.Forms.Label
        Me.grdFld = New Ocx11.MyGrid
        Me._tabs_TabPage2 = New System.Windows.Forms.TabPage
        Me.SearchBoxTables = New Ocx11.SearchBoxControl
        Me.Label21 = New System.Windows.Forms.Label
        Me.grdTable = New Ocx11.MyGrid
        Me._tabs_TabPage3 = New System.Windows.Forms.TabPage
        Me._fraTab_3 = New System.Windows.Forms.Panel
        Me.btnDown = New System.Windows.Forms.Button
        Me.btnUp = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.grdGrp = New Ocx11.MyGrid
        Me.Line2 = New System.Windows.Forms.Label
        Me._Image1_1 = New System.Windows.Forms.PictureBox
        Me._Label8_1 = New System.Windows.Forms.Label
        Me._tabs_TabPage4 = New System.Windows.Forms.TabPage
        Me._fraTab_4 = New System.Windows.Forms.Panel
        Me._cboOrdNo_1 = New Ocx11.MyCbo
        Me._cboOrdType_1 = New Ocx11.MyCbo
        Me._cboOrdNo_2 = New Ocx11.MyCbo
        Me._cboOrdType_2 = New Ocx11.MyCbo
        Me._cboOrdNo_3 = New Ocx11.MyCbo
        Me._cboOrdType_3 = New Ocx11.MyCbo
        Me.Line1 = New System.Windows.Forms.Label
        Me._Label7_0 = New System.Windows.Forms.Label
        Me._Label7_1 = New System.Windows.Forms.Label
        Me._Label7_2 = New System.Windows.Forms.Label
        Me._Image1_0 = New System.Windows.Forms.PictureBox
        Me._Label8_0 = New System.Windows.Forms.Label
        Me.tv = New Ocx11.MyTree
        Me.mnuTreeMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTreePop0 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop1 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop2 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop3 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop4 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop5 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop6 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop7 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop8 = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreePop9 = New System.Windows.Forms.ToolStripMenuItem
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.cboGrpNo = New Ocx11.MyCbo
        Me.cboGrpOrdType = New Ocx11.MyCbo
        Me.cboOrdNo = New Ocx11.MyCbo
        Me.cboOrdType = New Ocx11.MyCbo
        Me.fraTab = New System.Windows.Forms.Panel
        Me.mnuTreePop = New System.Windows.Forms.ToolStripMenuItem
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTreeAction = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_0 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_1 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_2 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_3 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_4 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_5 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_6 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_7 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_8 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuTreePop_9 = New System.Windows.Forms.ToolStripMenuItem
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.StatusBar1.SuspendLayout()
        Me.tb.SuspendLayout()
        Me.tabs.SuspendLayout()
        Me._tabs_TabPage0.SuspendLayout()
        Me._fraTab_0.SuspendLayout()
        Me.frmRequired.SuspendLayout()
        Me.Frame3.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me._tabs_TabPage1.SuspendLayout()
        CType(Me.grdFld, System.ComponentModel.ISupportInitialize).BeginInit()
        Me._tabs_TabPage2.SuspendLayout()
        CType(Me.grdTable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me._tabs_TabPage3.SuspendLayout()
        Me._fraTab_3.SuspendLayout()
        CType(Me.grdGrp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._Image1_1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me._tabs_TabPage4.SuspendLayout()
        Me._fraTab_4.SuspendLayout()
        CType(Me._Image1_0, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuTreeMenu.SuspendLayout()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainMenu1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatusBar1
        '
        Me.StatusBar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._StatusBar1_Panel1, Me._StatusBar1_Panel2, Me._StatusBar1_Panel3})
        Me.StatusBar1.Location = New System.Drawing.Point(0, 557)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Size = New System.Drawing.Size(915, 22)
        Me.StatusBar1.TabIndex = 6
        '
        '_StatusBar1_Panel1
        '
        Me._StatusBar1_Panel1.AutoSize = False
        Me._StatusBar1_Panel1.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me._StatusBar1_Panel1.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me._StatusBar1_Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me._StatusBar1_Panel1.Name = "_StatusBar1_Panel1"
        Me._StatusBar1_Panel1.Size = New System.Drawing.Size(96, 22)
        Me._StatusBar1_Panel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_StatusBar1_Panel2
        '
        Me._StatusBar1_Panel2.AutoSize = False
        Me._StatusBar1_Panel2.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me._StatusBar1_Panel2.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me._StatusBar1_Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me._StatusBar1_Panel2.Name = "_StatusBar1_Panel2"
        Me._StatusBar1_Panel2.Size = New System.Drawing.Size(804, 22)
        Me._StatusBar1_Panel2.Spring = True
        Me._StatusBar1_Panel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_StatusBar1_Panel3
        '
        Me._StatusBar1_Panel3.AutoSize = False
        Me._StatusBar1_Panel3.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me._StatusBar1_Panel3.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenOuter
        Me._StatusBar1_Panel3.Margin = New System.Windows.Forms.Padding(0)
        Me._StatusBar1_Panel3.Name = "_StatusBar1_Panel3"
        Me._StatusBar1_Panel3.Size = New System.Drawing.Size(96, 22)
        Me._StatusBar1_Panel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb
        '
        Me.tb.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.back, Me._tb_Button3, Me.flds, Me._tb_Button5, Me.prop, Me._tb_Button7, Me.link, Me._tb_Button9, Me.up, Me._tb_Button11, Me.down, Me._tb_Button13, Me.refInfo, Me._tb_Button15, Me.delete, Me._tb_Button17, Me.create, Me.unCreate, Me._tb_Button19, Me.save})
        Me.tb.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tb.Location = New System.Drawing.Point(0, 0)
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(750, 25)
        Me.tb.TabIndex = 7
        '
        'back
        '
        Me.back.Image = CType(resources.GetObject("back.Image"), System.Drawing.Image)
        Me.back.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.back.Name = "back"
        Me.back.Size = New System.Drawing.Size(52, 22)
        Me.back.Tag = "Back"
        Me.back.Text = "返回"
        Me.back.Visible = False
        '
        '_tb_Button3
        '
        Me._tb_Button3.AutoSize = False
        Me._tb_Button3.Name = "_tb_Button3"
        Me._tb_Button3.Size = New System.Drawing.Size(10, 24)
        Me._tb_Button3.Visible = False
        '
        'flds
        '
        Me.flds.Image = CType(resources.GetObject("flds.Image"), System.Drawing.Image)
        Me.flds.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.flds.Name = "flds"
        Me.flds.Size = New System.Drawing.Size(52, 22)
        Me.flds.Tag = "Flds"
        Me.flds.Text = "字段"
        '
        '_tb_Button5
        '
        Me._tb_Button5.AutoSize = False
        Me._tb_Button5.Name = "_tb_Button5"
        Me._tb_Button5.Size = New System.Drawing.Size(10, 24)
        '
        'prop
        '
        Me.prop.Image = CType(resources.GetObject("prop.Image"), System.Drawing.Image)
        Me.prop.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.prop.Name = "prop"
        Me.prop.Size = New System.Drawing.Size(52, 22)
        Me.prop.Tag = "Prop"
        Me.prop.Text = "属性"
        '
        '_tb_Button7
        '
        Me._tb_Button7.AutoSize = False
        Me._tb_Button7.Name = "_tb_Button7"
        Me._tb_Button7.Size = New System.Drawing.Size(10, 24)
        '
        'link
        '
        Me.link.Image = CType(resources.GetObject("link.Image"), System.Drawing.Image)
        Me.link.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.link.Name = "link"
        Me.link.Size = New System.Drawing.Size(52, 22)
        Me.link.Tag = "Link"
        Me.link.Text = "关联"
        '
        '_tb_Button9
        '
        Me._tb_Button9.AutoSize = False
        Me._tb_Button9.Name = "_tb_Button9"
        Me._tb_Button9.Size = New System.Drawing.Size(10, 24)
        '
        'up
        '
        Me.up.Image = CType(resources.GetObject("up.Image"), System.Drawing.Image)
        Me.up.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.up.Name = "up"
        Me.up.Size = New System.Drawing.Size(52, 22)
        Me.up.Tag = "Up"
        Me.up.Text = "上移"
        '
        '_tb_Button11
        '
        Me._tb_Button11.AutoSize = False
        Me._tb_Button11.Name = "_tb_Button11"
        Me._tb_Button11.Size = New System.Drawing.Size(10, 24)
        '
        'down
        '
        Me.down.Image = CType(resources.GetObject("down.Image"), System.Drawing.Image)
        Me.down.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.down.Name = "down"
        Me.down.Size = New System.Drawing.Size(52, 22)
        Me.down.Tag = "Down"
        Me.down.Text = "下移"
        '
        '_tb_Button13
        '
        Me._tb_Button13.AutoSize = False
        Me._tb_Button13.Name = "_tb_Button13"
        Me._tb_Button13.Size = New System.Drawing.Size(10, 24)
        '
        'refInfo
        '
        Me.refInfo.Image = CType(resources.GetObject("refInfo.Image"), System.Drawing.Image)
        Me.refInfo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.refInfo.Name = "refInfo"
        Me.refInfo.Size = New System.Drawing.Size(52, 22)
        Me.refInfo.Tag = "RefInfo"
        Me.refInfo.Text = "引用"
        '
        '_tb_Button15
        '
        Me._tb_Button15.AutoSize = False
        Me._tb_Button15.Name = "_tb_Button15"
        Me._tb_Button15.Size = New System.Drawing.Size(10, 24)
        '
        'delete
        '
        Me.delete.Image = CType(resources.GetObject("delete.Image"), System.Drawing.Image)
        Me.delete.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.delete.Name = "delete"
        Me.delete.Size = New System.Drawing.Size(52, 22)
        Me.delete.Tag = "Delete"
        Me.delete.Text = "删除"
        '
        '_tb_Button17
        '
        Me._tb_Button17.AutoSize = False
        Me._tb_Button17.Name = "_tb_Button17"
        Me._tb_Button17.Size = New System.Drawing.Size(10, 24)
        '
        'create
        '
        Me.create.Image = CType(resources.GetObject("create.Image"), System.Drawing.Image)
        Me.create.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.create.Name = "create"
        Me.create.Size = New System.Drawing.Size(52, 22)
        Me.create.Tag = "Create"
        Me.create.Text = "物化"
        '
        'unCreate
        '
        Me.unCreate.Image = CType(resources.GetObject("unCreate.Image"), System.Drawing.Image)
        Me.unCreate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.unCreate.Name = "unCreate"
        Me.unCreate.Size = New System.Drawing.Size(76, 22)
        Me.unCreate.Tag = "UnCreate"
        Me.unCreate.Text = "撤消物化"
        '
        '_tb_Button19
        '
        Me._tb_Button19.AutoSize = False
        Me._tb_Button19.Name = "_tb_Button19"
        Me._tb_Button19.Size = New System.Drawing.Size(10, 24)
        '
        'save
        '
        Me.save.Image = CType(resources.GetObject("save.Image"), System.Drawing.Image)
        Me.save.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.save.Name = "save"
        Me.save.Size = New System.Drawing.Size(52, 22)
        Me.save.Tag = "Save"
        Me.save.Text = "保存"
        '
        'tabs
        '
        Me.tabs.Alignment = System.Windows.Forms.TabAlignment.Right
        Me.tabs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabs.Controls.Add(Me._tabs_TabPage0)
        Me.tabs.Controls.Add(Me._tabs_TabPage1)
        Me.tabs.Controls.Add(Me._tabs_TabPage2)
        Me.tabs.Controls.Add(Me._tabs_TabPage3)
        Me.tabs.Controls.Add(Me._tabs_TabPage4)
        Me.tabs.ItemSize = New System.Drawing.Size(42, 18)
        Me.tabs.Location = New System.Drawing.Point(0, 26)
        Me.tabs.Multiline = True
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(775, 531)
        Me.tabs.TabIndex = 3
        '
        '_tabs_TabPage0
        '
        Me._tabs_TabPage0.Controls.Add(Me._fraTab_0)
        Me._tabs_TabPage0.Location = New System.Drawing.Point(4, 4)
        Me._tabs_TabPage0.Name = "_tabs_TabPage0"
        Me._tabs_TabPage0.Size = New System.Drawing.Size(749, 523)
        Me._tabs_TabPage0.TabIndex = 0
        Me._tabs_TabPage0.Tag = "TabProps"
        Me._tabs_TabPage0.Text = "属性"
        Me._tabs_TabPage0.UseVisualStyleBackColor = True
        '
        '_fraTab_0
        '
        Me._fraTab_0.BackColor = System.Drawing.SystemColors.Control
        Me._fraTab_0.Controls.Add(Me.frmRequired)
        Me._fraTab_0.Controls.Add(Me.txtTableName)
        Me._fraTab_0.Controls.Add(Me.chkCreated)
        Me._fraTab_0.Controls.Add(Me.Frame3)
        Me._fraTab_0.Controls.Add(Me.Frame2)
        Me._fraTab_0.Controls.Add(Me.Label1)
        Me._fraTab_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._fraTab_0.Dock = System.Windows.Forms.DockStyle.Fill
        Me._fraTab_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._fraTab_0.Location = New System.Drawing.Point(0, 0)
        Me._fraTab_0.Name = "_fraTab_0"
        Me._fraTab_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._fraTab_0.Size = New System.Drawing.Size(749, 523)
        Me._fraTab_0.TabIndex = 36
        '
        'frmRequired
        '
        Me.frmRequired.Controls.Add(Me.chkRequired)
        Me.frmRequired.Controls.Add(Me.Label5)
        Me.frmRequired.Location = New System.Drawing.Point(28, 370)
        Me.frmRequired.Name = "frmRequired"
        Me.frmRequired.Size = New System.Drawing.Size(448, 98)
        Me.frmRequired.TabIndex = 51
        Me.frmRequired.TabStop = False
        Me.frmRequired.Tag = "Required"
        Me.frmRequired.Text = "是否强制复写通过标志"
        '
        'chkRequired
        '
        Me.chkRequired.AutoSize = True
        Me.chkRequired.Location = New System.Drawing.Point(26, 31)
        Me.chkRequired.Name = "chkRequired"
        Me.chkRequired.Size = New System.Drawing.Size(48, 16)
        Me.chkRequired.TabIndex = 1
        Me.chkRequired.Tag = "Required"
        Me.chkRequired.Text = "强制"
        Me.chkRequired.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(24, 59)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(221, 12)
        Me.Label5.TabIndex = 0
        Me.Label5.Tag = "RequiredInfo"
        Me.Label5.Text = "当数据不通过规则时，强制复写通过标志"
        '
        'txtTableName
        '
        Me.txtTableName.Location = New System.Drawing.Point(177, 44)
        Me.txtTableName.Name = "txtTableName"
        Me.txtTableName.Size = New System.Drawing.Size(181, 21)
        Me.txtTableName.TabIndex = 50
        '
        'chkCreated
        '
        Me.chkCreated.BackColor = System.Drawing.SystemColors.Control
        Me.chkCreated.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkCreated.Enabled = False
        Me.chkCreated.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkCreated.Location = New System.Drawing.Point(364, 46)
        Me.chkCreated.Name = "chkCreated"
        Me.chkCreated.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkCreated.Size = New System.Drawing.Size(112, 21)
        Me.chkCreated.TabIndex = 44
        Me.chkCreated.Tag = "Created"
        Me.chkCreated.Text = "是否已物化"
        Me.chkCreated.UseVisualStyleBackColor = False
        '
        'Frame3
        '
        Me.Frame3.BackColor = System.Drawing.SystemColors.Control
        Me.Frame3.Controls.Add(Me.cboSheetName)
        Me.Frame3.Controls.Add(Me.cboStyle)
        Me.Frame3.Controls.Add(Me.chkExtDown)
        Me.Frame3.Controls.Add(Me.chkExtRight)
        Me.Frame3.Controls.Add(Me.Label2)
        Me.Frame3.Controls.Add(Me.Label3)
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.Location = New System.Drawing.Point(28, 82)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(449, 133)
        Me.Frame3.TabIndex = 38
        Me.Frame3.TabStop = False
        Me.Frame3.Tag = "ExtData"
        Me.Frame3.Text = "表中数据是否随查询变化"
        '
        'cboSheetName
        '
        Me.cboSheetName.BackColor = System.Drawing.SystemColors.Control
        Me.cboSheetName.DisplayMember = "Text"
        Me.cboSheetName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSheetName.ItemData = Nothing
        Me.cboSheetName.Location = New System.Drawing.Point(149, 24)
        Me.cboSheetName.Name = "cboSheetName"
        Me.cboSheetName.Size = New System.Drawing.Size(181, 20)
        Me.cboSheetName.TabIndex = 52
        Me.cboSheetName.ValueMember = "Value"
        '
        'cboStyle
        '
        Me.cboStyle.BackColor = System.Drawing.SystemColors.Control
        Me.cboStyle.DisplayMember = "Text"
        Me.cboStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStyle.Enabled = False
        Me.cboStyle.ItemData = Nothing
        Me.cboStyle.Location = New System.Drawing.Point(149, 48)
        Me.cboStyle.Name = "cboStyle"
        Me.cboStyle.Size = New System.Drawing.Size(181, 20)
        Me.cboStyle.TabIndex = 41
        Me.cboStyle.ValueMember = "Value"
        '
        'chkExtDown
        '
        Me.chkExtDown.BackColor = System.Drawing.SystemColors.Control
        Me.chkExtDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkExtDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkExtDown.Location = New System.Drawing.Point(149, 80)
        Me.chkExtDown.Name = "chkExtDown"
        Me.chkExtDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkExtDown.Size = New System.Drawing.Size(185, 21)
        Me.chkExtDown.TabIndex = 40
        Me.chkExtDown.Tag = "ExtDown"
        Me.chkExtDown.Text = "下边界可向下延伸(顺延清单)"
        Me.chkExtDown.UseVisualStyleBackColor = False
        '
        'chkExtRight
        '
        Me.chkExtRight.BackColor = System.Drawing.SystemColors.Control
        Me.chkExtRight.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkExtRight.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkExtRight.Location = New System.Drawing.Point(149, 105)
        Me.chkExtRight.Name = "chkExtRight"
        Me.chkExtRight.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkExtRight.Size = New System.Drawing.Size(193, 21)
        Me.chkExtRight.TabIndex = 39
        Me.chkExtRight.Tag = "ExtRight"
        Me.chkExtRight.Text = "右边界可向右延伸(顺延字段)"
        Me.chkExtRight.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(24, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(113, 12)
        Me.Label2.TabIndex = 43
        Me.Label2.Tag = "SheetName"
        Me.Label2.Text = "本表对应工作表名称"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(24, 51)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(77, 12)
        Me.Label3.TabIndex = 42
        Me.Label3.Tag = "Style"
        Me.Label3.Text = "表中数据格式"
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.optHidden)
        Me.Frame2.Controls.Add(Me.optVisible)
        Me.Frame2.Controls.Add(Me.txtAlias)
        Me.Frame2.Controls.Add(Me.Label4)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(28, 236)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(449, 109)
        Me.Frame2.TabIndex = 37
        Me.Frame2.TabStop = False
        Me.Frame2.Tag = "Visible"
        Me.Frame2.Text = "全部分析方案是否全开放"
        '
        'optHidden
        '
        Me.optHidden.BackColor = System.Drawing.SystemColors.Control
        Me.optHidden.Cursor = System.Windows.Forms.Cursors.Default
        Me.optHidden.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optHidden.Location = New System.Drawing.Point(23, 20)
        Me.optHidden.Name = "optHidden"
        Me.optHidden.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optHidden.Size = New System.Drawing.Size(113, 23)
        Me.optHidden.TabIndex = 59
        Me.optHidden.TabStop = True
        Me.optHidden.Tag = "Hidden"
        Me.optHidden.Text = "隐藏"
        Me.optHidden.UseVisualStyleBackColor = False
        '
        'optVisible
        '
        Me.optVisible.BackColor = System.Drawing.SystemColors.Control
        Me.optVisible.Cursor = System.Windows.Forms.Cursors.Default
        Me.optVisible.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optVisible.Location = New System.Drawing.Point(23, 41)
        Me.optVisible.Name = "optVisible"
        Me.optVisible.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optVisible.Size = New System.Drawing.Size(121, 24)
        Me.optVisible.TabIndex = 58
        Me.optVisible.TabStop = True
        Me.optVisible.Tag = "Visible"
        Me.optVisible.Text = "全开放"
        Me.optVisible.UseVisualStyleBackColor = False
        '
        'txtAlias
        '
        Me.txtAlias.Location = New System.Drawing.Point(149, 68)
        Me.txtAlias.Name = "txtAlias"
        Me.txtAlias.Size = New System.Drawing.Size(181, 21)
        Me.txtAlias.TabIndex = 60
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(38, 72)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(101, 13)
        Me.Label4.TabIndex = 61
        Me.Label4.Tag = "Alias"
        Me.Label4.Text = "表全名称"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label1.Location = New System.Drawing.Point(26, 47)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(113, 12)
        Me.Label1.TabIndex = 45
        Me.Label1.Tag = "TableName"
        Me.Label1.Text = "表名称(不可修改)"
        '
        '_tabs_TabPage1
        '
        Me._tabs_TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me._tabs_TabPage1.Controls.Add(Me.chkMultiSelect)
        Me._tabs_TabPage1.Controls.Add(Me.SearchBoxFlds)
        Me._tabs_TabPage1.Controls.Add(Me.lblTabName)
        Me._tabs_TabPage1.Controls.Add(Me.grdFld)
        Me._tabs_TabPage1.Location = New System.Drawing.Point(4, 4)
        Me._tabs_TabPage1.Name = "_tabs_TabPage1"
        Me._tabs_TabPage1.Size = New System.Drawing.Size(749, 523)
        Me._tabs_TabPage1.TabIndex = 1
        Me._tabs_TabPage1.Tag = "TabFlds"
        Me._tabs_TabPage1.Text = "字段"
        '
        'chkMultiSelect
        '
        Me.chkMultiSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkMultiSelect.AutoSize = True
        Me.chkMultiSelect.Location = New System.Drawing.Point(282, 11)
        Me.chkMultiSelect.Name = "chkMultiSelect"
        Me.chkMultiSelect.Size = New System.Drawing.Size(96, 16)
        Me.chkMultiSelect.TabIndex = 54
        Me.chkMultiSelect.Tag = "MultiSelect"
        Me.chkMultiSelect.Text = "可多选内容"
        Me.chkMultiSelect.UseVisualStyleBackColor = True
        '
        'SearchBoxFlds
        '
        Me.SearchBoxFlds.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchBoxFlds.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.SearchBoxFlds.BackColor = System.Drawing.SystemColors.Control
        Me.SearchBoxFlds.Cursor = System.Windows.Forms.Cursors.Default
        Me.SearchBoxFlds.Grid = Nothing
        Me.SearchBoxFlds.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.SearchBoxFlds.Location = New System.Drawing.Point(389, 8)
        Me.SearchBoxFlds.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchBoxFlds.Name = "SearchBoxFlds"
        Me.SearchBoxFlds.Size = New System.Drawing.Size(346, 21)
        Me.SearchBoxFlds.TabIndex = 53
        '
        'lblTabName
        '
        Me.lblTabName.BackColor = System.Drawing.Color.Transparent
        Me.lblTabName.Location = New System.Drawing.Point(10, 12)
        Me.lblTabName.Name = "lblTabName"
        Me.lblTabName.Size = New System.Drawing.Size(207, 13)
        Me.lblTabName.TabIndex = 52
        Me.lblTabName.Text = "Flds"
        '
        'grdFld
        '
        Me.grdFld.AllowDrop = True
        Me.grdFld.AllowUserToAddRows = False
        Me.grdFld.AllowUserToDeleteRows = False
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdFld.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle7
        Me.grdFld.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdFld.AutoSort = True
        Me.grdFld.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdFld.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdFld.ChkMultiSelect = False
        Me.grdFld.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdFld.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.grdFld.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdFld.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdFld.ImageValue = Nothing
        Me.grdFld.Location = New System.Drawing.Point(0, 35)
        Me.grdFld.MultiSelectChecked = False
        Me.grdFld.Name = "grdFld"
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdFld.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.grdFld.RowHeadersWidth = 30
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        Me.grdFld.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.grdFld.RowTemplate.Height = 23
        Me.grdFld.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdFld.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdFld.Size = New System.Drawing.Size(744, 485)
        Me.grdFld.TabIndex = 47
        Me.grdFld.Value = Nothing
        Me.grdFld.ValueIsIcon = False
        '
        '_tabs_TabPage2
        '
        Me._tabs_TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me._tabs_TabPage2.Controls.Add(Me.SearchBoxTables)
        Me._tabs_TabPage2.Controls.Add(Me.Label21)
        Me._tabs_TabPage2.Controls.Add(Me.grdTable)
        Me._tabs_TabPage2.Location = New System.Drawing.Point(4, 4)
        Me._tabs_TabPage2.Name = "_tabs_TabPage2"
        Me._tabs_TabPage2.Size = New System.Drawing.Size(749, 523)
        Me._tabs_TabPage2.TabIndex = 2
        Me._tabs_TabPage2.Tag = "TabTables"
        Me._tabs_TabPage2.Text = "对应表"
        '
        'SearchBoxTables
        '
        Me.SearchBoxTables.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SearchBoxTables.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.SearchBoxTables.BackColor = System.Drawing.SystemColors.Control
        Me.SearchBoxTables.Cursor = System.Windows.Forms.Cursors.Default
        Me.SearchBoxTables.Grid = Nothing
        Me.SearchBoxTables.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.SearchBoxTables.Location = New System.Drawing.Point(366, 9)
        Me.SearchBoxTables.Margin = New System.Windows.Forms.Padding(0)
        Me.SearchBoxTables.Name = "SearchBoxTables"
        Me.SearchBoxTables.Size = New System.Drawing.Size(346, 21)
        Me.SearchBoxTables.TabIndex = 6
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.BackColor = System.Drawing.SystemColors.Control
        Me.Label21.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label21.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label21.Location = New System.Drawing.Point(10, 13)
        Me.Label21.Name = "Label21"
        Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label21.Size = New System.Drawing.Size(107, 12)
        Me.Label21.TabIndex = 5
        Me.Label21.Tag = "Tables"
        Me.Label21.Text = "套录第一层对应表"
        '
        'grdTable
        '
        Me.grdTable.AllowUserToAddRows = False
        Me.grdTable.AllowUserToDeleteRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdTable.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.grdTable.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdTable.AutoSort = True
        Me.grdTable.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdTable.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdTable.ChkMultiSelect = False
        Me.grdTable.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTable.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.grdTable.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdTable.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdTable.ImageValue = Nothing
        Me.grdTable.Location = New System.Drawing.Point(0, 38)
        Me.grdTable.MultiSelectChecked = False
        Me.grdTable.Name = "grdTable"
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle13.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTable.RowHeadersDefaultCellStyle = DataGridViewCellStyle13
        Me.grdTable.RowHeadersWidth = 30
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.Window
        Me.grdTable.RowsDefaultCellStyle = DataGridViewCellStyle14
        Me.grdTable.RowTemplate.Height = 23
        Me.grdTable.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdTable.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdTable.Size = New System.Drawing.Size(744, 486)
        Me.grdTable.TabIndex = 4
        Me.grdTable.Value = Nothing
        Me.grdTable.ValueIsIcon = False
        '
        '_tabs_TabPage3
        '
        Me._tabs_TabPage3.Controls.Add(Me._fraTab_3)
        Me._tabs_TabPage3.Location = New System.Drawing.Point(4, 4)
        Me._tabs_TabPage3.Name = "_tabs_TabPage3"
        Me._tabs_TabPage3.Size = New System.Drawing.Size(749, 523)
        Me._tabs_TabPage3.TabIndex = 3
        Me._tabs_TabPage3.Tag = "TabGroups"
        Me._tabs_TabPage3.Text = "分组及排序"
        Me._tabs_TabPage3.UseVisualStyleBackColor = True
        '
        '_fraTab_3
        '
        Me._fraTab_3.BackColor = System.Drawing.SystemColors.Control
        Me._fraTab_3.Controls.Add(Me.btnDown)
        Me._fraTab_3.Controls.Add(Me.btnUp)
        Me._fraTab_3.Controls.Add(Me.btnRemove)
        Me._fraTab_3.Controls.Add(Me.btnAdd)
        Me._fraTab_3.Controls.Add(Me.grdGrp)
        Me._fraTab_3.Controls.Add(Me.Line2)
        Me._fraTab_3.Controls.Add(Me._Image1_1)
        Me._fraTab_3.Controls.Add(Me._Label8_1)
        Me._fraTab_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._fraTab_3.Dock = System.Windows.Forms.DockStyle.Fill
        Me._fraTab_3.ForeColor = System.Drawing.SystemColors.WindowText
        Me._fraTab_3.Location = New System.Drawing.Point(0, 0)
        Me._fraTab_3.Name = "_fraTab_3"
        Me._fraTab_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._fraTab_3.Size = New System.Drawing.Size(749, 523)
        Me._fraTab_3.TabIndex = 8
        '
        'btnDown
        '
        Me.btnDown.Location = New System.Drawing.Point(524, 175)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(75, 25)
        Me.btnDown.TabIndex = 40
        Me.btnDown.Tag = "Down"
        Me.btnDown.Text = "下移"
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'btnUp
        '
        Me.btnUp.Location = New System.Drawing.Point(524, 140)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(75, 25)
        Me.btnUp.TabIndex = 40
        Me.btnUp.Tag = "Up"
        Me.btnUp.Text = "上移"
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(524, 105)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(75, 25)
        Me.btnRemove.TabIndex = 40
        Me.btnRemove.Tag = "Remove"
        Me.btnRemove.Text = "删除"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(524, 70)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 25)
        Me.btnAdd.TabIndex = 39
        Me.btnAdd.Tag = "Add"
        Me.btnAdd.Text = "增加"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'grdGrp
        '
        Me.grdGrp.AllowUserToAddRows = False
        Me.grdGrp.AllowUserToDeleteRows = False
        DataGridViewCellStyle15.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdGrp.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle15
        Me.grdGrp.AutoSort = True
        Me.grdGrp.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdGrp.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdGrp.ChkMultiSelect = False
        Me.grdGrp.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdGrp.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdGrp.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdGrp.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdGrp.ImageValue = Nothing
        Me.grdGrp.Location = New System.Drawing.Point(18, 70)
        Me.grdGrp.MultiSelect = False
        Me.grdGrp.MultiSelectChecked = False
        Me.grdGrp.Name = "grdGrp"
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdGrp.RowHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.grdGrp.RowHeadersWidth = 30
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        Me.grdGrp.RowsDefaultCellStyle = DataGridViewCellStyle6
        Me.grdGrp.RowTemplate.Height = 23
        Me.grdGrp.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdGrp.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdGrp.Size = New System.Drawing.Size(467, 428)
        Me.grdGrp.TabIndex = 38
        Me.grdGrp.Value = Nothing
        Me.grdGrp.ValueIsIcon = False
        '
        'Line2
        '
        Me.Line2.BackColor = System.Drawing.SystemColors.WindowText
        Me.Line2.Location = New System.Drawing.Point(16, 52)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(468, 1)
        Me.Line2.TabIndex = 36
        '
        '_Image1_1
        '
        Me._Image1_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Image1_1.Image = CType(resources.GetObject("_Image1_1.Image"), System.Drawing.Image)
        Me._Image1_1.Location = New System.Drawing.Point(20, 20)
        Me._Image1_1.Name = "_Image1_1"
        Me._Image1_1.Size = New System.Drawing.Size(16, 16)
        Me._Image1_1.TabIndex = 37
        Me._Image1_1.TabStop = False
        '
        '_Label8_1
        '
        Me._Label8_1.BackColor = System.Drawing.Color.Transparent
        Me._Label8_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label8_1.ForeColor = System.Drawing.SystemColors.WindowText
        Me._Label8_1.Location = New System.Drawing.Point(56, 20)
        Me._Label8_1.Name = "_Label8_1"
        Me._Label8_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label8_1.Size = New System.Drawing.Size(429, 21)
        Me._Label8_1.TabIndex = 33
        Me._Label8_1.Tag = "TitleGrp"
        Me._Label8_1.Text = "选择参与分组的字段和排序的方法，选择排序的顺序"
        '
        '_tabs_TabPage4
        '
        Me._tabs_TabPage4.Controls.Add(Me._fraTab_4)
        Me._tabs_TabPage4.Location = New System.Drawing.Point(4, 4)
        Me._tabs_TabPage4.Name = "_tabs_TabPage4"
        Me._tabs_TabPage4.Size = New System.Drawing.Size(749, 523)
        Me._tabs_TabPage4.TabIndex = 4
        Me._tabs_TabPage4.Tag = "TabOrders"
        Me._tabs_TabPage4.Text = "隐含排序"
        Me._tabs_TabPage4.UseVisualStyleBackColor = True
        '
        '_fraTab_4
        '
        Me._fraTab_4.BackColor = System.Drawing.SystemColors.Control
        Me._fraTab_4.Controls.Add(Me._cboOrdNo_1)
        Me._fraTab_4.Controls.Add(Me._cboOrdType_1)
        Me._fraTab_4.Controls.Add(Me._cboOrdNo_2)
        Me._fraTab_4.Controls.Add(Me._cboOrdType_2)
        Me._fraTab_4.Controls.Add(Me._cboOrdNo_3)
        Me._fraTab_4.Controls.Add(Me._cboOrdType_3)
        Me._fraTab_4.Controls.Add(Me.Line1)
        Me._fraTab_4.Controls.Add(Me._Label7_0)
        Me._fraTab_4.Controls.Add(Me._Label7_1)
        Me._fraTab_4.Controls.Add(Me._Label7_2)
        Me._fraTab_4.Controls.Add(Me._Image1_0)
        Me._fraTab_4.Controls.Add(Me._Label8_0)
        Me._fraTab_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._fraTab_4.Dock = System.Windows.Forms.DockStyle.Fill
        Me._fraTab_4.ForeColor = System.Drawing.SystemColors.WindowText
        Me._fraTab_4.Location = New System.Drawing.Point(0, 0)
        Me._fraTab_4.Name = "_fraTab_4"
        Me._fraTab_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._fraTab_4.Size = New System.Drawing.Size(749, 523)
        Me._fraTab_4.TabIndex = 9
        '
        '_cboOrdNo_1
        '
        Me._cboOrdNo_1.DisplayMember = "Text"
        Me._cboOrdNo_1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboOrdNo_1.ItemData = Nothing
        Me._cboOrdNo_1.Location = New System.Drawing.Point(114, 68)
        Me._cboOrdNo_1.Name = "_cboOrdNo_1"
        Me._cboOrdNo_1.Size = New System.Drawing.Size(221, 20)
        Me._cboOrdNo_1.TabIndex = 15
        Me._cboOrdNo_1.ValueMember = "Value"
        '
        '_cboOrdType_1
        '
        Me._cboOrdType_1.DisplayMember = "Text"
        Me._cboOrdType_1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboOrdType_1.ItemData = Nothing
        Me._cboOrdType_1.Location = New System.Drawing.Point(350, 68)
        Me._cboOrdType_1.Name = "_cboOrdType_1"
        Me._cboOrdType_1.Size = New System.Drawing.Size(93, 20)
        Me._cboOrdType_1.TabIndex = 14
        Me._cboOrdType_1.ValueMember = "Value"
        '
        '_cboOrdNo_2
        '
        Me._cboOrdNo_2.DisplayMember = "Text"
        Me._cboOrdNo_2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboOrdNo_2.ItemData = Nothing
        Me._cboOrdNo_2.Location = New System.Drawing.Point(114, 96)
        Me._cboOrdNo_2.Name = "_cboOrdNo_2"
        Me._cboOrdNo_2.Size = New System.Drawing.Size(221, 20)
        Me._cboOrdNo_2.TabIndex = 13
        Me._cboOrdNo_2.ValueMember = "Value"
        '
        '_cboOrdType_2
        '
        Me._cboOrdType_2.DisplayMember = "Text"
        Me._cboOrdType_2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboOrdType_2.ItemData = Nothing
        Me._cboOrdType_2.Location = New System.Drawing.Point(350, 96)
        Me._cboOrdType_2.Name = "_cboOrdType_2"
        Me._cboOrdType_2.Size = New System.Drawing.Size(93, 20)
        Me._cboOrdType_2.TabIndex = 12
        Me._cboOrdType_2.ValueMember = "Value"
        '
        '_cboOrdNo_3
        '
        Me._cboOrdNo_3.DisplayMember = "Text"
        Me._cboOrdNo_3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboOrdNo_3.ItemData = Nothing
        Me._cboOrdNo_3.Location = New System.Drawing.Point(114, 124)
        Me._cboOrdNo_3.Name = "_cboOrdNo_3"
        Me._cboOrdNo_3.Size = New System.Drawing.Size(221, 20)
        Me._cboOrdNo_3.TabIndex = 11
        Me._cboOrdNo_3.ValueMember = "Value"
        '
        '_cboOrdType_3
        '
        Me._cboOrdType_3.DisplayMember = "Text"
        Me._cboOrdType_3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboOrdType_3.ItemData = Nothing
        Me._cboOrdType_3.Location = New System.Drawing.Point(350, 124)
        Me._cboOrdType_3.Name = "_cboOrdType_3"
        Me._cboOrdType_3.Size = New System.Drawing.Size(93, 20)
        Me._cboOrdType_3.TabIndex = 10
        Me._cboOrdType_3.ValueMember = "Value"
        '
        'Line1
        '
        Me.Line1.BackColor = System.Drawing.SystemColors.WindowText
        Me.Line1.Location = New System.Drawing.Point(18, 52)
        Me.Line1.Name = "Line1"
        Me.Line1.Size = New System.Drawing.Size(468, 1)
        Me.Line1.TabIndex = 16
        '
        '_Label7_0
        '
        Me._Label7_0.BackColor = System.Drawing.Color.Transparent
        Me._Label7_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label7_0.ForeColor = System.Drawing.SystemColors.WindowText
        Me._Label7_0.Location = New System.Drawing.Point(22, 72)
        Me._Label7_0.Name = "_Label7_0"
        Me._Label7_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label7_0.Size = New System.Drawing.Size(101, 13)
        Me._Label7_0.TabIndex = 19
        Me._Label7_0.Tag = "Field"
        Me._Label7_0.Text = "字段名称"
        '
        '_Label7_1
        '
        Me._Label7_1.BackColor = System.Drawing.Color.Transparent
        Me._Label7_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label7_1.ForeColor = System.Drawing.SystemColors.WindowText
        Me._Label7_1.Location = New System.Drawing.Point(22, 100)
        Me._Label7_1.Name = "_Label7_1"
        Me._Label7_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label7_1.Size = New System.Drawing.Size(101, 13)
        Me._Label7_1.TabIndex = 18
        Me._Label7_1.Tag = "Field"
        Me._Label7_1.Text = "字段名称"
        '
        '_Label7_2
        '
        Me._Label7_2.BackColor = System.Drawing.Color.Transparent
        Me._Label7_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label7_2.ForeColor = System.Drawing.SystemColors.WindowText
        Me._Label7_2.Location = New System.Drawing.Point(22, 128)
        Me._Label7_2.Name = "_Label7_2"
        Me._Label7_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label7_2.Size = New System.Drawing.Size(101, 13)
        Me._Label7_2.TabIndex = 17
        Me._Label7_2.Tag = "Field"
        Me._Label7_2.Text = "字段名称"
        '
        '_Image1_0
        '
        Me._Image1_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Image1_0.Image = CType(resources.GetObject("_Image1_0.Image"), System.Drawing.Image)
        Me._Image1_0.Location = New System.Drawing.Point(22, 20)
        Me._Image1_0.Name = "_Image1_0"
        Me._Image1_0.Size = New System.Drawing.Size(16, 16)
        Me._Image1_0.TabIndex = 20
        Me._Image1_0.TabStop = False
        '
        '_Label8_0
        '
        Me._Label8_0.BackColor = System.Drawing.Color.Transparent
        Me._Label8_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label8_0.ForeColor = System.Drawing.SystemColors.WindowText
        Me._Label8_0.Location = New System.Drawing.Point(58, 20)
        Me._Label8_0.Name = "_Label8_0"
        Me._Label8_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label8_0.Size = New System.Drawing.Size(429, 21)
        Me._Label8_0.TabIndex = 16
        Me._Label8_0.Tag = "TitleOrd"
        Me._Label8_0.Text = "为这个表选择顺序字段"
        '
        'tv
        '
        Me.tv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tv.ContextMenuStrip = Me.mnuTreeMenu
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.imlTreeIcons
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(0, 27)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(163, 530)
        Me.tv.TabIndex = 0
        '
        'mnuTreeMenu
        '
        Me.mnuTreeMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTreePop0, Me.mnuTreePop1, Me.mnuTreePop2, Me.mnuTreePop3, Me.mnuTreePop4, Me.mnuTreePop5, Me.mnuTreePop6, Me.mnuTreePop7, Me.mnuTreePop8, Me.mnuTreePop9})
        Me.mnuTreeMenu.Name = "mnuTreeMenu"
        Me.mnuTreeMenu.Size = New System.Drawing.Size(115, 224)
        '
        'mnuTreePop0
        '
        Me.mnuTreePop0.Name = "mnuTreePop0"
        Me.mnuTreePop0.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop0.Text = "Pop0"
        '
        'mnuTreePop1
        '
        Me.mnuTreePop1.Name = "mnuTreePop1"
        Me.mnuTreePop1.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop1.Text = "Pop1"
        '
        'mnuTreePop2
        '
        Me.mnuTreePop2.Name = "mnuTreePop2"
        Me.mnuTreePop2.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop2.Text = "Pop2"
        '
        'mnuTreePop3
        '
        Me.mnuTreePop3.Name = "mnuTreePop3"
        Me.mnuTreePop3.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop3.Text = "Pop3"
        '
        'mnuTreePop4
        '
        Me.mnuTreePop4.Name = "mnuTreePop4"
        Me.mnuTreePop4.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop4.Text = "Pop4"
        '
        'mnuTreePop5
        '
        Me.mnuTreePop5.Name = "mnuTreePop5"
        Me.mnuTreePop5.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop5.Text = "Pop5"
        '
        'mnuTreePop6
        '
        Me.mnuTreePop6.Name = "mnuTreePop6"
        Me.mnuTreePop6.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop6.Text = "Pop6"
        '
        'mnuTreePop7
        '
        Me.mnuTreePop7.Name = "mnuTreePop7"
        Me.mnuTreePop7.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop7.Text = "Pop7"
        '
        'mnuTreePop8
        '
        Me.mnuTreePop8.Name = "mnuTreePop8"
        Me.mnuTreePop8.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop8.Text = "Pop8"
        '
        'mnuTreePop9
        '
        Me.mnuTreePop9.Name = "mnuTreePop9"
        Me.mnuTreePop9.Size = New System.Drawing.Size(114, 22)
        Me.mnuTreePop9.Text = "Pop9"
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ImageStream = CType(resources.GetObject("imlTreeIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlTreeIcons.Images.SetKeyName(0, "folder")
        Me.imlTreeIcons.Images.SetKeyName(1, "query_report.ico")
        '
        'Image1
        '
        Me.Image1.Location = New System.Drawing.Point(0, 0)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(100, 50)
        Me.Image1.TabIndex = 0
        Me.Image1.TabStop = False
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(0, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 23)
        Me.Label7.TabIndex = 0
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(0, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(100, 23)
        Me.Label8.TabIndex = 0
        '
        'cboGrpNo
        '
        Me.cboGrpNo.DisplayMember = "Text"
        Me.cboGrpNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGrpNo.ItemData = Nothing
        Me.cboGrpNo.Location = New System.Drawing.Point(0, 0)
        Me.cboGrpNo.Name = "cboGrpNo"
        Me.cboGrpNo.Size = New System.Drawing.Size(121, 20)
        Me.cboGrpNo.TabIndex = 0
        Me.cboGrpNo.ValueMember = "Value"
        '
        'cboGrpOrdType
        '
        Me.cboGrpOrdType.DisplayMember = "Text"
        Me.cboGrpOrdType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGrpOrdType.ItemData = Nothing
        Me.cboGrpOrdType.Location = New System.Drawing.Point(0, 0)
        Me.cboGrpOrdType.Name = "cboGrpOrdType"
        Me.cboGrpOrdType.Size = New System.Drawing.Size(121, 20)
        Me.cboGrpOrdType.TabIndex = 0
        Me.cboGrpOrdType.ValueMember = "Value"
        '
        'cboOrdNo
        '
        Me.cboOrdNo.DisplayMember = "Text"
        Me.cboOrdNo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdNo.ItemData = Nothing
        Me.cboOrdNo.Location = New System.Drawing.Point(0, 0)
        Me.cboOrdNo.Name = "cboOrdNo"
        Me.cboOrdNo.Size = New System.Drawing.Size(121, 20)
        Me.cboOrdNo.TabIndex = 0
        Me.cboOrdNo.ValueMember = "Value"
        '
        'cboOrdType
        '
        Me.cboOrdType.DisplayMember = "Text"
        Me.cboOrdType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdType.ItemData = Nothing
        Me.cboOrdType.Location = New System.Drawing.Point(0, 0)
        Me.cboOrdType.Name = "cboOrdType"
        Me.cboOrdType.Size = New System.Drawing.Size(121, 20)
        Me.cboOrdType.TabIndex = 0
        Me.cboOrdType.ValueMember = "Value"
        '
        'fraTab
        '
        Me.fraTab.Location = New System.Drawing.Point(0, 0)
        Me.fraTab.Name = "fraTab"
        Me.fraTab.Size = New System.Drawing.Size(200, 100)
        Me.fraTab.TabIndex = 0
        '
        'mnuTreePop
        '
        Me.mnuTreePop.Name = "mnuTreePop"
        Me.mnuTreePop.Size = New System.Drawing.Size(32, 19)
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelp, Me.mnuTreeAction})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(161, 25)
        Me.MainMenu1.TabIndex = 7
        '
        'mnuHelp
        '
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(55, 21)
        Me.mnuHelp.Tag = "Help"
        Me.mnuHelp.Text = "帮助"
        Me.mnuHelp.Visible = False
        '
        'mnuTreeAction
        '
        Me.mnuTreeAction.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuTreePop_0, Me._mnuTreePop_1, Me._mnuTreePop_2, Me._mnuTreePop_3, Me._mnuTreePop_4, Me._mnuTreePop_5, Me._mnuTreePop_6, Me._mnuTreePop_7, Me._mnuTreePop_8, Me._mnuTreePop_9})
        Me.mnuTreeAction.Name = "mnuTreeAction"
        Me.mnuTreeAction.Size = New System.Drawing.Size(55, 21)
        Me.mnuTreeAction.Tag = "TreeActions"
        Me.mnuTreeAction.Text = "编辑(&E)"
        '
        '_mnuTreePop_0
        '
        Me._mnuTreePop_0.Name = "_mnuTreePop_0"
        Me._mnuTreePop_0.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_0.Text = "排序"
        '
        '_mnuTreePop_1
        '
        Me._mnuTreePop_1.Name = "_mnuTreePop_1"
        Me._mnuTreePop_1.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_1.Text = "清除排序"
        '
        '_mnuTreePop_2
        '
        Me._mnuTreePop_2.Name = "_mnuTreePop_2"
        Me._mnuTreePop_2.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_2.Text = "筛选"
        '
        '_mnuTreePop_3
        '
        Me._mnuTreePop_3.Name = "_mnuTreePop_3"
        Me._mnuTreePop_3.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_3.Text = "清除筛选"
        '
        '_mnuTreePop_4
        '
        Me._mnuTreePop_4.Name = "_mnuTreePop_4"
        Me._mnuTreePop_4.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_4.Text = "查找"
        '
        '_mnuTreePop_5
        '
        Me._mnuTreePop_5.Name = "_mnuTreePop_5"
        Me._mnuTreePop_5.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_5.Text = "取消查找"
        '
        '_mnuTreePop_6
        '
        Me._mnuTreePop_6.Name = "_mnuTreePop_6"
        Me._mnuTreePop_6.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_6.Text = "隐藏-显示"
        '
        '_mnuTreePop_7
        '
        Me._mnuTreePop_7.Name = "_mnuTreePop_7"
        Me._mnuTreePop_7.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_7.Text = "刷新"
        '
        '_mnuTreePop_8
        '
        Me._mnuTreePop_8.Name = "_mnuTreePop_8"
        Me._mnuTreePop_8.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_8.Text = "部分查看"
        '
        '_mnuTreePop_9
        '
        Me._mnuTreePop_9.Name = "_mnuTreePop_9"
        Me._mnuTreePop_9.Size = New System.Drawing.Size(114, 22)
        Me._mnuTreePop_9.Text = "全部查看"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.MainMenu1)
        Me.SplitContainer1.Panel1.Controls.Add(Me.tv)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.tabs)
        Me.SplitContainer1.Panel2.Controls.Add(Me.tb)
        Me.SplitContainer1.Size = New System.Drawing.Size(915, 557)
        Me.SplitContainer1.SplitterDistance = 161
        Me.SplitContainer1.TabIndex = 8
        '
        'frmDgn_Tables
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(915, 579)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.StatusBar1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Location = New System.Drawing.Point(11, 22)
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmDgn_Tables"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "DesignTables#表设计"
        Me.Text = "表设计"
        Me.StatusBar1.ResumeLayout(False)
        Me.StatusBar1.PerformLayout()
        Me.tb.ResumeLayout(False)
        Me.tb.PerformLayout()
        Me.tabs.ResumeLayout(False)
        Me._tabs_TabPage0.ResumeLayout(False)
        Me._fraTab_0.ResumeLayout(False)
        Me._fraTab_0.PerformLayout()
        Me.frmRequired.ResumeLayout(False)
        Me.frmRequired.PerformLayout()
        Me.Frame3.ResumeLayout(False)
        Me.Frame3.PerformLayout()
        Me.Frame2.ResumeLayout(False)
        Me.Frame2.PerformLayout()
        Me._tabs_TabPage1.ResumeLayout(False)
        Me._tabs_TabPage1.PerformLayout()
        CType(Me.grdFld, System.ComponentModel.ISupportInitialize).EndInit()
        Me._tabs_TabPage2.ResumeLayout(False)
        Me._tabs_TabPage2.PerformLayout()
        CType(Me.grdTable, System.ComponentModel.ISupportInitialize).EndInit()
        Me._tabs_TabPage3.ResumeLayout(False)
        Me._fraTab_3.ResumeLayout(False)
        CType(Me.grdGrp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._Image1_1, System.ComponentModel.ISupportInitialize).EndInit()
        Me._tabs_TabPage4.ResumeLayout(False)
        Me._fraTab_4.ResumeLayout(False)
        CType(Me._Image1_0, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuTreeMenu.ResumeLayout(False)
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
