Partial Class frmRun_PopList
    Inherits BaseDialogForm
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRun_PopList))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.picTool = New System.Windows.Forms.Panel
        Me.cmdFilter1 = New System.Windows.Forms.Button
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.cmdFilter = New System.Windows.Forms.Button
        Me.tv = New Ocx11.MyTree
        Me.picRight = New System.Windows.Forms.Panel
        Me.sptGrid = New System.Windows.Forms.SplitContainer
        Me.grd = New Ocx11.MyGrid
        Me.framePage = New System.Windows.Forms.GroupBox
        Me.txtPagesize = New System.Windows.Forms.TextBox
        Me.chkSplitPage = New System.Windows.Forms.CheckBox
        Me.chkMulti = New System.Windows.Forms.CheckBox
        Me.txtPage = New System.Windows.Forms.TextBox
        Me.Lbl_EveryPage = New System.Windows.Forms.Label
        Me.LabPage = New System.Windows.Forms.Label
        Me.LabToPageNum = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lblRecNum = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me._lblPage_0 = New System.Windows.Forms.Label
        Me._lblPage_1 = New System.Windows.Forms.Label
        Me._lblPage_2 = New System.Windows.Forms.Label
        Me._lblPage_3 = New System.Windows.Forms.Label
        Me._lblline_0 = New System.Windows.Forms.Label
        Me.lblPageNum = New System.Windows.Forms.Label
        Me.grdSelect = New Ocx11.MyGrid
        Me.stBar = New System.Windows.Forms.StatusBar
        Me.imlToolbarIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lblPage = New System.Windows.Forms.Label
        Me.lblline = New System.Windows.Forms.Label
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.tbExpandAllOrCollapseAll = New System.Windows.Forms.ToolStripButton
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.picTool.SuspendLayout()
        Me.picRight.SuspendLayout()
        Me.sptGrid.Panel1.SuspendLayout()
        Me.sptGrid.Panel2.SuspendLayout()
        Me.sptGrid.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.framePage.SuspendLayout()
        CType(Me.grdSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'picTool
        '
        Me.picTool.BackColor = System.Drawing.SystemColors.Control
        Me.picTool.Controls.Add(Me.cmdFilter1)
        Me.picTool.Controls.Add(Me.txtFilter)
        Me.picTool.Controls.Add(Me.cmdCancel)
        Me.picTool.Controls.Add(Me.cmdOk)
        Me.picTool.Controls.Add(Me.cmdFilter)
        Me.picTool.Cursor = System.Windows.Forms.Cursors.Default
        Me.picTool.Dock = System.Windows.Forms.DockStyle.Top
        Me.picTool.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picTool.Location = New System.Drawing.Point(0, 0)
        Me.picTool.Name = "picTool"
        Me.picTool.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picTool.Size = New System.Drawing.Size(1008, 35)
        Me.picTool.TabIndex = 21
        Me.picTool.TabStop = True
        '
        'cmdFilter1
        '
        Me.cmdFilter1.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFilter1.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFilter1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFilter1.Location = New System.Drawing.Point(224, 8)
        Me.cmdFilter1.Name = "cmdFilter1"
        Me.cmdFilter1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFilter1.Size = New System.Drawing.Size(99, 25)
        Me.cmdFilter1.TabIndex = 1
        Me.cmdFilter1.Tag = "终止"
        Me.cmdFilter1.Text = "条件过滤(&A)"
        Me.cmdFilter1.UseVisualStyleBackColor = True
        '
        'txtFilter
        '
        Me.txtFilter.Location = New System.Drawing.Point(4, 10)
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(214, 21)
        Me.txtFilter.TabIndex = 0
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right))
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(920, 7)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(77, 25)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Tag = "取消"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right))
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(837, 7)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(77, 25)
        Me.cmdOk.TabIndex = 8
        Me.cmdOk.Tag = "确定"
        Me.cmdOk.Text = "确定(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdFilter
        '
        Me.cmdFilter.BackColor = System.Drawing.SystemColors.Control
        Me.cmdFilter.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdFilter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdFilter.Location = New System.Drawing.Point(329, 8)
        Me.cmdFilter.Name = "cmdFilter"
        Me.cmdFilter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdFilter.Size = New System.Drawing.Size(108, 25)
        Me.cmdFilter.TabIndex = 2
        Me.cmdFilter.Tag = "过滤"
        Me.cmdFilter.Text = "应用过滤(&F)"
        Me.cmdFilter.UseVisualStyleBackColor = True
        '
        'tv
        '
        Me.tv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv.HideSelection = False
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(0, 31)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.Size = New System.Drawing.Size(236, 584)
        Me.tv.TabIndex = 3
        '
        'picRight
        '
        Me.picRight.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picRight.BackColor = System.Drawing.SystemColors.Control
        Me.picRight.Controls.Add(Me.sptGrid)
        Me.picRight.Cursor = System.Windows.Forms.Cursors.Default
        Me.picRight.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picRight.Location = New System.Drawing.Point(0, 0)
        Me.picRight.Name = "picRight"
        Me.picRight.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picRight.Size = New System.Drawing.Size(768, 615)
        Me.picRight.TabIndex = 1
        Me.picRight.TabStop = True
        '
        'sptGrid
        '
        Me.sptGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sptGrid.Location = New System.Drawing.Point(0, 0)
        Me.sptGrid.Name = "sptGrid"
        Me.sptGrid.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'sptGrid.Panel1
        '
        Me.sptGrid.Panel1.Controls.Add(Me.grd)
        Me.sptGrid.Panel1.Controls.Add(Me.framePage)
        '
        'sptGrid.Panel2
        '
        Me.sptGrid.Panel2.Controls.Add(Me.grdSelect)
        Me.sptGrid.Panel2.Controls.Add(Me.stBar)
        Me.sptGrid.Panel2MinSize = 0
        Me.sptGrid.Size = New System.Drawing.Size(768, 615)
        Me.sptGrid.SplitterDistance = 444
        Me.sptGrid.TabIndex = 26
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
        Me.grd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.grd.FilteringEnabled = True
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(0, 31)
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
        Me.grd.Size = New System.Drawing.Size(768, 413)
        Me.grd.TabIndex = 7
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'framePage
        '
        Me.framePage.BackColor = System.Drawing.SystemColors.Control
        Me.framePage.Controls.Add(Me.txtPagesize)
        Me.framePage.Controls.Add(Me.chkSplitPage)
        Me.framePage.Controls.Add(Me.chkMulti)
        Me.framePage.Controls.Add(Me.txtPage)
        Me.framePage.Controls.Add(Me.Lbl_EveryPage)
        Me.framePage.Controls.Add(Me.LabPage)
        Me.framePage.Controls.Add(Me.LabToPageNum)
        Me.framePage.Controls.Add(Me.Label6)
        Me.framePage.Controls.Add(Me.Label4)
        Me.framePage.Controls.Add(Me.lblRecNum)
        Me.framePage.Controls.Add(Me.Label7)
        Me.framePage.Controls.Add(Me._lblPage_0)
        Me.framePage.Controls.Add(Me._lblPage_1)
        Me.framePage.Controls.Add(Me._lblPage_2)
        Me.framePage.Controls.Add(Me._lblPage_3)
        Me.framePage.Controls.Add(Me._lblline_0)
        Me.framePage.Controls.Add(Me.lblPageNum)
        Me.framePage.Dock = System.Windows.Forms.DockStyle.Top
        Me.framePage.ForeColor = System.Drawing.SystemColors.ControlText
        Me.framePage.Location = New System.Drawing.Point(0, 0)
        Me.framePage.Name = "framePage"
        Me.framePage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.framePage.Size = New System.Drawing.Size(768, 31)
        Me.framePage.TabIndex = 8
        Me.framePage.TabStop = False
        '
        'txtPagesize
        '
        Me.txtPagesize.AcceptsReturn = True
        Me.txtPagesize.BackColor = System.Drawing.Color.FromArgb(CType(CType(127, Byte), Integer), CType(CType(191, Byte), Integer), CType(CType(103, Byte), Integer))
        Me.txtPagesize.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPagesize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPagesize.ForeColor = System.Drawing.Color.Black
        Me.txtPagesize.Location = New System.Drawing.Point(572, 12)
        Me.txtPagesize.MaxLength = 8
        Me.txtPagesize.Name = "txtPagesize"
        Me.txtPagesize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPagesize.Size = New System.Drawing.Size(39, 14)
        Me.txtPagesize.TabIndex = 8
        Me.txtPagesize.Text = "00"
        Me.txtPagesize.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkSplitPage
        '
        Me.chkSplitPage.BackColor = System.Drawing.Color.Transparent
        Me.chkSplitPage.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSplitPage.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.chkSplitPage.Location = New System.Drawing.Point(456, 10)
        Me.chkSplitPage.Name = "chkSplitPage"
        Me.chkSplitPage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSplitPage.Size = New System.Drawing.Size(63, 18)
        Me.chkSplitPage.TabIndex = 4
        Me.chkSplitPage.Tag = "（&P)"
        Me.chkSplitPage.Text = "分页(&P)"
        Me.chkSplitPage.UseVisualStyleBackColor = True
        '
        'chkMulti
        '
        Me.chkMulti.BackColor = System.Drawing.Color.Transparent
        Me.chkMulti.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkMulti.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.chkMulti.Location = New System.Drawing.Point(616, 10)
        Me.chkMulti.Name = "chkMulti"
        Me.chkMulti.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkMulti.Size = New System.Drawing.Size(66, 18)
        Me.chkMulti.TabIndex = 5
        Me.chkMulti.Tag = "多选（&M)"
        Me.chkMulti.Text = "多选(&M)"
        Me.chkMulti.UseVisualStyleBackColor = True
        '
        'txtPage
        '
        Me.txtPage.AcceptsReturn = True
        Me.txtPage.BackColor = System.Drawing.Color.FromArgb(CType(CType(127, Byte), Integer), CType(CType(191, Byte), Integer), CType(CType(103, Byte), Integer))
        Me.txtPage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPage.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPage.ForeColor = System.Drawing.Color.Black
        Me.txtPage.Location = New System.Drawing.Point(376, 12)
        Me.txtPage.MaxLength = 8
        Me.txtPage.Name = "txtPage"
        Me.txtPage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPage.Size = New System.Drawing.Size(45, 14)
        Me.txtPage.TabIndex = 4
        Me.txtPage.Text = "00"
        Me.txtPage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Lbl_EveryPage
        '
        Me.Lbl_EveryPage.AutoSize = True
        Me.Lbl_EveryPage.BackColor = System.Drawing.SystemColors.Control
        Me.Lbl_EveryPage.Cursor = System.Windows.Forms.Cursors.Default
        Me.Lbl_EveryPage.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Lbl_EveryPage.Location = New System.Drawing.Point(523, 12)
        Me.Lbl_EveryPage.Name = "Lbl_EveryPage"
        Me.Lbl_EveryPage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Lbl_EveryPage.Size = New System.Drawing.Size(59, 12)
        Me.Lbl_EveryPage.TabIndex = cstSpace2
        Me.Lbl_EveryPage.Tag = "每页"
        Me.Lbl_EveryPage.Text = "每页记录"
        Me.Lbl_EveryPage.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabPage
        '
        Me.LabPage.AutoSize = True
        Me.LabPage.BackColor = System.Drawing.Color.Transparent
        Me.LabPage.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabPage.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.LabPage.Location = New System.Drawing.Point(428, 12)
        Me.LabPage.Name = "LabPage"
        Me.LabPage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabPage.Size = New System.Drawing.Size(17, 12)
        Me.LabPage.TabIndex = 19
        Me.LabPage.Tag = "页"
        Me.LabPage.Text = "页"
        '
        'LabToPageNum
        '
        Me.LabToPageNum.AutoSize = True
        Me.LabToPageNum.BackColor = System.Drawing.Color.Transparent
        Me.LabToPageNum.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabToPageNum.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.LabToPageNum.Location = New System.Drawing.Point(340, 12)
        Me.LabToPageNum.Name = "LabToPageNum"
        Me.LabToPageNum.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabToPageNum.Size = New System.Drawing.Size(29, 12)
        Me.LabToPageNum.TabIndex = 18
        Me.LabToPageNum.Tag = "第"
        Me.LabToPageNum.Text = "第"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label6.Location = New System.Drawing.Point(72, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(41, 12)
        Me.Label6.TabIndex = 17
        Me.Label6.Tag = "共合计"
        Me.Label6.Text = "共合计"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label4.Location = New System.Drawing.Point(266, 12)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(35, 12)
        Me.Label4.TabIndex = 16
        Me.Label4.Tag = "页，共"
        Me.Label4.Text = "页，共"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblRecNum
        '
        Me.lblRecNum.AutoSize = True
        Me.lblRecNum.BackColor = System.Drawing.Color.Transparent
        Me.lblRecNum.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblRecNum.ForeColor = System.Drawing.Color.Red
        Me.lblRecNum.Location = New System.Drawing.Point(40, 12)
        Me.lblRecNum.Name = "lblRecNum"
        Me.lblRecNum.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblRecNum.Size = New System.Drawing.Size(11, 12)
        Me.lblRecNum.TabIndex = 15
        Me.lblRecNum.Text = "0"
        Me.lblRecNum.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Label7.Location = New System.Drawing.Point(4, 12)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(17, 12)
        Me.Label7.TabIndex = 14
        Me.Label7.Tag = "笔"
        Me.Label7.Text = "笔"
        '
        '_lblPage_0
        '
        Me._lblPage_0.AutoSize = True
        Me._lblPage_0.BackColor = System.Drawing.SystemColors.Control
        Me._lblPage_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._lblPage_0.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._lblPage_0.Location = New System.Drawing.Point(122, 12)
        Me._lblPage_0.Name = "_lblPage_0"
        Me._lblPage_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lblPage_0.Size = New System.Drawing.Size(29, 12)
        Me._lblPage_0.TabIndex = 13
        Me._lblPage_0.Tag = "首页"
        Me._lblPage_0.Text = "首页"
        '
        '_lblPage_1
        '
        Me._lblPage_1.AutoSize = True
        Me._lblPage_1.BackColor = System.Drawing.SystemColors.Control
        Me._lblPage_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._lblPage_1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._lblPage_1.Location = New System.Drawing.Point(157, 12)
        Me._lblPage_1.Name = "_lblPage_1"
        Me._lblPage_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lblPage_1.Size = New System.Drawing.Size(29, 12)
        Me._lblPage_1.TabIndex = 12
        Me._lblPage_1.Tag = "上页"
        Me._lblPage_1.Text = "上页"
        '
        '_lblPage_2
        '
        Me._lblPage_2.AutoSize = True
        Me._lblPage_2.BackColor = System.Drawing.SystemColors.Control
        Me._lblPage_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._lblPage_2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._lblPage_2.Location = New System.Drawing.Point(191, 12)
        Me._lblPage_2.Name = "_lblPage_2"
        Me._lblPage_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lblPage_2.Size = New System.Drawing.Size(29, 12)
        Me._lblPage_2.TabIndex = 11
        Me._lblPage_2.Tag = "下页"
        Me._lblPage_2.Text = "下页"
        '
        '_lblPage_3
        '
        Me._lblPage_3.AutoSize = True
        Me._lblPage_3.BackColor = System.Drawing.SystemColors.Control
        Me._lblPage_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._lblPage_3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._lblPage_3.Location = New System.Drawing.Point(226, 12)
        Me._lblPage_3.Name = "_lblPage_3"
        Me._lblPage_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._lblPage_3.Size = New System.Drawing.Size(29, 12)
        Me._lblPage_3.TabIndex = 10
        Me._lblPage_3.Tag = "末页"
        Me._lblPage_3.Text = "末页"
        '
        '_lblline_0
        '
        Me._lblline_0.BackColor = System.Drawing.Color.Red
        Me._lblline_0.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._lblline_0.ForeColor = System.Drawing.Color.Black
        Me._lblline_0.Location = New System.Drawing.Point(496, 12)
        Me._lblline_0.Name = "_lblline_0"
        Me._lblline_0.Size = New System.Drawing.Size(26, 10)
        Me._lblline_0.TabIndex = 21
        Me._lblline_0.Text = "Label1"
        Me._lblline_0.Visible = False
        '
        'lblPageNum
        '
        Me.lblPageNum.AutoSize = True
        Me.lblPageNum.BackColor = System.Drawing.Color.Transparent
        Me.lblPageNum.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPageNum.ForeColor = System.Drawing.Color.Red
        Me.lblPageNum.Location = New System.Drawing.Point(298, 12)
        Me.lblPageNum.Name = "lblPageNum"
        Me.lblPageNum.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPageNum.Size = New System.Drawing.Size(23, 12)
        Me.lblPageNum.TabIndex = 9
        Me.lblPageNum.Text = "99"
        '
        'grdSelect
        '
        Me.grdSelect.AllowUserToAddRows = False
        Me.grdSelect.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdSelect.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdSelect.AutoSort = True
        Me.grdSelect.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdSelect.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdSelect.ChkMultiSelect = False
        Me.grdSelect.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdSelect.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdSelect.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdSelect.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdSelect.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdSelect.ImageValue = Nothing
        Me.grdSelect.Location = New System.Drawing.Point(0, 0)
        Me.grdSelect.MultiSelectChecked = False
        Me.grdSelect.Name = "grdSelect"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdSelect.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdSelect.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.grdSelect.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.grdSelect.RowTemplate.Height = 23
        Me.grdSelect.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdSelect.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdSelect.Size = New System.Drawing.Size(768, 134)
        Me.grdSelect.TabIndex = 0
        Me.grdSelect.Value = Nothing
        Me.grdSelect.ValueIsIcon = False
        '
        'stBar
        '
        Me.stBar.Location = New System.Drawing.Point(0, 134)
        Me.stBar.Name = "stBar"
        Me.stBar.Size = New System.Drawing.Size(768, 33)
        Me.stBar.TabIndex = 25
        '
        'imlToolbarIcons
        '
        Me.imlToolbarIcons.ImageStream = CType(resources.GetObject("imlToolbarIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlToolbarIcons.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.imlToolbarIcons.Images.SetKeyName(0, "")
        Me.imlToolbarIcons.Images.SetKeyName(1, "")
        Me.imlToolbarIcons.Images.SetKeyName(2, "")
        Me.imlToolbarIcons.Images.SetKeyName(3, "")
        Me.imlToolbarIcons.Images.SetKeyName(4, "")
        Me.imlToolbarIcons.Images.SetKeyName(5, "")
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imlTreeIcons.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblPage
        '
        Me.lblPage.Location = New System.Drawing.Point(0, 0)
        Me.lblPage.Name = "lblPage"
        Me.lblPage.Size = New System.Drawing.Size(100, 23)
        Me.lblPage.TabIndex = 0
        '
        'lblline
        '
        Me.lblline.Location = New System.Drawing.Point(0, 0)
        Me.lblline.Name = "lblline"
        Me.lblline.Size = New System.Drawing.Size(100, 23)
        Me.lblline.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 35)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.tv)
        Me.SplitContainer1.Panel1.Controls.Add(Me.ToolStrip1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.picRight)
        Me.SplitContainer1.Size = New System.Drawing.Size(1008, 615)
        Me.SplitContainer1.SplitterDistance = 236
        Me.SplitContainer1.TabIndex = 22
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbExpandAllOrCollapseAll})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Padding = New System.Windows.Forms.Padding(0, 7, 1, 0)
        Me.ToolStrip1.Size = New System.Drawing.Size(236, 31)
        Me.ToolStrip1.TabIndex = 4
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tbExpandAllOrCollapseAll
        '
        Me.tbExpandAllOrCollapseAll.Image = CType(resources.GetObject("tbExpandAllOrCollapseAll.Image"), System.Drawing.Image)
        Me.tbExpandAllOrCollapseAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbExpandAllOrCollapseAll.Name = "tbExpandAllOrCollapseAll"
        Me.tbExpandAllOrCollapseAll.Size = New System.Drawing.Size(76, 21)
        Me.tbExpandAllOrCollapseAll.Text = "全部展开"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        Me.ImageList1.Images.SetKeyName(2, "")
        '
        'frmRun_PopList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(1008, 650)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.picTool)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MaximizeBox = True
        Me.Name = "frmRun_PopList"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "多页下拉选择"
        Me.Text = "frmRun_PopList"
        Me.picTool.ResumeLayout(False)
        Me.picTool.PerformLayout()
        Me.picRight.ResumeLayout(False)
        Me.sptGrid.Panel1.ResumeLayout(False)
        Me.sptGrid.Panel2.ResumeLayout(False)
        Me.sptGrid.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.framePage.ResumeLayout(False)
        Me.framePage.PerformLayout()
        CType(Me.grdSelect, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
