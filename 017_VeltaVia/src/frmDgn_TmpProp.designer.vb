Partial Class frmDgn_TmpProp
    Inherits VeltaVia.BaseDialogForm

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.TabControl = New System.Windows.Forms.TabControl()
        Me.tpgBaseAttr = New System.Windows.Forms.TabPage()
        Me.rboSaveToLocal = New System.Windows.Forms.CheckBox()
        Me.rboQryOnly = New System.Windows.Forms.CheckBox()
        Me.btnClass = New System.Windows.Forms.Button()
        Me.lblCrtTime = New System.Windows.Forms.Label()
        Me.lblCreator = New System.Windows.Forms.Label()
        Me.lblLstUptTime = New System.Windows.Forms.Label()
        Me.lblLstUpt = New System.Windows.Forms.Label()
        Me.lblMarkCreateTime = New System.Windows.Forms.Label()
        Me.lblMarkCreator = New System.Windows.Forms.Label()
        Me.lblMarkLstUptTime = New System.Windows.Forms.Label()
        Me.lblMarkLstUpt = New System.Windows.Forms.Label()
        Me.txtSort = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.txtNum = New System.Windows.Forms.TextBox()
        Me.lblMarkTmpClassic = New System.Windows.Forms.Label()
        Me.lblMarkTmpName = New System.Windows.Forms.Label()
        Me.lblMarkTmpNum = New System.Windows.Forms.Label()
        Me.tpgFormAttr = New System.Windows.Forms.TabPage()
        Me.rboIsCAX = New System.Windows.Forms.CheckBox()
        Me.grpFormDocMatch = New System.Windows.Forms.GroupBox()
        Me.rboVer = New System.Windows.Forms.RadioButton()
        Me.rboDoc = New System.Windows.Forms.RadioButton()
        Me.grpCaxTypes = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkSolidWork = New System.Windows.Forms.CheckBox()
        Me.chkProE = New System.Windows.Forms.CheckBox()
        Me.chkAutoCAD = New System.Windows.Forms.CheckBox()
        Me.tpgTMPAuth = New System.Windows.Forms.TabPage()
        Me.btnCpyAuthToOther = New System.Windows.Forms.Button()
        Me.GrdAuth = New Ocx11.MyGrid()
        Me.btnCpyAuth = New System.Windows.Forms.Button()
        Me.btnDsnAuth = New System.Windows.Forms.Button()
        Me.btnAdvAuth = New System.Windows.Forms.Button()
        Me.btnDelItem = New System.Windows.Forms.Button()
        Me.btnAddUser = New System.Windows.Forms.Button()
        Me.btnAddRole = New System.Windows.Forms.Button()
        Me.lblMarkAuthUsrOrRole = New System.Windows.Forms.Label()
        Me.tpgPushAuth = New System.Windows.Forms.TabPage()
        Me.grpPrint = New System.Windows.Forms.GroupBox()
        Me.cboPntItem = New Ocx11.MyCbo()
        Me.chkUseWfPrintRead = New System.Windows.Forms.CheckBox()
        Me.chkFbnPntBfSv = New System.Windows.Forms.CheckBox()
        Me.chkSuccSvPntTip = New System.Windows.Forms.CheckBox()
        Me.grpSetSave = New System.Windows.Forms.GroupBox()
        Me.chkPromptNextSilent = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtInterval = New System.Windows.Forms.NumericUpDown()
        Me.cboInterval = New Ocx11.MyCbo()
        Me.chkTimingSave = New System.Windows.Forms.CheckBox()
        Me.chkIgnoreFile = New System.Windows.Forms.CheckBox()
        Me.chkNoPrompSave = New System.Windows.Forms.CheckBox()
        Me.chkPromptNext = New System.Windows.Forms.CheckBox()
        Me.chkSvCpy = New System.Windows.Forms.CheckBox()
        Me.chkAftSvAutoClose = New System.Windows.Forms.CheckBox()
        Me.chkOnSvPopWin = New System.Windows.Forms.CheckBox()
        Me.chkPreSvSvxls = New System.Windows.Forms.CheckBox()
        Me.chkPreSvChkDttp = New System.Windows.Forms.CheckBox()
        Me.chkPreSvChkCell = New System.Windows.Forms.CheckBox()
        Me.grpFillOp = New System.Windows.Forms.GroupBox()
        Me.chkDisableExlEventWhenGetFinger = New System.Windows.Forms.CheckBox()
        Me.ChkMakeThumbnail = New System.Windows.Forms.CheckBox()
        Me.chkFlActpstCtt = New System.Windows.Forms.CheckBox()
        Me.chkFlActFbnPst = New System.Windows.Forms.CheckBox()
        Me.grpFillPro = New System.Windows.Forms.GroupBox()
        Me.chkOnProCalculationFmlUpd = New System.Windows.Forms.CheckBox()
        Me.chkOnProCalculationFml = New System.Windows.Forms.CheckBox()
        Me.chkProOnOpen = New System.Windows.Forms.CheckBox()
        Me.btnProtect = New System.Windows.Forms.Button()
        Me.chkOnProChnCell = New System.Windows.Forms.CheckBox()
        Me.chkOnProExcelFml = New System.Windows.Forms.CheckBox()
        Me.chkOnProSltCell = New System.Windows.Forms.CheckBox()
        Me.txtProCode = New System.Windows.Forms.TextBox()
        Me.chkProCode = New System.Windows.Forms.CheckBox()
        Me.rboProSome = New System.Windows.Forms.RadioButton()
        Me.rboProAll = New System.Windows.Forms.RadioButton()
        Me.rboNoPro = New System.Windows.Forms.RadioButton()
        Me.tpgWeb = New System.Windows.Forms.TabPage()
        Me.chkCanDownload = New System.Windows.Forms.CheckBox()
        Me.chkWebFillable = New System.Windows.Forms.CheckBox()
        Me.tpglock = New System.Windows.Forms.TabPage()
        Me.txtLockDeleteExp = New System.Windows.Forms.RichTextBox()
        Me.txtLockExp = New System.Windows.Forms.RichTextBox()
        Me.cmdLockDeleteExp = New System.Windows.Forms.Button()
        Me.lblDeleteMarkExpTip = New System.Windows.Forms.Label()
        Me.ChkLockDeleteExp = New System.Windows.Forms.CheckBox()
        Me.btnExp = New System.Windows.Forms.Button()
        Me.lblMarkExpTip = New System.Windows.Forms.Label()
        Me.chkLockExp = New System.Windows.Forms.CheckBox()
        Me.tpgDigest = New System.Windows.Forms.TabPage()
        Me.lblMarkDigestInfo = New System.Windows.Forms.Label()
        Me.grpDigestItem = New System.Windows.Forms.GroupBox()
        Me.txtFormat = New System.Windows.Forms.TextBox()
        Me.rboCustomer = New System.Windows.Forms.RadioButton()
        Me.rboDefault = New System.Windows.Forms.RadioButton()
        Me.tvDigestitem = New Ocx11.MyTree()
        Me.lblMarkDigestDataItem = New System.Windows.Forms.Label()
        Me.tpgOld = New System.Windows.Forms.TabPage()
        Me.grpCycle = New System.Windows.Forms.GroupBox()
        Me.rboAccountMonth = New System.Windows.Forms.RadioButton()
        Me.rboNaturlyMonth = New System.Windows.Forms.RadioButton()
        Me.cboCycle = New Ocx11.MyCbo()
        Me.grpOldAttrSort = New System.Windows.Forms.GroupBox()
        Me.rboStaticReport = New System.Windows.Forms.RadioButton()
        Me.rboAccount = New System.Windows.Forms.RadioButton()
        Me.rboForm = New System.Windows.Forms.RadioButton()
        Me.lblMarkOldAttr = New System.Windows.Forms.Label()
        Me.tpgAdvanced = New System.Windows.Forms.TabPage()
        Me.grpSaveFile = New System.Windows.Forms.GroupBox()
        Me.rdoInheritNFS = New System.Windows.Forms.RadioButton()
        Me.rdoDB = New System.Windows.Forms.RadioButton()
        Me.rdoNFS = New System.Windows.Forms.RadioButton()
        Me.grpFileType = New System.Windows.Forms.GroupBox()
        Me.chkPdf = New System.Windows.Forms.CheckBox()
        Me.chkExcel = New System.Windows.Forms.CheckBox()
        Me.TabControl.SuspendLayout()
        Me.tpgBaseAttr.SuspendLayout()
        Me.tpgFormAttr.SuspendLayout()
        Me.grpFormDocMatch.SuspendLayout()
        Me.grpCaxTypes.SuspendLayout()
        Me.tpgTMPAuth.SuspendLayout()
        CType(Me.GrdAuth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpgPushAuth.SuspendLayout()
        Me.grpPrint.SuspendLayout()
        Me.grpSetSave.SuspendLayout()
        CType(Me.txtInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpFillOp.SuspendLayout()
        Me.grpFillPro.SuspendLayout()
        Me.tpgWeb.SuspendLayout()
        Me.tpglock.SuspendLayout()
        Me.tpgDigest.SuspendLayout()
        Me.grpDigestItem.SuspendLayout()
        Me.tpgOld.SuspendLayout()
        Me.grpCycle.SuspendLayout()
        Me.grpOldAttrSort.SuspendLayout()
        Me.tpgAdvanced.SuspendLayout()
        Me.grpSaveFile.SuspendLayout()
        Me.grpFileType.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(524, 503)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Tag = "100020"
        Me.btnCancel.Text = "取消"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(443, 503)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Tag = "100010"
        Me.btnOK.Text = "确定"
        '
        'TabControl
        '
        Me.TabControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl.Controls.Add(Me.tpgBaseAttr)
        Me.TabControl.Controls.Add(Me.tpgFormAttr)
        Me.TabControl.Controls.Add(Me.tpgTMPAuth)
        Me.TabControl.Controls.Add(Me.tpgPushAuth)
        Me.TabControl.Controls.Add(Me.tpgWeb)
        Me.TabControl.Controls.Add(Me.tpglock)
        Me.TabControl.Controls.Add(Me.tpgDigest)
        Me.TabControl.Controls.Add(Me.tpgOld)
        Me.TabControl.Controls.Add(Me.tpgAdvanced)
        Me.TabControl.Location = New System.Drawing.Point(12, 12)
        Me.TabControl.Name = "TabControl"
        Me.TabControl.SelectedIndex = 0
        Me.TabControl.Size = New System.Drawing.Size(587, 485)
        Me.TabControl.TabIndex = 1
        Me.TabControl.Tag = "910010"
        '
        'tpgBaseAttr
        '
        Me.tpgBaseAttr.BackColor = System.Drawing.Color.Transparent
        Me.tpgBaseAttr.Controls.Add(Me.rboSaveToLocal)
        Me.tpgBaseAttr.Controls.Add(Me.rboQryOnly)
        Me.tpgBaseAttr.Controls.Add(Me.btnClass)
        Me.tpgBaseAttr.Controls.Add(Me.lblCrtTime)
        Me.tpgBaseAttr.Controls.Add(Me.lblCreator)
        Me.tpgBaseAttr.Controls.Add(Me.lblLstUptTime)
        Me.tpgBaseAttr.Controls.Add(Me.lblLstUpt)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkCreateTime)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkCreator)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkLstUptTime)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkLstUpt)
        Me.tpgBaseAttr.Controls.Add(Me.txtSort)
        Me.tpgBaseAttr.Controls.Add(Me.txtName)
        Me.tpgBaseAttr.Controls.Add(Me.txtNum)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkTmpClassic)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkTmpName)
        Me.tpgBaseAttr.Controls.Add(Me.lblMarkTmpNum)
        Me.tpgBaseAttr.Location = New System.Drawing.Point(4, 22)
        Me.tpgBaseAttr.Name = "tpgBaseAttr"
        Me.tpgBaseAttr.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgBaseAttr.Size = New System.Drawing.Size(579, 459)
        Me.tpgBaseAttr.TabIndex = 0
        Me.tpgBaseAttr.Tag = "500010"
        Me.tpgBaseAttr.Text = "基本属性"
        Me.tpgBaseAttr.UseVisualStyleBackColor = True
        '
        'rboSaveToLocal
        '
        Me.rboSaveToLocal.AutoSize = True
        Me.rboSaveToLocal.Location = New System.Drawing.Point(132, 157)
        Me.rboSaveToLocal.Name = "rboSaveToLocal"
        Me.rboSaveToLocal.Size = New System.Drawing.Size(216, 16)
        Me.rboSaveToLocal.TabIndex = 18
        Me.rboSaveToLocal.Tag = "90090812305"
        Me.rboSaveToLocal.Text = "传送表格到Excel文件作为本地预览"
        Me.rboSaveToLocal.UseVisualStyleBackColor = True
        '
        'rboQryOnly
        '
        Me.rboQryOnly.AutoSize = True
        Me.rboQryOnly.Location = New System.Drawing.Point(114, 132)
        Me.rboQryOnly.Name = "rboQryOnly"
        Me.rboQryOnly.Size = New System.Drawing.Size(228, 16)
        Me.rboQryOnly.TabIndex = 17
        Me.rboQryOnly.Tag = "90090812304"
        Me.rboQryOnly.Text = "作为查询主页与查询结果记录表单"
        Me.rboQryOnly.UseVisualStyleBackColor = True
        '
        'btnClass
        '
        Me.btnClass.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClass.Location = New System.Drawing.Point(479, 97)
        Me.btnClass.Name = "btnClass"
        Me.btnClass.Size = New System.Drawing.Size(31, 21)
        Me.btnClass.TabIndex = 16
        Me.btnClass.Text = "..."
        Me.btnClass.UseVisualStyleBackColor = True
        '
        'lblCrtTime
        '
        Me.lblCrtTime.Location = New System.Drawing.Point(114, 308)
        Me.lblCrtTime.Name = "lblCrtTime"
        Me.lblCrtTime.Size = New System.Drawing.Size(225, 14)
        Me.lblCrtTime.TabIndex = 15
        '
        'lblCreator
        '
        Me.lblCreator.Location = New System.Drawing.Point(114, 278)
        Me.lblCreator.Name = "lblCreator"
        Me.lblCreator.Size = New System.Drawing.Size(225, 14)
        Me.lblCreator.TabIndex = 14
        '
        'lblLstUptTime
        '
        Me.lblLstUptTime.Location = New System.Drawing.Point(114, 248)
        Me.lblLstUptTime.Name = "lblLstUptTime"
        Me.lblLstUptTime.Size = New System.Drawing.Size(225, 14)
        Me.lblLstUptTime.TabIndex = 13
        '
        'lblLstUpt
        '
        Me.lblLstUpt.Location = New System.Drawing.Point(114, 218)
        Me.lblLstUpt.Name = "lblLstUpt"
        Me.lblLstUpt.Size = New System.Drawing.Size(225, 14)
        Me.lblLstUpt.TabIndex = 12
        '
        'lblMarkCreateTime
        '
        Me.lblMarkCreateTime.AutoSize = True
        Me.lblMarkCreateTime.Location = New System.Drawing.Point(30, 308)
        Me.lblMarkCreateTime.Name = "lblMarkCreateTime"
        Me.lblMarkCreateTime.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkCreateTime.TabIndex = 11
        Me.lblMarkCreateTime.Tag = "90090012302"
        Me.lblMarkCreateTime.Text = "记录创建时间："
        '
        'lblMarkCreator
        '
        Me.lblMarkCreator.AutoSize = True
        Me.lblMarkCreator.Location = New System.Drawing.Point(30, 278)
        Me.lblMarkCreator.Name = "lblMarkCreator"
        Me.lblMarkCreator.Size = New System.Drawing.Size(89, 12)
        Me.lblMarkCreator.TabIndex = 10
        Me.lblMarkCreator.Tag = "90090012301"
        Me.lblMarkCreator.Text = "记录创建人："
        '
        'lblMarkLstUptTime
        '
        Me.lblMarkLstUptTime.AutoSize = True
        Me.lblMarkLstUptTime.Location = New System.Drawing.Point(30, 248)
        Me.lblMarkLstUptTime.Name = "lblMarkLstUptTime"
        Me.lblMarkLstUptTime.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkLstUptTime.TabIndex = 9
        Me.lblMarkLstUptTime.Tag = "90090012304"
        Me.lblMarkLstUptTime.Text = "最后更新时间："
        '
        'lblMarkLstUpt
        '
        Me.lblMarkLstUpt.AutoSize = True
        Me.lblMarkLstUpt.Location = New System.Drawing.Point(30, 218)
        Me.lblMarkLstUpt.Name = "lblMarkLstUpt"
        Me.lblMarkLstUpt.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkLstUpt.TabIndex = 8
        Me.lblMarkLstUpt.Tag = "90090012303"
        Me.lblMarkLstUpt.Text = "最后更新人："
        '
        'txtSort
        '
        Me.txtSort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSort.Location = New System.Drawing.Point(114, 98)
        Me.txtSort.Name = "txtSort"
        Me.txtSort.ReadOnly = True
        Me.txtSort.Size = New System.Drawing.Size(359, 21)
        Me.txtSort.TabIndex = 5
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.Location = New System.Drawing.Point(114, 64)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(359, 21)
        Me.txtName.TabIndex = 4
        '
        'txtNum
        '
        Me.txtNum.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNum.Location = New System.Drawing.Point(114, 34)
        Me.txtNum.Name = "txtNum"
        Me.txtNum.Size = New System.Drawing.Size(359, 21)
        Me.txtNum.TabIndex = 3
        '
        'lblMarkTmpClassic
        '
        Me.lblMarkTmpClassic.AutoSize = True
        Me.lblMarkTmpClassic.Location = New System.Drawing.Point(30, 101)
        Me.lblMarkTmpClassic.Name = "lblMarkTmpClassic"
        Me.lblMarkTmpClassic.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkTmpClassic.TabIndex = 2
        Me.lblMarkTmpClassic.Tag = "90090012003"
        Me.lblMarkTmpClassic.Text = "所属分类目录："
        '
        'lblMarkTmpName
        '
        Me.lblMarkTmpName.AutoSize = True
        Me.lblMarkTmpName.Location = New System.Drawing.Point(30, 67)
        Me.lblMarkTmpName.Name = "lblMarkTmpName"
        Me.lblMarkTmpName.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkTmpName.TabIndex = 1
        Me.lblMarkTmpName.Tag = "90090012002"
        Me.lblMarkTmpName.Text = "表单模板名称："
        '
        'lblMarkTmpNum
        '
        Me.lblMarkTmpNum.AutoSize = True
        Me.lblMarkTmpNum.Location = New System.Drawing.Point(30, 37)
        Me.lblMarkTmpNum.Name = "lblMarkTmpNum"
        Me.lblMarkTmpNum.Size = New System.Drawing.Size(101, 12)
        Me.lblMarkTmpNum.TabIndex = 0
        Me.lblMarkTmpNum.Tag = "90090012001"
        Me.lblMarkTmpNum.Text = "表单模板编号："
        '
        'tpgFormAttr
        '
        Me.tpgFormAttr.BackColor = System.Drawing.Color.Transparent
        Me.tpgFormAttr.Controls.Add(Me.rboIsCAX)
        Me.tpgFormAttr.Controls.Add(Me.grpFormDocMatch)
        Me.tpgFormAttr.Controls.Add(Me.grpCaxTypes)
        Me.tpgFormAttr.Location = New System.Drawing.Point(4, 22)
        Me.tpgFormAttr.Name = "tpgFormAttr"
        Me.tpgFormAttr.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgFormAttr.Size = New System.Drawing.Size(579, 459)
        Me.tpgFormAttr.TabIndex = 1
        Me.tpgFormAttr.Tag = "920020"
        Me.tpgFormAttr.Text = "Caxa关联属性"
        Me.tpgFormAttr.UseVisualStyleBackColor = True
        '
        'rboIsCAX
        '
        Me.rboIsCAX.AutoSize = True
        Me.rboIsCAX.Location = New System.Drawing.Point(18, 21)
        Me.rboIsCAX.Name = "rboIsCAX"
        Me.rboIsCAX.Size = New System.Drawing.Size(114, 16)
        Me.rboIsCAX.TabIndex = 3
        Me.rboIsCAX.Tag = "920020101"
        Me.rboIsCAX.Text = "CAX关联表单"
        Me.rboIsCAX.UseVisualStyleBackColor = True
        '
        'grpFormDocMatch
        '
        Me.grpFormDocMatch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpFormDocMatch.Controls.Add(Me.rboVer)
        Me.grpFormDocMatch.Controls.Add(Me.rboDoc)
        Me.grpFormDocMatch.Location = New System.Drawing.Point(18, 226)
        Me.grpFormDocMatch.Name = "grpFormDocMatch"
        Me.grpFormDocMatch.Size = New System.Drawing.Size(541, 107)
        Me.grpFormDocMatch.TabIndex = 2
        Me.grpFormDocMatch.TabStop = False
        Me.grpFormDocMatch.Tag = "9200101022"
        Me.grpFormDocMatch.Text = "文档版本与表单版本的匹配方式"
        '
        'rboVer
        '
        Me.rboVer.AutoSize = True
        Me.rboVer.Location = New System.Drawing.Point(29, 60)
        Me.rboVer.Name = "rboVer"
        Me.rboVer.Size = New System.Drawing.Size(155, 16)
        Me.rboVer.TabIndex = 1
        Me.rboVer.TabStop = True
        Me.rboVer.Tag = "92002010222"
        Me.rboVer.Text = "根据版本匹配，多次修改"
        Me.rboVer.UseVisualStyleBackColor = True
        '
        'rboDoc
        '
        Me.rboDoc.AutoSize = True
        Me.rboDoc.Location = New System.Drawing.Point(29, 37)
        Me.rboDoc.Name = "rboDoc"
        Me.rboDoc.Size = New System.Drawing.Size(263, 16)
        Me.rboDoc.TabIndex = 0
        Me.rboDoc.TabStop = True
        Me.rboDoc.Tag = "92002010221"
        Me.rboDoc.Text = "根据文档号匹配一个CAD图纸对应一张表单"
        Me.rboDoc.UseVisualStyleBackColor = True
        '
        'grpCaxTypes
        '
        Me.grpCaxTypes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCaxTypes.Controls.Add(Me.Label1)
        Me.grpCaxTypes.Controls.Add(Me.chkSolidWork)
        Me.grpCaxTypes.Controls.Add(Me.chkProE)
        Me.grpCaxTypes.Controls.Add(Me.chkAutoCAD)
        Me.grpCaxTypes.Location = New System.Drawing.Point(18, 58)
        Me.grpCaxTypes.Name = "grpCaxTypes"
        Me.grpCaxTypes.Size = New System.Drawing.Size(541, 152)
        Me.grpCaxTypes.TabIndex = 0
        Me.grpCaxTypes.TabStop = False
        Me.grpCaxTypes.Tag = "9200102"
        Me.grpCaxTypes.Text = "文档要求"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 29)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(275, 12)
        Me.Label1.TabIndex = 3
        Me.Label1.Tag = "92002010211"
        Me.Label1.Text = "请选择需要关联的文档类型（文件后缀）"
        '
        'chkSolidWork
        '
        Me.chkSolidWork.AutoSize = True
        Me.chkSolidWork.Location = New System.Drawing.Point(29, 100)
        Me.chkSolidWork.Name = "chkSolidWork"
        Me.chkSolidWork.Size = New System.Drawing.Size(84, 16)
        Me.chkSolidWork.TabIndex = 2
        Me.chkSolidWork.Tag = "920020102 12"
        Me.chkSolidWork.Text = "SolidWork"
        Me.chkSolidWork.UseVisualStyleBackColor = True
        '
        'chkProE
        '
        Me.chkProE.AutoSize = True
        Me.chkProE.Location = New System.Drawing.Point(29, 77)
        Me.chkProE.Name = "chkProE"
        Me.chkProE.Size = New System.Drawing.Size(96, 16)
        Me.chkProE.TabIndex = 1
        Me.chkProE.Tag = "920020102 11"
        Me.chkProE.Text = "Pro/Engineer"
        Me.chkProE.UseVisualStyleBackColor = True
        '
        'chkAutoCAD
        '
        Me.chkAutoCAD.AutoSize = True
        Me.chkAutoCAD.Location = New System.Drawing.Point(29, 54)
        Me.chkAutoCAD.Name = "chkAutoCAD"
        Me.chkAutoCAD.Size = New System.Drawing.Size(66, 16)
        Me.chkAutoCAD.TabIndex = 0
        Me.chkAutoCAD.Tag = "920020102 10"
        Me.chkAutoCAD.Text = "AutoCAD"
        Me.chkAutoCAD.UseVisualStyleBackColor = True
        '
        'tpgTMPAuth
        '
        Me.tpgTMPAuth.BackColor = System.Drawing.Color.Transparent
        Me.tpgTMPAuth.Controls.Add(Me.btnCpyAuthToOther)
        Me.tpgTMPAuth.Controls.Add(Me.GrdAuth)
        Me.tpgTMPAuth.Controls.Add(Me.btnCpyAuth)
        Me.tpgTMPAuth.Controls.Add(Me.btnDsnAuth)
        Me.tpgTMPAuth.Controls.Add(Me.btnAdvAuth)
        Me.tpgTMPAuth.Controls.Add(Me.btnDelItem)
        Me.tpgTMPAuth.Controls.Add(Me.btnAddUser)
        Me.tpgTMPAuth.Controls.Add(Me.btnAddRole)
        Me.tpgTMPAuth.Controls.Add(Me.lblMarkAuthUsrOrRole)
        Me.tpgTMPAuth.Location = New System.Drawing.Point(4, 22)
        Me.tpgTMPAuth.Name = "tpgTMPAuth"
        Me.tpgTMPAuth.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgTMPAuth.Size = New System.Drawing.Size(579, 459)
        Me.tpgTMPAuth.TabIndex = 2
        Me.tpgTMPAuth.Tag = "930026"
        Me.tpgTMPAuth.Text = "数据权限"
        Me.tpgTMPAuth.UseVisualStyleBackColor = True
        '
        'btnCpyAuthToOther
        '
        Me.btnCpyAuthToOther.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCpyAuthToOther.Location = New System.Drawing.Point(184, 407)
        Me.btnCpyAuthToOther.Name = "btnCpyAuthToOther"
        Me.btnCpyAuthToOther.Size = New System.Drawing.Size(162, 25)
        Me.btnCpyAuthToOther.TabIndex = 11
        Me.btnCpyAuthToOther.Tag = "930026100310"
        Me.btnCpyAuthToOther.Text = "复制权限到其它表单"
        Me.btnCpyAuthToOther.UseVisualStyleBackColor = True
        '
        'GrdAuth
        '
        Me.GrdAuth.AllowUserToAddRows = False
        Me.GrdAuth.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.GrdAuth.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.GrdAuth.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GrdAuth.AutoSort = True
        Me.GrdAuth.BackgroundColor = System.Drawing.SystemColors.Window
        Me.GrdAuth.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GrdAuth.ChkMultiSelect = False
        Me.GrdAuth.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.GrdAuth.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.GrdAuth.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.GrdAuth.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.GrdAuth.ImageValue = Nothing
        Me.GrdAuth.Location = New System.Drawing.Point(16, 31)
        Me.GrdAuth.MultiSelect = False
        Me.GrdAuth.MultiSelectChecked = False
        Me.GrdAuth.Name = "GrdAuth"
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.GrdAuth.RowHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.GrdAuth.RowHeadersVisible = False
        Me.GrdAuth.RowHeadersWidth = 30
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        Me.GrdAuth.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.GrdAuth.RowTemplate.Height = 23
        Me.GrdAuth.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.GrdAuth.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.GrdAuth.Size = New System.Drawing.Size(458, 360)
        Me.GrdAuth.TabIndex = 10
        Me.GrdAuth.Value = Nothing
        Me.GrdAuth.ValueIsIcon = False
        '
        'btnCpyAuth
        '
        Me.btnCpyAuth.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCpyAuth.Location = New System.Drawing.Point(16, 407)
        Me.btnCpyAuth.Name = "btnCpyAuth"
        Me.btnCpyAuth.Size = New System.Drawing.Size(162, 25)
        Me.btnCpyAuth.TabIndex = 9
        Me.btnCpyAuth.Tag = "930026100309"
        Me.btnCpyAuth.Text = "复制权限到其它角色或用户"
        Me.btnCpyAuth.UseVisualStyleBackColor = True
        '
        'btnDsnAuth
        '
        Me.btnDsnAuth.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDsnAuth.Location = New System.Drawing.Point(489, 335)
        Me.btnDsnAuth.Name = "btnDsnAuth"
        Me.btnDsnAuth.Size = New System.Drawing.Size(75, 25)
        Me.btnDsnAuth.TabIndex = 8
        Me.btnDsnAuth.Tag = "930026100308"
        Me.btnDsnAuth.Text = "数据授权"
        Me.btnDsnAuth.UseVisualStyleBackColor = True
        '
        'btnAdvAuth
        '
        Me.btnAdvAuth.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAdvAuth.Location = New System.Drawing.Point(489, 366)
        Me.btnAdvAuth.Name = "btnAdvAuth"
        Me.btnAdvAuth.Size = New System.Drawing.Size(75, 25)
        Me.btnAdvAuth.TabIndex = 7
        Me.btnAdvAuth.Tag = "930026100307"
        Me.btnAdvAuth.Text = "高级设置"
        Me.btnAdvAuth.UseVisualStyleBackColor = True
        '
        'btnDelItem
        '
        Me.btnDelItem.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelItem.Location = New System.Drawing.Point(489, 89)
        Me.btnDelItem.Name = "btnDelItem"
        Me.btnDelItem.Size = New System.Drawing.Size(75, 25)
        Me.btnDelItem.TabIndex = 6
        Me.btnDelItem.Tag = "930026100306"
        Me.btnDelItem.Text = "删除"
        Me.btnDelItem.UseVisualStyleBackColor = True
        '
        'btnAddUser
        '
        Me.btnAddUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddUser.Location = New System.Drawing.Point(489, 60)
        Me.btnAddUser.Name = "btnAddUser"
        Me.btnAddUser.Size = New System.Drawing.Size(75, 25)
        Me.btnAddUser.TabIndex = 5
        Me.btnAddUser.Tag = "930026100305"
        Me.btnAddUser.Text = "增加人员"
        Me.btnAddUser.UseVisualStyleBackColor = True
        '
        'btnAddRole
        '
        Me.btnAddRole.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddRole.Location = New System.Drawing.Point(489, 31)
        Me.btnAddRole.Name = "btnAddRole"
        Me.btnAddRole.Size = New System.Drawing.Size(75, 25)
        Me.btnAddRole.TabIndex = 4
        Me.btnAddRole.Tag = "930026100304"
        Me.btnAddRole.Text = "增加角色"
        Me.btnAddRole.UseVisualStyleBackColor = True
        '
        'lblMarkAuthUsrOrRole
        '
        Me.lblMarkAuthUsrOrRole.AutoSize = True
        Me.lblMarkAuthUsrOrRole.Location = New System.Drawing.Point(14, 15)
        Me.lblMarkAuthUsrOrRole.Name = "lblMarkAuthUsrOrRole"
        Me.lblMarkAuthUsrOrRole.Size = New System.Drawing.Size(245, 12)
        Me.lblMarkAuthUsrOrRole.TabIndex = 0
        Me.lblMarkAuthUsrOrRole.Tag = "930026100201"
        Me.lblMarkAuthUsrOrRole.Text = "拥有权限的用户或角色以及他们的权限定义"
        '
        'tpgPushAuth
        '
        Me.tpgPushAuth.BackColor = System.Drawing.Color.Transparent
        Me.tpgPushAuth.Controls.Add(Me.grpPrint)
        Me.tpgPushAuth.Controls.Add(Me.grpSetSave)
        Me.tpgPushAuth.Controls.Add(Me.grpFillOp)
        Me.tpgPushAuth.Controls.Add(Me.grpFillPro)
        Me.tpgPushAuth.Location = New System.Drawing.Point(4, 22)
        Me.tpgPushAuth.Name = "tpgPushAuth"
        Me.tpgPushAuth.Size = New System.Drawing.Size(579, 459)
        Me.tpgPushAuth.TabIndex = 3
        Me.tpgPushAuth.Tag = "940030"
        Me.tpgPushAuth.Text = "推入权限"
        Me.tpgPushAuth.UseVisualStyleBackColor = True
        '
        'grpPrint
        '
        Me.grpPrint.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpPrint.Controls.Add(Me.cboPntItem)
        Me.grpPrint.Controls.Add(Me.chkUseWfPrintRead)
        Me.grpPrint.Controls.Add(Me.chkFbnPntBfSv)
        Me.grpPrint.Controls.Add(Me.chkSuccSvPntTip)
        Me.grpPrint.Location = New System.Drawing.Point(263, 323)
        Me.grpPrint.Name = "grpPrint"
        Me.grpPrint.Size = New System.Drawing.Size(304, 120)
        Me.grpPrint.TabIndex = 3
        Me.grpPrint.TabStop = False
        Me.grpPrint.Tag = "9402"
        Me.grpPrint.Text = "打印设置"
        '
        'cboPntItem
        '
        Me.cboPntItem.DisplayMember = "Text"
        Me.cboPntItem.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPntItem.FormattingEnabled = True
        Me.cboPntItem.ItemData = Nothing
        Me.cboPntItem.Location = New System.Drawing.Point(39, 41)
        Me.cboPntItem.Name = "cboPntItem"
        Me.cboPntItem.Size = New System.Drawing.Size(186, 20)
        Me.cboPntItem.TabIndex = 11
        Me.cboPntItem.ValueMember = "Value"
        '
        'chkUseWfPrintRead
        '
        Me.chkUseWfPrintRead.AutoSize = True
        Me.chkUseWfPrintRead.Location = New System.Drawing.Point(21, 93)
        Me.chkUseWfPrintRead.Name = "chkUseWfPrintRead"
        Me.chkUseWfPrintRead.Size = New System.Drawing.Size(192, 16)
        Me.chkUseWfPrintRead.TabIndex = 10
        Me.chkUseWfPrintRead.Tag = "90090812303"
        Me.chkUseWfPrintRead.Text = "是否打印流程执行情况部分"
        Me.chkUseWfPrintRead.UseVisualStyleBackColor = True
        '
        'chkFbnPntBfSv
        '
        Me.chkFbnPntBfSv.AutoSize = True
        Me.chkFbnPntBfSv.Location = New System.Drawing.Point(21, 71)
        Me.chkFbnPntBfSv.Name = "chkFbnPntBfSv"
        Me.chkFbnPntBfSv.Size = New System.Drawing.Size(144, 16)
        Me.chkFbnPntBfSv.TabIndex = 10
        Me.chkFbnPntBfSv.Tag = "90090812305"
        Me.chkFbnPntBfSv.Text = "禁止保存时打印表单"
        Me.chkFbnPntBfSv.UseVisualStyleBackColor = True
        '
        'chkSuccSvPntTip
        '
        Me.chkSuccSvPntTip.AutoSize = True
        Me.chkSuccSvPntTip.Checked = True
        Me.chkSuccSvPntTip.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSuccSvPntTip.Location = New System.Drawing.Point(21, 19)
        Me.chkSuccSvPntTip.Name = "chkSuccSvPntTip"
        Me.chkSuccSvPntTip.Size = New System.Drawing.Size(168, 16)
        Me.chkSuccSvPntTip.TabIndex = 9
        Me.chkSuccSvPntTip.Tag = "90090812306"
        Me.chkSuccSvPntTip.Text = "成功保存后提示打印表单"
        Me.chkSuccSvPntTip.UseVisualStyleBackColor = True
        '
        'grpSetSave
        '
        Me.grpSetSave.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpSetSave.Controls.Add(Me.chkPromptNextSilent)
        Me.grpSetSave.Controls.Add(Me.Label2)
        Me.grpSetSave.Controls.Add(Me.Label4)
        Me.grpSetSave.Controls.Add(Me.txtInterval)
        Me.grpSetSave.Controls.Add(Me.cboInterval)
        Me.grpSetSave.Controls.Add(Me.chkTimingSave)
        Me.grpSetSave.Controls.Add(Me.chkIgnoreFile)
        Me.grpSetSave.Controls.Add(Me.chkNoPrompSave)
        Me.grpSetSave.Controls.Add(Me.chkPromptNext)
        Me.grpSetSave.Controls.Add(Me.chkSvCpy)
        Me.grpSetSave.Controls.Add(Me.chkAftSvAutoClose)
        Me.grpSetSave.Controls.Add(Me.chkOnSvPopWin)
        Me.grpSetSave.Controls.Add(Me.chkPreSvSvxls)
        Me.grpSetSave.Controls.Add(Me.chkPreSvChkDttp)
        Me.grpSetSave.Controls.Add(Me.chkPreSvChkCell)
        Me.grpSetSave.Location = New System.Drawing.Point(263, 16)
        Me.grpSetSave.Name = "grpSetSave"
        Me.grpSetSave.Size = New System.Drawing.Size(304, 301)
        Me.grpSetSave.TabIndex = 2
        Me.grpSetSave.TabStop = False
        Me.grpSetSave.Tag = "9403"
        Me.grpSetSave.Text = "保存设置"
        '
        'chkPromptNextSilent
        '
        Me.chkPromptNextSilent.AutoSize = True
        Me.chkPromptNextSilent.Location = New System.Drawing.Point(40, 152)
        Me.chkPromptNextSilent.Name = "chkPromptNextSilent"
        Me.chkPromptNextSilent.Size = New System.Drawing.Size(108, 16)
        Me.chkPromptNextSilent.TabIndex = 10
        Me.chkPromptNextSilent.Tag = "9009081251"
        Me.chkPromptNextSilent.Text = "自动进入下一单"
        Me.chkPromptNextSilent.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(251, 265)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(29, 12)
        Me.Label2.TabIndex = 55
        Me.Label2.Tag = "9009081246"
        Me.Label2.Text = "分钟"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(38, 265)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 12)
        Me.Label4.TabIndex = 54
        Me.Label4.Tag = "9009081244"
        Me.Label4.Text = "保存间隔时间"
        '
        'txtInterval
        '
        Me.txtInterval.Enabled = False
        Me.txtInterval.Location = New System.Drawing.Point(123, 261)
        Me.txtInterval.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.txtInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(54, 21)
        Me.txtInterval.TabIndex = 53
        Me.txtInterval.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'cboInterval
        '
        Me.cboInterval.DisplayMember = "Value"
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.Enabled = False
        Me.cboInterval.FormattingEnabled = True
        Me.cboInterval.ItemData = Nothing
        Me.cboInterval.Location = New System.Drawing.Point(183, 262)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(62, 20)
        Me.cboInterval.TabIndex = 52
        Me.cboInterval.ValueMember = "Key"
        '
        'chkTimingSave
        '
        Me.chkTimingSave.BackColor = System.Drawing.Color.Transparent
        Me.chkTimingSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTimingSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTimingSave.Location = New System.Drawing.Point(21, 243)
        Me.chkTimingSave.Name = "chkTimingSave"
        Me.chkTimingSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTimingSave.Size = New System.Drawing.Size(243, 19)
        Me.chkTimingSave.TabIndex = 51
        Me.chkTimingSave.Tag = "9009081243"
        Me.chkTimingSave.Text = "自动定时保存未保存的表单"
        Me.chkTimingSave.UseVisualStyleBackColor = True
        '
        'chkIgnoreFile
        '
        Me.chkIgnoreFile.AutoSize = True
        Me.chkIgnoreFile.Enabled = False
        Me.chkIgnoreFile.Location = New System.Drawing.Point(40, 86)
        Me.chkIgnoreFile.Name = "chkIgnoreFile"
        Me.chkIgnoreFile.Size = New System.Drawing.Size(234, 16)
        Me.chkIgnoreFile.TabIndex = 11
        Me.chkIgnoreFile.Tag = "90090812210"
        Me.chkIgnoreFile.Text = "未关联文档的，保存时禁止上传文档"
        Me.chkIgnoreFile.UseVisualStyleBackColor = True
        '
        'chkNoPrompSave
        '
        Me.chkNoPrompSave.AutoSize = True
        Me.chkNoPrompSave.Location = New System.Drawing.Point(21, 221)
        Me.chkNoPrompSave.Name = "chkNoPrompSave"
        Me.chkNoPrompSave.Size = New System.Drawing.Size(156, 16)
        Me.chkNoPrompSave.TabIndex = 10
        Me.chkNoPrompSave.Tag = "90090812209"
        Me.chkNoPrompSave.Text = "保存时禁止弹出提示"
        Me.chkNoPrompSave.UseVisualStyleBackColor = True
        '
        'chkPromptNext
        '
        Me.chkPromptNext.AutoSize = True
        Me.chkPromptNext.Checked = True
        Me.chkPromptNext.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPromptNext.Location = New System.Drawing.Point(21, 130)
        Me.chkPromptNext.Name = "chkPromptNext"
        Me.chkPromptNext.Size = New System.Drawing.Size(168, 16)
        Me.chkPromptNext.TabIndex = 9
        Me.chkPromptNext.Tag = "90090812201"
        Me.chkPromptNext.Text = "保存后弹出进入下一单提示"
        Me.chkPromptNext.UseVisualStyleBackColor = True
        '
        'chkSvCpy
        '
        Me.chkSvCpy.AutoSize = True
        Me.chkSvCpy.Location = New System.Drawing.Point(21, 199)
        Me.chkSvCpy.Name = "chkSvCpy"
        Me.chkSvCpy.Size = New System.Drawing.Size(228, 16)
        Me.chkSvCpy.TabIndex = 7
        Me.chkSvCpy.Tag = "90090812207"
        Me.chkSvCpy.Text = "保存当前表单并弹出新表单复制窗口"
        Me.chkSvCpy.UseVisualStyleBackColor = True
        '
        'chkAftSvAutoClose
        '
        Me.chkAftSvAutoClose.AutoSize = True
        Me.chkAftSvAutoClose.Location = New System.Drawing.Point(21, 177)
        Me.chkAftSvAutoClose.Name = "chkAftSvAutoClose"
        Me.chkAftSvAutoClose.Size = New System.Drawing.Size(156, 16)
        Me.chkAftSvAutoClose.TabIndex = 4
        Me.chkAftSvAutoClose.Tag = "90090812206"
        Me.chkAftSvAutoClose.Text = "保存成功后自动关闭表单"
        Me.chkAftSvAutoClose.UseVisualStyleBackColor = True
        '
        'chkOnSvPopWin
        '
        Me.chkOnSvPopWin.AutoSize = True
        Me.chkOnSvPopWin.Location = New System.Drawing.Point(21, 108)
        Me.chkOnSvPopWin.Name = "chkOnSvPopWin"
        Me.chkOnSvPopWin.Size = New System.Drawing.Size(180, 16)
        Me.chkOnSvPopWin.TabIndex = 3
        Me.chkOnSvPopWin.Tag = "90090812205"
        Me.chkOnSvPopWin.Text = "一个空白窗口保存时弹窗"
        Me.chkOnSvPopWin.UseVisualStyleBackColor = True
        '
        'chkPreSvSvxls
        '
        Me.chkPreSvSvxls.AutoSize = True
        Me.chkPreSvSvxls.Location = New System.Drawing.Point(21, 64)
        Me.chkPreSvSvxls.Name = "chkPreSvSvxls"
        Me.chkPreSvSvxls.Size = New System.Drawing.Size(234, 16)
        Me.chkPreSvSvxls.TabIndex = 2
        Me.chkPreSvSvxls.Tag = "90090812203"
        Me.chkPreSvSvxls.Text = "保存时只生成Excel文件或者是Pdf文件"
        Me.chkPreSvSvxls.UseVisualStyleBackColor = True
        '
        'chkPreSvChkDttp
        '
        Me.chkPreSvChkDttp.AutoSize = True
        Me.chkPreSvChkDttp.Location = New System.Drawing.Point(21, 42)
        Me.chkPreSvChkDttp.Name = "chkPreSvChkDttp"
        Me.chkPreSvChkDttp.Size = New System.Drawing.Size(180, 16)
        Me.chkPreSvChkDttp.TabIndex = 1
        Me.chkPreSvChkDttp.Tag = "90090812202"
        Me.chkPreSvChkDttp.Text = "检查日期和时间格式是否合法"
        Me.chkPreSvChkDttp.UseVisualStyleBackColor = True
        '
        'chkPreSvChkCell
        '
        Me.chkPreSvChkCell.AutoSize = True
        Me.chkPreSvChkCell.Location = New System.Drawing.Point(21, 20)
        Me.chkPreSvChkCell.Name = "chkPreSvChkCell"
        Me.chkPreSvChkCell.Size = New System.Drawing.Size(204, 16)
        Me.chkPreSvChkCell.TabIndex = 0
        Me.chkPreSvChkCell.Tag = "90090812201"
        Me.chkPreSvChkCell.Text = "保存时检查是否有必需项未填写"
        Me.chkPreSvChkCell.UseVisualStyleBackColor = True
        '
        'grpFillOp
        '
        Me.grpFillOp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grpFillOp.Controls.Add(Me.chkDisableExlEventWhenGetFinger)
        Me.grpFillOp.Controls.Add(Me.ChkMakeThumbnail)
        Me.grpFillOp.Controls.Add(Me.chkFlActpstCtt)
        Me.grpFillOp.Controls.Add(Me.chkFlActFbnPst)
        Me.grpFillOp.Location = New System.Drawing.Point(13, 323)
        Me.grpFillOp.Name = "grpFillOp"
        Me.grpFillOp.Size = New System.Drawing.Size(232, 120)
        Me.grpFillOp.TabIndex = 1
        Me.grpFillOp.TabStop = False
        Me.grpFillOp.Tag = "9401"
        Me.grpFillOp.Text = "填写操作"
        '
        'chkDisableExlEventWhenGetFinger
        '
        Me.chkDisableExlEventWhenGetFinger.AutoSize = True
        Me.chkDisableExlEventWhenGetFinger.Location = New System.Drawing.Point(19, 86)
        Me.chkDisableExlEventWhenGetFinger.Name = "chkDisableExlEventWhenGetFinger"
        Me.chkDisableExlEventWhenGetFinger.Size = New System.Drawing.Size(162, 16)
        Me.chkDisableExlEventWhenGetFinger.TabIndex = 2
        Me.chkDisableExlEventWhenGetFinger.Tag = "9009081227"
        Me.chkDisableExlEventWhenGetFinger.Text = "拾取用户指纹时禁止事件"
        Me.chkDisableExlEventWhenGetFinger.UseVisualStyleBackColor = True
        '
        'ChkMakeThumbnail
        '
        Me.ChkMakeThumbnail.AutoSize = True
        Me.ChkMakeThumbnail.Location = New System.Drawing.Point(19, 65)
        Me.ChkMakeThumbnail.Name = "ChkMakeThumbnail"
        Me.ChkMakeThumbnail.Size = New System.Drawing.Size(144, 16)
        Me.ChkMakeThumbnail.TabIndex = 2
        Me.ChkMakeThumbnail.Tag = "40001381018"
        Me.ChkMakeThumbnail.Text = "允许制作缩略图"
        Me.ChkMakeThumbnail.UseVisualStyleBackColor = True
        '
        'chkFlActpstCtt
        '
        Me.chkFlActpstCtt.AutoSize = True
        Me.chkFlActpstCtt.Location = New System.Drawing.Point(19, 42)
        Me.chkFlActpstCtt.Name = "chkFlActpstCtt"
        Me.chkFlActpstCtt.Size = New System.Drawing.Size(240, 16)
        Me.chkFlActpstCtt.TabIndex = 1
        Me.chkFlActpstCtt.Tag = "9009081229"
        Me.chkFlActpstCtt.Text = "禁止拾取用户后刷新当前所有内容"
        Me.chkFlActpstCtt.UseVisualStyleBackColor = True
        '
        'chkFlActFbnPst
        '
        Me.chkFlActFbnPst.AutoSize = True
        Me.chkFlActFbnPst.Location = New System.Drawing.Point(19, 20)
        Me.chkFlActFbnPst.Name = "chkFlActFbnPst"
        Me.chkFlActFbnPst.Size = New System.Drawing.Size(144, 16)
        Me.chkFlActFbnPst.TabIndex = 0
        Me.chkFlActFbnPst.Tag = "90090812281"
        Me.chkFlActFbnPst.Text = "禁止双击拾取用户"
        Me.chkFlActFbnPst.UseVisualStyleBackColor = True
        '
        'grpFillPro
        '
        Me.grpFillPro.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.grpFillPro.Controls.Add(Me.chkOnProCalculationFmlUpd)
        Me.grpFillPro.Controls.Add(Me.chkOnProCalculationFml)
        Me.grpFillPro.Controls.Add(Me.chkProOnOpen)
        Me.grpFillPro.Controls.Add(Me.btnProtect)
        Me.grpFillPro.Controls.Add(Me.chkOnProChnCell)
        Me.grpFillPro.Controls.Add(Me.chkOnProExcelFml)
        Me.grpFillPro.Controls.Add(Me.chkOnProSltCell)
        Me.grpFillPro.Controls.Add(Me.txtProCode)
        Me.grpFillPro.Controls.Add(Me.chkProCode)
        Me.grpFillPro.Controls.Add(Me.rboProSome)
        Me.grpFillPro.Controls.Add(Me.rboProAll)
        Me.grpFillPro.Controls.Add(Me.rboNoPro)
        Me.grpFillPro.Location = New System.Drawing.Point(13, 13)
        Me.grpFillPro.Name = "grpFillPro"
        Me.grpFillPro.Size = New System.Drawing.Size(232, 304)
        Me.grpFillPro.TabIndex = 0
        Me.grpFillPro.TabStop = False
        Me.grpFillPro.Tag = "9400"
        Me.grpFillPro.Text = "填写保护"
        '
        'chkOnProCalculationFmlUpd
        '
        Me.chkOnProCalculationFmlUpd.AutoSize = True
        Me.chkOnProCalculationFmlUpd.Location = New System.Drawing.Point(40, 236)
        Me.chkOnProCalculationFmlUpd.Name = "chkOnProCalculationFmlUpd"
        Me.chkOnProCalculationFmlUpd.Size = New System.Drawing.Size(162, 16)
        Me.chkOnProCalculationFmlUpd.TabIndex = 2
        Me.chkOnProCalculationFmlUpd.Tag = "9009081258"
        Me.chkOnProCalculationFmlUpd.Text = "计算公式套用公式刷新"
        Me.chkOnProCalculationFmlUpd.UseVisualStyleBackColor = True
        '
        'chkOnProCalculationFml
        '
        Me.chkOnProCalculationFml.AutoSize = True
        Me.chkOnProCalculationFml.Location = New System.Drawing.Point(40, 214)
        Me.chkOnProCalculationFml.Name = "chkOnProCalculationFml"
        Me.chkOnProCalculationFml.Size = New System.Drawing.Size(162, 16)
        Me.chkOnProCalculationFml.TabIndex = 2
        Me.chkOnProCalculationFml.Tag = "9009081257"
        Me.chkOnProCalculationFml.Text = "锁定计算公式单元格"
        Me.chkOnProCalculationFml.UseVisualStyleBackColor = True
        '
        'chkProOnOpen
        '
        Me.chkProOnOpen.AutoSize = True
        Me.chkProOnOpen.Location = New System.Drawing.Point(19, 280)
        Me.chkProOnOpen.Name = "chkProOnOpen"
        Me.chkProOnOpen.Size = New System.Drawing.Size(120, 16)
        Me.chkProOnOpen.TabIndex = 2
        Me.chkProOnOpen.Tag = "9009081225"
        Me.chkProOnOpen.Text = "打开时自动保护"
        Me.chkProOnOpen.UseVisualStyleBackColor = True
        '
        'btnProtect
        '
        Me.btnProtect.Location = New System.Drawing.Point(37, 90)
        Me.btnProtect.Name = "btnProtect"
        Me.btnProtect.Size = New System.Drawing.Size(168, 23)
        Me.btnProtect.TabIndex = 8
        Me.btnProtect.Tag = "9009081224"
        Me.btnProtect.Text = "保护单元格（浮动菜单）"
        Me.btnProtect.UseVisualStyleBackColor = True
        '
        'chkOnProChnCell
        '
        Me.chkOnProChnCell.AutoSize = True
        Me.chkOnProChnCell.Location = New System.Drawing.Point(19, 258)
        Me.chkOnProChnCell.Name = "chkOnProChnCell"
        Me.chkOnProChnCell.Size = New System.Drawing.Size(192, 16)
        Me.chkOnProChnCell.TabIndex = 7
        Me.chkOnProChnCell.Tag = "9009081256"
        Me.chkOnProChnCell.Text = "非填写区单元格禁止修改"
        Me.chkOnProChnCell.UseVisualStyleBackColor = True
        '
        'chkOnProExcelFml
        '
        Me.chkOnProExcelFml.AutoSize = True
        Me.chkOnProExcelFml.Location = New System.Drawing.Point(19, 190)
        Me.chkOnProExcelFml.Name = "chkOnProExcelFml"
        Me.chkOnProExcelFml.Size = New System.Drawing.Size(186, 16)
        Me.chkOnProExcelFml.TabIndex = 6
        Me.chkOnProExcelFml.Tag = "9009081254"
        Me.chkOnProExcelFml.Text = "锁定所有的Excel公式单元格"
        Me.chkOnProExcelFml.UseVisualStyleBackColor = True
        '
        'chkOnProSltCell
        '
        Me.chkOnProSltCell.AutoSize = True
        Me.chkOnProSltCell.Location = New System.Drawing.Point(19, 168)
        Me.chkOnProSltCell.Name = "chkOnProSltCell"
        Me.chkOnProSltCell.Size = New System.Drawing.Size(204, 16)
        Me.chkOnProSltCell.TabIndex = 5
        Me.chkOnProSltCell.Tag = "9009081253"
        Me.chkOnProSltCell.Text = "不允许修改多行单列手动单元格"
        Me.chkOnProSltCell.UseVisualStyleBackColor = True
        '
        'txtProCode
        '
        Me.txtProCode.Location = New System.Drawing.Point(37, 141)
        Me.txtProCode.Name = "txtProCode"
        Me.txtProCode.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtProCode.Size = New System.Drawing.Size(168, 21)
        Me.txtProCode.TabIndex = 4
        '
        'chkProCode
        '
        Me.chkProCode.AutoSize = True
        Me.chkProCode.Location = New System.Drawing.Point(19, 119)
        Me.chkProCode.Name = "chkProCode"
        Me.chkProCode.Size = New System.Drawing.Size(132, 16)
        Me.chkProCode.TabIndex = 3
        Me.chkProCode.Tag = "900908121026"
        Me.chkProCode.Text = "手动输入保护代码："
        Me.chkProCode.UseVisualStyleBackColor = True
        '
        'rboProSome
        '
        Me.rboProSome.AutoSize = True
        Me.rboProSome.Location = New System.Drawing.Point(19, 68)
        Me.rboProSome.Name = "rboProSome"
        Me.rboProSome.Size = New System.Drawing.Size(143, 16)
        Me.rboProSome.TabIndex = 2
        Me.rboProSome.TabStop = True
        Me.rboProSome.Tag = "9009081223"
        Me.rboProSome.Text = "保护统计和隐藏项"
        Me.rboProSome.UseVisualStyleBackColor = True
        '
        'rboProAll
        '
        Me.rboProAll.AutoSize = True
        Me.rboProAll.Location = New System.Drawing.Point(19, 45)
        Me.rboProAll.Name = "rboProAll"
        Me.rboProAll.Size = New System.Drawing.Size(143, 16)
        Me.rboProAll.TabIndex = 1
        Me.rboProAll.TabStop = True
        Me.rboProAll.Tag = "9009081222"
        Me.rboProAll.Text = "保护所有统计项内容"
        Me.rboProAll.UseVisualStyleBackColor = True
        '
        'rboNoPro
        '
        Me.rboNoPro.AutoSize = True
        Me.rboNoPro.Location = New System.Drawing.Point(19, 22)
        Me.rboNoPro.Name = "rboNoPro"
        Me.rboNoPro.Size = New System.Drawing.Size(95, 16)
        Me.rboNoPro.TabIndex = 0
        Me.rboNoPro.TabStop = True
        Me.rboNoPro.Tag = "9009081221"
        Me.rboNoPro.Text = "不保护内容"
        Me.rboNoPro.UseVisualStyleBackColor = True
        '
        'tpgWeb
        '
        Me.tpgWeb.BackColor = System.Drawing.Color.Transparent
        Me.tpgWeb.Controls.Add(Me.chkCanDownload)
        Me.tpgWeb.Controls.Add(Me.chkWebFillable)
        Me.tpgWeb.Location = New System.Drawing.Point(4, 22)
        Me.tpgWeb.Name = "tpgWeb"
        Me.tpgWeb.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgWeb.Size = New System.Drawing.Size(579, 459)
        Me.tpgWeb.TabIndex = 5
        Me.tpgWeb.Tag = "950034"
        Me.tpgWeb.Text = "网络填报"
        Me.tpgWeb.UseVisualStyleBackColor = True
        '
        'chkCanDownload
        '
        Me.chkCanDownload.AutoSize = True
        Me.chkCanDownload.Location = New System.Drawing.Point(43, 64)
        Me.chkCanDownload.Name = "chkCanDownload"
        Me.chkCanDownload.Size = New System.Drawing.Size(174, 16)
        Me.chkCanDownload.TabIndex = 1
        Me.chkCanDownload.Tag = "94003410272"
        Me.chkCanDownload.Text = "用户可自行下载表单模板"
        Me.chkCanDownload.UseVisualStyleBackColor = True
        '
        'chkWebFillable
        '
        Me.chkWebFillable.AutoSize = True
        Me.chkWebFillable.Location = New System.Drawing.Point(43, 41)
        Me.chkWebFillable.Name = "chkWebFillable"
        Me.chkWebFillable.Size = New System.Drawing.Size(150, 16)
        Me.chkWebFillable.TabIndex = 0
        Me.chkWebFillable.Tag = "94003410271"
        Me.chkWebFillable.Text = "用户可以在线填报表单"
        Me.chkWebFillable.UseVisualStyleBackColor = True
        '
        'tpglock
        '
        Me.tpglock.BackColor = System.Drawing.Color.Transparent
        Me.tpglock.Controls.Add(Me.txtLockDeleteExp)
        Me.tpglock.Controls.Add(Me.txtLockExp)
        Me.tpglock.Controls.Add(Me.cmdLockDeleteExp)
        Me.tpglock.Controls.Add(Me.lblDeleteMarkExpTip)
        Me.tpglock.Controls.Add(Me.ChkLockDeleteExp)
        Me.tpglock.Controls.Add(Me.btnExp)
        Me.tpglock.Controls.Add(Me.lblMarkExpTip)
        Me.tpglock.Controls.Add(Me.chkLockExp)
        Me.tpglock.Location = New System.Drawing.Point(4, 22)
        Me.tpglock.Name = "tpglock"
        Me.tpglock.Padding = New System.Windows.Forms.Padding(3)
        Me.tpglock.Size = New System.Drawing.Size(579, 459)
        Me.tpglock.TabIndex = 6
        Me.tpglock.Tag = "960035"
        Me.tpglock.Text = "自动锁定"
        Me.tpglock.UseVisualStyleBackColor = True
        '
        'txtLockDeleteExp
        '
        Me.txtLockDeleteExp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLockDeleteExp.Location = New System.Drawing.Point(50, 289)
        Me.txtLockDeleteExp.Name = "txtLockDeleteExp"
        Me.txtLockDeleteExp.ReadOnly = True
        Me.txtLockDeleteExp.Size = New System.Drawing.Size(508, 135)
        Me.txtLockDeleteExp.TabIndex = 7
        Me.txtLockDeleteExp.Text = ""
        '
        'txtLockExp
        '
        Me.txtLockExp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLockExp.Location = New System.Drawing.Point(50, 93)
        Me.txtLockExp.Name = "txtLockExp"
        Me.txtLockExp.ReadOnly = True
        Me.txtLockExp.Size = New System.Drawing.Size(508, 117)
        Me.txtLockExp.TabIndex = 3
        Me.txtLockExp.Text = ""
        '
        'cmdLockDeleteExp
        '
        Me.cmdLockDeleteExp.Location = New System.Drawing.Point(50, 260)
        Me.cmdLockDeleteExp.Name = "cmdLockDeleteExp"
        Me.cmdLockDeleteExp.Size = New System.Drawing.Size(109, 23)
        Me.cmdLockDeleteExp.TabIndex = 6
        Me.cmdLockDeleteExp.Tag = "960035101012"
        Me.cmdLockDeleteExp.Text = "添加删除指令"
        Me.cmdLockDeleteExp.UseVisualStyleBackColor = True
        '
        'lblDeleteMarkExpTip
        '
        Me.lblDeleteMarkExpTip.AutoSize = True
        Me.lblDeleteMarkExpTip.Location = New System.Drawing.Point(47, 239)
        Me.lblDeleteMarkExpTip.Name = "lblDeleteMarkExpTip"
        Me.lblDeleteMarkExpTip.Size = New System.Drawing.Size(317, 12)
        Me.lblDeleteMarkExpTip.TabIndex = 5
        Me.lblDeleteMarkExpTip.Tag = "960035911102"
        Me.lblDeleteMarkExpTip.Text = "锁定表单时执行以下批注指令，将制定的用户行删除。"
        '
        'ChkLockDeleteExp
        '
        Me.ChkLockDeleteExp.AutoSize = True
        Me.ChkLockDeleteExp.Location = New System.Drawing.Point(26, 220)
        Me.ChkLockDeleteExp.Name = "ChkLockDeleteExp"
        Me.ChkLockDeleteExp.Size = New System.Drawing.Size(312, 16)
        Me.ChkLockDeleteExp.TabIndex = 4
        Me.ChkLockDeleteExp.Tag = "96003591101 8"
        Me.ChkLockDeleteExp.Text = "锁定表单时删表单中的指定记录（无附件）"
        Me.ChkLockDeleteExp.UseVisualStyleBackColor = True
        '
        'btnExp
        '
        Me.btnExp.Location = New System.Drawing.Point(50, 64)
        Me.btnExp.Name = "btnExp"
        Me.btnExp.Size = New System.Drawing.Size(108, 23)
        Me.btnExp.TabIndex = 2
        Me.btnExp.Tag = "960035101 1"
        Me.btnExp.Text = "添加锁定指令"
        Me.btnExp.UseVisualStyleBackColor = True
        '
        'lblMarkExpTip
        '
        Me.lblMarkExpTip.AutoSize = True
        Me.lblMarkExpTip.Location = New System.Drawing.Point(47, 38)
        Me.lblMarkExpTip.Name = "lblMarkExpTip"
        Me.lblMarkExpTip.Size = New System.Drawing.Size(317, 12)
        Me.lblMarkExpTip.TabIndex = 1
        Me.lblMarkExpTip.Tag = "960035911012"
        Me.lblMarkExpTip.Text = "锁定表单时执行以下批注指令，将制定的用户行锁定。"
        '
        'chkLockExp
        '
        Me.chkLockExp.AutoSize = True
        Me.chkLockExp.Location = New System.Drawing.Point(26, 19)
        Me.chkLockExp.Name = "chkLockExp"
        Me.chkLockExp.Size = New System.Drawing.Size(312, 16)
        Me.chkLockExp.TabIndex = 0
        Me.chkLockExp.Tag = "96003590948"
        Me.chkLockExp.Text = "锁定表单时锁定表单中的指定记录（无附件）"
        Me.chkLockExp.UseVisualStyleBackColor = True
        '
        'tpgDigest
        '
        Me.tpgDigest.BackColor = System.Drawing.Color.Transparent
        Me.tpgDigest.Controls.Add(Me.lblMarkDigestInfo)
        Me.tpgDigest.Controls.Add(Me.grpDigestItem)
        Me.tpgDigest.Location = New System.Drawing.Point(4, 22)
        Me.tpgDigest.Name = "tpgDigest"
        Me.tpgDigest.Size = New System.Drawing.Size(579, 459)
        Me.tpgDigest.TabIndex = 4
        Me.tpgDigest.Tag = "910022"
        Me.tpgDigest.Text = "摘要设置"
        Me.tpgDigest.UseVisualStyleBackColor = True
        '
        'lblMarkDigestInfo
        '
        Me.lblMarkDigestInfo.Location = New System.Drawing.Point(17, 11)
        Me.lblMarkDigestInfo.Name = "lblMarkDigestInfo"
        Me.lblMarkDigestInfo.Size = New System.Drawing.Size(534, 59)
        Me.lblMarkDigestInfo.TabIndex = 1
        Me.lblMarkDigestInfo.Tag = "910022101"
        Me.lblMarkDigestInfo.Text = "摘要信息处可以输入的属性：[表单]、[制单时间]、[文件]、[制单人]、[制单人部门]、[制单人岗位]、[文档号]、[打印次数]。" & _
            "  格式为 [属性名:内容]。如果某个属性为空则不显示。（如果需要旧的摘要格式，请将属性中的““:]””变成““]””）。"
        '
        'grpDigestItem
        '
        Me.grpDigestItem.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpDigestItem.Controls.Add(Me.txtFormat)
        Me.grpDigestItem.Controls.Add(Me.rboCustomer)
        Me.grpDigestItem.Controls.Add(Me.rboDefault)
        Me.grpDigestItem.Controls.Add(Me.tvDigestitem)
        Me.grpDigestItem.Controls.Add(Me.lblMarkDigestDataItem)
        Me.grpDigestItem.Location = New System.Drawing.Point(10, 73)
        Me.grpDigestItem.Name = "grpDigestItem"
        Me.grpDigestItem.Size = New System.Drawing.Size(557, 367)
        Me.grpDigestItem.TabIndex = 0
        Me.grpDigestItem.TabStop = False
        Me.grpDigestItem.Tag = "9110221"
        Me.grpDigestItem.Text = "摘要设置"
        '
        'txtFormat
        '
        Me.txtFormat.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFormat.Location = New System.Drawing.Point(295, 89)
        Me.txtFormat.Multiline = True
        Me.txtFormat.Name = "txtFormat"
        Me.txtFormat.Size = New System.Drawing.Size(246, 261)
        Me.txtFormat.TabIndex = 4
        '
        'rboCustomer
        '
        Me.rboCustomer.AutoSize = True
        Me.rboCustomer.Location = New System.Drawing.Point(295, 66)
        Me.rboCustomer.Name = "rboCustomer"
        Me.rboCustomer.Size = New System.Drawing.Size(119, 16)
        Me.rboCustomer.TabIndex = 3
        Me.rboCustomer.TabStop = True
        Me.rboCustomer.Tag = "91102211992"
        Me.rboCustomer.Text = "自定义自动摘要"
        Me.rboCustomer.UseVisualStyleBackColor = True
        '
        'rboDefault
        '
        Me.rboDefault.AutoSize = True
        Me.rboDefault.Location = New System.Drawing.Point(295, 43)
        Me.rboDefault.Name = "rboDefault"
        Me.rboDefault.Size = New System.Drawing.Size(107, 16)
        Me.rboDefault.TabIndex = 2
        Me.rboDefault.TabStop = True
        Me.rboDefault.Tag = "91102211991"
        Me.rboDefault.Text = "系统默认摘要"
        Me.rboDefault.UseVisualStyleBackColor = True
        '
        'tvDigestitem
        '
        Me.tvDigestitem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tvDigestitem.CheckBoxes = True
        Me.tvDigestitem.HideSelection = False
        Me.tvDigestitem.ItemHeight = 16
        Me.tvDigestitem.LeafOnly = False
        Me.tvDigestitem.Location = New System.Drawing.Point(10, 43)
        Me.tvDigestitem.MultiSelect = True
        Me.tvDigestitem.Name = "tvDigestitem"
        Me.tvDigestitem.Size = New System.Drawing.Size(269, 307)
        Me.tvDigestitem.TabIndex = 1
        '
        'lblMarkDigestDataItem
        '
        Me.lblMarkDigestDataItem.AutoSize = True
        Me.lblMarkDigestDataItem.Location = New System.Drawing.Point(7, 27)
        Me.lblMarkDigestDataItem.Name = "lblMarkDigestDataItem"
        Me.lblMarkDigestDataItem.Size = New System.Drawing.Size(185, 12)
        Me.lblMarkDigestDataItem.TabIndex = 0
        Me.lblMarkDigestDataItem.Tag = "91102211 1"
        Me.lblMarkDigestDataItem.Text = "请选择摘要中所需要显示的属性"
        '
        'tpgOld
        '
        Me.tpgOld.BackColor = System.Drawing.Color.Transparent
        Me.tpgOld.Controls.Add(Me.grpCycle)
        Me.tpgOld.Controls.Add(Me.grpOldAttrSort)
        Me.tpgOld.Controls.Add(Me.lblMarkOldAttr)
        Me.tpgOld.Location = New System.Drawing.Point(4, 22)
        Me.tpgOld.Name = "tpgOld"
        Me.tpgOld.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgOld.Size = New System.Drawing.Size(579, 459)
        Me.tpgOld.TabIndex = 7
        Me.tpgOld.Tag = "98033011"
        Me.tpgOld.Text = "原属性与分类"
        Me.tpgOld.UseVisualStyleBackColor = True
        '
        'grpCycle
        '
        Me.grpCycle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCycle.Controls.Add(Me.rboAccountMonth)
        Me.grpCycle.Controls.Add(Me.rboNaturlyMonth)
        Me.grpCycle.Controls.Add(Me.cboCycle)
        Me.grpCycle.Location = New System.Drawing.Point(220, 199)
        Me.grpCycle.Name = "grpCycle"
        Me.grpCycle.Size = New System.Drawing.Size(333, 161)
        Me.grpCycle.TabIndex = 2
        Me.grpCycle.TabStop = False
        Me.grpCycle.Tag = "980306"
        Me.grpCycle.Text = "周期"
        '
        'rboAccountMonth
        '
        Me.rboAccountMonth.AutoSize = True
        Me.rboAccountMonth.Location = New System.Drawing.Point(24, 113)
        Me.rboAccountMonth.Name = "rboAccountMonth"
        Me.rboAccountMonth.Size = New System.Drawing.Size(215, 16)
        Me.rboAccountMonth.TabIndex = 2
        Me.rboAccountMonth.TabStop = True
        Me.rboAccountMonth.Tag = "9803062"
        Me.rboAccountMonth.Text = "会计月(自定义的周期时间)"
        Me.rboAccountMonth.UseVisualStyleBackColor = True
        '
        'rboNaturlyMonth
        '
        Me.rboNaturlyMonth.AutoSize = True
        Me.rboNaturlyMonth.Location = New System.Drawing.Point(24, 79)
        Me.rboNaturlyMonth.Name = "rboNaturlyMonth"
        Me.rboNaturlyMonth.Size = New System.Drawing.Size(173, 16)
        Me.rboNaturlyMonth.TabIndex = 1
        Me.rboNaturlyMonth.TabStop = True
        Me.rboNaturlyMonth.Tag = "9803061"
        Me.rboNaturlyMonth.Text = "自然月(按周期的月份筛选)"
        Me.rboNaturlyMonth.UseVisualStyleBackColor = True
        '
        'cboCycle
        '
        Me.cboCycle.DisplayMember = "Value"
        Me.cboCycle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCycle.FormattingEnabled = True
        Me.cboCycle.ItemData = Nothing
        Me.cboCycle.Location = New System.Drawing.Point(24, 38)
        Me.cboCycle.Name = "cboCycle"
        Me.cboCycle.Size = New System.Drawing.Size(241, 20)
        Me.cboCycle.TabIndex = 0
        Me.cboCycle.ValueMember = "Key"
        '
        'grpOldAttrSort
        '
        Me.grpOldAttrSort.Controls.Add(Me.rboStaticReport)
        Me.grpOldAttrSort.Controls.Add(Me.rboAccount)
        Me.grpOldAttrSort.Controls.Add(Me.rboForm)
        Me.grpOldAttrSort.Location = New System.Drawing.Point(19, 199)
        Me.grpOldAttrSort.Name = "grpOldAttrSort"
        Me.grpOldAttrSort.Size = New System.Drawing.Size(172, 161)
        Me.grpOldAttrSort.TabIndex = 1
        Me.grpOldAttrSort.TabStop = False
        Me.grpOldAttrSort.Tag = "980305"
        Me.grpOldAttrSort.Text = "分类"
        '
        'rboStaticReport
        '
        Me.rboStaticReport.AutoSize = True
        Me.rboStaticReport.Location = New System.Drawing.Point(22, 113)
        Me.rboStaticReport.Name = "rboStaticReport"
        Me.rboStaticReport.Size = New System.Drawing.Size(107, 16)
        Me.rboStaticReport.TabIndex = 2
        Me.rboStaticReport.TabStop = True
        Me.rboStaticReport.Tag = "9803052"
        Me.rboStaticReport.Text = "统计表分类"
        Me.rboStaticReport.UseVisualStyleBackColor = True
        '
        'rboAccount
        '
        Me.rboAccount.AutoSize = True
        Me.rboAccount.Location = New System.Drawing.Point(22, 79)
        Me.rboAccount.Name = "rboAccount"
        Me.rboAccount.Size = New System.Drawing.Size(83, 16)
        Me.rboAccount.TabIndex = 1
        Me.rboAccount.TabStop = True
        Me.rboAccount.Tag = "9803051"
        Me.rboAccount.Text = "科目分类"
        Me.rboAccount.UseVisualStyleBackColor = True
        '
        'rboForm
        '
        Me.rboForm.AutoSize = True
        Me.rboForm.Location = New System.Drawing.Point(22, 42)
        Me.rboForm.Name = "rboForm"
        Me.rboForm.Size = New System.Drawing.Size(83, 16)
        Me.rboForm.TabIndex = 0
        Me.rboForm.TabStop = True
        Me.rboForm.Tag = "9803050"
        Me.rboForm.Text = "表单自定义"
        Me.rboForm.UseVisualStyleBackColor = True
        '
        'lblMarkOldAttr
        '
        Me.lblMarkOldAttr.Location = New System.Drawing.Point(27, 30)
        Me.lblMarkOldAttr.Name = "lblMarkOldAttr"
        Me.lblMarkOldAttr.Size = New System.Drawing.Size(511, 41)
        Me.lblMarkOldAttr.TabIndex = 0
        Me.lblMarkOldAttr.Tag = "98033001"
        Me.lblMarkOldAttr.Text = "原属性：表单包含的附加的一些信息，包括周期、科目代码、收发方信息、单据号、使用部门、报表类别 " & _
            ""
        '
        'tpgAdvanced
        '
        Me.tpgAdvanced.BackColor = System.Drawing.Color.Transparent
        Me.tpgAdvanced.Controls.Add(Me.grpSaveFile)
        Me.tpgAdvanced.Controls.Add(Me.grpFileType)
        Me.tpgAdvanced.Location = New System.Drawing.Point(4, 22)
        Me.tpgAdvanced.Name = "tpgAdvanced"
        Me.tpgAdvanced.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgAdvanced.Size = New System.Drawing.Size(579, 459)
        Me.tpgAdvanced.TabIndex = 8
        Me.tpgAdvanced.Tag = "990036"
        Me.tpgAdvanced.Text = "高级成员"
        Me.tpgAdvanced.UseVisualStyleBackColor = True
        '
        'grpSaveFile
        '
        Me.grpSaveFile.Controls.Add(Me.rdoInheritNFS)
        Me.grpSaveFile.Controls.Add(Me.rdoDB)
        Me.grpSaveFile.Controls.Add(Me.rdoNFS)
        Me.grpSaveFile.Location = New System.Drawing.Point(7, 58)
        Me.grpSaveFile.Name = "grpSaveFile"
        Me.grpSaveFile.Size = New System.Drawing.Size(566, 52)
        Me.grpSaveFile.TabIndex = 60
        Me.grpSaveFile.TabStop = False
        Me.grpSaveFile.Tag = "99003602182018"
        Me.grpSaveFile.Text = "保存的位置"
        '
        'rdoInheritNFS
        '
        Me.rdoInheritNFS.AutoSize = True
        Me.rdoInheritNFS.Location = New System.Drawing.Point(20, 20)
        Me.rdoInheritNFS.Name = "rdoInheritNFS"
        Me.rdoInheritNFS.Size = New System.Drawing.Size(95, 16)
        Me.rdoInheritNFS.TabIndex = 58
        Me.rdoInheritNFS.TabStop = True
        Me.rdoInheritNFS.Tag = "9900362182017"
        Me.rdoInheritNFS.Text = "继承上级设置"
        Me.rdoInheritNFS.UseVisualStyleBackColor = True
        '
        'rdoDB
        '
        Me.rdoDB.AutoSize = True
        Me.rdoDB.Location = New System.Drawing.Point(219, 20)
        Me.rdoDB.Name = "rdoDB"
        Me.rdoDB.Size = New System.Drawing.Size(59, 16)
        Me.rdoDB.TabIndex = 59
        Me.rdoDB.TabStop = True
        Me.rdoDB.Tag = "9900362182019"
        Me.rdoDB.Text = "数据库"
        Me.rdoDB.UseVisualStyleBackColor = True
        '
        'rdoNFS
        '
        Me.rdoNFS.AutoSize = True
        Me.rdoNFS.Location = New System.Drawing.Point(145, 20)
        Me.rdoNFS.Name = "rdoNFS"
        Me.rdoNFS.Size = New System.Drawing.Size(47, 16)
        Me.rdoNFS.TabIndex = 59
        Me.rdoNFS.TabStop = True
        Me.rdoNFS.Tag = "9900362182018"
        Me.rdoNFS.Text = "NFS"
        Me.rdoNFS.UseVisualStyleBackColor = True
        '
        'grpFileType
        '
        Me.grpFileType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpFileType.Controls.Add(Me.chkPdf)
        Me.grpFileType.Controls.Add(Me.chkExcel)
        Me.grpFileType.Location = New System.Drawing.Point(6, 6)
        Me.grpFileType.Name = "grpFileType"
        Me.grpFileType.Size = New System.Drawing.Size(567, 45)
        Me.grpFileType.TabIndex = 4
        Me.grpFileType.TabStop = False
        Me.grpFileType.Tag = "9900360182"
        Me.grpFileType.Text = "可上传的文件类型"
        '
        'chkPdf
        '
        Me.chkPdf.AutoSize = True
        Me.chkPdf.Location = New System.Drawing.Point(123, 19)
        Me.chkPdf.Name = "chkPdf"
        Me.chkPdf.Size = New System.Drawing.Size(42, 16)
        Me.chkPdf.TabIndex = 10
        Me.chkPdf.Tag = "990036018201"
        Me.chkPdf.Text = "Pdf"
        Me.chkPdf.UseVisualStyleBackColor = True
        '
        'chkExcel
        '
        Me.chkExcel.AutoSize = True
        Me.chkExcel.Checked = True
        Me.chkExcel.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExcel.Location = New System.Drawing.Point(21, 19)
        Me.chkExcel.Name = "chkExcel"
        Me.chkExcel.Size = New System.Drawing.Size(54, 16)
        Me.chkExcel.TabIndex = 9
        Me.chkExcel.Tag = "990036018202"
        Me.chkExcel.Text = "Excel"
        Me.chkExcel.UseVisualStyleBackColor = True
        '
        'frmDgn_TmpProp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(611, 536)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.TabControl)
        Me.Controls.Add(Me.btnOK)
        Me.MaximizeBox = True
        Me.Name = "frmDgn_TmpProp"
        Me.Tag = "910000"
        Me.Text = "模板属性"
        Me.TabControl.ResumeLayout(False)
        Me.tpgBaseAttr.ResumeLayout(False)
        Me.tpgBaseAttr.PerformLayout()
        Me.tpgFormAttr.ResumeLayout(False)
        Me.tpgFormAttr.PerformLayout()
        Me.grpFormDocMatch.ResumeLayout(False)
        Me.grpFormDocMatch.PerformLayout()
        Me.grpCaxTypes.ResumeLayout(False)
        Me.grpCaxTypes.PerformLayout()
        Me.tpgTMPAuth.ResumeLayout(False)
        Me.tpgTMPAuth.PerformLayout()
        CType(Me.GrdAuth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpgPushAuth.ResumeLayout(False)
        Me.grpPrint.ResumeLayout(False)
        Me.grpPrint.PerformLayout()
        Me.grpSetSave.ResumeLayout(False)
        Me.grpSetSave.PerformLayout()
        CType(Me.txtInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpFillOp.ResumeLayout(False)
        Me.grpFillOp.PerformLayout()
        Me.grpFillPro.ResumeLayout(False)
        Me.grpFillPro.PerformLayout()
        Me.tpgWeb.ResumeLayout(False)
        Me.tpgWeb.PerformLayout()
        Me.tpglock.ResumeLayout(False)
        Me.tpglock.PerformLayout()
        Me.tpgDigest.ResumeLayout(False)
        Me.grpDigestItem.ResumeLayout(False)
        Me.grpDigestItem.PerformLayout()
        Me.tpgOld.ResumeLayout(False)
        Me.grpCycle.ResumeLayout(False)
        Me.grpCycle.PerformLayout()
        Me.grpOldAttrSort.ResumeLayout(False)
        Me.grpOldAttrSort.PerformLayout()
        Me.tpgAdvanced.ResumeLayout(False)
        Me.grpSaveFile.ResumeLayout(False)
        Me.grpSaveFile.PerformLayout()
        Me.grpFileType.ResumeLayout(False)
        Me.grpFileType.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
