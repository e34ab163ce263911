<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpAuth
    Inherits VeltaVia.BaseDialogForm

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
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grdAuth = New Ocx11.MyGrid()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.cboReadScope = New Ocx11.MyCbo()
        Me.lblMarkSelScope = New System.Windows.Forms.Label()
        Me.grpDanCond = New System.Windows.Forms.GroupBox()
        Me.btnSel = New System.Windows.Forms.Button()
        Me.txtExpDesc = New System.Windows.Forms.TextBox()
        Me.chkFld5 = New System.Windows.Forms.CheckBox()
        Me.cboFld4 = New Ocx11.MyCbo()
        Me.chkFld4 = New System.Windows.Forms.CheckBox()
        Me.cboFld3 = New Ocx11.MyCbo()
        Me.chkFld3 = New System.Windows.Forms.CheckBox()
        Me.cboFld2 = New Ocx11.MyCbo()
        Me.chkFld2 = New System.Windows.Forms.CheckBox()
        Me.cboFld1 = New Ocx11.MyCbo()
        Me.chkFld1 = New System.Windows.Forms.CheckBox()
        Me.grpAddCond = New System.Windows.Forms.GroupBox()
        Me.chkBySub = New System.Windows.Forms.CheckBox()
        Me.chkInProc = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.tvFldHidden = New Ocx11.MyTree()
        Me.lblMarkHideItemScope = New System.Windows.Forms.Label()
        Me.cboHidden = New System.Windows.Forms.ComboBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.chkSelfUpd = New System.Windows.Forms.CheckBox()
        Me.tvFldEdit = New Ocx11.MyTree()
        Me.cboEdit = New System.Windows.Forms.ComboBox()
        Me.lblMarkFillableItemScope = New System.Windows.Forms.Label()
        Me.btnAddRole = New System.Windows.Forms.Button()
        Me.btnAddUser = New System.Windows.Forms.Button()
        Me.btnDelRole = New System.Windows.Forms.Button()
        Me.btnDesigner = New System.Windows.Forms.Button()
        Me.lblOpRole = New System.Windows.Forms.Label()
        CType(Me.grdAuth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.grpDanCond.SuspendLayout()
        Me.grpAddCond.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(577, 435)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 23)
        Me.btnOk.TabIndex = 0
        Me.btnOk.Tag = "复制"
        Me.btnOk.Text = "&OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(577, 464)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Tag = "复制"
        Me.btnCancel.Text = "&Cancel"
        '
        'grdAuth
        '
        Me.grdAuth.AllowUserToAddRows = False
        Me.grdAuth.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdAuth.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdAuth.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdAuth.AutoSort = True
        Me.grdAuth.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdAuth.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdAuth.ChkMultiSelect = False
        Me.grdAuth.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAuth.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdAuth.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdAuth.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdAuth.ImageValue = Nothing
        Me.grdAuth.Location = New System.Drawing.Point(12, 38)
        Me.grdAuth.MultiSelect = False
        Me.grdAuth.MultiSelectChecked = False
        Me.grdAuth.Name = "grdAuth"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("微软雅黑", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAuth.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdAuth.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.grdAuth.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.grdAuth.RowTemplate.Height = 23
        Me.grdAuth.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdAuth.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdAuth.Size = New System.Drawing.Size(549, 204)
        Me.grdAuth.TabIndex = 2
        Me.grdAuth.Value = Nothing
        Me.grdAuth.ValueIsIcon = False
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(13, 257)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(549, 230)
        Me.TabControl1.TabIndex = 3
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.cboReadScope)
        Me.TabPage1.Controls.Add(Me.lblMarkSelScope)
        Me.TabPage1.Controls.Add(Me.grpDanCond)
        Me.TabPage1.Controls.Add(Me.grpAddCond)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(541, 204)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "选项卡隐藏"
        Me.TabPage1.Text = "查询"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'cboReadScope
        '
        Me.cboReadScope.DisplayMember = "Text"
        Me.cboReadScope.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboReadScope.FormattingEnabled = True
        Me.cboReadScope.ItemData = Nothing
        Me.cboReadScope.Location = New System.Drawing.Point(81, 12)
        Me.cboReadScope.Name = "cboReadScope"
        Me.cboReadScope.Size = New System.Drawing.Size(222, 20)
        Me.cboReadScope.TabIndex = 1
        Me.cboReadScope.ValueMember = "Value"
        '
        'lblMarkSelScope
        '
        Me.lblMarkSelScope.AutoSize = True
        Me.lblMarkSelScope.Location = New System.Drawing.Point(10, 15)
        Me.lblMarkSelScope.Name = "lblMarkSelScope"
        Me.lblMarkSelScope.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkSelScope.TabIndex = 0
        Me.lblMarkSelScope.Tag = "默认(非空)"
        Me.lblMarkSelScope.Text = "可查询单据范围"
        '
        'grpDanCond
        '
        Me.grpDanCond.Controls.Add(Me.btnSel)
        Me.grpDanCond.Controls.Add(Me.txtExpDesc)
        Me.grpDanCond.Controls.Add(Me.chkFld5)
        Me.grpDanCond.Controls.Add(Me.cboFld4)
        Me.grpDanCond.Controls.Add(Me.chkFld4)
        Me.grpDanCond.Controls.Add(Me.cboFld3)
        Me.grpDanCond.Controls.Add(Me.chkFld3)
        Me.grpDanCond.Controls.Add(Me.cboFld2)
        Me.grpDanCond.Controls.Add(Me.chkFld2)
        Me.grpDanCond.Controls.Add(Me.cboFld1)
        Me.grpDanCond.Controls.Add(Me.chkFld1)
        Me.grpDanCond.Location = New System.Drawing.Point(12, 38)
        Me.grpDanCond.Name = "grpDanCond"
        Me.grpDanCond.Size = New System.Drawing.Size(514, 161)
        Me.grpDanCond.TabIndex = 2
        Me.grpDanCond.TabStop = False
        Me.grpDanCond.Tag = "隐藏"
        Me.grpDanCond.Text = "单据条件"
        Me.grpDanCond.Visible = False
        '
        'btnSel
        '
        Me.btnSel.Enabled = False
        Me.btnSel.Location = New System.Drawing.Point(138, 123)
        Me.btnSel.Name = "btnSel"
        Me.btnSel.Size = New System.Drawing.Size(35, 18)
        Me.btnSel.TabIndex = 10
        Me.btnSel.Text = "…"
        Me.btnSel.UseVisualStyleBackColor = True
        '
        'txtExpDesc
        '
        Me.txtExpDesc.Location = New System.Drawing.Point(175, 121)
        Me.txtExpDesc.Multiline = True
        Me.txtExpDesc.Name = "txtExpDesc"
        Me.txtExpDesc.ReadOnly = True
        Me.txtExpDesc.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtExpDesc.Size = New System.Drawing.Size(333, 34)
        Me.txtExpDesc.TabIndex = 9
        '
        'chkFld5
        '
        Me.chkFld5.AutoSize = True
        Me.chkFld5.Location = New System.Drawing.Point(8, 123)
        Me.chkFld5.Name = "chkFld5"
        Me.chkFld5.Size = New System.Drawing.Size(120, 16)
        Me.chkFld5.TabIndex = 8
        Me.chkFld5.Tag = "表单定义"
        Me.chkFld5.Text = "表达式查询设置"
        Me.chkFld5.UseVisualStyleBackColor = True
        '
        'cboFld4
        '
        Me.cboFld4.DisplayMember = "Text"
        Me.cboFld4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFld4.Enabled = False
        Me.cboFld4.FormattingEnabled = True
        Me.cboFld4.ItemData = Nothing
        Me.cboFld4.Location = New System.Drawing.Point(175, 95)
        Me.cboFld4.Name = "cboFld4"
        Me.cboFld4.Size = New System.Drawing.Size(223, 20)
        Me.cboFld4.TabIndex = 7
        Me.cboFld4.ValueMember = "Value"
        '
        'chkFld4
        '
        Me.chkFld4.AutoSize = True
        Me.chkFld4.Location = New System.Drawing.Point(8, 92)
        Me.chkFld4.Name = "chkFld4"
        Me.chkFld4.Size = New System.Drawing.Size(192, 16)
        Me.chkFld4.TabIndex = 6
        Me.chkFld4.Tag = "表单定义"
        Me.chkFld4.Text = "单据拟文时间作为查询条件"
        Me.chkFld4.UseVisualStyleBackColor = True
        '
        'cboFld3
        '
        Me.cboFld3.DisplayMember = "Text"
        Me.cboFld3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFld3.Enabled = False
        Me.cboFld3.FormattingEnabled = True
        Me.cboFld3.ItemData = Nothing
        Me.cboFld3.Location = New System.Drawing.Point(175, 68)
        Me.cboFld3.Name = "cboFld3"
        Me.cboFld3.Size = New System.Drawing.Size(223, 20)
        Me.cboFld3.TabIndex = 5
        Me.cboFld3.ValueMember = "Value"
        '
        'chkFld3
        '
        Me.chkFld3.AutoSize = True
        Me.chkFld3.Location = New System.Drawing.Point(8, 68)
        Me.chkFld3.Name = "chkFld3"
        Me.chkFld3.Size = New System.Drawing.Size(180, 16)
        Me.chkFld3.TabIndex = 4
        Me.chkFld3.Tag = "表单定义"
        Me.chkFld3.Text = "单据标题作为查询条件"
        Me.chkFld3.UseVisualStyleBackColor = True
        '
        'cboFld2
        '
        Me.cboFld2.DisplayMember = "Text"
        Me.cboFld2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFld2.Enabled = False
        Me.cboFld2.FormattingEnabled = True
        Me.cboFld2.ItemData = Nothing
        Me.cboFld2.Location = New System.Drawing.Point(175, 42)
        Me.cboFld2.Name = "cboFld2"
        Me.cboFld2.Size = New System.Drawing.Size(223, 20)
        Me.cboFld2.TabIndex = 3
        Me.cboFld2.ValueMember = "Value"
        '
        'chkFld2
        '
        Me.chkFld2.AutoSize = True
        Me.chkFld2.Location = New System.Drawing.Point(8, 42)
        Me.chkFld2.Name = "chkFld2"
        Me.chkFld2.Size = New System.Drawing.Size(156, 16)
        Me.chkFld2.TabIndex = 2
        Me.chkFld2.Tag = "表单定义"
        Me.chkFld2.Text = "拟文人作为查询条件"
        Me.chkFld2.UseVisualStyleBackColor = True
        '
        'cboFld1
        '
        Me.cboFld1.DisplayMember = "Text"
        Me.cboFld1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFld1.Enabled = False
        Me.cboFld1.FormattingEnabled = True
        Me.cboFld1.ItemData = Nothing
        Me.cboFld1.Location = New System.Drawing.Point(175, 16)
        Me.cboFld1.Name = "cboFld1"
        Me.cboFld1.Size = New System.Drawing.Size(223, 20)
        Me.cboFld1.TabIndex = 1
        Me.cboFld1.ValueMember = "Value"
        '
        'chkFld1
        '
        Me.chkFld1.AutoSize = True
        Me.chkFld1.Location = New System.Drawing.Point(8, 16)
        Me.chkFld1.Name = "chkFld1"
        Me.chkFld1.Size = New System.Drawing.Size(156, 16)
        Me.chkFld1.TabIndex = 0
        Me.chkFld1.Tag = "表单定义"
        Me.chkFld1.Text = "拟文单位作为查询条件"
        Me.chkFld1.UseVisualStyleBackColor = True
        '
        'grpAddCond
        '
        Me.grpAddCond.Controls.Add(Me.chkBySub)
        Me.grpAddCond.Controls.Add(Me.chkInProc)
        Me.grpAddCond.Location = New System.Drawing.Point(12, 38)
        Me.grpAddCond.Name = "grpAddCond"
        Me.grpAddCond.Size = New System.Drawing.Size(514, 161)
        Me.grpAddCond.TabIndex = 11
        Me.grpAddCond.TabStop = False
        Me.grpAddCond.Tag = "隐藏"
        Me.grpAddCond.Text = "附加条件"
        Me.grpAddCond.Visible = False
        '
        'chkBySub
        '
        Me.chkBySub.AutoSize = True
        Me.chkBySub.Location = New System.Drawing.Point(20, 46)
        Me.chkBySub.Name = "chkBySub"
        Me.chkBySub.Size = New System.Drawing.Size(144, 16)
        Me.chkBySub.TabIndex = 1
        Me.chkBySub.Tag = "表单定义"
        Me.chkBySub.Text = "可以看到下属拟文的单据"
        Me.chkBySub.UseVisualStyleBackColor = True
        '
        'chkInProc
        '
        Me.chkInProc.AutoSize = True
        Me.chkInProc.Location = New System.Drawing.Point(20, 20)
        Me.chkInProc.Name = "chkInProc"
        Me.chkInProc.Size = New System.Drawing.Size(144, 16)
        Me.chkInProc.TabIndex = 0
        Me.chkInProc.Tag = "表单定义"
        Me.chkInProc.Text = "可以看到在处理中的单据"
        Me.chkInProc.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.tvFldHidden)
        Me.TabPage2.Controls.Add(Me.lblMarkHideItemScope)
        Me.TabPage2.Controls.Add(Me.cboHidden)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(541, 204)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "选项卡隐藏"
        Me.TabPage2.Text = "填充"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'tvFldHidden
        '
        Me.tvFldHidden.HideSelection = False
        Me.tvFldHidden.ItemHeight = 16
        Me.tvFldHidden.LeafOnly = False
        Me.tvFldHidden.Location = New System.Drawing.Point(177, 15)
        Me.tvFldHidden.MultiSelect = False
        Me.tvFldHidden.Name = "tvFldHidden"
        Me.tvFldHidden.Size = New System.Drawing.Size(358, 172)
        Me.tvFldHidden.TabIndex = 2
        '
        'lblMarkHideItemScope
        '
        Me.lblMarkHideItemScope.AutoSize = True
        Me.lblMarkHideItemScope.Location = New System.Drawing.Point(10, 15)
        Me.lblMarkHideItemScope.Name = "lblMarkHideItemScope"
        Me.lblMarkHideItemScope.Size = New System.Drawing.Size(113, 12)
        Me.lblMarkHideItemScope.TabIndex = 1
        Me.lblMarkHideItemScope.Tag = "默认(空串)"
        Me.lblMarkHideItemScope.Text = "如下单据项禁止填充"
        '
        'cboHidden
        '
        Me.cboHidden.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboHidden.FormattingEnabled = True
        Me.cboHidden.Location = New System.Drawing.Point(12, 43)
        Me.cboHidden.Name = "cboHidden"
        Me.cboHidden.Size = New System.Drawing.Size(159, 20)
        Me.cboHidden.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.chkSelfUpd)
        Me.TabPage3.Controls.Add(Me.tvFldEdit)
        Me.TabPage3.Controls.Add(Me.cboEdit)
        Me.TabPage3.Controls.Add(Me.lblMarkFillableItemScope)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(541, 204)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "选项卡隐藏"
        Me.TabPage3.Text = "填充"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkSelfUpd
        '
        Me.chkSelfUpd.AutoSize = True
        Me.chkSelfUpd.Location = New System.Drawing.Point(12, 163)
        Me.chkSelfUpd.Name = "chkSelfUpd"
        Me.chkSelfUpd.Size = New System.Drawing.Size(120, 16)
        Me.chkSelfUpd.TabIndex = 3
        Me.chkSelfUpd.Tag = "表单定义"
        Me.chkSelfUpd.Text = "单据被拟文人修改"
        Me.chkSelfUpd.UseVisualStyleBackColor = True
        '
        'tvFldEdit
        '
        Me.tvFldEdit.HideSelection = False
        Me.tvFldEdit.ItemHeight = 16
        Me.tvFldEdit.LeafOnly = False
        Me.tvFldEdit.Location = New System.Drawing.Point(177, 15)
        Me.tvFldEdit.MultiSelect = False
        Me.tvFldEdit.Name = "tvFldEdit"
        Me.tvFldEdit.Size = New System.Drawing.Size(358, 172)
        Me.tvFldEdit.TabIndex = 2
        '
        'cboEdit
        '
        Me.cboEdit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEdit.FormattingEnabled = True
        Me.cboEdit.Location = New System.Drawing.Point(12, 42)
        Me.cboEdit.Name = "cboEdit"
        Me.cboEdit.Size = New System.Drawing.Size(159, 20)
        Me.cboEdit.TabIndex = 1
        '
        'lblMarkFillableItemScope
        '
        Me.lblMarkFillableItemScope.AutoSize = True
        Me.lblMarkFillableItemScope.Location = New System.Drawing.Point(10, 15)
        Me.lblMarkFillableItemScope.Name = "lblMarkFillableItemScope"
        Me.lblMarkFillableItemScope.Size = New System.Drawing.Size(137, 12)
        Me.lblMarkFillableItemScope.TabIndex = 0
        Me.lblMarkFillableItemScope.Tag = "默认(空串)"
        Me.lblMarkFillableItemScope.Text = "允许填充(修改)的单据项"
        '
        'btnAddRole
        '
        Me.btnAddRole.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddRole.Location = New System.Drawing.Point(577, 37)
        Me.btnAddRole.Name = "btnAddRole"
        Me.btnAddRole.Size = New System.Drawing.Size(75, 23)
        Me.btnAddRole.TabIndex = 4
        Me.btnAddRole.Tag = "禁用&状态"
        Me.btnAddRole.Text = "添加角色..."
        Me.btnAddRole.UseVisualStyleBackColor = True
        '
        'btnAddUser
        '
        Me.btnAddUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddUser.Location = New System.Drawing.Point(577, 66)
        Me.btnAddUser.Name = "btnAddUser"
        Me.btnAddUser.Size = New System.Drawing.Size(75, 23)
        Me.btnAddUser.TabIndex = 5
        Me.btnAddUser.Tag = "禁用&状态"
        Me.btnAddUser.Text = "添加用户..."
        Me.btnAddUser.UseVisualStyleBackColor = True
        '
        'btnDelRole
        '
        Me.btnDelRole.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelRole.Location = New System.Drawing.Point(577, 95)
        Me.btnDelRole.Name = "btnDelRole"
        Me.btnDelRole.Size = New System.Drawing.Size(75, 23)
        Me.btnDelRole.TabIndex = 6
        Me.btnDelRole.Tag = "禁用&状态"
        Me.btnDelRole.Text = "删除"
        Me.btnDelRole.UseVisualStyleBackColor = True
        '
        'btnDesigner
        '
        Me.btnDesigner.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDesigner.Location = New System.Drawing.Point(577, 218)
        Me.btnDesigner.Name = "btnDesigner"
        Me.btnDesigner.Size = New System.Drawing.Size(75, 23)
        Me.btnDesigner.TabIndex = 7
        Me.btnDesigner.Tag = "表单&定义"
        Me.btnDesigner.Text = "表单定义..."
        Me.btnDesigner.UseVisualStyleBackColor = True
        Me.btnDesigner.Visible = False
        '
        'lblOpRole
        '
        Me.lblOpRole.AutoSize = True
        Me.lblOpRole.Location = New System.Drawing.Point(10, 16)
        Me.lblOpRole.Name = "lblOpRole"
        Me.lblOpRole.Size = New System.Drawing.Size(197, 12)
        Me.lblOpRole.TabIndex = 8
        Me.lblOpRole.Tag = "可操作此临时单据的用户角色"
        Me.lblOpRole.Text = "可操作此临时单据的用户角色"
        '
        'frmDgn_TmpAuth
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(667, 502)
        Me.Controls.Add(Me.lblOpRole)
        Me.Controls.Add(Me.btnDesigner)
        Me.Controls.Add(Me.btnDelRole)
        Me.Controls.Add(Me.btnAddUser)
        Me.Controls.Add(Me.btnAddRole)
        Me.Controls.Add(Me.grdAuth)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.TabControl1)
        Me.MaximizeBox = True
        Me.Name = "frmDgn_TmpAuth"
        Me.ShowInTaskbar = False
        Me.Tag = "模块名称"
        Me.Text = "临时单据权限"
        CType(Me.grdAuth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.grpDanCond.ResumeLayout(False)
        Me.grpDanCond.PerformLayout()
        Me.grpAddCond.ResumeLayout(False)
        Me.grpAddCond.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents grdAuth As Ocx11.MyGrid
    Private WithEvents TabControl1 As System.Windows.Forms.TabControl
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents btnAddRole As System.Windows.Forms.Button
    Private WithEvents btnAddUser As System.Windows.Forms.Button
    Private WithEvents btnDelRole As System.Windows.Forms.Button
    Private WithEvents btnDesigner As System.Windows.Forms.Button
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents lblOpRole As System.Windows.Forms.Label
    Private WithEvents grpDanCond As System.Windows.Forms.GroupBox
    Private WithEvents cboFld1 As Ocx11.MyCbo
    Private WithEvents chkFld1 As System.Windows.Forms.CheckBox
    Private WithEvents cboReadScope As Ocx11.MyCbo
    Private WithEvents lblMarkSelScope As System.Windows.Forms.Label
    Private WithEvents chkFld5 As System.Windows.Forms.CheckBox
    Private WithEvents cboFld4 As Ocx11.MyCbo
    Private WithEvents chkFld4 As System.Windows.Forms.CheckBox
    Private WithEvents cboFld3 As Ocx11.MyCbo
    Private WithEvents chkFld3 As System.Windows.Forms.CheckBox
    Private WithEvents cboFld2 As Ocx11.MyCbo
    Private WithEvents chkFld2 As System.Windows.Forms.CheckBox
    Private WithEvents btnSel As System.Windows.Forms.Button
    Private WithEvents txtExpDesc As System.Windows.Forms.TextBox
    Private WithEvents tvFldHidden As Ocx11.MyTree
    Private WithEvents lblMarkHideItemScope As System.Windows.Forms.Label
    Private WithEvents cboHidden As System.Windows.Forms.ComboBox
    Private WithEvents chkSelfUpd As System.Windows.Forms.CheckBox
    Private WithEvents tvFldEdit As Ocx11.MyTree
    Private WithEvents cboEdit As System.Windows.Forms.ComboBox
    Private WithEvents lblMarkFillableItemScope As System.Windows.Forms.Label
    Private WithEvents grpAddCond As System.Windows.Forms.GroupBox
    Private WithEvents chkInProc As System.Windows.Forms.CheckBox
    Private WithEvents chkBySub As System.Windows.Forms.CheckBox

End Class
