Partial Class frmDgn_PrintProp
    Inherits VeltaVia.BaseDialogForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_PrintProp))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.SSTab = New System.Windows.Forms.TabControl()
        Me.page = New System.Windows.Forms.TabPage()
        Me.frmZoom = New System.Windows.Forms.GroupBox()
        Me.txtFitToPagesTall = New System.Windows.Forms.TextBox()
        Me.txtFitToPagesWide = New System.Windows.Forms.TextBox()
        Me.txtZoom = New System.Windows.Forms.TextBox()
        Me.optZoomType1 = New System.Windows.Forms.RadioButton()
        Me.optZoomType0 = New System.Windows.Forms.RadioButton()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.frmPaperSize = New System.Windows.Forms.GroupBox()
        Me.txtPaperHeight = New System.Windows.Forms.TextBox()
        Me.txtPaperWidth = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Frame5 = New System.Windows.Forms.GroupBox()
        Me._optOrientation_1 = New System.Windows.Forms.RadioButton()
        Me._optOrientation_2 = New System.Windows.Forms.RadioButton()
        Me.Frame6 = New System.Windows.Forms.GroupBox()
        Me.txtMarginB = New System.Windows.Forms.TextBox()
        Me.txtMarginR = New System.Windows.Forms.TextBox()
        Me.txtMarginL = New System.Windows.Forms.TextBox()
        Me.txtMarginT = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.chkIgnoreColor = New System.Windows.Forms.CheckBox()
        Me.frmUnit = New System.Windows.Forms.GroupBox()
        Me._optUnit_0 = New System.Windows.Forms.RadioButton()
        Me._optUnit_1 = New System.Windows.Forms.RadioButton()
        Me._optUnit_2 = New System.Windows.Forms.RadioButton()
        Me.cmdSelPaper = New System.Windows.Forms.Button()
        Me.txtPaperSize = New System.Windows.Forms.TextBox()
        Me.HeaderAndFooter = New System.Windows.Forms.TabPage()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LabelFooter = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LabelHeader = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CommandSetFooter = New System.Windows.Forms.Button()
        Me.CommandRemoveFooter = New System.Windows.Forms.Button()
        Me.CommandRemoveHeader = New System.Windows.Forms.Button()
        Me.CommandSetHeader = New System.Windows.Forms.Button()
        Me.Picture1 = New System.Windows.Forms.Panel()
        Me._Line1_1 = New System.Windows.Forms.Label()
        Me._Line1_0 = New System.Windows.Forms.Label()
        Me.Picture2 = New System.Windows.Forms.Panel()
        Me._Line1_2 = New System.Windows.Forms.Label()
        Me._Line1_3 = New System.Windows.Forms.Label()
        Me.CommandCellSelectorHeader = New System.Windows.Forms.Button()
        Me.CommandCellSelectorFooter = New System.Windows.Forms.Button()
        Me.chkFooterFixed = New System.Windows.Forms.CheckBox()
        Me.chkRptFooterFixed = New System.Windows.Forms.CheckBox()
        Me.txtHeader = New System.Windows.Forms.TextBox()
        Me.txtFooter = New System.Windows.Forms.TextBox()
        Me.Expression = New System.Windows.Forms.TabPage()
        Me.GridVars = New Ocx11.MyGrid()
        Me.LabelPrintVar = New System.Windows.Forms.Label()
        Me.TblInvoice = New System.Windows.Forms.TabPage()
        Me.chkOverprint = New System.Windows.Forms.CheckBox()
        Me.fraPrintFlds = New System.Windows.Forms.GroupBox()
        Me.cmdSelRng = New System.Windows.Forms.Button()
        Me.txtPrintFlds = New System.Windows.Forms.RichTextBox()
        Me.hiddenFlds = New System.Windows.Forms.TabPage()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cmdSelFldsNotPrint = New System.Windows.Forms.Button()
        Me.cboNotPrintArea = New Ocx11.MyCbo()
        Me.txtFldsNotPrint = New System.Windows.Forms.TextBox()
        Me.Advanced = New System.Windows.Forms.TabPage()
        Me.optCustomWaterMarking = New System.Windows.Forms.RadioButton()
        Me.optSysWaterMarking = New System.Windows.Forms.RadioButton()
        Me.optNoWaterMarking = New System.Windows.Forms.RadioButton()
        Me.btnWaterMarkingSetting = New System.Windows.Forms.Button()
        Me.Frame4 = New System.Windows.Forms.GroupBox()
        Me.txtWebFooter = New System.Windows.Forms.TextBox()
        Me.txtWebHeader = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.chkRefreshHeight = New System.Windows.Forms.CheckBox()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.PictureBulb = New System.Windows.Forms.Button()
        Me.SSTab.SuspendLayout()
        Me.page.SuspendLayout()
        Me.frmZoom.SuspendLayout()
        Me.frmPaperSize.SuspendLayout()
        Me.Frame5.SuspendLayout()
        Me.Frame6.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.frmUnit.SuspendLayout()
        Me.HeaderAndFooter.SuspendLayout()
        Me.Picture1.SuspendLayout()
        Me.Picture2.SuspendLayout()
        Me.Expression.SuspendLayout()
        CType(Me.GridVars, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TblInvoice.SuspendLayout()
        Me.fraPrintFlds.SuspendLayout()
        Me.hiddenFlds.SuspendLayout()
        Me.Advanced.SuspendLayout()
        Me.Frame4.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(369, 333)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Tag = "cmdCancel"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(282, 333)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Tag = "cmdOK"
        Me.cmdOk.Text = "确认(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'SSTab
        '
        Me.SSTab.Controls.Add(Me.page)
        Me.SSTab.Controls.Add(Me.HeaderAndFooter)
        Me.SSTab.Controls.Add(Me.Expression)
        Me.SSTab.Controls.Add(Me.TblInvoice)
        Me.SSTab.Controls.Add(Me.hiddenFlds)
        Me.SSTab.Controls.Add(Me.Advanced)
        Me.SSTab.ItemSize = New System.Drawing.Size(cstCustomPaper, 18)
        Me.SSTab.Location = New System.Drawing.Point(5, 5)
        Me.SSTab.Name = "SSTab"
        Me.SSTab.SelectedIndex = 0
        Me.SSTab.Size = New System.Drawing.Size(445, 322)
        Me.SSTab.TabIndex = 2
        '
        'page
        '
        Me.page.Controls.Add(Me.frmZoom)
        Me.page.Controls.Add(Me.Label7)
        Me.page.Controls.Add(Me.frmPaperSize)
        Me.page.Controls.Add(Me.Frame5)
        Me.page.Controls.Add(Me.Frame6)
        Me.page.Controls.Add(Me.Frame1)
        Me.page.Controls.Add(Me.frmUnit)
        Me.page.Controls.Add(Me.cmdSelPaper)
        Me.page.Controls.Add(Me.txtPaperSize)
        Me.page.Location = New System.Drawing.Point(4, 22)
        Me.page.Name = "page"
        Me.page.Size = New System.Drawing.Size(437, 296)
        Me.page.TabIndex = 0
        Me.page.Tag = "纸张"
        Me.page.Text = "页面"
        '
        'frmZoom
        '
        Me.frmZoom.Controls.Add(Me.txtFitToPagesTall)
        Me.frmZoom.Controls.Add(Me.txtFitToPagesWide)
        Me.frmZoom.Controls.Add(Me.txtZoom)
        Me.frmZoom.Controls.Add(Me.optZoomType1)
        Me.frmZoom.Controls.Add(Me.optZoomType0)
        Me.frmZoom.Controls.Add(Me.Label19)
        Me.frmZoom.Controls.Add(Me.Label12)
        Me.frmZoom.Controls.Add(Me.Label11)
        Me.frmZoom.Enabled = False
        Me.frmZoom.Location = New System.Drawing.Point(7, 222)
        Me.frmZoom.Name = "frmZoom"
        Me.frmZoom.Size = New System.Drawing.Size(422, 71)
        Me.frmZoom.TabIndex = 65
        Me.frmZoom.TabStop = False
        Me.frmZoom.Tag = "缩放"
        Me.frmZoom.Text = "缩放"
        '
        'txtFitToPagesTall
        '
        Me.txtFitToPagesTall.Location = New System.Drawing.Point(216, 37)
        Me.txtFitToPagesTall.Name = "txtFitToPagesTall"
        Me.txtFitToPagesTall.Size = New System.Drawing.Size(53, 21)
        Me.txtFitToPagesTall.TabIndex = 12
        '
        'txtFitToPagesWide
        '
        Me.txtFitToPagesWide.Location = New System.Drawing.Point(121, 37)
        Me.txtFitToPagesWide.Name = "txtFitToPagesWide"
        Me.txtFitToPagesWide.Size = New System.Drawing.Size(53, 21)
        Me.txtFitToPagesWide.TabIndex = 11
        '
        'txtZoom
        '
        Me.txtZoom.Location = New System.Drawing.Point(121, 15)
        Me.txtZoom.Name = "txtZoom"
        Me.txtZoom.Size = New System.Drawing.Size(53, 21)
        Me.txtZoom.TabIndex = 10
        Me.txtZoom.Text = "200"
        '
        'optZoomType1
        '
        Me.optZoomType1.AutoSize = True
        Me.optZoomType1.Location = New System.Drawing.Point(6, 39)
        Me.optZoomType1.Name = "optZoomType1"
        Me.optZoomType1.Size = New System.Drawing.Size(65, 16)
        Me.optZoomType1.TabIndex = 9
        Me.optZoomType1.Tag = "适应页面"
        Me.optZoomType1.Text = "适应页面"
        Me.optZoomType1.UseVisualStyleBackColor = True
        '
        'optZoomType0
        '
        Me.optZoomType0.AutoSize = True
        Me.optZoomType0.Checked = True
        Me.optZoomType0.Location = New System.Drawing.Point(6, 17)
        Me.optZoomType0.Name = "optZoomType0"
        Me.optZoomType0.Size = New System.Drawing.Size(83, 16)
        Me.optZoomType0.TabIndex = 8
        Me.optZoomType0.TabStop = True
        Me.optZoomType0.Tag = "按纸张的百分比"
        Me.optZoomType0.Text = "按纸张的百分比"
        Me.optZoomType0.UseVisualStyleBackColor = True
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(276, 41)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(29, 12)
        Me.Label19.TabIndex = 7
        Me.Label19.Tag = "长"
        Me.Label19.Text = "长(&H)"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(181, 41)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(29, 12)
        Me.Label12.TabIndex = 5
        Me.Label12.Tag = "宽"
        Me.Label12.Text = "宽(&W)"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(178, 19)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(59, 12)
        Me.Label11.TabIndex = 3
        Me.Label11.Tag = "缩放值"
        Me.Label11.Text = "缩放值(&A)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(12, 112)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(65, 12)
        Me.Label7.TabIndex = 37
        Me.Label7.Tag = "纸张大小"
        Me.Label7.Text = "纸张大小(&P)"
        '
        'frmPaperSize
        '
        Me.frmPaperSize.BackColor = System.Drawing.SystemColors.Control
        Me.frmPaperSize.Controls.Add(Me.txtPaperHeight)
        Me.frmPaperSize.Controls.Add(Me.txtPaperWidth)
        Me.frmPaperSize.Controls.Add(Me.Label9)
        Me.frmPaperSize.Controls.Add(Me.Label8)
        Me.frmPaperSize.Enabled = False
        Me.frmPaperSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmPaperSize.Location = New System.Drawing.Point(6, 136)
        Me.frmPaperSize.Name = "frmPaperSize"
        Me.frmPaperSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frmPaperSize.Size = New System.Drawing.Size(273, 81)
        Me.frmPaperSize.TabIndex = 22
        Me.frmPaperSize.TabStop = False
        Me.frmPaperSize.Tag = "用户定义纸张"
        Me.frmPaperSize.Text = "用户定义(&F)"
        '
        'txtPaperHeight
        '
        Me.txtPaperHeight.AcceptsReturn = True
        Me.txtPaperHeight.BackColor = System.Drawing.SystemColors.Window
        Me.txtPaperHeight.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPaperHeight.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPaperHeight.Location = New System.Drawing.Point(82, 48)
        Me.txtPaperHeight.MaxLength = 0
        Me.txtPaperHeight.Name = "txtPaperHeight"
        Me.txtPaperHeight.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPaperHeight.Size = New System.Drawing.Size(175, 21)
        Me.txtPaperHeight.TabIndex = 41
        '
        'txtPaperWidth
        '
        Me.txtPaperWidth.AcceptsReturn = True
        Me.txtPaperWidth.BackColor = System.Drawing.SystemColors.Window
        Me.txtPaperWidth.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPaperWidth.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPaperWidth.Location = New System.Drawing.Point(82, 20)
        Me.txtPaperWidth.MaxLength = 0
        Me.txtPaperWidth.Name = "txtPaperWidth"
        Me.txtPaperWidth.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPaperWidth.Size = New System.Drawing.Size(175, 21)
        Me.txtPaperWidth.TabIndex = 39
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.SystemColors.Control
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(14, 48)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(41, 12)
        Me.Label9.TabIndex = 40
        Me.Label9.Tag = "高度"
        Me.Label9.Text = "高度(&G)"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.BackColor = System.Drawing.SystemColors.Control
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(14, 20)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(41, 12)
        Me.Label8.TabIndex = 38
        Me.Label8.Tag = "宽度"
        Me.Label8.Text = "宽度(&D)"
        '
        'Frame5
        '
        Me.Frame5.BackColor = System.Drawing.SystemColors.Control
        Me.Frame5.Controls.Add(Me._optOrientation_1)
        Me.Frame5.Controls.Add(Me._optOrientation_2)
        Me.Frame5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame5.Location = New System.Drawing.Point(6, 18)
        Me.Frame5.Name = "Frame5"
        Me.Frame5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame5.Size = New System.Drawing.Size(91, 75)
        Me.Frame5.TabIndex = 23
        Me.Frame5.TabStop = False
        Me.Frame5.Tag = "纸张方向"
        Me.Frame5.Text = "纸张方向(&R)"
        '
        '_optOrientation_1
        '
        Me._optOrientation_1.BackColor = System.Drawing.SystemColors.Control
        Me._optOrientation_1.Checked = True
        Me._optOrientation_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optOrientation_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optOrientation_1.Location = New System.Drawing.Point(8, 18)
        Me._optOrientation_1.Name = "_optOrientation_1"
        Me._optOrientation_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optOrientation_1.Size = New System.Drawing.Size(77, 25)
        Me._optOrientation_1.TabIndex = 25
        Me._optOrientation_1.TabStop = True
        Me._optOrientation_1.Tag = "纵向"
        Me._optOrientation_1.Text = "纵向(&P)"
        Me._optOrientation_1.UseVisualStyleBackColor = False
        '
        '_optOrientation_2
        '
        Me._optOrientation_2.BackColor = System.Drawing.SystemColors.Control
        Me._optOrientation_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._optOrientation_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optOrientation_2.Location = New System.Drawing.Point(8, 44)
        Me._optOrientation_2.Name = "_optOrientation_2"
        Me._optOrientation_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optOrientation_2.Size = New System.Drawing.Size(77, 25)
        Me._optOrientation_2.TabIndex = 24
        Me._optOrientation_2.TabStop = True
        Me._optOrientation_2.Tag = "横向"
        Me._optOrientation_2.Text = "横向(&L)"
        Me._optOrientation_2.UseVisualStyleBackColor = False
        '
        'Frame6
        '
        Me.Frame6.BackColor = System.Drawing.SystemColors.Control
        Me.Frame6.Controls.Add(Me.txtMarginB)
        Me.Frame6.Controls.Add(Me.txtMarginR)
        Me.Frame6.Controls.Add(Me.txtMarginL)
        Me.Frame6.Controls.Add(Me.txtMarginT)
        Me.Frame6.Controls.Add(Me.Label17)
        Me.Frame6.Controls.Add(Me.Label18)
        Me.Frame6.Controls.Add(Me.Label15)
        Me.Frame6.Controls.Add(Me.Label16)
        Me.Frame6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame6.Location = New System.Drawing.Point(101, 18)
        Me.Frame6.Name = "Frame6"
        Me.Frame6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame6.Size = New System.Drawing.Size(200, 75)
        Me.Frame6.TabIndex = 26
        Me.Frame6.TabStop = False
        Me.Frame6.Tag = "页边距"
        Me.Frame6.Text = "页边距"
        '
        'txtMarginB
        '
        Me.txtMarginB.AcceptsReturn = True
        Me.txtMarginB.BackColor = System.Drawing.SystemColors.Window
        Me.txtMarginB.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMarginB.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMarginB.Location = New System.Drawing.Point(143, 46)
        Me.txtMarginB.MaxLength = 10
        Me.txtMarginB.Name = "txtMarginB"
        Me.txtMarginB.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMarginB.Size = New System.Drawing.Size(49, 21)
        Me.txtMarginB.TabIndex = cstShift
        '
        'txtMarginR
        '
        Me.txtMarginR.AcceptsReturn = True
        Me.txtMarginR.BackColor = System.Drawing.SystemColors.Window
        Me.txtMarginR.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMarginR.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMarginR.Location = New System.Drawing.Point(143, 20)
        Me.txtMarginR.MaxLength = 10
        Me.txtMarginR.Name = "txtMarginR"
        Me.txtMarginR.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMarginR.Size = New System.Drawing.Size(49, 21)
        Me.txtMarginR.TabIndex = 29
        '
        'txtMarginL
        '
        Me.txtMarginL.AcceptsReturn = True
        Me.txtMarginL.BackColor = System.Drawing.SystemColors.Window
        Me.txtMarginL.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMarginL.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMarginL.Location = New System.Drawing.Point(41, 20)
        Me.txtMarginL.MaxLength = 10
        Me.txtMarginL.Name = "txtMarginL"
        Me.txtMarginL.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMarginL.Size = New System.Drawing.Size(49, 21)
        Me.txtMarginL.TabIndex = 28
        '
        'txtMarginT
        '
        Me.txtMarginT.AcceptsReturn = True
        Me.txtMarginT.BackColor = System.Drawing.SystemColors.Window
        Me.txtMarginT.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMarginT.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMarginT.Location = New System.Drawing.Point(41, 46)
        Me.txtMarginT.MaxLength = 10
        Me.txtMarginT.Name = "txtMarginT"
        Me.txtMarginT.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMarginT.Size = New System.Drawing.Size(49, 21)
        Me.txtMarginT.TabIndex = 27
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.BackColor = System.Drawing.Color.Transparent
        Me.Label17.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label17.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label17.Location = New System.Drawing.Point(11, 50)
        Me.Label17.Name = "Label17"
        Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label17.Size = New System.Drawing.Size(29, 12)
        Me.Label17.TabIndex = 34
        Me.Label17.Tag = "下:"
        Me.Label17.Text = "下(&W):"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.BackColor = System.Drawing.Color.Transparent
        Me.Label18.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label18.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label18.Location = New System.Drawing.Point(101, 50)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(47, 12)
        Me.Label18.TabIndex = 33
        Me.Label18.Tag = "右:"
        Me.Label18.Text = "右(&G):"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label15.Location = New System.Drawing.Point(11, 24)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(35, 12)
        Me.Label15.TabIndex = 32
        Me.Label15.Tag = "上:"
        Me.Label15.Text = "上(&A):"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.BackColor = System.Drawing.Color.Transparent
        Me.Label16.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label16.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label16.Location = New System.Drawing.Point(101, 24)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(41, 12)
        Me.Label16.TabIndex = 31
        Me.Label16.Tag = "左:"
        Me.Label16.Text = "左(&L):"
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.chkIgnoreColor)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(306, 18)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(123, 75)
        Me.Frame1.TabIndex = 35
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "彩色"
        Me.Frame1.Text = "色彩"
        '
        'chkIgnoreColor
        '
        Me.chkIgnoreColor.BackColor = System.Drawing.SystemColors.Control
        Me.chkIgnoreColor.Checked = True
        Me.chkIgnoreColor.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIgnoreColor.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIgnoreColor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIgnoreColor.Location = New System.Drawing.Point(10, 16)
        Me.chkIgnoreColor.Name = "chkIgnoreColor"
        Me.chkIgnoreColor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIgnoreColor.Size = New System.Drawing.Size(103, 19)
        Me.chkIgnoreColor.TabIndex = 36
        Me.chkIgnoreColor.Tag = "使用缺省颜色"
        Me.chkIgnoreColor.Text = "使用缺省颜色(&U)"
        Me.chkIgnoreColor.UseVisualStyleBackColor = False
        '
        'frmUnit
        '
        Me.frmUnit.BackColor = System.Drawing.SystemColors.Control
        Me.frmUnit.Controls.Add(Me._optUnit_0)
        Me.frmUnit.Controls.Add(Me._optUnit_1)
        Me.frmUnit.Controls.Add(Me._optUnit_2)
        Me.frmUnit.Enabled = False
        Me.frmUnit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frmUnit.Location = New System.Drawing.Point(284, 136)
        Me.frmUnit.Name = "frmUnit"
        Me.frmUnit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frmUnit.Size = New System.Drawing.Size(145, 81)
        Me.frmUnit.TabIndex = cstCustomPaper
        Me.frmUnit.TabStop = False
        Me.frmUnit.Tag = "单位"
        Me.frmUnit.Text = "单位(&N)"
        '
        '_optUnit_0
        '
        Me._optUnit_0.BackColor = System.Drawing.SystemColors.Control
        Me._optUnit_0.Checked = True
        Me._optUnit_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optUnit_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optUnit_0.Location = New System.Drawing.Point(12, 14)
        Me._optUnit_0.Name = "_optUnit_0"
        Me._optUnit_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optUnit_0.Size = New System.Drawing.Size(113, 19)
        Me._optUnit_0.TabIndex = 45
        Me._optUnit_0.TabStop = True
        Me._optUnit_0.Tag = "百分之一英寸"
        Me._optUnit_0.Text = "百分之一英寸(&H)"
        Me._optUnit_0.UseVisualStyleBackColor = False
        '
        '_optUnit_1
        '
        Me._optUnit_1.BackColor = System.Drawing.SystemColors.Control
        Me._optUnit_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optUnit_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optUnit_1.Location = New System.Drawing.Point(12, 34)
        Me._optUnit_1.Name = "_optUnit_1"
        Me._optUnit_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optUnit_1.Size = New System.Drawing.Size(113, 19)
        Me._optUnit_1.TabIndex = 44
        Me._optUnit_1.TabStop = True
        Me._optUnit_1.Tag = "毫米"
        Me._optUnit_1.Text = "毫米(&M)"
        Me._optUnit_1.UseVisualStyleBackColor = False
        '
        '_optUnit_2
        '
        Me._optUnit_2.BackColor = System.Drawing.SystemColors.Control
        Me._optUnit_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._optUnit_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optUnit_2.Location = New System.Drawing.Point(12, 54)
        Me._optUnit_2.Name = "_optUnit_2"
        Me._optUnit_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optUnit_2.Size = New System.Drawing.Size(113, 19)
        Me._optUnit_2.TabIndex = 43
        Me._optUnit_2.TabStop = True
        Me._optUnit_2.Tag = "英寸"
        Me._optUnit_2.Text = "英寸(&I)"
        Me._optUnit_2.UseVisualStyleBackColor = False
        '
        'cmdSelPaper
        '
        Me.cmdSelPaper.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelPaper.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelPaper.Enabled = False
        Me.cmdSelPaper.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelPaper.Location = New System.Drawing.Point(400, 109)
        Me.cmdSelPaper.Name = "cmdSelPaper"
        Me.cmdSelPaper.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelPaper.Size = New System.Drawing.Size(29, 21)
        Me.cmdSelPaper.TabIndex = 61
        Me.cmdSelPaper.Text = "..."
        Me.cmdSelPaper.UseVisualStyleBackColor = True
        '
        'txtPaperSize
        '
        Me.txtPaperSize.AcceptsReturn = True
        Me.txtPaperSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtPaperSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPaperSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPaperSize.Location = New System.Drawing.Point(83, 109)
        Me.txtPaperSize.MaxLength = 0
        Me.txtPaperSize.Name = "txtPaperSize"
        Me.txtPaperSize.ReadOnly = True
        Me.txtPaperSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPaperSize.Size = New System.Drawing.Size(309, 21)
        Me.txtPaperSize.TabIndex = 62
        '
        'HeaderAndFooter
        '
        Me.HeaderAndFooter.Controls.Add(Me.Label2)
        Me.HeaderAndFooter.Controls.Add(Me.LabelFooter)
        Me.HeaderAndFooter.Controls.Add(Me.Label3)
        Me.HeaderAndFooter.Controls.Add(Me.LabelHeader)
        Me.HeaderAndFooter.Controls.Add(Me.Label1)
        Me.HeaderAndFooter.Controls.Add(Me.Label4)
        Me.HeaderAndFooter.Controls.Add(Me.CommandSetFooter)
        Me.HeaderAndFooter.Controls.Add(Me.CommandRemoveFooter)
        Me.HeaderAndFooter.Controls.Add(Me.CommandRemoveHeader)
        Me.HeaderAndFooter.Controls.Add(Me.CommandSetHeader)
        Me.HeaderAndFooter.Controls.Add(Me.Picture1)
        Me.HeaderAndFooter.Controls.Add(Me.Picture2)
        Me.HeaderAndFooter.Controls.Add(Me.CommandCellSelectorHeader)
        Me.HeaderAndFooter.Controls.Add(Me.CommandCellSelectorFooter)
        Me.HeaderAndFooter.Controls.Add(Me.chkFooterFixed)
        Me.HeaderAndFooter.Controls.Add(Me.chkRptFooterFixed)
        Me.HeaderAndFooter.Controls.Add(Me.txtHeader)
        Me.HeaderAndFooter.Controls.Add(Me.txtFooter)
        Me.HeaderAndFooter.Location = New System.Drawing.Point(4, 22)
        Me.HeaderAndFooter.Name = "HeaderAndFooter"
        Me.HeaderAndFooter.Size = New System.Drawing.Size(437, 296)
        Me.HeaderAndFooter.TabIndex = 1
        Me.HeaderAndFooter.Tag = "页眉页脚"
        Me.HeaderAndFooter.Text = "页眉页脚"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(4, 157)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(69, 17)
        Me.Label2.TabIndex = 6
        Me.Label2.Tag = "页脚格式"
        Me.Label2.Text = "页脚格式"
        '
        'LabelFooter
        '
        Me.LabelFooter.BackColor = System.Drawing.SystemColors.Control
        Me.LabelFooter.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelFooter.Font = New System.Drawing.Font("Arial Narrow", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelFooter.ForeColor = System.Drawing.SystemColors.Highlight
        Me.LabelFooter.Location = New System.Drawing.Point(72, 130)
        Me.LabelFooter.Name = "LabelFooter"
        Me.LabelFooter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelFooter.Size = New System.Drawing.Size(357, 25)
        Me.LabelFooter.TabIndex = 7
        Me.LabelFooter.Tag = "10%  & s  CB  =  Basel  Capital     (按   C  )      ENT=  &e 27 % + & 你的大小 "
        Me.LabelFooter.Text = "10%  & s  CB  =  Basel  Capital     (按   C  )      ENT=  &e 27 % + & 你的大小 "
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(2, 52)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(69, 17)
        Me.Label3.TabIndex = 15
        Me.Label3.Tag = "页眉格式"
        Me.Label3.Text = "页眉格式"
        '
        'LabelHeader
        '
        Me.LabelHeader.BackColor = System.Drawing.SystemColors.Control
        Me.LabelHeader.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelHeader.Font = New System.Drawing.Font("Arial Narrow", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelHeader.ForeColor = System.Drawing.SystemColors.Highlight
        Me.LabelHeader.Location = New System.Drawing.Point(74, 24)
        Me.LabelHeader.Name = "LabelHeader"
        Me.LabelHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelHeader.Size = New System.Drawing.Size(353, 25)
        Me.LabelHeader.TabIndex = 16
        Me.LabelHeader.Tag = "13.05      ( P   )   IRR  =   (额应&e   14.05  %     V   )"
        Me.LabelHeader.Text = "13.05      ( P   )   IRR  =   (额应&e   14.05  %     V   )"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(4, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(47, 12)
        Me.Label1.TabIndex = 19
        Me.Label1.Tag = "页眉列表"
        Me.Label1.Text = "页眉列表"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(4, 114)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(47, 12)
        Me.Label4.TabIndex = 21
        Me.Label4.Tag = "页脚列表"
        Me.Label4.Text = "页脚列表"
        '
        'CommandSetFooter
        '
        Me.CommandSetFooter.BackColor = System.Drawing.SystemColors.Control
        Me.CommandSetFooter.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandSetFooter.Enabled = False
        Me.CommandSetFooter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandSetFooter.Location = New System.Drawing.Point(294, 240)
        Me.CommandSetFooter.Name = "CommandSetFooter"
        Me.CommandSetFooter.Size = New System.Drawing.Size(141, 25)
        Me.CommandSetFooter.TabIndex = 3
        Me.CommandSetFooter.Tag = "删除首页页脚"
        Me.CommandSetFooter.Text = "删除首页页脚"
        Me.CommandSetFooter.UseVisualStyleBackColor = True
        Me.CommandSetFooter.Visible = False
        '
        'CommandRemoveFooter
        '
        Me.CommandRemoveFooter.BackColor = System.Drawing.SystemColors.Control
        Me.CommandRemoveFooter.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandRemoveFooter.Enabled = False
        Me.CommandRemoveFooter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandRemoveFooter.Location = New System.Drawing.Point(288, 157)
        Me.CommandRemoveFooter.Name = "CommandRemoveFooter"
        Me.CommandRemoveFooter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandRemoveFooter.Size = New System.Drawing.Size(141, 25)
        Me.CommandRemoveFooter.TabIndex = 4
        Me.CommandRemoveFooter.Tag = "删除页脚列表"
        Me.CommandRemoveFooter.Text = "删除页脚列表"
        Me.CommandRemoveFooter.UseVisualStyleBackColor = True
        '
        'CommandRemoveHeader
        '
        Me.CommandRemoveHeader.BackColor = System.Drawing.SystemColors.Control
        Me.CommandRemoveHeader.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandRemoveHeader.Enabled = False
        Me.CommandRemoveHeader.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandRemoveHeader.Location = New System.Drawing.Point(286, 52)
        Me.CommandRemoveHeader.Name = "CommandRemoveHeader"
        Me.CommandRemoveHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandRemoveHeader.Size = New System.Drawing.Size(141, 25)
        Me.CommandRemoveHeader.TabIndex = 13
        Me.CommandRemoveHeader.Tag = "删除页眉列表"
        Me.CommandRemoveHeader.Text = "删除页眉列表"
        Me.CommandRemoveHeader.UseVisualStyleBackColor = True
        '
        'CommandSetHeader
        '
        Me.CommandSetHeader.BackColor = System.Drawing.SystemColors.Control
        Me.CommandSetHeader.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandSetHeader.Enabled = False
        Me.CommandSetHeader.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandSetHeader.Location = New System.Drawing.Point(146, 240)
        Me.CommandSetHeader.Name = "CommandSetHeader"
        Me.CommandSetHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandSetHeader.Size = New System.Drawing.Size(141, 25)
        Me.CommandSetHeader.TabIndex = 17
        Me.CommandSetHeader.Tag = "删除首页页眉"
        Me.CommandSetHeader.Text = "删除首页页眉"
        Me.CommandSetHeader.UseVisualStyleBackColor = True
        Me.CommandSetHeader.Visible = False
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.Controls.Add(Me._Line1_1)
        Me.Picture1.Controls.Add(Me._Line1_0)
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(48, 10)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(373, 11)
        Me.Picture1.TabIndex = 18
        Me.Picture1.TabStop = True
        '
        '_Line1_1
        '
        Me._Line1_1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._Line1_1.Location = New System.Drawing.Point(20, 4)
        Me._Line1_1.Name = "_Line1_1"
        Me._Line1_1.Size = New System.Drawing.Size(798, 1)
        Me._Line1_1.TabIndex = 0
        '
        '_Line1_0
        '
        Me._Line1_0.BackColor = System.Drawing.Color.White
        Me._Line1_0.Location = New System.Drawing.Point(20, 6)
        Me._Line1_0.Name = "_Line1_0"
        Me._Line1_0.Size = New System.Drawing.Size(780, 1)
        Me._Line1_0.TabIndex = 1
        '
        'Picture2
        '
        Me.Picture2.BackColor = System.Drawing.SystemColors.Control
        Me.Picture2.Controls.Add(Me._Line1_2)
        Me.Picture2.Controls.Add(Me._Line1_3)
        Me.Picture2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture2.Location = New System.Drawing.Point(48, 116)
        Me.Picture2.Name = "Picture2"
        Me.Picture2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture2.Size = New System.Drawing.Size(373, 11)
        Me.Picture2.TabIndex = 20
        Me.Picture2.TabStop = True
        '
        '_Line1_2
        '
        Me._Line1_2.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._Line1_2.Location = New System.Drawing.Point(20, 4)
        Me._Line1_2.Name = "_Line1_2"
        Me._Line1_2.Size = New System.Drawing.Size(780, 1)
        Me._Line1_2.TabIndex = 0
        '
        '_Line1_3
        '
        Me._Line1_3.BackColor = System.Drawing.Color.White
        Me._Line1_3.Location = New System.Drawing.Point(20, 5)
        Me._Line1_3.Name = "_Line1_3"
        Me._Line1_3.Size = New System.Drawing.Size(780, 1)
        Me._Line1_3.TabIndex = 1
        '
        'CommandCellSelectorHeader
        '
        Me.CommandCellSelectorHeader.BackColor = System.Drawing.SystemColors.Control
        Me.CommandCellSelectorHeader.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandCellSelectorHeader.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandCellSelectorHeader.Image = CType(resources.GetObject("CommandCellSelectorHeader.Image"), System.Drawing.Image)
        Me.CommandCellSelectorHeader.Location = New System.Drawing.Point(260, 54)
        Me.CommandCellSelectorHeader.Name = "CommandCellSelectorHeader"
        Me.CommandCellSelectorHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandCellSelectorHeader.Size = New System.Drawing.Size(21, 21)
        Me.CommandCellSelectorHeader.TabIndex = 59
        Me.CommandCellSelectorHeader.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.CommandCellSelectorHeader.UseVisualStyleBackColor = True
        '
        'CommandCellSelectorFooter
        '
        Me.CommandCellSelectorFooter.BackColor = System.Drawing.SystemColors.Control
        Me.CommandCellSelectorFooter.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandCellSelectorFooter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandCellSelectorFooter.Image = CType(resources.GetObject("CommandCellSelectorFooter.Image"), System.Drawing.Image)
        Me.CommandCellSelectorFooter.Location = New System.Drawing.Point(260, 159)
        Me.CommandCellSelectorFooter.Name = "CommandCellSelectorFooter"
        Me.CommandCellSelectorFooter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandCellSelectorFooter.Size = New System.Drawing.Size(21, 21)
        Me.CommandCellSelectorFooter.TabIndex = 60
        Me.CommandCellSelectorFooter.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.CommandCellSelectorFooter.UseVisualStyleBackColor = True
        '
        'chkFooterFixed
        '
        Me.chkFooterFixed.BackColor = System.Drawing.SystemColors.Control
        Me.chkFooterFixed.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkFooterFixed.Enabled = False
        Me.chkFooterFixed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkFooterFixed.Location = New System.Drawing.Point(74, 186)
        Me.chkFooterFixed.Name = "chkFooterFixed"
        Me.chkFooterFixed.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkFooterFixed.Size = New System.Drawing.Size(345, 21)
        Me.chkFooterFixed.TabIndex = 64
        Me.chkFooterFixed.Tag = "尾注位于最后一页底端"
        Me.chkFooterFixed.Text = "尾注位于最后一页底端"
        Me.chkFooterFixed.UseVisualStyleBackColor = False
        '
        'chkRptFooterFixed
        '
        Me.chkRptFooterFixed.BackColor = System.Drawing.SystemColors.Control
        Me.chkRptFooterFixed.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkRptFooterFixed.Enabled = False
        Me.chkRptFooterFixed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkRptFooterFixed.Location = New System.Drawing.Point(74, 208)
        Me.chkRptFooterFixed.Name = "chkRptFooterFixed"
        Me.chkRptFooterFixed.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRptFooterFixed.Size = New System.Drawing.Size(345, 21)
        Me.chkRptFooterFixed.TabIndex = 65
        Me.chkRptFooterFixed.Tag = "底端套打位置"
        Me.chkRptFooterFixed.Text = "底端套打位置"
        Me.chkRptFooterFixed.UseVisualStyleBackColor = False
        '
        'txtHeader
        '
        Me.txtHeader.AcceptsReturn = True
        Me.txtHeader.BackColor = System.Drawing.SystemColors.Window
        Me.txtHeader.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtHeader.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtHeader.Location = New System.Drawing.Point(74, 52)
        Me.txtHeader.MaxLength = 0
        Me.txtHeader.Name = "txtHeader"
        Me.txtHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtHeader.Size = New System.Drawing.Size(209, 21)
        Me.txtHeader.TabIndex = 14
        '
        'txtFooter
        '
        Me.txtFooter.AcceptsReturn = True
        Me.txtFooter.BackColor = System.Drawing.SystemColors.Window
        Me.txtFooter.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFooter.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFooter.Location = New System.Drawing.Point(74, 157)
        Me.txtFooter.MaxLength = 0
        Me.txtFooter.Name = "txtFooter"
        Me.txtFooter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFooter.Size = New System.Drawing.Size(209, 21)
        Me.txtFooter.TabIndex = 5
        '
        'Expression
        '
        Me.Expression.Controls.Add(Me.GridVars)
        Me.Expression.Controls.Add(Me.LabelPrintVar)
        Me.Expression.Location = New System.Drawing.Point(4, 22)
        Me.Expression.Name = "Expression"
        Me.Expression.Size = New System.Drawing.Size(437, 296)
        Me.Expression.TabIndex = 2
        Me.Expression.Tag = "公式定义"
        Me.Expression.Text = "公式定义"
        '
        'GridVars
        '
        Me.GridVars.AllowUserToAddRows = False
        Me.GridVars.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.GridVars.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.GridVars.AutoSort = False
        Me.GridVars.BackgroundColor = System.Drawing.SystemColors.Window
        Me.GridVars.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GridVars.ChkMultiSelect = False
        Me.GridVars.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("新宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.GridVars.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.GridVars.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.GridVars.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.GridVars.ImageValue = Nothing
        Me.GridVars.Location = New System.Drawing.Point(2, 33)
        Me.GridVars.MultiSelect = False
        Me.GridVars.MultiSelectChecked = False
        Me.GridVars.Name = "GridVars"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("新宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.GridVars.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.GridVars.RowHeadersWidth = cstShift
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.GridVars.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.GridVars.RowTemplate.Height = 23
        Me.GridVars.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.GridVars.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.GridVars.Size = New System.Drawing.Size(429, 239)
        Me.GridVars.TabIndex = 8
        Me.GridVars.Value = Nothing
        Me.GridVars.ValueIsIcon = False
        '
        'LabelPrintVar
        '
        Me.LabelPrintVar.BackColor = System.Drawing.SystemColors.Control
        Me.LabelPrintVar.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelPrintVar.Font = New System.Drawing.Font("Arial Narrow", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelPrintVar.ForeColor = System.Drawing.SystemColors.Highlight
        Me.LabelPrintVar.Location = New System.Drawing.Point(2, 13)
        Me.LabelPrintVar.Name = "LabelPrintVar"
        Me.LabelPrintVar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelPrintVar.Size = New System.Drawing.Size(421, 17)
        Me.LabelPrintVar.TabIndex = 10
        Me.LabelPrintVar.Tag = "套打公式定义"
        Me.LabelPrintVar.Text = "定義打印變量"
        '
        'TblInvoice
        '
        Me.TblInvoice.Controls.Add(Me.chkOverprint)
        Me.TblInvoice.Controls.Add(Me.fraPrintFlds)
        Me.TblInvoice.Location = New System.Drawing.Point(4, 22)
        Me.TblInvoice.Name = "TblInvoice"
        Me.TblInvoice.Size = New System.Drawing.Size(437, 296)
        Me.TblInvoice.TabIndex = 3
        Me.TblInvoice.Tag = "套打单据"
        Me.TblInvoice.Text = "套打单据"
        '
        'chkOverprint
        '
        Me.chkOverprint.BackColor = System.Drawing.SystemColors.Control
        Me.chkOverprint.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkOverprint.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkOverprint.Location = New System.Drawing.Point(18, 12)
        Me.chkOverprint.Name = "chkOverprint"
        Me.chkOverprint.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOverprint.Size = New System.Drawing.Size(347, 19)
        Me.chkOverprint.TabIndex = 49
        Me.chkOverprint.Tag = "开始套打(D)"
        Me.chkOverprint.Text = "开始套打(&D)"
        Me.chkOverprint.UseVisualStyleBackColor = False
        '
        'fraPrintFlds
        '
        Me.fraPrintFlds.BackColor = System.Drawing.SystemColors.Control
        Me.fraPrintFlds.Controls.Add(Me.cmdSelRng)
        Me.fraPrintFlds.Controls.Add(Me.txtPrintFlds)
        Me.fraPrintFlds.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraPrintFlds.Location = New System.Drawing.Point(8, 36)
        Me.fraPrintFlds.Name = "fraPrintFlds"
        Me.fraPrintFlds.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraPrintFlds.Size = New System.Drawing.Size(419, 231)
        Me.fraPrintFlds.TabIndex = 46
        Me.fraPrintFlds.TabStop = False
        Me.fraPrintFlds.Tag = "打印域"
        Me.fraPrintFlds.Text = "打印域"
        '
        'cmdSelRng
        '
        Me.cmdSelRng.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelRng.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelRng.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelRng.Location = New System.Drawing.Point(266, 15)
        Me.cmdSelRng.Name = "cmdSelRng"
        Me.cmdSelRng.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelRng.Size = New System.Drawing.Size(145, 25)
        Me.cmdSelRng.TabIndex = 47
        Me.cmdSelRng.Tag = "选择打印域(&A)"
        Me.cmdSelRng.Text = "选择打印域(&A)"
        Me.cmdSelRng.UseVisualStyleBackColor = True
        '
        'txtPrintFlds
        '
        Me.txtPrintFlds.Location = New System.Drawing.Point(8, 44)
        Me.txtPrintFlds.Name = "txtPrintFlds"
        Me.txtPrintFlds.ReadOnly = True
        Me.txtPrintFlds.Size = New System.Drawing.Size(403, 177)
        Me.txtPrintFlds.TabIndex = 48
        Me.txtPrintFlds.Text = ""
        '
        'hiddenFlds
        '
        Me.hiddenFlds.Controls.Add(Me.Label5)
        Me.hiddenFlds.Controls.Add(Me.cmdSelFldsNotPrint)
        Me.hiddenFlds.Controls.Add(Me.cboNotPrintArea)
        Me.hiddenFlds.Controls.Add(Me.txtFldsNotPrint)
        Me.hiddenFlds.Location = New System.Drawing.Point(4, 22)
        Me.hiddenFlds.Name = "hiddenFlds"
        Me.hiddenFlds.Size = New System.Drawing.Size(437, 296)
        Me.hiddenFlds.TabIndex = 4
        Me.hiddenFlds.Tag = "隐藏域"
        Me.hiddenFlds.Text = "隐藏域"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(7, 13)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(71, 12)
        Me.Label5.TabIndex = 53
        Me.Label5.Tag = "区域       方案"
        Me.Label5.Text = "方案                  区域"
        '
        'cmdSelFldsNotPrint
        '
        Me.cmdSelFldsNotPrint.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelFldsNotPrint.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelFldsNotPrint.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelFldsNotPrint.Location = New System.Drawing.Point(285, 10)
        Me.cmdSelFldsNotPrint.Name = "cmdSelFldsNotPrint"
        Me.cmdSelFldsNotPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelFldsNotPrint.Size = New System.Drawing.Size(145, 25)
        Me.cmdSelFldsNotPrint.TabIndex = 50
        Me.cmdSelFldsNotPrint.Tag = "选择隐藏域(&B)"
        Me.cmdSelFldsNotPrint.Text = "选择隐藏域(&B)"
        Me.cmdSelFldsNotPrint.UseVisualStyleBackColor = True
        '
        'cboNotPrintArea
        '
        Me.cboNotPrintArea.BackColor = System.Drawing.SystemColors.Window
        Me.cboNotPrintArea.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboNotPrintArea.DisplayMember = ""
        Me.cboNotPrintArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNotPrintArea.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboNotPrintArea.ItemData = Nothing
        Me.cboNotPrintArea.Location = New System.Drawing.Point(117, 13)
        Me.cboNotPrintArea.Name = "cboNotPrintArea"
        Me.cboNotPrintArea.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboNotPrintArea.Size = New System.Drawing.Size(165, 20)
        Me.cboNotPrintArea.TabIndex = 51
        Me.cboNotPrintArea.ValueMember = ""
        '
        'txtFldsNotPrint
        '
        Me.txtFldsNotPrint.AcceptsReturn = True
        Me.txtFldsNotPrint.BackColor = System.Drawing.SystemColors.Window
        Me.txtFldsNotPrint.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFldsNotPrint.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFldsNotPrint.Location = New System.Drawing.Point(7, 45)
        Me.txtFldsNotPrint.MaxLength = 0
        Me.txtFldsNotPrint.Multiline = True
        Me.txtFldsNotPrint.Name = "txtFldsNotPrint"
        Me.txtFldsNotPrint.ReadOnly = True
        Me.txtFldsNotPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFldsNotPrint.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtFldsNotPrint.Size = New System.Drawing.Size(423, 223)
        Me.txtFldsNotPrint.TabIndex = 52
        '
        'Advanced
        '
        Me.Advanced.Controls.Add(Me.optCustomWaterMarking)
        Me.Advanced.Controls.Add(Me.optSysWaterMarking)
        Me.Advanced.Controls.Add(Me.optNoWaterMarking)
        Me.Advanced.Controls.Add(Me.btnWaterMarkingSetting)
        Me.Advanced.Controls.Add(Me.Frame4)
        Me.Advanced.Controls.Add(Me.Frame2)
        Me.Advanced.Location = New System.Drawing.Point(4, 22)
        Me.Advanced.Name = "Advanced"
        Me.Advanced.Size = New System.Drawing.Size(437, 296)
        Me.Advanced.TabIndex = 5
        Me.Advanced.Tag = "高级"
        Me.Advanced.Text = "高级"
        '
        'optCustomWaterMarking
        '
        Me.optCustomWaterMarking.AutoSize = True
        Me.optCustomWaterMarking.Location = New System.Drawing.Point(185, 220)
        Me.optCustomWaterMarking.Name = "optCustomWaterMarking"
        Me.optCustomWaterMarking.Size = New System.Drawing.Size(83, 16)
        Me.optCustomWaterMarking.TabIndex = 70
        Me.optCustomWaterMarking.Text = "自定义打印"
        Me.optCustomWaterMarking.UseVisualStyleBackColor = True
        '
        'optSysWaterMarking
        '
        Me.optSysWaterMarking.AutoSize = True
        Me.optSysWaterMarking.Location = New System.Drawing.Point(108, 220)
        Me.optSysWaterMarking.Name = "optSysWaterMarking"
        Me.optSysWaterMarking.Size = New System.Drawing.Size(71, 16)
        Me.optSysWaterMarking.TabIndex = 69
        Me.optSysWaterMarking.Text = "采用水印"
        Me.optSysWaterMarking.UseVisualStyleBackColor = True
        '
        'optNoWaterMarking
        '
        Me.optNoWaterMarking.AutoSize = True
        Me.optNoWaterMarking.Checked = True
        Me.optNoWaterMarking.Location = New System.Drawing.Point(19, 220)
        Me.optNoWaterMarking.Name = "optNoWaterMarking"
        Me.optNoWaterMarking.Size = New System.Drawing.Size(83, 16)
        Me.optNoWaterMarking.TabIndex = 68
        Me.optNoWaterMarking.TabStop = True
        Me.optNoWaterMarking.Text = "不采用水印"
        Me.optNoWaterMarking.UseVisualStyleBackColor = True
        '
        'btnWaterMarkingSetting
        '
        Me.btnWaterMarkingSetting.Location = New System.Drawing.Point(274, 217)
        Me.btnWaterMarkingSetting.Name = "btnWaterMarkingSetting"
        Me.btnWaterMarkingSetting.Size = New System.Drawing.Size(75, 23)
        Me.btnWaterMarkingSetting.TabIndex = 67
        Me.btnWaterMarkingSetting.Tag = "水印设置"
        Me.btnWaterMarkingSetting.Text = "水印设置"
        Me.btnWaterMarkingSetting.UseVisualStyleBackColor = True
        '
        'Frame4
        '
        Me.Frame4.BackColor = System.Drawing.SystemColors.Control
        Me.Frame4.Controls.Add(Me.txtWebFooter)
        Me.Frame4.Controls.Add(Me.txtWebHeader)
        Me.Frame4.Controls.Add(Me.Label14)
        Me.Frame4.Controls.Add(Me.Label13)
        Me.Frame4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame4.Location = New System.Drawing.Point(7, 17)
        Me.Frame4.Name = "Frame4"
        Me.Frame4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame4.Size = New System.Drawing.Size(421, 125)
        Me.Frame4.TabIndex = 54
        Me.Frame4.TabStop = False
        Me.Frame4.Tag = "web单据的页眉和页脚"
        Me.Frame4.Text = "web单据的页眉和页脚"
        '
        'txtWebFooter
        '
        Me.txtWebFooter.AcceptsReturn = True
        Me.txtWebFooter.BackColor = System.Drawing.SystemColors.Window
        Me.txtWebFooter.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtWebFooter.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtWebFooter.Location = New System.Drawing.Point(12, 92)
        Me.txtWebFooter.MaxLength = 100
        Me.txtWebFooter.Name = "txtWebFooter"
        Me.txtWebFooter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtWebFooter.Size = New System.Drawing.Size(393, 21)
        Me.txtWebFooter.TabIndex = 56
        '
        'txtWebHeader
        '
        Me.txtWebHeader.AcceptsReturn = True
        Me.txtWebHeader.BackColor = System.Drawing.SystemColors.Window
        Me.txtWebHeader.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtWebHeader.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtWebHeader.Location = New System.Drawing.Point(12, 40)
        Me.txtWebHeader.MaxLength = 100
        Me.txtWebHeader.Name = "txtWebHeader"
        Me.txtWebHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtWebHeader.Size = New System.Drawing.Size(393, 21)
        Me.txtWebHeader.TabIndex = 55
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.Color.Transparent
        Me.Label14.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label14.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label14.Location = New System.Drawing.Point(12, 74)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(41, 12)
        Me.Label14.TabIndex = 58
        Me.Label14.Tag = "页脚"
        Me.Label14.Text = "页脚(&F)"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.BackColor = System.Drawing.Color.Transparent
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Location = New System.Drawing.Point(12, 22)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(41, 12)
        Me.Label13.TabIndex = 57
        Me.Label13.Tag = "页眉"
        Me.Label13.Text = "页眉(&E)"
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.chkRefreshHeight)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(7, 153)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(421, 55)
        Me.Frame2.TabIndex = 66
        Me.Frame2.TabStop = False
        Me.Frame2.Tag = "表格套打高级选项"
        Me.Frame2.Text = "表格套打高级选项"
        '
        'chkRefreshHeight
        '
        Me.chkRefreshHeight.AutoSize = True
        Me.chkRefreshHeight.BackColor = System.Drawing.SystemColors.Control
        Me.chkRefreshHeight.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkRefreshHeight.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkRefreshHeight.Location = New System.Drawing.Point(12, 24)
        Me.chkRefreshHeight.Name = "chkRefreshHeight"
        Me.chkRefreshHeight.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRefreshHeight.Size = New System.Drawing.Size(390, 16)
        Me.chkRefreshHeight.TabIndex = 67
        Me.chkRefreshHeight.Tag = "““自适应套打区域””则不重新计算某些区域高度"
        Me.chkRefreshHeight.Text = "““自适应套打区域””则不重新计算表尾高(&T)"
        Me.chkRefreshHeight.UseVisualStyleBackColor = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Page.ico")
        '
        'PictureBulb
        '
        Me.PictureBulb.BackColor = System.Drawing.SystemColors.Control
        Me.PictureBulb.Cursor = System.Windows.Forms.Cursors.Default
        Me.PictureBulb.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PictureBulb.Image = CType(resources.GetObject("PictureBulb.Image"), System.Drawing.Image)
        Me.PictureBulb.Location = New System.Drawing.Point(225, 337)
        Me.PictureBulb.Name = "PictureBulb"
        Me.PictureBulb.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PictureBulb.Size = New System.Drawing.Size(21, 21)
        Me.PictureBulb.TabIndex = 60
        Me.PictureBulb.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.PictureBulb.UseVisualStyleBackColor = True
        Me.PictureBulb.Visible = False
        '
        'frmDgn_PrintProp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(454, 370)
        Me.Controls.Add(Me.PictureBulb)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.SSTab)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmDgn_PrintProp"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "套打属性"
        Me.Text = "套打属性"
        Me.SSTab.ResumeLayout(False)
        Me.page.ResumeLayout(False)
        Me.page.PerformLayout()
        Me.frmZoom.ResumeLayout(False)
        Me.frmZoom.PerformLayout()
        Me.frmPaperSize.ResumeLayout(False)
        Me.frmPaperSize.PerformLayout()
        Me.Frame5.ResumeLayout(False)
        Me.Frame6.ResumeLayout(False)
        Me.Frame6.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        Me.frmUnit.ResumeLayout(False)
        Me.HeaderAndFooter.ResumeLayout(False)
        Me.HeaderAndFooter.PerformLayout()
        Me.Picture1.ResumeLayout(False)
        Me.Picture2.ResumeLayout(False)
        Me.Expression.ResumeLayout(False)
        CType(Me.GridVars, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TblInvoice.ResumeLayout(False)
        Me.fraPrintFlds.ResumeLayout(False)
        Me.hiddenFlds.ResumeLayout(False)
        Me.hiddenFlds.PerformLayout()
        Me.Advanced.ResumeLayout(False)
        Me.Advanced.PerformLayout()
        Me.Frame4.ResumeLayout(False)
        Me.Frame4.PerformLayout()
        Me.Frame2.ResumeLayout(False)
        Me.Frame2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
