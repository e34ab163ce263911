Partial Class frmDgn_FldStds
    Inherits BaseDialogForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.chkRefresh = New System.Windows.Forms.CheckBox()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SSTab1 = New System.Windows.Forms.TabControl()
        Me.P0 = New System.Windows.Forms.TabPage()
        Me.picAutoId = New System.Windows.Forms.Panel()
        Me.frmAutoId = New System.Windows.Forms.GroupBox()
        Me.picAutoIdGen = New System.Windows.Forms.Panel()
        Me._optAutoIdGen_1 = New System.Windows.Forms.RadioButton()
        Me._optAutoIdGen_2 = New System.Windows.Forms.RadioButton()
        Me._optAutoIdGen_0 = New System.Windows.Forms.RadioButton()
        Me.chkNoBindNoId = New System.Windows.Forms.CheckBox()
        Me.chkNewIdBindChg = New System.Windows.Forms.CheckBox()
        Me.frmAutoIdFld = New System.Windows.Forms.GroupBox()
        Me.grdAutoId = New Ocx11.MyGrid()
        Me.P1 = New System.Windows.Forms.TabPage()
        Me.picDynamic = New System.Windows.Forms.Panel()
        Me.frmList = New System.Windows.Forms.GroupBox()
        Me.btnMatch = New System.Windows.Forms.Button()
        Me.chkListMia = New System.Windows.Forms.CheckBox()
        Me.chkDistinctFromSelf = New System.Windows.Forms.CheckBox()
        Me.chkNoMatchList = New System.Windows.Forms.CheckBox()
        Me.chkListMulti = New System.Windows.Forms.CheckBox()
        Me.grdList = New Ocx11.MyGrid()
        Me.frmTree = New System.Windows.Forms.GroupBox()
        Me.chkTreeMia = New System.Windows.Forms.CheckBox()
        Me.chkCheckDescendant = New System.Windows.Forms.CheckBox()
        Me.chkTreeMultiSel = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me._optTreeFill_0 = New System.Windows.Forms.RadioButton()
        Me._optTreeFill_1 = New System.Windows.Forms.RadioButton()
        Me.grpRtn = New System.Windows.Forms.GroupBox()
        Me.Radio_key = New System.Windows.Forms.RadioButton()
        Me.Radio_text = New System.Windows.Forms.RadioButton()
        Me.chkNoMatchTree = New System.Windows.Forms.CheckBox()
        Me.grdDynamic = New Ocx11.MyGrid()
        Me.Page2dBarcode = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.grd2dBarcodeBind = New Ocx11.MyGrid()
        Me.GrpUseType = New System.Windows.Forms.GroupBox()
        Me.chkInputStr = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.optUseType1 = New System.Windows.Forms.RadioButton()
        Me.optUseType2 = New System.Windows.Forms.RadioButton()
        Me.P3 = New System.Windows.Forms.TabPage()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnInitAutoId = New System.Windows.Forms.Button()
        Me.pageInfoCollection = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.grdInfoCollection = New Ocx11.MyGrid()
        Me.pageSignature = New System.Windows.Forms.TabPage()
        Me.chkHW = New System.Windows.Forms.CheckBox()
        Me.chkSignPad = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tvSign = New Ocx11.MyTree()
        Me.cmdSelStd = New System.Windows.Forms.Button()
        Me.cmdClearStd = New System.Windows.Forms.Button()
        Me.txtStdName = New System.Windows.Forms.TextBox()
        Me.txtFld = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkDropDownMia = New System.Windows.Forms.CheckBox()
        Me.SSTab1.SuspendLayout()
        Me.P0.SuspendLayout()
        Me.picAutoId.SuspendLayout()
        Me.frmAutoId.SuspendLayout()
        Me.picAutoIdGen.SuspendLayout()
        Me.frmAutoIdFld.SuspendLayout()
        CType(Me.grdAutoId, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.P1.SuspendLayout()
        Me.picDynamic.SuspendLayout()
        Me.frmList.SuspendLayout()
        CType(Me.grdList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.frmTree.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.grpRtn.SuspendLayout()
        CType(Me.grdDynamic, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Page2dBarcode.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.grd2dBarcodeBind, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GrpUseType.SuspendLayout()
        Me.P3.SuspendLayout()
        Me.pageInfoCollection.SuspendLayout()
        CType(Me.grdInfoCollection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pageSignature.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkRefresh
        '
        Me.chkRefresh.BackColor = System.Drawing.Color.Transparent
        Me.chkRefresh.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkRefresh.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkRefresh.Location = New System.Drawing.Point(104, 78)
        Me.chkRefresh.Name = "chkRefresh"
        Me.chkRefresh.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRefresh.Size = New System.Drawing.Size(289, 21)
        Me.chkRefresh.TabIndex = 28
        Me.chkRefresh.Tag = "9999"
        Me.chkRefresh.Text = "启动时刷新"
        Me.chkRefresh.UseVisualStyleBackColor = False
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.BackColor = System.Drawing.Color.Transparent
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(478, 532)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(73, 25)
        Me.cmdOk.TabIndex = 27
        Me.cmdOk.Tag = "0211"
        Me.cmdOk.Text = "确定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(557, 532)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
        Me.cmdCancel.TabIndex = 26
        Me.cmdCancel.Tag = "0212"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'SSTab1
        '
        Me.SSTab1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SSTab1.Controls.Add(Me.P0)
        Me.SSTab1.Controls.Add(Me.P1)
        Me.SSTab1.Controls.Add(Me.Page2dBarcode)
        Me.SSTab1.Controls.Add(Me.P3)
        Me.SSTab1.Controls.Add(Me.pageInfoCollection)
        Me.SSTab1.Controls.Add(Me.pageSignature)
        Me.SSTab1.ItemSize = New System.Drawing.Size(42, 18)
        Me.SSTab1.Location = New System.Drawing.Point(10, 103)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(620, 423)
        Me.SSTab1.TabIndex = 6
        Me.SSTab1.Visible = False
        '
        'P0
        '
        Me.P0.Controls.Add(Me.picAutoId)
        Me.P0.Location = New System.Drawing.Point(4, 22)
        Me.P0.Name = "P0"
        Me.P0.Size = New System.Drawing.Size(612, 397)
        Me.P0.TabIndex = 0
        Me.P0.Text = "自动编码"
        Me.P0.UseVisualStyleBackColor = True
        '
        'picAutoId
        '
        Me.picAutoId.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picAutoId.BackColor = System.Drawing.Color.Transparent
        Me.picAutoId.Controls.Add(Me.frmAutoId)
        Me.picAutoId.Controls.Add(Me.frmAutoIdFld)
        Me.picAutoId.Cursor = System.Windows.Forms.Cursors.Default
        Me.picAutoId.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picAutoId.Location = New System.Drawing.Point(0, 0)
        Me.picAutoId.Name = "picAutoId"
        Me.picAutoId.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picAutoId.Size = New System.Drawing.Size(612, 359)
        Me.picAutoId.TabIndex = 7
        Me.picAutoId.TabStop = True
        '
        'frmAutoId
        '
        Me.frmAutoId.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmAutoId.BackColor = System.Drawing.Color.Transparent
        Me.frmAutoId.Controls.Add(Me.picAutoIdGen)
        Me.frmAutoId.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmAutoId.Location = New System.Drawing.Point(4, 4)
        Me.frmAutoId.Name = "frmAutoId"
        Me.frmAutoId.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frmAutoId.Size = New System.Drawing.Size(601, 97)
        Me.frmAutoId.TabIndex = 8
        Me.frmAutoId.TabStop = False
        Me.frmAutoId.Tag = "编码生成时机"
        Me.frmAutoId.Text = "编码生成时机"
        '
        'picAutoIdGen
        '
        Me.picAutoIdGen.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picAutoIdGen.BackColor = System.Drawing.Color.Transparent
        Me.picAutoIdGen.Controls.Add(Me._optAutoIdGen_1)
        Me.picAutoIdGen.Controls.Add(Me._optAutoIdGen_2)
        Me.picAutoIdGen.Controls.Add(Me._optAutoIdGen_0)
        Me.picAutoIdGen.Controls.Add(Me.chkNoBindNoId)
        Me.picAutoIdGen.Controls.Add(Me.chkNewIdBindChg)
        Me.picAutoIdGen.Cursor = System.Windows.Forms.Cursors.Default
        Me.picAutoIdGen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picAutoIdGen.Location = New System.Drawing.Point(8, 14)
        Me.picAutoIdGen.Name = "picAutoIdGen"
        Me.picAutoIdGen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picAutoIdGen.Size = New System.Drawing.Size(585, 78)
        Me.picAutoIdGen.TabIndex = 9
        Me.picAutoIdGen.TabStop = True
        '
        '_optAutoIdGen_1
        '
        Me._optAutoIdGen_1.BackColor = System.Drawing.Color.Transparent
        Me._optAutoIdGen_1.Checked = True
        Me._optAutoIdGen_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optAutoIdGen_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optAutoIdGen_1.Location = New System.Drawing.Point(171, 4)
        Me._optAutoIdGen_1.Name = "_optAutoIdGen_1"
        Me._optAutoIdGen_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optAutoIdGen_1.Size = New System.Drawing.Size(73, 21)
        Me._optAutoIdGen_1.TabIndex = 14
        Me._optAutoIdGen_1.TabStop = True
        Me._optAutoIdGen_1.Tag = "2"
        Me._optAutoIdGen_1.Text = "录入提交"
        Me._optAutoIdGen_1.UseVisualStyleBackColor = False
        '
        '_optAutoIdGen_2
        '
        Me._optAutoIdGen_2.BackColor = System.Drawing.Color.Transparent
        Me._optAutoIdGen_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._optAutoIdGen_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optAutoIdGen_2.Location = New System.Drawing.Point(315, 4)
        Me._optAutoIdGen_2.Name = "_optAutoIdGen_2"
        Me._optAutoIdGen_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optAutoIdGen_2.Size = New System.Drawing.Size(177, 21)
        Me._optAutoIdGen_2.TabIndex = 13
        Me._optAutoIdGen_2.TabStop = True
        Me._optAutoIdGen_2.Tag = "3"
        Me._optAutoIdGen_2.Text = "创建档案"
        Me._optAutoIdGen_2.UseVisualStyleBackColor = False
        '
        '_optAutoIdGen_0
        '
        Me._optAutoIdGen_0.BackColor = System.Drawing.Color.Transparent
        Me._optAutoIdGen_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optAutoIdGen_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optAutoIdGen_0.Location = New System.Drawing.Point(35, 4)
        Me._optAutoIdGen_0.Name = "_optAutoIdGen_0"
        Me._optAutoIdGen_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optAutoIdGen_0.Size = New System.Drawing.Size(73, 21)
        Me._optAutoIdGen_0.TabIndex = 12
        Me._optAutoIdGen_0.TabStop = True
        Me._optAutoIdGen_0.Tag = "1"
        Me._optAutoIdGen_0.Text = "录入开始"
        Me._optAutoIdGen_0.UseVisualStyleBackColor = False
        '
        'chkNoBindNoId
        '
        Me.chkNoBindNoId.BackColor = System.Drawing.Color.Transparent
        Me.chkNoBindNoId.Checked = True
        Me.chkNoBindNoId.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNoBindNoId.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNoBindNoId.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNoBindNoId.Location = New System.Drawing.Point(35, 30)
        Me.chkNoBindNoId.Name = "chkNoBindNoId"
        Me.chkNoBindNoId.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNoBindNoId.Size = New System.Drawing.Size(409, 21)
        Me.chkNoBindNoId.TabIndex = 11
        Me.chkNoBindNoId.Tag = "监测到标准ID字段修改时取消已生成的缓存编码"
        Me.chkNoBindNoId.Text = "监测到标准ID字段修改时取消已生成的缓存编码"
        Me.chkNoBindNoId.UseVisualStyleBackColor = False
        '
        'chkNewIdBindChg
        '
        Me.chkNewIdBindChg.BackColor = System.Drawing.Color.Transparent
        Me.chkNewIdBindChg.Checked = True
        Me.chkNewIdBindChg.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNewIdBindChg.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNewIdBindChg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNewIdBindChg.Location = New System.Drawing.Point(35, 56)
        Me.chkNewIdBindChg.Name = "chkNewIdBindChg"
        Me.chkNewIdBindChg.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNewIdBindChg.Size = New System.Drawing.Size(449, 19)
        Me.chkNewIdBindChg.TabIndex = 10
        Me.chkNewIdBindChg.Tag = "监测到标准ID字段的修改时重新生成缓存编码"
        Me.chkNewIdBindChg.Text = "监测到标准ID字段的修改时重新生成缓存编码"
        Me.chkNewIdBindChg.UseVisualStyleBackColor = False
        '
        'frmAutoIdFld
        '
        Me.frmAutoIdFld.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmAutoIdFld.BackColor = System.Drawing.Color.Transparent
        Me.frmAutoIdFld.Controls.Add(Me.grdAutoId)
        Me.frmAutoIdFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmAutoIdFld.Location = New System.Drawing.Point(4, 106)
        Me.frmAutoIdFld.Name = "frmAutoIdFld"
        Me.frmAutoIdFld.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frmAutoIdFld.Size = New System.Drawing.Size(601, 241)
        Me.frmAutoIdFld.TabIndex = 15
        Me.frmAutoIdFld.TabStop = False
        Me.frmAutoIdFld.Tag = "对录入的每个字段添加缓存编码"
        Me.frmAutoIdFld.Text = "对录入的每个字段添加缓存编码"
        '
        'grdAutoId
        '
        Me.grdAutoId.AllowUserToAddRows = False
        Me.grdAutoId.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdAutoId.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdAutoId.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdAutoId.AutoSort = True
        Me.grdAutoId.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdAutoId.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdAutoId.ChkMultiSelect = False
        Me.grdAutoId.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle13.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAutoId.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle13
        Me.grdAutoId.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdAutoId.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdAutoId.ImageValue = Nothing
        Me.grdAutoId.Location = New System.Drawing.Point(8, 16)
        Me.grdAutoId.MultiSelectChecked = False
        Me.grdAutoId.Name = "grdAutoId"
        DataGridViewCellStyle15.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle15.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAutoId.RowHeadersDefaultCellStyle = DataGridViewCellStyle15
        Me.grdAutoId.RowHeadersWidth = 30
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Window
        Me.grdAutoId.RowsDefaultCellStyle = DataGridViewCellStyle9
        Me.grdAutoId.RowTemplate.Height = 23
        Me.grdAutoId.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdAutoId.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdAutoId.Size = New System.Drawing.Size(585, 217)
        Me.grdAutoId.TabIndex = 16
        Me.grdAutoId.Value = Nothing
        Me.grdAutoId.ValueIsIcon = False
        '
        'P1
        '
        Me.P1.Controls.Add(Me.picDynamic)
        Me.P1.Location = New System.Drawing.Point(4, 22)
        Me.P1.Name = "P1"
        Me.P1.Padding = New System.Windows.Forms.Padding(3)
        Me.P1.Size = New System.Drawing.Size(612, 397)
        Me.P1.TabIndex = 1
        Me.P1.Text = "动态赋值"
        Me.P1.UseVisualStyleBackColor = True
        '
        'picDynamic
        '
        Me.picDynamic.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picDynamic.BackColor = System.Drawing.Color.Transparent
        Me.picDynamic.Controls.Add(Me.frmList)
        Me.picDynamic.Controls.Add(Me.frmTree)
        Me.picDynamic.Controls.Add(Me.grdDynamic)
        Me.picDynamic.Cursor = System.Windows.Forms.Cursors.Default
        Me.picDynamic.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picDynamic.Location = New System.Drawing.Point(0, 0)
        Me.picDynamic.Name = "picDynamic"
        Me.picDynamic.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picDynamic.Size = New System.Drawing.Size(613, 435)
        Me.picDynamic.TabIndex = 17
        Me.picDynamic.TabStop = True
        '
        'frmList
        '
        Me.frmList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmList.BackColor = System.Drawing.Color.Transparent
        Me.frmList.Controls.Add(Me.btnMatch)
        Me.frmList.Controls.Add(Me.chkListMia)
        Me.frmList.Controls.Add(Me.chkDistinctFromSelf)
        Me.frmList.Controls.Add(Me.chkNoMatchList)
        Me.frmList.Controls.Add(Me.chkListMulti)
        Me.frmList.Controls.Add(Me.grdList)
        Me.frmList.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmList.Location = New System.Drawing.Point(6, 155)
        Me.frmList.Name = "frmList"
        Me.frmList.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frmList.Size = New System.Drawing.Size(601, 241)
        Me.frmList.TabIndex = 18
        Me.frmList.TabStop = False
        Me.frmList.Tag = "列表检索字典"
        Me.frmList.Text = "列表检索字典"
        '
        'btnMatch
        '
        Me.btnMatch.Location = New System.Drawing.Point(424, 212)
        Me.btnMatch.Name = "btnMatch"
        Me.btnMatch.Size = New System.Drawing.Size(75, 23)
        Me.btnMatch.TabIndex = 24
        Me.btnMatch.Tag = "9999"
        Me.btnMatch.Text = "智能匹配"
        Me.btnMatch.UseVisualStyleBackColor = True
        '
        'chkListMia
        '
        Me.chkListMia.BackColor = System.Drawing.Color.Transparent
        Me.chkListMia.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkListMia.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkListMia.Location = New System.Drawing.Point(424, 16)
        Me.chkListMia.Name = "chkListMia"
        Me.chkListMia.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkListMia.Size = New System.Drawing.Size(171, 37)
        Me.chkListMia.TabIndex = 23
        Me.chkListMia.Tag = "受双击弹出列表字典影响"
        Me.chkListMia.Text = "允许列表值不在范围内"
        Me.chkListMia.UseVisualStyleBackColor = True
        '
        'chkDistinctFromSelf
        '
        Me.chkDistinctFromSelf.Location = New System.Drawing.Point(424, 112)
        Me.chkDistinctFromSelf.Name = "chkDistinctFromSelf"
        Me.chkDistinctFromSelf.Size = New System.Drawing.Size(171, 42)
        Me.chkDistinctFromSelf.TabIndex = 22
        Me.chkDistinctFromSelf.Tag = "受双击弹出列表字典影响"
        Me.chkDistinctFromSelf.Text = "排除本条记录的字典值"
        Me.chkDistinctFromSelf.UseVisualStyleBackColor = True
        '
        'chkNoMatchList
        '
        Me.chkNoMatchList.Location = New System.Drawing.Point(424, 77)
        Me.chkNoMatchList.Name = "chkNoMatchList"
        Me.chkNoMatchList.Size = New System.Drawing.Size(175, 44)
        Me.chkNoMatchList.TabIndex = 21
        Me.chkNoMatchList.Tag = "受双击弹出列表字典影响"
        Me.chkNoMatchList.Text = "标记已用列表项,不弹出已用项"
        Me.chkNoMatchList.UseVisualStyleBackColor = True
        '
        'chkListMulti
        '
        Me.chkListMulti.BackColor = System.Drawing.Color.Transparent
        Me.chkListMulti.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkListMulti.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkListMulti.Location = New System.Drawing.Point(424, 59)
        Me.chkListMulti.Name = "chkListMulti"
        Me.chkListMulti.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkListMulti.Size = New System.Drawing.Size(132, 20)
        Me.chkListMulti.TabIndex = 19
        Me.chkListMulti.Tag = "受双击弹出列表字典影响"
        Me.chkListMulti.Text = "列表项允许多选"
        Me.chkListMulti.UseVisualStyleBackColor = False
        '
        'grdList
        '
        Me.grdList.AllowUserToAddRows = False
        Me.grdList.AllowUserToDeleteRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.grdList.AutoSort = True
        Me.grdList.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdList.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdList.ChkMultiSelect = False
        Me.grdList.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle19.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle19.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle19.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle19.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle19.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle19.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdList.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle19
        Me.grdList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdList.ImageValue = Nothing
        Me.grdList.Location = New System.Drawing.Point(8, 16)
        Me.grdList.MultiSelectChecked = False
        Me.grdList.Name = "grdList"
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdList.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdList.RowHeadersWidth = 30
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        Me.grdList.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.grdList.RowTemplate.Height = 23
        Me.grdList.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdList.Size = New System.Drawing.Size(410, 219)
        Me.grdList.TabIndex = 20
        Me.grdList.Value = Nothing
        Me.grdList.ValueIsIcon = False
        '
        'frmTree
        '
        Me.frmTree.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmTree.BackColor = System.Drawing.Color.Transparent
        Me.frmTree.Controls.Add(Me.chkTreeMia)
        Me.frmTree.Controls.Add(Me.chkCheckDescendant)
        Me.frmTree.Controls.Add(Me.chkTreeMultiSel)
        Me.frmTree.Controls.Add(Me.GroupBox2)
        Me.frmTree.Controls.Add(Me.grpRtn)
        Me.frmTree.Controls.Add(Me.chkNoMatchTree)
        Me.frmTree.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmTree.Location = New System.Drawing.Point(2, 160)
        Me.frmTree.Name = "frmTree"
        Me.frmTree.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frmTree.Size = New System.Drawing.Size(601, 256)
        Me.frmTree.TabIndex = 21
        Me.frmTree.TabStop = False
        Me.frmTree.Tag = "树形检索字典"
        Me.frmTree.Text = "树形检索字典"
        '
        'chkTreeMia
        '
        Me.chkTreeMia.BackColor = System.Drawing.Color.Transparent
        Me.chkTreeMia.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTreeMia.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTreeMia.Location = New System.Drawing.Point(43, 20)
        Me.chkTreeMia.Name = "chkTreeMia"
        Me.chkTreeMia.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTreeMia.Size = New System.Drawing.Size(301, 20)
        Me.chkTreeMia.TabIndex = 39
        Me.chkTreeMia.Tag = "允许树节点值不在范围内"
        Me.chkTreeMia.Text = "允许树节点值不在范围内"
        Me.chkTreeMia.UseVisualStyleBackColor = True
        '
        'chkCheckDescendant
        '
        Me.chkCheckDescendant.AccessibleDescription = ""
        Me.chkCheckDescendant.AutoSize = True
        Me.chkCheckDescendant.Location = New System.Drawing.Point(66, 65)
        Me.chkCheckDescendant.Name = "chkCheckDescendant"
        Me.chkCheckDescendant.Size = New System.Drawing.Size(216, 16)
        Me.chkCheckDescendant.TabIndex = 38
        Me.chkCheckDescendant.Tag = "勾选了上层节点自动勾选所有下层节点"
        Me.chkCheckDescendant.Text = "勾选了上层节点自动勾选所有下层节点"
        Me.chkCheckDescendant.UseVisualStyleBackColor = True
        '
        'chkTreeMultiSel
        '
        Me.chkTreeMultiSel.AutoSize = True
        Me.chkTreeMultiSel.Location = New System.Drawing.Point(43, 44)
        Me.chkTreeMultiSel.Name = "chkTreeMultiSel"
        Me.chkTreeMultiSel.Size = New System.Drawing.Size(60, 16)
        Me.chkTreeMultiSel.TabIndex = 37
        Me.chkTreeMultiSel.Tag = "允许选择多个值"
        Me.chkTreeMultiSel.Text = "多选项"
        Me.chkTreeMultiSel.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me._optTreeFill_0)
        Me.GroupBox2.Controls.Add(Me._optTreeFill_1)
        Me.GroupBox2.Location = New System.Drawing.Point(43, 90)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(488, 55)
        Me.GroupBox2.TabIndex = 36
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Tag = "自动填充动态关联字段"
        Me.GroupBox2.Text = "自动填充动态关联字段"
        '
        '_optTreeFill_0
        '
        Me._optTreeFill_0.BackColor = System.Drawing.Color.Transparent
        Me._optTreeFill_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optTreeFill_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optTreeFill_0.Location = New System.Drawing.Point(21, 20)
        Me._optTreeFill_0.Name = "_optTreeFill_0"
        Me._optTreeFill_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optTreeFill_0.Size = New System.Drawing.Size(173, 20)
        Me._optTreeFill_0.TabIndex = 33
        Me._optTreeFill_0.TabStop = True
        Me._optTreeFill_0.Tag = "选择关联字段存贮字段"
        Me._optTreeFill_0.Text = "选择关联字段存贮字段"
        Me._optTreeFill_0.UseVisualStyleBackColor = False
        '
        '_optTreeFill_1
        '
        Me._optTreeFill_1.BackColor = System.Drawing.Color.Transparent
        Me._optTreeFill_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optTreeFill_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optTreeFill_1.Location = New System.Drawing.Point(270, 21)
        Me._optTreeFill_1.Name = "_optTreeFill_1"
        Me._optTreeFill_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optTreeFill_1.Size = New System.Drawing.Size(173, 19)
        Me._optTreeFill_1.TabIndex = 32
        Me._optTreeFill_1.TabStop = True
        Me._optTreeFill_1.Tag = "选择关联字段显示字段"
        Me._optTreeFill_1.Text = "选择关联字段显示字段"
        Me._optTreeFill_1.UseVisualStyleBackColor = False
        '
        'grpRtn
        '
        Me.grpRtn.Controls.Add(Me.Radio_key)
        Me.grpRtn.Controls.Add(Me.Radio_text)
        Me.grpRtn.Location = New System.Drawing.Point(43, 162)
        Me.grpRtn.Name = "grpRtn"
        Me.grpRtn.Size = New System.Drawing.Size(488, 56)
        Me.grpRtn.TabIndex = 35
        Me.grpRtn.TabStop = False
        Me.grpRtn.Tag = "弹出窗口回车到列表"
        Me.grpRtn.Text = "弹出窗口回车到列表"
        '
        'Radio_key
        '
        Me.Radio_key.AutoSize = True
        Me.Radio_key.Location = New System.Drawing.Point(270, 22)
        Me.Radio_key.Name = "Radio_key"
        Me.Radio_key.Size = New System.Drawing.Size(47, 16)
        Me.Radio_key.TabIndex = 1
        Me.Radio_key.Tag = "返回关键字字段值"
        Me.Radio_key.Text = "关键字"
        Me.Radio_key.UseVisualStyleBackColor = True
        '
        'Radio_text
        '
        Me.Radio_text.AutoSize = True
        Me.Radio_text.Checked = True
        Me.Radio_text.Location = New System.Drawing.Point(21, 22)
        Me.Radio_text.Name = "Radio_text"
        Me.Radio_text.Size = New System.Drawing.Size(71, 16)
        Me.Radio_text.TabIndex = 0
        Me.Radio_text.TabStop = True
        Me.Radio_text.Tag = "列表中可见文本"
        Me.Radio_text.Text = "列表文本"
        Me.Radio_text.UseVisualStyleBackColor = True
        '
        'chkNoMatchTree
        '
        Me.chkNoMatchTree.Location = New System.Drawing.Point(43, 219)
        Me.chkNoMatchTree.Name = "chkNoMatchTree"
        Me.chkNoMatchTree.Size = New System.Drawing.Size(400, 24)
        Me.chkNoMatchTree.TabIndex = 34
        Me.chkNoMatchTree.Tag = "用于支持树形候选字典的以月份或其它方式来归档支持动态调整上级结构"
        Me.chkNoMatchTree.Text = "用于支持树形候选字典的以月份或其它方式来归档支持动态调整上级结构"
        Me.chkNoMatchTree.UseVisualStyleBackColor = True
        '
        'grdDynamic
        '
        Me.grdDynamic.AllowUserToAddRows = False
        Me.grdDynamic.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdDynamic.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdDynamic.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdDynamic.AutoSort = True
        Me.grdDynamic.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdDynamic.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdDynamic.ChkMultiSelect = False
        Me.grdDynamic.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle10.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDynamic.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle10
        Me.grdDynamic.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdDynamic.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdDynamic.ImageValue = Nothing
        Me.grdDynamic.Location = New System.Drawing.Point(6, 16)
        Me.grdDynamic.MultiSelectChecked = False
        Me.grdDynamic.Name = "grdDynamic"
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle16.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDynamic.RowHeadersDefaultCellStyle = DataGridViewCellStyle16
        Me.grdDynamic.RowHeadersWidth = 30
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.Window
        Me.grdDynamic.RowsDefaultCellStyle = DataGridViewCellStyle14
        Me.grdDynamic.RowTemplate.Height = 23
        Me.grdDynamic.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDynamic.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDynamic.Size = New System.Drawing.Size(601, 136)
        Me.grdDynamic.TabIndex = 23
        Me.grdDynamic.Value = Nothing
        Me.grdDynamic.ValueIsIcon = False
        '
        'Page2dBarcode
        '
        Me.Page2dBarcode.Controls.Add(Me.GroupBox3)
        Me.Page2dBarcode.Controls.Add(Me.GrpUseType)
        Me.Page2dBarcode.Location = New System.Drawing.Point(4, 22)
        Me.Page2dBarcode.Name = "Page2dBarcode"
        Me.Page2dBarcode.Padding = New System.Windows.Forms.Padding(3)
        Me.Page2dBarcode.Size = New System.Drawing.Size(612, 397)
        Me.Page2dBarcode.TabIndex = 2
        Me.Page2dBarcode.Tag = "9999"
        Me.Page2dBarcode.Text = "二维码装订"
        Me.Page2dBarcode.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.BackColor = System.Drawing.Color.Transparent
        Me.GroupBox3.Controls.Add(Me.grd2dBarcodeBind)
        Me.GroupBox3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox3.Location = New System.Drawing.Point(5, 143)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.GroupBox3.Size = New System.Drawing.Size(601, 210)
        Me.GroupBox3.TabIndex = 38
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Tag = "二维码装订字段"
        Me.GroupBox3.Text = "二维码装订字段"
        '
        'grd2dBarcodeBind
        '
        Me.grd2dBarcodeBind.AllowUserToAddRows = False
        Me.grd2dBarcodeBind.AllowUserToDeleteRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd2dBarcodeBind.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.grd2dBarcodeBind.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grd2dBarcodeBind.AutoSort = True
        Me.grd2dBarcodeBind.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd2dBarcodeBind.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd2dBarcodeBind.ChkMultiSelect = False
        Me.grd2dBarcodeBind.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd2dBarcodeBind.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grd2dBarcodeBind.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd2dBarcodeBind.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd2dBarcodeBind.ImageValue = Nothing
        Me.grd2dBarcodeBind.Location = New System.Drawing.Point(8, 19)
        Me.grd2dBarcodeBind.MultiSelectChecked = False
        Me.grd2dBarcodeBind.Name = "grd2dBarcodeBind"
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd2dBarcodeBind.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.grd2dBarcodeBind.RowHeadersWidth = 30
        DataGridViewCellStyle11.BackColor = System.Drawing.SystemColors.Window
        Me.grd2dBarcodeBind.RowsDefaultCellStyle = DataGridViewCellStyle11
        Me.grd2dBarcodeBind.RowTemplate.Height = 23
        Me.grd2dBarcodeBind.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd2dBarcodeBind.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd2dBarcodeBind.Size = New System.Drawing.Size(585, 183)
        Me.grd2dBarcodeBind.TabIndex = 16
        Me.grd2dBarcodeBind.Value = Nothing
        Me.grd2dBarcodeBind.ValueIsIcon = False
        '
        'GrpUseType
        '
        Me.GrpUseType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrpUseType.Controls.Add(Me.chkInputStr)
        Me.GrpUseType.Controls.Add(Me.Label4)
        Me.GrpUseType.Controls.Add(Me.Label3)
        Me.GrpUseType.Controls.Add(Me.optUseType1)
        Me.GrpUseType.Controls.Add(Me.optUseType2)
        Me.GrpUseType.Location = New System.Drawing.Point(6, 6)
        Me.GrpUseType.Name = "GrpUseType"
        Me.GrpUseType.Size = New System.Drawing.Size(601, 131)
        Me.GrpUseType.TabIndex = 37
        Me.GrpUseType.TabStop = False
        Me.GrpUseType.Tag = "应用流程类型"
        Me.GrpUseType.Text = "应用流程类型"
        '
        'chkInputStr
        '
        Me.chkInputStr.AutoSize = True
        Me.chkInputStr.Location = New System.Drawing.Point(39, 105)
        Me.chkInputStr.Name = "chkInputStr"
        Me.chkInputStr.Size = New System.Drawing.Size(336, 16)
        Me.chkInputStr.TabIndex = 39
        Me.chkInputStr.Text = "允许扫码直接向编码字段写入，不需要选择编码报告并提前生成"
        Me.chkInputStr.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(37, 85)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(413, 12)
        Me.Label4.TabIndex = 35
        Me.Label4.Tag = "503"
        Me.Label4.Text = "样本接收和流转流程"""
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(37, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(353, 12)
        Me.Label3.TabIndex = 34
        Me.Label3.Tag = "502"
        Me.Label3.Text = "需要有自动编码的标准流程（样本入库流程）"
        '
        'optUseType1
        '
        Me.optUseType1.BackColor = System.Drawing.Color.Transparent
        Me.optUseType1.Checked = True
        Me.optUseType1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optUseType1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optUseType1.Location = New System.Drawing.Point(21, 20)
        Me.optUseType1.Name = "optUseType1"
        Me.optUseType1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optUseType1.Size = New System.Drawing.Size(532, 20)
        Me.optUseType1.TabIndex = 33
        Me.optUseType1.TabStop = True
        Me.optUseType1.Tag = "6"
        Me.optUseType1.Text = "需要有自动编码的标准流程（样本入库流程）"
        Me.optUseType1.UseVisualStyleBackColor = False
        '
        'optUseType2
        '
        Me.optUseType2.BackColor = System.Drawing.Color.Transparent
        Me.optUseType2.Cursor = System.Windows.Forms.Cursors.Default
        Me.optUseType2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optUseType2.Location = New System.Drawing.Point(21, 63)
        Me.optUseType2.Name = "optUseType2"
        Me.optUseType2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optUseType2.Size = New System.Drawing.Size(532, 19)
        Me.optUseType2.TabIndex = 32
        Me.optUseType2.Tag = "7"
        Me.optUseType2.Text = "样本接收和流转流程"
        Me.optUseType2.UseVisualStyleBackColor = False
        '
        'P3
        '
        Me.P3.Controls.Add(Me.Label5)
        Me.P3.Controls.Add(Me.btnInitAutoId)
        Me.P3.Location = New System.Drawing.Point(4, 22)
        Me.P3.Name = "P3"
        Me.P3.Padding = New System.Windows.Forms.Padding(3)
        Me.P3.Size = New System.Drawing.Size(612, 397)
        Me.P3.TabIndex = 3
        Me.P3.Tag = "9999"
        Me.P3.Text = "初始化自动号"
        Me.P3.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(96, 25)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(161, 12)
        Me.Label5.TabIndex = 1
        Me.Label5.Tag = "512"
        Me.Label5.Text = "重置编码用初始化的自动号"
        '
        'btnInitAutoId
        '
        Me.btnInitAutoId.Location = New System.Drawing.Point(17, 18)
        Me.btnInitAutoId.Name = "btnInitAutoId"
        Me.btnInitAutoId.Size = New System.Drawing.Size(75, 23)
        Me.btnInitAutoId.TabIndex = 0
        Me.btnInitAutoId.Tag = "532"
        Me.btnInitAutoId.Text = "初始化自动号"
        Me.btnInitAutoId.UseVisualStyleBackColor = True
        '
        'pageInfoCollection
        '
        Me.pageInfoCollection.Controls.Add(Me.Label7)
        Me.pageInfoCollection.Controls.Add(Me.grdInfoCollection)
        Me.pageInfoCollection.Location = New System.Drawing.Point(4, 22)
        Me.pageInfoCollection.Name = "pageInfoCollection"
        Me.pageInfoCollection.Padding = New System.Windows.Forms.Padding(3)
        Me.pageInfoCollection.Size = New System.Drawing.Size(612, 397)
        Me.pageInfoCollection.TabIndex = 4
        Me.pageInfoCollection.Text = "信息采集"
        Me.pageInfoCollection.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Label7.Location = New System.Drawing.Point(7, 13)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(599, 42)
        Me.Label7.TabIndex = 6
        Me.Label7.Tag = "需要显示二维码的信息采集字段"
        Me.Label7.Text = "需要显示二维码的信息采集字段"
        '
        'grdInfoCollection
        '
        Me.grdInfoCollection.AllowUserToAddRows = False
        Me.grdInfoCollection.AllowUserToDeleteRows = False
        DataGridViewCellStyle17.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdInfoCollection.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle17
        Me.grdInfoCollection.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdInfoCollection.AutoSort = True
        Me.grdInfoCollection.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdInfoCollection.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdInfoCollection.ChkMultiSelect = False
        Me.grdInfoCollection.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle18.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle18.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle18.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle18.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle18.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle18.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdInfoCollection.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle18
        Me.grdInfoCollection.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdInfoCollection.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdInfoCollection.ImageValue = Nothing
        Me.grdInfoCollection.Location = New System.Drawing.Point(6, 58)
        Me.grdInfoCollection.MultiSelectChecked = False
        Me.grdInfoCollection.Name = "grdInfoCollection"
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdInfoCollection.RowHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.grdInfoCollection.RowHeadersWidth = 30
        DataGridViewCellStyle20.BackColor = System.Drawing.SystemColors.Window
        Me.grdInfoCollection.RowsDefaultCellStyle = DataGridViewCellStyle20
        Me.grdInfoCollection.RowTemplate.Height = 23
        Me.grdInfoCollection.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdInfoCollection.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdInfoCollection.Size = New System.Drawing.Size(600, 315)
        Me.grdInfoCollection.TabIndex = 3
        Me.grdInfoCollection.Value = Nothing
        Me.grdInfoCollection.ValueIsIcon = False
        '
        'pageSignature
        '
        Me.pageSignature.Controls.Add(Me.chkHW)
        Me.pageSignature.Controls.Add(Me.chkSignPad)
        Me.pageSignature.Controls.Add(Me.Label6)
        Me.pageSignature.Controls.Add(Me.tvSign)
        Me.pageSignature.Location = New System.Drawing.Point(4, 22)
        Me.pageSignature.Name = "pageSignature"
        Me.pageSignature.Padding = New System.Windows.Forms.Padding(3)
        Me.pageSignature.Size = New System.Drawing.Size(612, 397)
        Me.pageSignature.TabIndex = 5
        Me.pageSignature.Tag = "9999"
        Me.pageSignature.Text = "手印/手写签名"
        Me.pageSignature.UseVisualStyleBackColor = True
        '
        'chkHW
        '
        Me.chkHW.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkHW.AutoSize = True
        Me.chkHW.Location = New System.Drawing.Point(39, 323)
        Me.chkHW.Name = "chkHW"
        Me.chkHW.Size = New System.Drawing.Size(168, 16)
        Me.chkHW.TabIndex = 8
        Me.chkHW.Tag = "9999"
        Me.chkHW.Text = "使用HW手印/手写设备"
        Me.chkHW.UseVisualStyleBackColor = True
        '
        'chkSignPad
        '
        Me.chkSignPad.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkSignPad.AutoSize = True
        Me.chkSignPad.Location = New System.Drawing.Point(24, 301)
        Me.chkSignPad.Name = "chkSignPad"
        Me.chkSignPad.Size = New System.Drawing.Size(132, 16)
        Me.chkSignPad.TabIndex = 7
        Me.chkSignPad.Tag = "9999"
        Me.chkSignPad.Text = "使用SignPad设备"
        Me.chkSignPad.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(24, 18)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(449, 12)
        Me.Label6.TabIndex = 6
        Me.Label6.Tag = "16385"
        Me.Label6.Text = "在需要支持手印/手写签名的字段上选择，这些字段不能设置自动编码"
        '
        'tvSign
        '
        Me.tvSign.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvSign.CheckBoxes = True
        Me.tvSign.HideSelection = False
        Me.tvSign.ItemHeight = 16
        Me.tvSign.LeafOnly = False
        Me.tvSign.Location = New System.Drawing.Point(24, 42)
        Me.tvSign.MultiSelect = True
        Me.tvSign.Name = "tvSign"
        Me.tvSign.Size = New System.Drawing.Size(561, 253)
        Me.tvSign.TabIndex = 5
        '
        'cmdSelStd
        '
        Me.cmdSelStd.BackColor = System.Drawing.Color.Transparent
        Me.cmdSelStd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelStd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelStd.Location = New System.Drawing.Point(576, 47)
        Me.cmdSelStd.Name = "cmdSelStd"
        Me.cmdSelStd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelStd.Size = New System.Drawing.Size(23, 21)
        Me.cmdSelStd.TabIndex = 5
        Me.cmdSelStd.Tag = "9999"
        Me.cmdSelStd.Text = "..."
        Me.cmdSelStd.UseVisualStyleBackColor = False
        '
        'cmdClearStd
        '
        Me.cmdClearStd.BackColor = System.Drawing.Color.Transparent
        Me.cmdClearStd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdClearStd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdClearStd.Location = New System.Drawing.Point(602, 47)
        Me.cmdClearStd.Name = "cmdClearStd"
        Me.cmdClearStd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdClearStd.Size = New System.Drawing.Size(23, 21)
        Me.cmdClearStd.TabIndex = 4
        Me.cmdClearStd.Tag = "9999"
        Me.cmdClearStd.Text = "X"
        Me.cmdClearStd.UseVisualStyleBackColor = False
        Me.cmdClearStd.Visible = False
        '
        'txtStdName
        '
        Me.txtStdName.Location = New System.Drawing.Point(104, 47)
        Me.txtStdName.Name = "txtStdName"
        Me.txtStdName.ReadOnly = True
        Me.txtStdName.Size = New System.Drawing.Size(469, 21)
        Me.txtStdName.TabIndex = 3
        '
        'txtFld
        '
        Me.txtFld.Location = New System.Drawing.Point(104, 16)
        Me.txtFld.Name = "txtFld"
        Me.txtFld.Size = New System.Drawing.Size(469, 21)
        Me.txtFld.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "182"
        Me.Label1.Text = "属于表单(&B):"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(8, 47)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 18)
        Me.Label2.TabIndex = 1
        Me.Label2.Tag = "145"
        Me.Label2.Text = "对应标准工作(&B):"
        '
        'chkDropDownMia
        '
        Me.chkDropDownMia.BackColor = System.Drawing.Color.Transparent
        Me.chkDropDownMia.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDropDownMia.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDropDownMia.Location = New System.Drawing.Point(104, 78)
        Me.chkDropDownMia.Name = "chkDropDownMia"
        Me.chkDropDownMia.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDropDownMia.Size = New System.Drawing.Size(289, 21)
        Me.chkDropDownMia.TabIndex = 28
        Me.chkDropDownMia.Tag = "字典值允许缺失,不强制要求字典有记录"
        Me.chkDropDownMia.Text = "字典值允许缺失,不强制要求字典有记录"
        Me.chkDropDownMia.UseVisualStyleBackColor = False
        Me.chkDropDownMia.Visible = False
        '
        'frmDgn_FldStds
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(639, 568)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.chkDropDownMia)
        Me.Controls.Add(Me.chkRefresh)
        Me.Controls.Add(Me.SSTab1)
        Me.Controls.Add(Me.cmdSelStd)
        Me.Controls.Add(Me.cmdClearStd)
        Me.Controls.Add(Me.txtStdName)
        Me.Controls.Add(Me.txtFld)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 40)
        Me.MaximizeBox = True
        Me.Name = "frmDgn_FldStds"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "689"
        Me.Text = "字段关联字典设置"
        Me.SSTab1.ResumeLayout(False)
        Me.P0.ResumeLayout(False)
        Me.picAutoId.ResumeLayout(False)
        Me.frmAutoId.ResumeLayout(False)
        Me.picAutoIdGen.ResumeLayout(False)
        Me.frmAutoIdFld.ResumeLayout(False)
        CType(Me.grdAutoId, System.ComponentModel.ISupportInitialize).EndInit()
        Me.P1.ResumeLayout(False)
        Me.picDynamic.ResumeLayout(False)
        Me.frmList.ResumeLayout(False)
        CType(Me.grdList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.frmTree.ResumeLayout(False)
        Me.frmTree.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.grpRtn.ResumeLayout(False)
        Me.grpRtn.PerformLayout()
        CType(Me.grdDynamic, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Page2dBarcode.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.grd2dBarcodeBind, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GrpUseType.ResumeLayout(False)
        Me.GrpUseType.PerformLayout()
        Me.P3.ResumeLayout(False)
        Me.P3.PerformLayout()
        Me.pageInfoCollection.ResumeLayout(False)
        CType(Me.grdInfoCollection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pageSignature.ResumeLayout(False)
        Me.pageSignature.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
