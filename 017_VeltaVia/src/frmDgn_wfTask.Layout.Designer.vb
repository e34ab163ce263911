Partial Class frmDgn_wfTask
    Inherits BaseDialogForm


    'Windows 窗体设计器中分离的代码
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.CmdOk = New System.Windows.Forms.Button
        Me.SSTab1 = New System.Windows.Forms.TabControl
        Me.P0 = New System.Windows.Forms.TabPage
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtTaskName = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.frTrans = New System.Windows.Forms.GroupBox
        Me.btnSelectProc = New System.Windows.Forms.Button
        Me.txtTransProc = New System.Windows.Forms.TextBox
        Me.chkQuickOpen = New System.Windows.Forms.CheckBox
        Me.cboTransTask = New Ocx11.MyCbo
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.cboTaskType = New Ocx11.MyCbo
        Me.Frame5 = New System.Windows.Forms.GroupBox
        Me.cboSendBackTask = New Ocx11.MyCbo
        Me.rdoSelectTask = New System.Windows.Forms.RadioButton
        Me.rdoStarter = New System.Windows.Forms.RadioButton
        Me.rdoSender = New System.Windows.Forms.RadioButton
        Me.chkPrintRead = New System.Windows.Forms.CheckBox
        Me.chkBatchDealWi = New System.Windows.Forms.CheckBox
        Me.chkPrint = New System.Windows.Forms.CheckBox
        Me.chkNoTempSave = New System.Windows.Forms.CheckBox
        Me.chkBackData = New System.Windows.Forms.CheckBox
        Me.chkSendBack = New System.Windows.Forms.CheckBox
        Me.chkReadOnly = New System.Windows.Forms.CheckBox
        Me.chkCommitByData = New System.Windows.Forms.CheckBox
        Me.chkSaveRetData = New System.Windows.Forms.CheckBox
        Me.P1 = New System.Windows.Forms.TabPage
        Me.chkExceptCom = New System.Windows.Forms.CheckBox
        Me.FrmAuths = New System.Windows.Forms.GroupBox
        Me.btnSelectUser = New System.Windows.Forms.Button
        Me.txtUserName = New System.Windows.Forms.TextBox
        Me._chkAuthType_3 = New System.Windows.Forms.CheckBox
        Me.txtFlds = New System.Windows.Forms.TextBox
        Me.cmdFlds = New System.Windows.Forms.Button
        Me.txtRoleNames = New System.Windows.Forms.TextBox
        Me.cboFlds = New Ocx11.MyCbo
        Me._chkRelation_0 = New System.Windows.Forms.CheckBox
        Me._chkRelation_1 = New System.Windows.Forms.CheckBox
        Me._chkRelation_2 = New System.Windows.Forms.CheckBox
        Me._chkRelation_3 = New System.Windows.Forms.CheckBox
        Me.Picture2 = New System.Windows.Forms.Panel
        Me._Line1_3 = New System.Windows.Forms.Label
        Me._Line1_2 = New System.Windows.Forms.Label
        Me.Picture1 = New System.Windows.Forms.Panel
        Me._Line1_1 = New System.Windows.Forms.Label
        Me._Line1_0 = New System.Windows.Forms.Label
        Me.cboActorType = New Ocx11.MyCbo
        Me._chkAuthType_2 = New System.Windows.Forms.CheckBox
        Me._chkAuthType_1 = New System.Windows.Forms.CheckBox
        Me._chkAuthType_0 = New System.Windows.Forms.CheckBox
        Me.cmdSelectJob = New System.Windows.Forms.Button
        Me.CboMean = New Ocx11.MyCbo
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Frame4 = New System.Windows.Forms.GroupBox
        Me._optFlag_2 = New System.Windows.Forms.RadioButton
        Me._optFlag_1 = New System.Windows.Forms.RadioButton
        Me._optFlag_0 = New System.Windows.Forms.RadioButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.cboAuthType = New Ocx11.MyCbo
        Me.P2 = New System.Windows.Forms.TabPage
        Me.chkAutoSubmit = New System.Windows.Forms.CheckBox
        Me.Frame3 = New System.Windows.Forms.GroupBox
        Me.Picture4 = New System.Windows.Forms.Panel
        Me._optRemind_1 = New System.Windows.Forms.RadioButton
        Me._optRemind_0 = New System.Windows.Forms.RadioButton
        Me._txtRemind_1 = New System.Windows.Forms.TextBox
        Me._cboRemind_1 = New Ocx11.MyCbo
        Me._txtRemind_0 = New System.Windows.Forms.TextBox
        Me.chkRemind = New System.Windows.Forms.CheckBox
        Me._cboRemind_0 = New Ocx11.MyCbo
        Me.Frame6 = New System.Windows.Forms.GroupBox
        Me._txtDlNum_0 = New System.Windows.Forms.TextBox
        Me._cboDlUnit_0 = New Ocx11.MyCbo
        Me._Label8_0 = New System.Windows.Forms.Label
        Me.cboDlFld = New Ocx11.MyCbo
        Me._optDlType_4 = New System.Windows.Forms.RadioButton
        Me._optDlType_1 = New System.Windows.Forms.RadioButton
        Me._picDlTi_1 = New System.Windows.Forms.Panel
        Me._txtDlNum_1 = New System.Windows.Forms.TextBox
        Me._cboDlUnit_1 = New Ocx11.MyCbo
        Me._Label8_1 = New System.Windows.Forms.Label
        Me._optDlType_0 = New System.Windows.Forms.RadioButton
        Me._optDlType_2 = New System.Windows.Forms.RadioButton
        Me._optDlType_3 = New System.Windows.Forms.RadioButton
        Me.dtDlTime = New System.Windows.Forms.DateTimePicker
        Me.dtDlDay = New System.Windows.Forms.DateTimePicker
        Me.dtDlTime1 = New System.Windows.Forms.DateTimePicker
        Me.Label10 = New System.Windows.Forms.Label
        Me.cboDlDay = New Ocx11.MyCbo
        Me.cboDlWk = New Ocx11.MyCbo
        Me.P3 = New System.Windows.Forms.TabPage
        Me.uo_EffectSearchBox = New Ocx11.SearchBoxControl
        Me.chkAll = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtData = New System.Windows.Forms.TextBox
        Me.grdFlds = New Ocx11.MyGrid
        Me.cmdMultiFill = New System.Windows.Forms.Button
        Me.cboCol = New Ocx11.MyCbo
        Me.cboTab = New Ocx11.MyCbo
        Me.P4 = New System.Windows.Forms.TabPage
        Me.spt = New System.Windows.Forms.SplitContainer
        Me.grdRuleRead = New Ocx11.MyGrid
        Me.chkAllRead = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.grdRuleWrite = New Ocx11.MyGrid
        Me.Label9 = New System.Windows.Forms.Label
        Me.chkAllWrite = New System.Windows.Forms.CheckBox
        Me.P7 = New System.Windows.Forms.TabPage
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.panelMessage6 = New System.Windows.Forms.Panel
        Me.PanelTodo6 = New System.Windows.Forms.Panel
        Me.cmdMessage6 = New System.Windows.Forms.Button
        Me.LblMessage6 = New System.Windows.Forms.Label
        Me.txtMessage6 = New System.Windows.Forms.TextBox
        Me.chkIfMsg6 = New System.Windows.Forms.CheckBox
        Me.panelMessage5 = New System.Windows.Forms.Panel
        Me.PanelTodo5 = New System.Windows.Forms.Panel
        Me.cmdMessage5 = New System.Windows.Forms.Button
        Me.LblMessage5 = New System.Windows.Forms.Label
        Me.txtMessage5 = New System.Windows.Forms.TextBox
        Me.chkIfMsg5 = New System.Windows.Forms.CheckBox
        Me.panelMessage1 = New System.Windows.Forms.Panel
        Me.PanelTodo1 = New System.Windows.Forms.Panel
        Me.cmdMessage1 = New System.Windows.Forms.Button
        Me.LblMessage1 = New System.Windows.Forms.Label
        Me.txtMessage1 = New System.Windows.Forms.TextBox
        Me.txtTitle1 = New System.Windows.Forms.TextBox
        Me.LblTitle1 = New System.Windows.Forms.Label
        Me.cmdTitle1 = New System.Windows.Forms.Button
        Me.chkIfMsg1 = New System.Windows.Forms.CheckBox
        Me.panelMessage2 = New System.Windows.Forms.Panel
        Me.PanelTodo2 = New System.Windows.Forms.Panel
        Me.cmdMessage2 = New System.Windows.Forms.Button
        Me.LblMessage2 = New System.Windows.Forms.Label
        Me.txtMessage2 = New System.Windows.Forms.TextBox
        Me.txtTitle2 = New System.Windows.Forms.TextBox
        Me.LblTitle2 = New System.Windows.Forms.Label
        Me.cmdTitle2 = New System.Windows.Forms.Button
        Me.chkIfMsg2 = New System.Windows.Forms.CheckBox
        Me.panelMessage3 = New System.Windows.Forms.Panel
        Me.PanelTodo3 = New System.Windows.Forms.Panel
        Me.cmdMessage3 = New System.Windows.Forms.Button
        Me.LblMessage3 = New System.Windows.Forms.Label
        Me.txtMessage3 = New System.Windows.Forms.TextBox
        Me.txtTitle3 = New System.Windows.Forms.TextBox
        Me.LblTitle3 = New System.Windows.Forms.Label
        Me.cmdTitle3 = New System.Windows.Forms.Button
        Me.chkIfMsg3 = New System.Windows.Forms.CheckBox
        Me.panelMessage4 = New System.Windows.Forms.Panel
        Me.PanelTodo4 = New System.Windows.Forms.Panel
        Me.cmdMessage4 = New System.Windows.Forms.Button
        Me.LblMessage4 = New System.Windows.Forms.Label
        Me.txtMessage4 = New System.Windows.Forms.TextBox
        Me.chkIfMsg4 = New System.Windows.Forms.CheckBox
        Me.cmdDefault = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.tv = New Ocx11.MyTree
        Me.P5 = New System.Windows.Forms.TabPage
        Me.grdTrans = New Ocx11.MyGrid
        Me.P6 = New System.Windows.Forms.TabPage
        Me.chkLogout = New System.Windows.Forms.CheckBox
        Me.txtSavePrompt = New System.Windows.Forms.TextBox
        Me.txtSaveCaption = New System.Windows.Forms.TextBox
        Me.cmdSelPrompt = New System.Windows.Forms.Button
        Me.chkSavePrompt = New System.Windows.Forms.CheckBox
        Me.chkSaveCaption = New System.Windows.Forms.CheckBox
        Me.SSTab1.SuspendLayout()
        Me.P0.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.frTrans.SuspendLayout()
        Me.Frame5.SuspendLayout()
        Me.P1.SuspendLayout()
        Me.FrmAuths.SuspendLayout()
        Me.Picture2.SuspendLayout()
        Me.Picture1.SuspendLayout()
        Me.Frame4.SuspendLayout()
        Me.P2.SuspendLayout()
        Me.Frame3.SuspendLayout()
        Me.Picture4.SuspendLayout()
        Me.Frame6.SuspendLayout()
        Me._picDlTi_1.SuspendLayout()
        Me.P3.SuspendLayout()
        CType(Me.grdFlds, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.P4.SuspendLayout()
        Me.spt.Panel1.SuspendLayout()
        Me.spt.Panel2.SuspendLayout()
        Me.spt.SuspendLayout()
        CType(Me.grdRuleRead, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdRuleWrite, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.P7.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.panelMessage6.SuspendLayout()
        Me.PanelTodo6.SuspendLayout()
        Me.panelMessage5.SuspendLayout()
        Me.PanelTodo5.SuspendLayout()
        Me.panelMessage1.SuspendLayout()
        Me.PanelTodo1.SuspendLayout()
        Me.panelMessage2.SuspendLayout()
        Me.PanelTodo2.SuspendLayout()
        Me.panelMessage3.SuspendLayout()
        Me.PanelTodo3.SuspendLayout()
        Me.panelMessage4.SuspendLayout()
        Me.PanelTodo4.SuspendLayout()
        Me.P5.SuspendLayout()
        CType(Me.grdTrans, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.P6.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(548, 430)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 39
        Me.cmdCancel.Tag = "取消"
        Me.cmdCancel.Text = "取消(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'CmdOk
        '
        Me.CmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.CmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.CmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CmdOk.Location = New System.Drawing.Point(467, 430)
        Me.CmdOk.Name = "CmdOk"
        Me.CmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CmdOk.Size = New System.Drawing.Size(75, 25)
        Me.CmdOk.TabIndex = 38
        Me.CmdOk.Tag = "确定"
        Me.CmdOk.Text = "确定(&O)"
        Me.CmdOk.UseVisualStyleBackColor = True
        '
        'SSTab1
        '
        Me.SSTab1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SSTab1.Controls.Add(Me.P0)
        Me.SSTab1.Controls.Add(Me.P1)
        Me.SSTab1.Controls.Add(Me.P2)
        Me.SSTab1.Controls.Add(Me.P3)
        Me.SSTab1.Controls.Add(Me.P4)
        Me.SSTab1.Controls.Add(Me.P7)
        Me.SSTab1.Controls.Add(Me.P5)
        Me.SSTab1.Controls.Add(Me.P6)
        Me.SSTab1.ItemSize = New System.Drawing.Size(42, 18)
        Me.SSTab1.Location = New System.Drawing.Point(9, 8)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(614, 416)
        Me.SSTab1.TabIndex = 0
        '
        'P0
        '
        Me.P0.BackColor = System.Drawing.Color.Transparent
        Me.P0.Controls.Add(Me.Panel1)
        Me.P0.Location = New System.Drawing.Point(4, 22)
        Me.P0.Name = "P0"
        Me.P0.Size = New System.Drawing.Size(606, 390)
        Me.P0.TabIndex = 0
        Me.P0.Tag = "基本信息"
        Me.P0.Text = "基本信息"
        Me.P0.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.txtTaskName)
        Me.Panel1.Controls.Add(Me.Label11)
        Me.Panel1.Controls.Add(Me.frTrans)
        Me.Panel1.Controls.Add(Me.cboTaskType)
        Me.Panel1.Controls.Add(Me.Frame5)
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(523, 384)
        Me.Panel1.TabIndex = 53
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(14, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(85, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Tag = "任务名称"
        Me.Label1.Text = "任务名称："
        '
        'txtTaskName
        '
        Me.txtTaskName.Location = New System.Drawing.Point(16, 40)
        Me.txtTaskName.Name = "txtTaskName"
        Me.txtTaskName.Size = New System.Drawing.Size(185, 21)
        Me.txtTaskName.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Transparent
        Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label11.Location = New System.Drawing.Point(14, 73)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(85, 16)
        Me.Label11.TabIndex = 51
        Me.Label11.Tag = "任务类型"
        Me.Label11.Text = "任务类型："
        '
        'frTrans
        '
        Me.frTrans.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frTrans.BackColor = System.Drawing.Color.Transparent
        Me.frTrans.Controls.Add(Me.btnSelectProc)
        Me.frTrans.Controls.Add(Me.txtTransProc)
        Me.frTrans.Controls.Add(Me.chkQuickOpen)
        Me.frTrans.Controls.Add(Me.cboTransTask)
        Me.frTrans.Controls.Add(Me.Label12)
        Me.frTrans.Controls.Add(Me.Label13)
        Me.frTrans.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frTrans.Location = New System.Drawing.Point(218, 21)
        Me.frTrans.Name = "frTrans"
        Me.frTrans.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frTrans.Size = New System.Drawing.Size(289, 112)
        Me.frTrans.TabIndex = 52
        Me.frTrans.TabStop = False
        Me.frTrans.Tag = "交易"
        Me.frTrans.Text = "交易"
        '
        'btnSelectProc
        '
        Me.btnSelectProc.Location = New System.Drawing.Point(233, 19)
        Me.btnSelectProc.Name = "btnSelectProc"
        Me.btnSelectProc.Size = New System.Drawing.Size(39, 23)
        Me.btnSelectProc.TabIndex = 91
        Me.btnSelectProc.Text = "..."
        Me.btnSelectProc.UseVisualStyleBackColor = True
        '
        'txtTransProc
        '
        Me.txtTransProc.Enabled = False
        Me.txtTransProc.Location = New System.Drawing.Point(88, 19)
        Me.txtTransProc.Name = "txtTransProc"
        Me.txtTransProc.Size = New System.Drawing.Size(139, 21)
        Me.txtTransProc.TabIndex = 90
        '
        'chkQuickOpen
        '
        Me.chkQuickOpen.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkQuickOpen.AutoSize = True
        Me.chkQuickOpen.BackColor = System.Drawing.Color.Transparent
        Me.chkQuickOpen.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkQuickOpen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkQuickOpen.Location = New System.Drawing.Point(16, 84)
        Me.chkQuickOpen.Name = "chkQuickOpen"
        Me.chkQuickOpen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkQuickOpen.Size = New System.Drawing.Size(168, 16)
        Me.chkQuickOpen.TabIndex = 6
        Me.chkQuickOpen.Tag = "快速打开任务页面"
        Me.chkQuickOpen.Text = "快速打开任务页面"
        Me.chkQuickOpen.UseVisualStyleBackColor = False
        '
        'cboTransTask
        '
        Me.cboTransTask.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTransTask.DisplayMember = "DispText"
        Me.cboTransTask.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTransTask.ItemData = Nothing
        Me.cboTransTask.Location = New System.Drawing.Point(87, 48)
        Me.cboTransTask.Name = "cboTransTask"
        Me.cboTransTask.Size = New System.Drawing.Size(185, 20)
        Me.cboTransTask.TabIndex = 5
        Me.cboTransTask.ValueMember = "rowSource"
        '
        'Label12
        '
        Me.Label12.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label12.BackColor = System.Drawing.Color.Transparent
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Location = New System.Drawing.Point(14, 22)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(85, 13)
        Me.Label12.TabIndex = 89
        Me.Label12.Tag = "交易程序:"
        Me.Label12.Text = "交易程序:"
        '
        'Label13
        '
        Me.Label13.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label13.BackColor = System.Drawing.Color.Transparent
        Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label13.Location = New System.Drawing.Point(14, 52)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(85, 13)
        Me.Label13.TabIndex = 88
        Me.Label13.Tag = "交易任务:"
        Me.Label13.Text = "交易任务:"
        '
        'cboTaskType
        '
        Me.cboTaskType.DisplayMember = "DispText"
        Me.cboTaskType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTaskType.ItemData = Nothing
        Me.cboTaskType.Location = New System.Drawing.Point(16, 92)
        Me.cboTaskType.Name = "cboTaskType"
        Me.cboTaskType.Size = New System.Drawing.Size(185, 20)
        Me.cboTaskType.TabIndex = 3
        Me.cboTaskType.ValueMember = "rowSource"
        '
        'Frame5
        '
        Me.Frame5.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame5.BackColor = System.Drawing.Color.Transparent
        Me.Frame5.Controls.Add(Me.cboSendBackTask)
        Me.Frame5.Controls.Add(Me.rdoSelectTask)
        Me.Frame5.Controls.Add(Me.rdoStarter)
        Me.Frame5.Controls.Add(Me.rdoSender)
        Me.Frame5.Controls.Add(Me.chkPrintRead)
        Me.Frame5.Controls.Add(Me.chkBatchDealWi)
        Me.Frame5.Controls.Add(Me.chkPrint)
        Me.Frame5.Controls.Add(Me.chkNoTempSave)
        Me.Frame5.Controls.Add(Me.chkBackData)
        Me.Frame5.Controls.Add(Me.chkSendBack)
        Me.Frame5.Controls.Add(Me.chkReadOnly)
        Me.Frame5.Controls.Add(Me.chkCommitByData)
        Me.Frame5.Controls.Add(Me.chkSaveRetData)
        Me.Frame5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame5.Location = New System.Drawing.Point(2, 139)
        Me.Frame5.Name = "Frame5"
        Me.Frame5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame5.Size = New System.Drawing.Size(518, 243)
        Me.Frame5.TabIndex = 41
        Me.Frame5.TabStop = False
        Me.Frame5.Tag = "operation"
        Me.Frame5.Text = "操作设置"
        '
        'cboSendBackTask
        '
        Me.cboSendBackTask.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSendBackTask.DisplayMember = "DispText"
        Me.cboSendBackTask.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSendBackTask.ItemData = Nothing
        Me.cboSendBackTask.Location = New System.Drawing.Point(320, 89)
        Me.cboSendBackTask.Name = "cboSendBackTask"
        Me.cboSendBackTask.Size = New System.Drawing.Size(169, 20)
        Me.cboSendBackTask.TabIndex = 102
        Me.cboSendBackTask.ValueMember = "rowSource"
        Me.cboSendBackTask.Visible = False
        '
        'rdoSelectTask
        '
        Me.rdoSelectTask.AutoSize = True
        Me.rdoSelectTask.Location = New System.Drawing.Point(247, 90)
        Me.rdoSelectTask.Name = "rdoSelectTask"
        Me.rdoSelectTask.Size = New System.Drawing.Size(71, 16)
        Me.rdoSelectTask.TabIndex = 101
        Me.rdoSelectTask.TabStop = True
        Me.rdoSelectTask.Tag = ""
        Me.rdoSelectTask.Text = "指定任务"
        Me.rdoSelectTask.UseVisualStyleBackColor = True
        Me.rdoSelectTask.Visible = False
        '
        'rdoStarter
        '
        Me.rdoStarter.AutoSize = True
        Me.rdoStarter.Location = New System.Drawing.Point(140, 90)
        Me.rdoStarter.Name = "rdoStarter"
        Me.rdoStarter.Size = New System.Drawing.Size(59, 16)
        Me.rdoStarter.TabIndex = 101
        Me.rdoStarter.TabStop = True
        Me.rdoStarter.Tag = "流程启动者"
        Me.rdoStarter.Text = "启动者"
        Me.rdoStarter.UseVisualStyleBackColor = True
        '
        'rdoSender
        '
        Me.rdoSender.AutoSize = True
        Me.rdoSender.Location = New System.Drawing.Point(35, 90)
        Me.rdoSender.Name = "rdoSender"
        Me.rdoSender.Size = New System.Drawing.Size(59, 16)
        Me.rdoSender.TabIndex = 101
        Me.rdoSender.TabStop = True
        Me.rdoSender.Tag = "上一步处理者"
        Me.rdoSender.Text = "退给我"
        Me.rdoSender.UseVisualStyleBackColor = True
        '
        'chkPrintRead
        '
        Me.chkPrintRead.AutoSize = True
        Me.chkPrintRead.Location = New System.Drawing.Point(16, 200)
        Me.chkPrintRead.Name = "chkPrintRead"
        Me.chkPrintRead.Size = New System.Drawing.Size(108, 16)
        Me.chkPrintRead.TabIndex = 100
        Me.chkPrintRead.Tag = "参照打印"
        Me.chkPrintRead.Text = "参照打印方式"
        Me.chkPrintRead.UseVisualStyleBackColor = True
        '
        'chkBatchDealWi
        '
        Me.chkBatchDealWi.AutoSize = True
        Me.chkBatchDealWi.Location = New System.Drawing.Point(16, 222)
        Me.chkBatchDealWi.Name = "chkBatchDealWi"
        Me.chkBatchDealWi.Size = New System.Drawing.Size(96, 16)
        Me.chkBatchDealWi.TabIndex = 99
        Me.chkBatchDealWi.Tag = "BatchDealWi"
        Me.chkBatchDealWi.Text = "批量处理数据"
        Me.chkBatchDealWi.UseVisualStyleBackColor = True
        '
        'chkPrint
        '
        Me.chkPrint.AutoSize = True
        Me.chkPrint.Location = New System.Drawing.Point(16, 178)
        Me.chkPrint.Name = "chkPrint"
        Me.chkPrint.Size = New System.Drawing.Size(108, 16)
        Me.chkPrint.TabIndex = 98
        Me.chkPrint.Tag = "预定义打印"
        Me.chkPrint.Text = "预定义打印方式"
        Me.chkPrint.UseVisualStyleBackColor = True
        '
        'chkNoTempSave
        '
        Me.chkNoTempSave.AutoSize = True
        Me.chkNoTempSave.BackColor = System.Drawing.Color.Transparent
        Me.chkNoTempSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNoTempSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNoTempSave.Location = New System.Drawing.Point(16, 156)
        Me.chkNoTempSave.Name = "chkNoTempSave"
        Me.chkNoTempSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNoTempSave.Size = New System.Drawing.Size(102, 16)
        Me.chkNoTempSave.TabIndex = 97
        Me.chkNoTempSave.Tag = " 不作临时保存"
        Me.chkNoTempSave.Text = " 不作临时保存"
        Me.chkNoTempSave.UseVisualStyleBackColor = False
        '
        'chkBackData
        '
        Me.chkBackData.AutoSize = True
        Me.chkBackData.BackColor = System.Drawing.Color.Transparent
        Me.chkBackData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkBackData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkBackData.Location = New System.Drawing.Point(16, 46)
        Me.chkBackData.Name = "chkBackData"
        Me.chkBackData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkBackData.Size = New System.Drawing.Size(144, 16)
        Me.chkBackData.TabIndex = 96
        Me.chkBackData.Tag = "data  backquery"
        Me.chkBackData.Text = "数据回退可修改"
        Me.chkBackData.UseVisualStyleBackColor = False
        '
        'chkSendBack
        '
        Me.chkSendBack.AutoSize = True
        Me.chkSendBack.BackColor = System.Drawing.Color.Transparent
        Me.chkSendBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSendBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSendBack.Location = New System.Drawing.Point(16, 67)
        Me.chkSendBack.Name = "chkSendBack"
        Me.chkSendBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSendBack.Size = New System.Drawing.Size(60, 16)
        Me.chkSendBack.TabIndex = 94
        Me.chkSendBack.Tag = "支持退回"
        Me.chkSendBack.Text = "允许退回"
        Me.chkSendBack.UseVisualStyleBackColor = False
        '
        'chkReadOnly
        '
        Me.chkReadOnly.AutoSize = True
        Me.chkReadOnly.BackColor = System.Drawing.Color.Transparent
        Me.chkReadOnly.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkReadOnly.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkReadOnly.Location = New System.Drawing.Point(16, 25)
        Me.chkReadOnly.Name = "chkReadOnly"
        Me.chkReadOnly.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkReadOnly.Size = New System.Drawing.Size(252, 16)
        Me.chkReadOnly.TabIndex = 92
        Me.chkReadOnly.Tag = "该任务在流程中只能阅读"
        Me.chkReadOnly.Text = "该任务在流程中只能阅读,但不能进行修改"
        Me.chkReadOnly.UseVisualStyleBackColor = False
        '
        'chkCommitByData
        '
        Me.chkCommitByData.AutoSize = True
        Me.chkCommitByData.BackColor = System.Drawing.Color.Transparent
        Me.chkCommitByData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkCommitByData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkCommitByData.Location = New System.Drawing.Point(16, 135)
        Me.chkCommitByData.Name = "chkCommitByData"
        Me.chkCommitByData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkCommitByData.Size = New System.Drawing.Size(156, 16)
        Me.chkCommitByData.TabIndex = 91
        Me.chkCommitByData.Tag = "submitbydata"
        Me.chkCommitByData.Text = "不启动交易直接提交"
        Me.chkCommitByData.UseVisualStyleBackColor = False
        '
        'chkSaveRetData
        '
        Me.chkSaveRetData.AutoSize = True
        Me.chkSaveRetData.BackColor = System.Drawing.Color.Transparent
        Me.chkSaveRetData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSaveRetData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSaveRetData.Location = New System.Drawing.Point(35, 112)
        Me.chkSaveRetData.Name = "chkSaveRetData"
        Me.chkSaveRetData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSaveRetData.Size = New System.Drawing.Size(72, 16)
        Me.chkSaveRetData.TabIndex = 90
        Me.chkSaveRetData.Tag = "SaveRetData"
        Me.chkSaveRetData.Text = "退回保存"
        Me.chkSaveRetData.UseVisualStyleBackColor = False
        '
        'P1
        '
        Me.P1.BackColor = System.Drawing.Color.Transparent
        Me.P1.Controls.Add(Me.chkExceptCom)
        Me.P1.Controls.Add(Me.FrmAuths)
        Me.P1.Controls.Add(Me.Frame4)
        Me.P1.Controls.Add(Me.Label2)
        Me.P1.Controls.Add(Me.cboAuthType)
        Me.P1.Location = New System.Drawing.Point(4, 22)
        Me.P1.Name = "P1"
        Me.P1.Size = New System.Drawing.Size(606, 390)
        Me.P1.TabIndex = 1
        Me.P1.Tag = "任务权限"
        Me.P1.Text = "任务权限"
        Me.P1.UseVisualStyleBackColor = True
        '
        'chkExceptCom
        '
        Me.chkExceptCom.BackColor = System.Drawing.Color.Transparent
        Me.chkExceptCom.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkExceptCom.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkExceptCom.Location = New System.Drawing.Point(348, 22)
        Me.chkExceptCom.Name = "chkExceptCom"
        Me.chkExceptCom.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkExceptCom.Size = New System.Drawing.Size(117, 19)
        Me.chkExceptCom.TabIndex = 8
        Me.chkExceptCom.Tag = "只在异常点选中才可选"
        Me.chkExceptCom.Text = "只在异常点选中才可选"
        Me.chkExceptCom.UseVisualStyleBackColor = False
        '
        'FrmAuths
        '
        Me.FrmAuths.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FrmAuths.BackColor = System.Drawing.Color.Transparent
        Me.FrmAuths.Controls.Add(Me.btnSelectUser)
        Me.FrmAuths.Controls.Add(Me.txtUserName)
        Me.FrmAuths.Controls.Add(Me._chkAuthType_3)
        Me.FrmAuths.Controls.Add(Me.txtFlds)
        Me.FrmAuths.Controls.Add(Me.cmdFlds)
        Me.FrmAuths.Controls.Add(Me.txtRoleNames)
        Me.FrmAuths.Controls.Add(Me.cboFlds)
        Me.FrmAuths.Controls.Add(Me._chkRelation_0)
        Me.FrmAuths.Controls.Add(Me._chkRelation_1)
        Me.FrmAuths.Controls.Add(Me._chkRelation_2)
        Me.FrmAuths.Controls.Add(Me._chkRelation_3)
        Me.FrmAuths.Controls.Add(Me.Picture2)
        Me.FrmAuths.Controls.Add(Me.Picture1)
        Me.FrmAuths.Controls.Add(Me.cboActorType)
        Me.FrmAuths.Controls.Add(Me._chkAuthType_2)
        Me.FrmAuths.Controls.Add(Me._chkAuthType_1)
        Me.FrmAuths.Controls.Add(Me._chkAuthType_0)
        Me.FrmAuths.Controls.Add(Me.cmdSelectJob)
        Me.FrmAuths.Controls.Add(Me.CboMean)
        Me.FrmAuths.Controls.Add(Me.Label5)
        Me.FrmAuths.Controls.Add(Me.Label7)
        Me.FrmAuths.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrmAuths.Location = New System.Drawing.Point(8, 47)
        Me.FrmAuths.Name = "FrmAuths"
        Me.FrmAuths.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrmAuths.Size = New System.Drawing.Size(341, 340)
        Me.FrmAuths.TabIndex = 43
        Me.FrmAuths.TabStop = False
        Me.FrmAuths.Tag = "任务权限"
        Me.FrmAuths.Text = "任务权限"
        '
        'btnSelectUser
        '
        Me.btnSelectUser.Enabled = False
        Me.btnSelectUser.Location = New System.Drawing.Point(264, 303)
        Me.btnSelectUser.Name = "btnSelectUser"
        Me.btnSelectUser.Size = New System.Drawing.Size(61, 23)
        Me.btnSelectUser.TabIndex = 60
        Me.btnSelectUser.Tag = "选择用户"
        Me.btnSelectUser.Text = "选择用户"
        Me.btnSelectUser.UseVisualStyleBackColor = True
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(92, 303)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.ReadOnly = True
        Me.txtUserName.Size = New System.Drawing.Size(166, 21)
        Me.txtUserName.TabIndex = 59
        '
        '_chkAuthType_3
        '
        Me._chkAuthType_3.AutoSize = True
        Me._chkAuthType_3.Location = New System.Drawing.Point(12, 307)
        Me._chkAuthType_3.Name = "_chkAuthType_3"
        Me._chkAuthType_3.Size = New System.Drawing.Size(72, 16)
        Me._chkAuthType_3.TabIndex = 58
        Me._chkAuthType_3.Tag = "按用户权限__第3项"
        Me._chkAuthType_3.Text = "按用户权限"
        Me._chkAuthType_3.UseVisualStyleBackColor = True
        '
        'txtFlds
        '
        Me.txtFlds.Location = New System.Drawing.Point(92, 240)
        Me.txtFlds.Name = "txtFlds"
        Me.txtFlds.ReadOnly = True
        Me.txtFlds.Size = New System.Drawing.Size(166, 21)
        Me.txtFlds.TabIndex = 57
        Me.txtFlds.Visible = False
        '
        'cmdFlds
        '
        Me.cmdFlds.Location = New System.Drawing.Point(264, 239)
        Me.cmdFlds.Name = "cmdFlds"
        Me.cmdFlds.Size = New System.Drawing.Size(61, 22)
        Me.cmdFlds.TabIndex = 56
        Me.cmdFlds.Tag = "设置字段"
        Me.cmdFlds.Text = "设置字段"
        Me.cmdFlds.UseVisualStyleBackColor = True
        '
        'txtRoleNames
        '
        Me.txtRoleNames.BackColor = System.Drawing.SystemColors.Window
        Me.txtRoleNames.Location = New System.Drawing.Point(28, 45)
        Me.txtRoleNames.Multiline = True
        Me.txtRoleNames.Name = "txtRoleNames"
        Me.txtRoleNames.ReadOnly = True
        Me.txtRoleNames.Size = New System.Drawing.Size(297, 60)
        Me.txtRoleNames.TabIndex = 11
        '
        'cboFlds
        '
        Me.cboFlds.DisplayMember = "DispText"
        Me.cboFlds.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFlds.ItemData = Nothing
        Me.cboFlds.Location = New System.Drawing.Point(92, 241)
        Me.cboFlds.Name = "cboFlds"
        Me.cboFlds.Size = New System.Drawing.Size(166, 20)
        Me.cboFlds.TabIndex = 19
        Me.cboFlds.ValueMember = "rowSource"
        '
        '_chkRelation_0
        '
        Me._chkRelation_0.BackColor = System.Drawing.Color.Transparent
        Me._chkRelation_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkRelation_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkRelation_0.Location = New System.Drawing.Point(180, 137)
        Me._chkRelation_0.Name = "_chkRelation_0"
        Me._chkRelation_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkRelation_0.Size = New System.Drawing.Size(141, 18)
        Me._chkRelation_0.TabIndex = 14
        Me._chkRelation_0.Tag = "数据窗口内字段值<>任务中的字段值"
        Me._chkRelation_0.Text = "数据窗口内字段值<>任务中的字段值"
        Me._chkRelation_0.UseVisualStyleBackColor = False
        '
        '_chkRelation_1
        '
        Me._chkRelation_1.BackColor = System.Drawing.Color.Transparent
        Me._chkRelation_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkRelation_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkRelation_1.Location = New System.Drawing.Point(180, 157)
        Me._chkRelation_1.Name = "_chkRelation_1"
        Me._chkRelation_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkRelation_1.Size = New System.Drawing.Size(141, 18)
        Me._chkRelation_1.TabIndex = 15
        Me._chkRelation_1.Tag = "数据窗口内字段值<任务中的字段值"
        Me._chkRelation_1.Text = "数据窗口内字段值<任务中的字段值"
        Me._chkRelation_1.UseVisualStyleBackColor = False
        '
        '_chkRelation_2
        '
        Me._chkRelation_2.BackColor = System.Drawing.Color.Transparent
        Me._chkRelation_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkRelation_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkRelation_2.Location = New System.Drawing.Point(180, 177)
        Me._chkRelation_2.Name = "_chkRelation_2"
        Me._chkRelation_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkRelation_2.Size = New System.Drawing.Size(141, 18)
        Me._chkRelation_2.TabIndex = 16
        Me._chkRelation_2.Tag = "数据窗口内字段值>任务中的字段值"
        Me._chkRelation_2.Text = "数据窗口内字段值>任务中的字段值"
        Me._chkRelation_2.UseVisualStyleBackColor = False
        '
        '_chkRelation_3
        '
        Me._chkRelation_3.BackColor = System.Drawing.Color.Transparent
        Me._chkRelation_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkRelation_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkRelation_3.Location = New System.Drawing.Point(180, 197)
        Me._chkRelation_3.Name = "_chkRelation_3"
        Me._chkRelation_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkRelation_3.Size = New System.Drawing.Size(141, 18)
        Me._chkRelation_3.TabIndex = 17
        Me._chkRelation_3.Tag = "数据窗口内字段值>=任务中的字段值"
        Me._chkRelation_3.Text = "数据窗口内字段值>=任务中的字段值"
        Me._chkRelation_3.UseVisualStyleBackColor = False
        '
        'Picture2
        '
        Me.Picture2.BackColor = System.Drawing.SystemColors.Control
        Me.Picture2.Controls.Add(Me._Line1_3)
        Me.Picture2.Controls.Add(Me._Line1_2)
        Me.Picture2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture2.Location = New System.Drawing.Point(-16384, 16383)
        Me.Picture2.Name = "Picture2"
        Me.Picture2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture2.Size = New System.Drawing.Size(657, 9282)
        Me.Picture2.TabIndex = 55
        Me.Picture2.TabStop = True
        '
        '_Line1_3
        '
        Me._Line1_3.BackColor = System.Drawing.Color.White
        Me._Line1_3.Location = New System.Drawing.Point(0, 5)
        Me._Line1_3.Name = "_Line1_3"
        Me._Line1_3.Size = New System.Drawing.Size(798, 1)
        Me._Line1_3.TabIndex = 0
        '
        '_Line1_2
        '
        Me._Line1_2.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._Line1_2.Location = New System.Drawing.Point(0, 4)
        Me._Line1_2.Name = "_Line1_2"
        Me._Line1_2.Size = New System.Drawing.Size(798, 1)
        Me._Line1_2.TabIndex = 1
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.Color.Transparent
        Me.Picture1.Controls.Add(Me._Line1_1)
        Me.Picture1.Controls.Add(Me._Line1_0)
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(128, 117)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(199, 11)
        Me.Picture1.TabIndex = 54
        Me.Picture1.TabStop = True
        '
        '_Line1_1
        '
        Me._Line1_1.BackColor = System.Drawing.Color.White
        Me._Line1_1.Location = New System.Drawing.Point(0, 5)
        Me._Line1_1.Name = "_Line1_1"
        Me._Line1_1.Size = New System.Drawing.Size(798, 1)
        Me._Line1_1.TabIndex = 0
        '
        '_Line1_0
        '
        Me._Line1_0.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me._Line1_0.Location = New System.Drawing.Point(0, 4)
        Me._Line1_0.Name = "_Line1_0"
        Me._Line1_0.Size = New System.Drawing.Size(798, 1)
        Me._Line1_0.TabIndex = 1
        '
        'cboActorType
        '
        Me.cboActorType.DisplayMember = "DispText"
        Me.cboActorType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboActorType.ItemData = Nothing
        Me.cboActorType.Location = New System.Drawing.Point(28, 137)
        Me.cboActorType.Name = "cboActorType"
        Me.cboActorType.Size = New System.Drawing.Size(121, 20)
        Me.cboActorType.TabIndex = 13
        Me.cboActorType.ValueMember = "rowSource"
        '
        '_chkAuthType_2
        '
        Me._chkAuthType_2.BackColor = System.Drawing.Color.Transparent
        Me._chkAuthType_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkAuthType_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkAuthType_2.Location = New System.Drawing.Point(12, 218)
        Me._chkAuthType_2.Name = "_chkAuthType_2"
        Me._chkAuthType_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkAuthType_2.Size = New System.Drawing.Size(313, 19)
        Me._chkAuthType_2.TabIndex = 18
        Me._chkAuthType_2.Tag = "仅允许数据窗口中指定字段=任务内指定字段才能处理"
        Me._chkAuthType_2.Text = "仅允许数据窗口中指定字段=任务内指定字段才能处理"
        Me._chkAuthType_2.UseVisualStyleBackColor = False
        '
        '_chkAuthType_1
        '
        Me._chkAuthType_1.BackColor = System.Drawing.Color.Transparent
        Me._chkAuthType_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkAuthType_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkAuthType_1.Location = New System.Drawing.Point(12, 115)
        Me._chkAuthType_1.Name = "_chkAuthType_1"
        Me._chkAuthType_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkAuthType_1.Size = New System.Drawing.Size(113, 19)
        Me._chkAuthType_1.TabIndex = 12
        Me._chkAuthType_1.Tag = "该数据窗口中角色集合∩任务中"
        Me._chkAuthType_1.Text = "该数据窗口中角色∩任务中"
        Me._chkAuthType_1.UseVisualStyleBackColor = False
        '
        '_chkAuthType_0
        '
        Me._chkAuthType_0.BackColor = System.Drawing.Color.Transparent
        Me._chkAuthType_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkAuthType_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkAuthType_0.Location = New System.Drawing.Point(12, 23)
        Me._chkAuthType_0.Name = "_chkAuthType_0"
        Me._chkAuthType_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkAuthType_0.Size = New System.Drawing.Size(197, 19)
        Me._chkAuthType_0.TabIndex = 9
        Me._chkAuthType_0.Tag = "数据窗口中角色参予的数据"
        Me._chkAuthType_0.Text = "数据窗口中按角色参予的数据"
        Me._chkAuthType_0.UseVisualStyleBackColor = False
        '
        'cmdSelectJob
        '
        Me.cmdSelectJob.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelectJob.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelectJob.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelectJob.Location = New System.Drawing.Point(260, 20)
        Me.cmdSelectJob.Name = "cmdSelectJob"
        Me.cmdSelectJob.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelectJob.Size = New System.Drawing.Size(65, 23)
        Me.cmdSelectJob.TabIndex = 10
        Me.cmdSelectJob.Tag = "选择角色"
        Me.cmdSelectJob.Text = "选择角色"
        Me.cmdSelectJob.UseVisualStyleBackColor = True
        '
        'CboMean
        '
        Me.CboMean.DisplayMember = "DispText"
        Me.CboMean.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboMean.ItemData = Nothing
        Me.CboMean.Location = New System.Drawing.Point(92, 269)
        Me.CboMean.Name = "CboMean"
        Me.CboMean.Size = New System.Drawing.Size(233, 20)
        Me.CboMean.TabIndex = 20
        Me.CboMean.ValueMember = "rowSource"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(28, 245)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(65, 17)
        Me.Label5.TabIndex = 45
        Me.Label5.Tag = "与任务关联的"
        Me.Label5.Text = "与任务关联的"
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(28, 269)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(61, 17)
        Me.Label7.TabIndex = 44
        Me.Label7.Tag = "由此控制"
        Me.Label7.Text = "由此控制"
        '
        'Frame4
        '
        Me.Frame4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame4.BackColor = System.Drawing.Color.Transparent
        Me.Frame4.Controls.Add(Me._optFlag_2)
        Me.Frame4.Controls.Add(Me._optFlag_1)
        Me.Frame4.Controls.Add(Me._optFlag_0)
        Me.Frame4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame4.Location = New System.Drawing.Point(356, 47)
        Me.Frame4.Name = "Frame4"
        Me.Frame4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame4.Size = New System.Drawing.Size(165, 340)
        Me.Frame4.TabIndex = 42
        Me.Frame4.TabStop = False
        Me.Frame4.Tag = "权限设置模式"
        Me.Frame4.Text = "权限设置模式"
        '
        '_optFlag_2
        '
        Me._optFlag_2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._optFlag_2.BackColor = System.Drawing.Color.Transparent
        Me._optFlag_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._optFlag_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optFlag_2.Location = New System.Drawing.Point(16, 59)
        Me._optFlag_2.Name = "_optFlag_2"
        Me._optFlag_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optFlag_2.Size = New System.Drawing.Size(129, 19)
        Me._optFlag_2.TabIndex = 62
        Me._optFlag_2.Tag = "处理(退回)日志"
        Me._optFlag_2.Text = "处理(退回)日志"
        Me._optFlag_2.UseVisualStyleBackColor = False
        '
        '_optFlag_1
        '
        Me._optFlag_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._optFlag_1.BackColor = System.Drawing.Color.Transparent
        Me._optFlag_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optFlag_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optFlag_1.Location = New System.Drawing.Point(16, 87)
        Me._optFlag_1.Name = "_optFlag_1"
        Me._optFlag_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optFlag_1.Size = New System.Drawing.Size(129, 19)
        Me._optFlag_1.TabIndex = 61
        Me._optFlag_1.Tag = "锁定"
        Me._optFlag_1.Text = "锁定"
        Me._optFlag_1.UseVisualStyleBackColor = False
        '
        '_optFlag_0
        '
        Me._optFlag_0.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._optFlag_0.BackColor = System.Drawing.Color.Transparent
        Me._optFlag_0.Checked = True
        Me._optFlag_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optFlag_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optFlag_0.Location = New System.Drawing.Point(16, 31)
        Me._optFlag_0.Name = "_optFlag_0"
        Me._optFlag_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optFlag_0.Size = New System.Drawing.Size(111, 19)
        Me._optFlag_0.TabIndex = 60
        Me._optFlag_0.TabStop = True
        Me._optFlag_0.Tag = "正常处理"
        Me._optFlag_0.Text = "正常处理"
        Me._optFlag_0.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(13, 21)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(101, 17)
        Me.Label2.TabIndex = 53
        Me.Label2.Tag = "权限获取"
        Me.Label2.Text = "权限获取："
        '
        'cboAuthType
        '
        Me.cboAuthType.DisplayMember = "DispText"
        Me.cboAuthType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAuthType.ItemData = Nothing
        Me.cboAuthType.Location = New System.Drawing.Point(120, 21)
        Me.cboAuthType.Name = "cboAuthType"
        Me.cboAuthType.Size = New System.Drawing.Size(213, 20)
        Me.cboAuthType.TabIndex = 7
        Me.cboAuthType.ValueMember = "rowSource"
        '
        'P2
        '
        Me.P2.BackColor = System.Drawing.Color.Transparent
        Me.P2.Controls.Add(Me.chkAutoSubmit)
        Me.P2.Controls.Add(Me.Frame3)
        Me.P2.Controls.Add(Me.Frame6)
        Me.P2.Location = New System.Drawing.Point(4, 22)
        Me.P2.Name = "P2"
        Me.P2.Size = New System.Drawing.Size(606, 390)
        Me.P2.TabIndex = 2
        Me.P2.Tag = "任务到期"
        Me.P2.Text = "任务到期"
        Me.P2.UseVisualStyleBackColor = True
        '
        'chkAutoSubmit
        '
        Me.chkAutoSubmit.BackColor = System.Drawing.Color.Transparent
        Me.chkAutoSubmit.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAutoSubmit.Enabled = False
        Me.chkAutoSubmit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAutoSubmit.Location = New System.Drawing.Point(16, 342)
        Me.chkAutoSubmit.Name = "chkAutoSubmit"
        Me.chkAutoSubmit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAutoSubmit.Size = New System.Drawing.Size(473, 21)
        Me.chkAutoSubmit.TabIndex = 21
        Me.chkAutoSubmit.Tag = "到期强制提交"
        Me.chkAutoSubmit.Text = "到期强制提交(注意：如果自动提交投中类型的任务则只有到分流汇聚任务是才自动提交)"
        Me.chkAutoSubmit.UseVisualStyleBackColor = False
        '
        'Frame3
        '
        Me.Frame3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame3.BackColor = System.Drawing.Color.Transparent
        Me.Frame3.Controls.Add(Me.Picture4)
        Me.Frame3.Controls.Add(Me._txtRemind_0)
        Me.Frame3.Controls.Add(Me.chkRemind)
        Me.Frame3.Controls.Add(Me._cboRemind_0)
        Me.Frame3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame3.Location = New System.Drawing.Point(336, 11)
        Me.Frame3.Name = "Frame3"
        Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame3.Size = New System.Drawing.Size(185, 317)
        Me.Frame3.TabIndex = 46
        Me.Frame3.TabStop = False
        Me.Frame3.Tag = "到期提前提醒"
        Me.Frame3.Text = "到期提前提醒"
        '
        'Picture4
        '
        Me.Picture4.BackColor = System.Drawing.Color.Transparent
        Me.Picture4.Controls.Add(Me._optRemind_1)
        Me.Picture4.Controls.Add(Me._optRemind_0)
        Me.Picture4.Controls.Add(Me._txtRemind_1)
        Me.Picture4.Controls.Add(Me._cboRemind_1)
        Me.Picture4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture4.Location = New System.Drawing.Point(7, 69)
        Me.Picture4.Name = "Picture4"
        Me.Picture4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture4.Size = New System.Drawing.Size(170, 95)
        Me.Picture4.TabIndex = 60
        Me.Picture4.TabStop = True
        '
        '_optRemind_1
        '
        Me._optRemind_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._optRemind_1.BackColor = System.Drawing.Color.Transparent
        Me._optRemind_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optRemind_1.Enabled = False
        Me._optRemind_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optRemind_1.Location = New System.Drawing.Point(5, 37)
        Me._optRemind_1.Name = "_optRemind_1"
        Me._optRemind_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optRemind_1.Size = New System.Drawing.Size(149, 19)
        Me._optRemind_1.TabIndex = 63
        Me._optRemind_1.Tag = "到期/小时之前"
        Me._optRemind_1.Text = "到期/小时之前"
        Me._optRemind_1.UseVisualStyleBackColor = False
        '
        '_optRemind_0
        '
        Me._optRemind_0.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._optRemind_0.BackColor = System.Drawing.Color.Transparent
        Me._optRemind_0.Checked = True
        Me._optRemind_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optRemind_0.Enabled = False
        Me._optRemind_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optRemind_0.Location = New System.Drawing.Point(5, 10)
        Me._optRemind_0.Name = "_optRemind_0"
        Me._optRemind_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optRemind_0.Size = New System.Drawing.Size(125, 19)
        Me._optRemind_0.TabIndex = 62
        Me._optRemind_0.TabStop = True
        Me._optRemind_0.Tag = "只提醒一次"
        Me._optRemind_0.Text = "只提醒一次"
        Me._optRemind_0.UseVisualStyleBackColor = False
        '
        '_txtRemind_1
        '
        Me._txtRemind_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._txtRemind_1.Enabled = False
        Me._txtRemind_1.Location = New System.Drawing.Point(25, 59)
        Me._txtRemind_1.Name = "_txtRemind_1"
        Me._txtRemind_1.Size = New System.Drawing.Size(37, 21)
        Me._txtRemind_1.TabIndex = 61
        Me._txtRemind_1.Text = "1"
        '
        '_cboRemind_1
        '
        Me._cboRemind_1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cboRemind_1.DisplayMember = "DispText"
        Me._cboRemind_1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboRemind_1.Enabled = False
        Me._cboRemind_1.ItemData = Nothing
        Me._cboRemind_1.Location = New System.Drawing.Point(69, 59)
        Me._cboRemind_1.Name = "_cboRemind_1"
        Me._cboRemind_1.Size = New System.Drawing.Size(81, 20)
        Me._cboRemind_1.TabIndex = 64
        Me._cboRemind_1.ValueMember = "rowSource"
        '
        '_txtRemind_0
        '
        Me._txtRemind_0.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._txtRemind_0.Enabled = False
        Me._txtRemind_0.Location = New System.Drawing.Point(32, 44)
        Me._txtRemind_0.Name = "_txtRemind_0"
        Me._txtRemind_0.Size = New System.Drawing.Size(37, 21)
        Me._txtRemind_0.TabIndex = 23
        Me._txtRemind_0.Text = "1"
        '
        'chkRemind
        '
        Me.chkRemind.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkRemind.BackColor = System.Drawing.Color.Transparent
        Me.chkRemind.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkRemind.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkRemind.Location = New System.Drawing.Point(12, 22)
        Me.chkRemind.Name = "chkRemind"
        Me.chkRemind.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRemind.Size = New System.Drawing.Size(141, 19)
        Me.chkRemind.TabIndex = 22
        Me.chkRemind.Tag = "任务到期前"
        Me.chkRemind.Text = "任务到期前"
        Me.chkRemind.UseVisualStyleBackColor = False
        '
        '_cboRemind_0
        '
        Me._cboRemind_0.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cboRemind_0.DisplayMember = "DispText"
        Me._cboRemind_0.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboRemind_0.Enabled = False
        Me._cboRemind_0.ItemData = Nothing
        Me._cboRemind_0.Location = New System.Drawing.Point(76, 44)
        Me._cboRemind_0.Name = "_cboRemind_0"
        Me._cboRemind_0.Size = New System.Drawing.Size(81, 20)
        Me._cboRemind_0.TabIndex = 24
        Me._cboRemind_0.ValueMember = "rowSource"
        '
        'Frame6
        '
        Me.Frame6.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame6.BackColor = System.Drawing.Color.Transparent
        Me.Frame6.Controls.Add(Me._txtDlNum_0)
        Me.Frame6.Controls.Add(Me._cboDlUnit_0)
        Me.Frame6.Controls.Add(Me._Label8_0)
        Me.Frame6.Controls.Add(Me.cboDlFld)
        Me.Frame6.Controls.Add(Me._optDlType_4)
        Me.Frame6.Controls.Add(Me._optDlType_1)
        Me.Frame6.Controls.Add(Me._picDlTi_1)
        Me.Frame6.Controls.Add(Me._optDlType_0)
        Me.Frame6.Controls.Add(Me._optDlType_2)
        Me.Frame6.Controls.Add(Me._optDlType_3)
        Me.Frame6.Controls.Add(Me.dtDlTime)
        Me.Frame6.Controls.Add(Me.dtDlDay)
        Me.Frame6.Controls.Add(Me.dtDlTime1)
        Me.Frame6.Controls.Add(Me.Label10)
        Me.Frame6.Controls.Add(Me.cboDlDay)
        Me.Frame6.Controls.Add(Me.cboDlWk)
        Me.Frame6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame6.Location = New System.Drawing.Point(8, 13)
        Me.Frame6.Name = "Frame6"
        Me.Frame6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame6.Size = New System.Drawing.Size(321, 315)
        Me.Frame6.TabIndex = 47
        Me.Frame6.TabStop = False
        Me.Frame6.Tag = "条件设置"
        Me.Frame6.Text = "条件设置"
        '
        '_txtDlNum_0
        '
        Me._txtDlNum_0.Enabled = False
        Me._txtDlNum_0.Location = New System.Drawing.Point(42, 82)
        Me._txtDlNum_0.Name = "_txtDlNum_0"
        Me._txtDlNum_0.Size = New System.Drawing.Size(106, 21)
        Me._txtDlNum_0.TabIndex = 96
        Me._txtDlNum_0.Text = "1"
        '
        '_cboDlUnit_0
        '
        Me._cboDlUnit_0.DisplayMember = "DispText"
        Me._cboDlUnit_0.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboDlUnit_0.Enabled = False
        Me._cboDlUnit_0.ItemData = Nothing
        Me._cboDlUnit_0.Location = New System.Drawing.Point(154, 82)
        Me._cboDlUnit_0.Name = "_cboDlUnit_0"
        Me._cboDlUnit_0.Size = New System.Drawing.Size(89, 20)
        Me._cboDlUnit_0.TabIndex = 97
        Me._cboDlUnit_0.ValueMember = "rowSource"
        '
        '_Label8_0
        '
        Me._Label8_0.BackColor = System.Drawing.Color.Transparent
        Me._Label8_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label8_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label8_0.Location = New System.Drawing.Point(246, 82)
        Me._Label8_0.Name = "_Label8_0"
        Me._Label8_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label8_0.Size = New System.Drawing.Size(29, 21)
        Me._Label8_0.TabIndex = 98
        Me._Label8_0.Tag = "之后"
        Me._Label8_0.Text = "之后"
        '
        'cboDlFld
        '
        Me.cboDlFld.DisplayMember = "DispText"
        Me.cboDlFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDlFld.Enabled = False
        Me.cboDlFld.FormattingEnabled = True
        Me.cboDlFld.ItemData = Nothing
        Me.cboDlFld.Location = New System.Drawing.Point(42, 278)
        Me.cboDlFld.Name = "cboDlFld"
        Me.cboDlFld.Size = New System.Drawing.Size(201, 20)
        Me.cboDlFld.TabIndex = 61
        Me.cboDlFld.ValueMember = "rowSource"
        '
        '_optDlType_4
        '
        Me._optDlType_4.AutoSize = True
        Me._optDlType_4.Location = New System.Drawing.Point(18, 256)
        Me._optDlType_4.Name = "_optDlType_4"
        Me._optDlType_4.Size = New System.Drawing.Size(233, 16)
        Me._optDlType_4.TabIndex = 61
        Me._optDlType_4.TabStop = True
        Me._optDlType_4.Tag = "当任务到期的时候更新字段的值为"
        Me._optDlType_4.Text = "当任务到期的时候更新字段的值为"
        Me._optDlType_4.UseVisualStyleBackColor = True
        '
        '_optDlType_1
        '
        Me._optDlType_1.BackColor = System.Drawing.Color.Transparent
        Me._optDlType_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optDlType_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optDlType_1.Location = New System.Drawing.Point(18, 56)
        Me._optDlType_1.Name = "_optDlType_1"
        Me._optDlType_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optDlType_1.Size = New System.Drawing.Size(253, 18)
        Me._optDlType_1.TabIndex = 94
        Me._optDlType_1.TabStop = True
        Me._optDlType_1.Tag = "任务开始后"
        Me._optDlType_1.Text = "任务开始后"
        Me._optDlType_1.UseVisualStyleBackColor = False
        '
        '_picDlTi_1
        '
        Me._picDlTi_1.BackColor = System.Drawing.Color.Transparent
        Me._picDlTi_1.Controls.Add(Me._txtDlNum_1)
        Me._picDlTi_1.Controls.Add(Me._cboDlUnit_1)
        Me._picDlTi_1.Controls.Add(Me._Label8_1)
        Me._picDlTi_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._picDlTi_1.ForeColor = System.Drawing.SystemColors.WindowText
        Me._picDlTi_1.Location = New System.Drawing.Point(42, 193)
        Me._picDlTi_1.Name = "_picDlTi_1"
        Me._picDlTi_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._picDlTi_1.Size = New System.Drawing.Size(237, 25)
        Me._picDlTi_1.TabIndex = 90
        Me._picDlTi_1.TabStop = True
        '
        '_txtDlNum_1
        '
        Me._txtDlNum_1.Enabled = False
        Me._txtDlNum_1.Location = New System.Drawing.Point(0, 1)
        Me._txtDlNum_1.Name = "_txtDlNum_1"
        Me._txtDlNum_1.Size = New System.Drawing.Size(106, 21)
        Me._txtDlNum_1.TabIndex = 76
        Me._txtDlNum_1.Text = "1"
        '
        '_cboDlUnit_1
        '
        Me._cboDlUnit_1.DisplayMember = "DispText"
        Me._cboDlUnit_1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._cboDlUnit_1.Enabled = False
        Me._cboDlUnit_1.ItemData = Nothing
        Me._cboDlUnit_1.Location = New System.Drawing.Point(112, 1)
        Me._cboDlUnit_1.Name = "_cboDlUnit_1"
        Me._cboDlUnit_1.Size = New System.Drawing.Size(89, 20)
        Me._cboDlUnit_1.TabIndex = 77
        Me._cboDlUnit_1.ValueMember = "rowSource"
        '
        '_Label8_1
        '
        Me._Label8_1.BackColor = System.Drawing.Color.Transparent
        Me._Label8_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._Label8_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._Label8_1.Location = New System.Drawing.Point(204, 1)
        Me._Label8_1.Name = "_Label8_1"
        Me._Label8_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._Label8_1.Size = New System.Drawing.Size(29, 21)
        Me._Label8_1.TabIndex = 78
        Me._Label8_1.Tag = "之后"
        Me._Label8_1.Text = "之后"
        '
        '_optDlType_0
        '
        Me._optDlType_0.BackColor = System.Drawing.Color.Transparent
        Me._optDlType_0.Checked = True
        Me._optDlType_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optDlType_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optDlType_0.Location = New System.Drawing.Point(18, 27)
        Me._optDlType_0.Name = "_optDlType_0"
        Me._optDlType_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optDlType_0.Size = New System.Drawing.Size(131, 23)
        Me._optDlType_0.TabIndex = 88
        Me._optDlType_0.TabStop = True
        Me._optDlType_0.Tag = "不设置到期时间"
        Me._optDlType_0.Text = "不设置到期时间"
        Me._optDlType_0.UseVisualStyleBackColor = False
        '
        '_optDlType_2
        '
        Me._optDlType_2.BackColor = System.Drawing.Color.Transparent
        Me._optDlType_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._optDlType_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optDlType_2.Location = New System.Drawing.Point(18, 116)
        Me._optDlType_2.Name = "_optDlType_2"
        Me._optDlType_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optDlType_2.Size = New System.Drawing.Size(261, 19)
        Me._optDlType_2.TabIndex = 87
        Me._optDlType_2.TabStop = True
        Me._optDlType_2.Tag = "任务开始后的计时时间"
        Me._optDlType_2.Text = "任务开始后的计时时间"
        Me._optDlType_2.UseVisualStyleBackColor = False
        '
        '_optDlType_3
        '
        Me._optDlType_3.BackColor = System.Drawing.Color.Transparent
        Me._optDlType_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._optDlType_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optDlType_3.Location = New System.Drawing.Point(18, 171)
        Me._optDlType_3.Name = "_optDlType_3"
        Me._optDlType_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optDlType_3.Size = New System.Drawing.Size(257, 19)
        Me._optDlType_3.TabIndex = 86
        Me._optDlType_3.TabStop = True
        Me._optDlType_3.Tag = "按年/月/日/时/分指定到期时间"
        Me._optDlType_3.Text = "按年/月/日/时/分指定到期时间"
        Me._optDlType_3.UseVisualStyleBackColor = False
        '
        'dtDlTime
        '
        Me.dtDlTime.Enabled = False
        Me.dtDlTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtDlTime.Location = New System.Drawing.Point(154, 138)
        Me.dtDlTime.Name = "dtDlTime"
        Me.dtDlTime.ShowUpDown = True
        Me.dtDlTime.Size = New System.Drawing.Size(89, 21)
        Me.dtDlTime.TabIndex = 91
        '
        'dtDlDay
        '
        Me.dtDlDay.Enabled = False
        Me.dtDlDay.Location = New System.Drawing.Point(42, 138)
        Me.dtDlDay.Name = "dtDlDay"
        Me.dtDlDay.Size = New System.Drawing.Size(106, 21)
        Me.dtDlDay.TabIndex = 92
        '
        'dtDlTime1
        '
        Me.dtDlTime1.Enabled = False
        Me.dtDlTime1.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtDlTime1.Location = New System.Drawing.Point(154, 220)
        Me.dtDlTime1.Name = "dtDlTime1"
        Me.dtDlTime1.ShowUpDown = True
        Me.dtDlTime1.Size = New System.Drawing.Size(89, 21)
        Me.dtDlTime1.TabIndex = 93
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(42, 224)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(37, 17)
        Me.Label10.TabIndex = 95
        Me.Label10.Tag = "时间"
        Me.Label10.Text = "时间"
        '
        'cboDlDay
        '
        Me.cboDlDay.DisplayMember = "DispText"
        Me.cboDlDay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDlDay.ItemData = Nothing
        Me.cboDlDay.Location = New System.Drawing.Point(87, 222)
        Me.cboDlDay.Name = "cboDlDay"
        Me.cboDlDay.Size = New System.Drawing.Size(62, 20)
        Me.cboDlDay.TabIndex = 85
        Me.cboDlDay.ValueMember = "rowSource"
        '
        'cboDlWk
        '
        Me.cboDlWk.DisplayMember = "DispText"
        Me.cboDlWk.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDlWk.Enabled = False
        Me.cboDlWk.ItemData = Nothing
        Me.cboDlWk.Location = New System.Drawing.Point(86, 222)
        Me.cboDlWk.Name = "cboDlWk"
        Me.cboDlWk.Size = New System.Drawing.Size(61, 20)
        Me.cboDlWk.TabIndex = 84
        Me.cboDlWk.ValueMember = "rowSource"
        '
        'P3
        '
        Me.P3.BackColor = System.Drawing.Color.Transparent
        Me.P3.Controls.Add(Me.uo_EffectSearchBox)
        Me.P3.Controls.Add(Me.chkAll)
        Me.P3.Controls.Add(Me.Label3)
        Me.P3.Controls.Add(Me.txtData)
        Me.P3.Controls.Add(Me.grdFlds)
        Me.P3.Controls.Add(Me.cmdMultiFill)
        Me.P3.Controls.Add(Me.cboCol)
        Me.P3.Controls.Add(Me.cboTab)
        Me.P3.Location = New System.Drawing.Point(4, 22)
        Me.P3.Name = "P3"
        Me.P3.Size = New System.Drawing.Size(606, 390)
        Me.P3.TabIndex = 3
        Me.P3.Tag = "任务属性"
        Me.P3.Text = "任务属性"
        '
        'uo_EffectSearchBox
        '
        Me.uo_EffectSearchBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.uo_EffectSearchBox.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.uo_EffectSearchBox.BackColor = System.Drawing.SystemColors.Control
        Me.uo_EffectSearchBox.Cursor = System.Windows.Forms.Cursors.Default
        Me.uo_EffectSearchBox.Grid = Nothing
        Me.uo_EffectSearchBox.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.uo_EffectSearchBox.Location = New System.Drawing.Point(390, 10)
        Me.uo_EffectSearchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.uo_EffectSearchBox.Name = "uo_EffectSearchBox"
        Me.uo_EffectSearchBox.Size = New System.Drawing.Size(217, 21)
        Me.uo_EffectSearchBox.TabIndex = 90
        '
        'chkAll
        '
        Me.chkAll.AutoSize = True
        Me.chkAll.Location = New System.Drawing.Point(284, 13)
        Me.chkAll.Name = "chkAll"
        Me.chkAll.Size = New System.Drawing.Size(48, 16)
        Me.chkAll.TabIndex = 89
        Me.chkAll.Tag = "chkAll"
        Me.chkAll.Text = "全选:"
        Me.chkAll.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 14)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(71, 12)
        Me.Label3.TabIndex = 86
        Me.Label3.Tag = "记录所属数据库表，请选择:"
        Me.Label3.Text = "记录所属表:"
        '
        'txtData
        '
        Me.txtData.Location = New System.Drawing.Point(203, 310)
        Me.txtData.Name = "txtData"
        Me.txtData.Size = New System.Drawing.Size(154, 21)
        Me.txtData.TabIndex = 85
        Me.txtData.Visible = False
        '
        'grdFlds
        '
        Me.grdFlds.AllowUserToAddRows = False
        Me.grdFlds.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdFlds.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdFlds.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdFlds.AutoSort = False
        Me.grdFlds.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdFlds.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdFlds.ChkMultiSelect = False
        Me.grdFlds.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdFlds.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdFlds.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdFlds.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdFlds.ImageValue = Nothing
        Me.grdFlds.Location = New System.Drawing.Point(0, 38)
        Me.grdFlds.MultiSelectChecked = False
        Me.grdFlds.Name = "grdFlds"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdFlds.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdFlds.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdFlds.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdFlds.RowTemplate.Height = 23
        Me.grdFlds.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdFlds.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdFlds.Size = New System.Drawing.Size(603, 352)
        Me.grdFlds.TabIndex = 28
        Me.grdFlds.Value = Nothing
        Me.grdFlds.ValueIsIcon = False
        '
        'cmdMultiFill
        '
        Me.cmdMultiFill.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMultiFill.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdMultiFill.Enabled = False
        Me.cmdMultiFill.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMultiFill.Location = New System.Drawing.Point(400, 292)
        Me.cmdMultiFill.Name = "cmdMultiFill"
        Me.cmdMultiFill.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdMultiFill.Size = New System.Drawing.Size(121, 25)
        Me.cmdMultiFill.TabIndex = 29
        Me.cmdMultiFill.Tag = "多选时快速填入"
        Me.cmdMultiFill.Text = "多选时快速填入"
        Me.cmdMultiFill.UseVisualStyleBackColor = False
        Me.cmdMultiFill.Visible = False
        '
        'cboCol
        '
        Me.cboCol.DisplayMember = "DispText"
        Me.cboCol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCol.FormattingEnabled = True
        Me.cboCol.ItemData = Nothing
        Me.cboCol.Location = New System.Drawing.Point(182, 11)
        Me.cboCol.Name = "cboCol"
        Me.cboCol.Size = New System.Drawing.Size(96, 20)
        Me.cboCol.TabIndex = 88
        Me.cboCol.ValueMember = "rowSource"
        '
        'cboTab
        '
        Me.cboTab.DisplayMember = "DispText"
        Me.cboTab.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTab.FormattingEnabled = True
        Me.cboTab.ItemData = Nothing
        Me.cboTab.Location = New System.Drawing.Point(89, 11)
        Me.cboTab.Name = "cboTab"
        Me.cboTab.Size = New System.Drawing.Size(87, 20)
        Me.cboTab.TabIndex = 87
        Me.cboTab.ValueMember = "rowSource"
        '
        'P4
        '
        Me.P4.BackColor = System.Drawing.Color.Transparent
        Me.P4.Controls.Add(Me.spt)
        Me.P4.Location = New System.Drawing.Point(4, 22)
        Me.P4.Name = "P4"
        Me.P4.Size = New System.Drawing.Size(606, 390)
        Me.P4.TabIndex = 4
        Me.P4.Tag = "任务规则"
        Me.P4.Text = "任务规则"
        Me.P4.UseVisualStyleBackColor = True
        '
        'spt
        '
        Me.spt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.spt.Location = New System.Drawing.Point(3, 3)
        Me.spt.Name = "spt"
        Me.spt.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spt.Panel1
        '
        Me.spt.Panel1.Controls.Add(Me.grdRuleRead)
        Me.spt.Panel1.Controls.Add(Me.chkAllRead)
        Me.spt.Panel1.Controls.Add(Me.Label6)
        '
        'spt.Panel2
        '
        Me.spt.Panel2.Controls.Add(Me.grdRuleWrite)
        Me.spt.Panel2.Controls.Add(Me.Label9)
        Me.spt.Panel2.Controls.Add(Me.chkAllWrite)
        Me.spt.Size = New System.Drawing.Size(600, 384)
        Me.spt.SplitterDistance = 179
        Me.spt.TabIndex = 88
        '
        'grdRuleRead
        '
        Me.grdRuleRead.AllowUserToAddRows = False
        Me.grdRuleRead.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdRuleRead.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdRuleRead.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdRuleRead.AutoSort = True
        Me.grdRuleRead.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdRuleRead.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdRuleRead.ChkMultiSelect = False
        Me.grdRuleRead.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle14.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle14.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle14.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle14.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle14.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRuleRead.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle14
        Me.grdRuleRead.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdRuleRead.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdRuleRead.ImageValue = Nothing
        Me.grdRuleRead.Location = New System.Drawing.Point(3, 34)
        Me.grdRuleRead.MultiSelectChecked = False
        Me.grdRuleRead.Name = "grdRuleRead"
        DataGridViewCellStyle13.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle13.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRuleRead.RowHeadersDefaultCellStyle = DataGridViewCellStyle13
        Me.grdRuleRead.RowHeadersWidth = 30
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        Me.grdRuleRead.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.grdRuleRead.RowTemplate.Height = 23
        Me.grdRuleRead.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdRuleRead.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRuleRead.Size = New System.Drawing.Size(594, 142)
        Me.grdRuleRead.TabIndex = 30
        Me.grdRuleRead.Value = Nothing
        Me.grdRuleRead.ValueIsIcon = False
        '
        'chkAllRead
        '
        Me.chkAllRead.BackColor = System.Drawing.Color.Transparent
        Me.chkAllRead.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAllRead.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAllRead.Location = New System.Drawing.Point(423, 10)
        Me.chkAllRead.Name = "chkAllRead"
        Me.chkAllRead.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAllRead.Size = New System.Drawing.Size(77, 19)
        Me.chkAllRead.TabIndex = 86
        Me.chkAllRead.Tag = "任务阅读规则-全部选择"
        Me.chkAllRead.Text = "全部选择"
        Me.chkAllRead.UseVisualStyleBackColor = False
        Me.chkAllRead.Visible = False
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(7, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(201, 19)
        Me.Label6.TabIndex = 49
        Me.Label6.Tag = "任务阅读规则："
        Me.Label6.Text = "任务阅读规则："
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grdRuleWrite
        '
        Me.grdRuleWrite.AllowUserToAddRows = False
        Me.grdRuleWrite.AllowUserToDeleteRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdRuleWrite.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.grdRuleWrite.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdRuleWrite.AutoSort = True
        Me.grdRuleWrite.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdRuleWrite.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdRuleWrite.ChkMultiSelect = False
        Me.grdRuleWrite.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRuleWrite.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.grdRuleWrite.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdRuleWrite.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdRuleWrite.ImageValue = Nothing
        Me.grdRuleWrite.Location = New System.Drawing.Point(3, 31)
        Me.grdRuleWrite.MultiSelectChecked = False
        Me.grdRuleWrite.Name = "grdRuleWrite"
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRuleWrite.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.grdRuleWrite.RowHeadersWidth = 30
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Window
        Me.grdRuleWrite.RowsDefaultCellStyle = DataGridViewCellStyle7
        Me.grdRuleWrite.RowTemplate.Height = 23
        Me.grdRuleWrite.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdRuleWrite.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRuleWrite.Size = New System.Drawing.Size(594, 167)
        Me.grdRuleWrite.TabIndex = 31
        Me.grdRuleWrite.Value = Nothing
        Me.grdRuleWrite.ValueIsIcon = False
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(7, 9)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(205, 19)
        Me.Label9.TabIndex = 50
        Me.Label9.Tag = "任务写入规则："
        Me.Label9.Text = "任务写入规则："
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkAllWrite
        '
        Me.chkAllWrite.BackColor = System.Drawing.Color.Transparent
        Me.chkAllWrite.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAllWrite.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAllWrite.Location = New System.Drawing.Point(423, 9)
        Me.chkAllWrite.Name = "chkAllWrite"
        Me.chkAllWrite.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAllWrite.Size = New System.Drawing.Size(77, 19)
        Me.chkAllWrite.TabIndex = 87
        Me.chkAllWrite.Tag = "任务写入规则-全部选择"
        Me.chkAllWrite.Text = "全部选择"
        Me.chkAllWrite.UseVisualStyleBackColor = False
        Me.chkAllWrite.Visible = False
        '
        'P7
        '
        Me.P7.Controls.Add(Me.GroupBox1)
        Me.P7.Controls.Add(Me.Label4)
        Me.P7.Controls.Add(Me.tv)
        Me.P7.Location = New System.Drawing.Point(4, 22)
        Me.P7.Name = "P7"
        Me.P7.Padding = New System.Windows.Forms.Padding(3)
        Me.P7.Size = New System.Drawing.Size(606, 390)
        Me.P7.TabIndex = 7
        Me.P7.Tag = "消息设置"
        Me.P7.Text = "消息设置"
        Me.P7.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.panelMessage6)
        Me.GroupBox1.Controls.Add(Me.panelMessage5)
        Me.GroupBox1.Controls.Add(Me.panelMessage1)
        Me.GroupBox1.Controls.Add(Me.panelMessage2)
        Me.GroupBox1.Controls.Add(Me.panelMessage3)
        Me.GroupBox1.Controls.Add(Me.panelMessage4)
        Me.GroupBox1.Controls.Add(Me.cmdDefault)
        Me.GroupBox1.Location = New System.Drawing.Point(175, 13)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(348, 351)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "消息模板设置"
        Me.GroupBox1.Text = "消息模板设置"
        '
        'panelMessage6
        '
        Me.panelMessage6.Controls.Add(Me.PanelTodo6)
        Me.panelMessage6.Controls.Add(Me.chkIfMsg6)
        Me.panelMessage6.Location = New System.Drawing.Point(6, 18)
        Me.panelMessage6.Name = "panelMessage6"
        Me.panelMessage6.Size = New System.Drawing.Size(336, 292)
        Me.panelMessage6.TabIndex = 14
        '
        'PanelTodo6
        '
        Me.PanelTodo6.Controls.Add(Me.cmdMessage6)
        Me.PanelTodo6.Controls.Add(Me.LblMessage6)
        Me.PanelTodo6.Controls.Add(Me.txtMessage6)
        Me.PanelTodo6.Location = New System.Drawing.Point(13, 28)
        Me.PanelTodo6.Name = "PanelTodo6"
        Me.PanelTodo6.Size = New System.Drawing.Size(308, 261)
        Me.PanelTodo6.TabIndex = 9
        '
        'cmdMessage6
        '
        Me.cmdMessage6.Location = New System.Drawing.Point(263, 23)
        Me.cmdMessage6.Name = "cmdMessage6"
        Me.cmdMessage6.Size = New System.Drawing.Size(37, 23)
        Me.cmdMessage6.TabIndex = 8
        Me.cmdMessage6.Text = "..."
        Me.cmdMessage6.UseVisualStyleBackColor = True
        '
        'LblMessage6
        '
        Me.LblMessage6.AutoSize = True
        Me.LblMessage6.Location = New System.Drawing.Point(16, 4)
        Me.LblMessage6.Name = "LblMessage6"
        Me.LblMessage6.Size = New System.Drawing.Size(65, 12)
        Me.LblMessage6.TabIndex = 6
        Me.LblMessage6.Tag = "消息内容："
        Me.LblMessage6.Text = "消息内容："
        '
        'txtMessage6
        '
        Me.txtMessage6.Location = New System.Drawing.Point(20, 23)
        Me.txtMessage6.Multiline = True
        Me.txtMessage6.Name = "txtMessage6"
        Me.txtMessage6.Size = New System.Drawing.Size(239, 236)
        Me.txtMessage6.TabIndex = 7
        '
        'chkIfMsg6
        '
        Me.chkIfMsg6.AutoSize = True
        Me.chkIfMsg6.Location = New System.Drawing.Point(13, 3)
        Me.chkIfMsg6.Name = "chkIfMsg6"
        Me.chkIfMsg6.Size = New System.Drawing.Size(204, 16)
        Me.chkIfMsg6.TabIndex = 2
        Me.chkIfMsg6.Tag = "任务回退给你时发送消息"
        Me.chkIfMsg6.Text = "任务被退回给你时，发送消息"
        Me.chkIfMsg6.UseVisualStyleBackColor = True
        '
        'panelMessage5
        '
        Me.panelMessage5.Controls.Add(Me.PanelTodo5)
        Me.panelMessage5.Controls.Add(Me.chkIfMsg5)
        Me.panelMessage5.Location = New System.Drawing.Point(6, 18)
        Me.panelMessage5.Name = "panelMessage5"
        Me.panelMessage5.Size = New System.Drawing.Size(336, 292)
        Me.panelMessage5.TabIndex = 13
        '
        'PanelTodo5
        '
        Me.PanelTodo5.Controls.Add(Me.cmdMessage5)
        Me.PanelTodo5.Controls.Add(Me.LblMessage5)
        Me.PanelTodo5.Controls.Add(Me.txtMessage5)
        Me.PanelTodo5.Location = New System.Drawing.Point(13, 28)
        Me.PanelTodo5.Name = "PanelTodo5"
        Me.PanelTodo5.Size = New System.Drawing.Size(308, 261)
        Me.PanelTodo5.TabIndex = 9
        '
        'cmdMessage5
        '
        Me.cmdMessage5.Location = New System.Drawing.Point(263, 23)
        Me.cmdMessage5.Name = "cmdMessage5"
        Me.cmdMessage5.Size = New System.Drawing.Size(37, 23)
        Me.cmdMessage5.TabIndex = 8
        Me.cmdMessage5.Text = "..."
        Me.cmdMessage5.UseVisualStyleBackColor = True
        '
        'LblMessage5
        '
        Me.LblMessage5.AutoSize = True
        Me.LblMessage5.Location = New System.Drawing.Point(16, 4)
        Me.LblMessage5.Name = "LblMessage5"
        Me.LblMessage5.Size = New System.Drawing.Size(65, 12)
        Me.LblMessage5.TabIndex = 6
        Me.LblMessage5.Tag = "消息内容："
        Me.LblMessage5.Text = "消息内容："
        '
        'txtMessage5
        '
        Me.txtMessage5.Location = New System.Drawing.Point(20, 23)
        Me.txtMessage5.Multiline = True
        Me.txtMessage5.Name = "txtMessage5"
        Me.txtMessage5.Size = New System.Drawing.Size(239, 236)
        Me.txtMessage5.TabIndex = 7
        '
        'chkIfMsg5
        '
        Me.chkIfMsg5.AutoSize = True
        Me.chkIfMsg5.Location = New System.Drawing.Point(13, 3)
        Me.chkIfMsg5.Name = "chkIfMsg5"
        Me.chkIfMsg5.Size = New System.Drawing.Size(168, 16)
        Me.chkIfMsg5.TabIndex = 2
        Me.chkIfMsg5.Tag = "任务在提前预警时发送消息"
        Me.chkIfMsg5.Text = "任务在提前预警时，发送消息"
        Me.chkIfMsg5.UseVisualStyleBackColor = True
        '
        'panelMessage1
        '
        Me.panelMessage1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.panelMessage1.Controls.Add(Me.PanelTodo1)
        Me.panelMessage1.Controls.Add(Me.chkIfMsg1)
        Me.panelMessage1.Location = New System.Drawing.Point(6, 18)
        Me.panelMessage1.Name = "panelMessage1"
        Me.panelMessage1.Size = New System.Drawing.Size(336, 292)
        Me.panelMessage1.TabIndex = 9
        Me.panelMessage1.TabStop = True
        '
        'PanelTodo1
        '
        Me.PanelTodo1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelTodo1.Controls.Add(Me.cmdMessage1)
        Me.PanelTodo1.Controls.Add(Me.LblMessage1)
        Me.PanelTodo1.Controls.Add(Me.txtMessage1)
        Me.PanelTodo1.Controls.Add(Me.txtTitle1)
        Me.PanelTodo1.Controls.Add(Me.LblTitle1)
        Me.PanelTodo1.Controls.Add(Me.cmdTitle1)
        Me.PanelTodo1.Location = New System.Drawing.Point(15, 27)
        Me.PanelTodo1.Name = "PanelTodo1"
        Me.PanelTodo1.Size = New System.Drawing.Size(305, 264)
        Me.PanelTodo1.TabIndex = 9
        '
        'cmdMessage1
        '
        Me.cmdMessage1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMessage1.Location = New System.Drawing.Point(263, 74)
        Me.cmdMessage1.Name = "cmdMessage1"
        Me.cmdMessage1.Size = New System.Drawing.Size(37, 23)
        Me.cmdMessage1.TabIndex = 8
        Me.cmdMessage1.Text = "..."
        Me.cmdMessage1.UseVisualStyleBackColor = True
        '
        'LblMessage1
        '
        Me.LblMessage1.AutoSize = True
        Me.LblMessage1.Location = New System.Drawing.Point(16, 55)
        Me.LblMessage1.Name = "LblMessage1"
        Me.LblMessage1.Size = New System.Drawing.Size(65, 12)
        Me.LblMessage1.TabIndex = 6
        Me.LblMessage1.Tag = "消息内容："
        Me.LblMessage1.Text = "消息内容："
        '
        'txtMessage1
        '
        Me.txtMessage1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMessage1.Location = New System.Drawing.Point(18, 74)
        Me.txtMessage1.Multiline = True
        Me.txtMessage1.Name = "txtMessage1"
        Me.txtMessage1.Size = New System.Drawing.Size(239, 188)
        Me.txtMessage1.TabIndex = 7
        '
        'txtTitle1
        '
        Me.txtTitle1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTitle1.Location = New System.Drawing.Point(18, 18)
        Me.txtTitle1.Name = "txtTitle1"
        Me.txtTitle1.Size = New System.Drawing.Size(239, 21)
        Me.txtTitle1.TabIndex = 4
        '
        'LblTitle1
        '
        Me.LblTitle1.AutoSize = True
        Me.LblTitle1.Location = New System.Drawing.Point(16, 1)
        Me.LblTitle1.Name = "LblTitle1"
        Me.LblTitle1.Size = New System.Drawing.Size(65, 12)
        Me.LblTitle1.TabIndex = 3
        Me.LblTitle1.Tag = "消息标题："
        Me.LblTitle1.Text = "消息标题："
        '
        'cmdTitle1
        '
        Me.cmdTitle1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdTitle1.Location = New System.Drawing.Point(263, 18)
        Me.cmdTitle1.Name = "cmdTitle1"
        Me.cmdTitle1.Size = New System.Drawing.Size(37, 23)
        Me.cmdTitle1.TabIndex = 5
        Me.cmdTitle1.Text = "..."
        Me.cmdTitle1.UseVisualStyleBackColor = True
        '
        'chkIfMsg1
        '
        Me.chkIfMsg1.AutoSize = True
        Me.chkIfMsg1.Location = New System.Drawing.Point(13, 3)
        Me.chkIfMsg1.Name = "chkIfMsg1"
        Me.chkIfMsg1.Size = New System.Drawing.Size(168, 16)
        Me.chkIfMsg1.TabIndex = 2
        Me.chkIfMsg1.Tag = "任务到达你工作区时发送消息"
        Me.chkIfMsg1.Text = "任务到达你工作区时，发送消息"
        Me.chkIfMsg1.UseVisualStyleBackColor = True
        '
        'panelMessage2
        '
        Me.panelMessage2.Controls.Add(Me.PanelTodo2)
        Me.panelMessage2.Controls.Add(Me.chkIfMsg2)
        Me.panelMessage2.Location = New System.Drawing.Point(6, 18)
        Me.panelMessage2.Name = "panelMessage2"
        Me.panelMessage2.Size = New System.Drawing.Size(336, 292)
        Me.panelMessage2.TabIndex = 10
        '
        'PanelTodo2
        '
        Me.PanelTodo2.Controls.Add(Me.cmdMessage2)
        Me.PanelTodo2.Controls.Add(Me.LblMessage2)
        Me.PanelTodo2.Controls.Add(Me.txtMessage2)
        Me.PanelTodo2.Controls.Add(Me.txtTitle2)
        Me.PanelTodo2.Controls.Add(Me.LblTitle2)
        Me.PanelTodo2.Controls.Add(Me.cmdTitle2)
        Me.PanelTodo2.Location = New System.Drawing.Point(11, 24)
        Me.PanelTodo2.Name = "PanelTodo2"
        Me.PanelTodo2.Size = New System.Drawing.Size(309, 267)
        Me.PanelTodo2.TabIndex = 9
        '
        'cmdMessage2
        '
        Me.cmdMessage2.Location = New System.Drawing.Point(267, 77)
        Me.cmdMessage2.Name = "cmdMessage2"
        Me.cmdMessage2.Size = New System.Drawing.Size(37, 23)
        Me.cmdMessage2.TabIndex = 8
        Me.cmdMessage2.Text = "..."
        Me.cmdMessage2.UseVisualStyleBackColor = True
        '
        'LblMessage2
        '
        Me.LblMessage2.AutoSize = True
        Me.LblMessage2.Location = New System.Drawing.Point(20, 58)
        Me.LblMessage2.Name = "LblMessage2"
        Me.LblMessage2.Size = New System.Drawing.Size(65, 12)
        Me.LblMessage2.TabIndex = 6
        Me.LblMessage2.Tag = "消息内容："
        Me.LblMessage2.Text = "消息内容："
        '
        'txtMessage2
        '
        Me.txtMessage2.Location = New System.Drawing.Point(22, 77)
        Me.txtMessage2.Multiline = True
        Me.txtMessage2.Name = "txtMessage2"
        Me.txtMessage2.Size = New System.Drawing.Size(239, 188)
        Me.txtMessage2.TabIndex = 7
        '
        'txtTitle2
        '
        Me.txtTitle2.Location = New System.Drawing.Point(22, 21)
        Me.txtTitle2.Name = "txtTitle2"
        Me.txtTitle2.Size = New System.Drawing.Size(239, 21)
        Me.txtTitle2.TabIndex = 4
        '
        'LblTitle2
        '
        Me.LblTitle2.AutoSize = True
        Me.LblTitle2.Location = New System.Drawing.Point(20, 4)
        Me.LblTitle2.Name = "LblTitle2"
        Me.LblTitle2.Size = New System.Drawing.Size(65, 12)
        Me.LblTitle2.TabIndex = 3
        Me.LblTitle2.Tag = "消息标题："
        Me.LblTitle2.Text = "消息标题："
        '
        'cmdTitle2
        '
        Me.cmdTitle2.Location = New System.Drawing.Point(267, 21)
        Me.cmdTitle2.Name = "cmdTitle2"
        Me.cmdTitle2.Size = New System.Drawing.Size(37, 23)
        Me.cmdTitle2.TabIndex = 5
        Me.cmdTitle2.Text = "..."
        Me.cmdTitle2.UseVisualStyleBackColor = True
        '
        'chkIfMsg2
        '
        Me.chkIfMsg2.AutoSize = True
        Me.chkIfMsg2.Location = New System.Drawing.Point(13, 3)
        Me.chkIfMsg2.Name = "chkIfMsg2"
        Me.chkIfMsg2.Size = New System.Drawing.Size(204, 16)
        Me.chkIfMsg2.TabIndex = 2
        Me.chkIfMsg2.Tag = "任务被处理完成时发送消息"
        Me.chkIfMsg2.Text = "任务被处理完成时，发送消息"
        Me.chkIfMsg2.UseVisualStyleBackColor = True
        '
        'panelMessage3
        '
        Me.panelMessage3.Controls.Add(Me.PanelTodo3)
        Me.panelMessage3.Controls.Add(Me.chkIfMsg3)
        Me.panelMessage3.Location = New System.Drawing.Point(6, 18)
        Me.panelMessage3.Name = "panelMessage3"
        Me.panelMessage3.Size = New System.Drawing.Size(336, 292)
        Me.panelMessage3.TabIndex = 11
        '
        'PanelTodo3
        '
        Me.PanelTodo3.Controls.Add(Me.cmdMessage3)
        Me.PanelTodo3.Controls.Add(Me.LblMessage3)
        Me.PanelTodo3.Controls.Add(Me.txtMessage3)
        Me.PanelTodo3.Controls.Add(Me.txtTitle3)
        Me.PanelTodo3.Controls.Add(Me.LblTitle3)
        Me.PanelTodo3.Controls.Add(Me.cmdTitle3)
        Me.PanelTodo3.Location = New System.Drawing.Point(13, 24)
        Me.PanelTodo3.Name = "PanelTodo3"
        Me.PanelTodo3.Size = New System.Drawing.Size(307, 267)
        Me.PanelTodo3.TabIndex = 9
        '
        'cmdMessage3
        '
        Me.cmdMessage3.Location = New System.Drawing.Point(265, 77)
        Me.cmdMessage3.Name = "cmdMessage3"
        Me.cmdMessage3.Size = New System.Drawing.Size(37, 23)
        Me.cmdMessage3.TabIndex = 8
        Me.cmdMessage3.Text = "..."
        Me.cmdMessage3.UseVisualStyleBackColor = True
        '
        'LblMessage3
        '
        Me.LblMessage3.AutoSize = True
        Me.LblMessage3.Location = New System.Drawing.Point(18, 58)
        Me.LblMessage3.Name = "LblMessage3"
        Me.LblMessage3.Size = New System.Drawing.Size(65, 12)
        Me.LblMessage3.TabIndex = 6
        Me.LblMessage3.Tag = "消息内容："
        Me.LblMessage3.Text = "消息内容："
        '
        'txtMessage3
        '
        Me.txtMessage3.Location = New System.Drawing.Point(20, 77)
        Me.txtMessage3.Multiline = True
        Me.txtMessage3.Name = "txtMessage3"
        Me.txtMessage3.Size = New System.Drawing.Size(239, 188)
        Me.txtMessage3.TabIndex = 7
        '
        'txtTitle3
        '
        Me.txtTitle3.Location = New System.Drawing.Point(20, 21)
        Me.txtTitle3.Name = "txtTitle3"
        Me.txtTitle3.Size = New System.Drawing.Size(239, 21)
        Me.txtTitle3.TabIndex = 4
        '
        'LblTitle3
        '
        Me.LblTitle3.AutoSize = True
        Me.LblTitle3.Location = New System.Drawing.Point(18, 4)
        Me.LblTitle3.Name = "LblTitle3"
        Me.LblTitle3.Size = New System.Drawing.Size(65, 12)
        Me.LblTitle3.TabIndex = 3
        Me.LblTitle3.Tag = "消息标题："
        Me.LblTitle3.Text = "消息标题："
        '
        'cmdTitle3
        '
        Me.cmdTitle3.Location = New System.Drawing.Point(265, 21)
        Me.cmdTitle3.Name = "cmdTitle3"
        Me.cmdTitle3.Size = New System.Drawing.Size(37, 23)
        Me.cmdTitle3.TabIndex = 5
        Me.cmdTitle3.Text = "..."
        Me.cmdTitle3.UseVisualStyleBackColor = True
        '
        'chkIfMsg3
        '
        Me.chkIfMsg3.AutoSize = True
        Me.chkIfMsg3.Location = New System.Drawing.Point(13, 3)
        Me.chkIfMsg3.Name = "chkIfMsg3"
        Me.chkIfMsg3.Size = New System.Drawing.Size(228, 16)
        Me.chkIfMsg3.TabIndex = 2
        Me.chkIfMsg3.Tag = "任务在汇聚点完成时，发送消息"
        Me.chkIfMsg3.Text = "任务在汇聚点完成时，发送消息"
        Me.chkIfMsg3.UseVisualStyleBackColor = True
        '
        'panelMessage4
        '
        Me.panelMessage4.Controls.Add(Me.PanelTodo4)
        Me.panelMessage4.Controls.Add(Me.chkIfMsg4)
        Me.panelMessage4.Location = New System.Drawing.Point(6, 18)
        Me.panelMessage4.Name = "panelMessage4"
        Me.panelMessage4.Size = New System.Drawing.Size(336, 292)
        Me.panelMessage4.TabIndex = 12
        '
        'PanelTodo4
        '
        Me.PanelTodo4.Controls.Add(Me.cmdMessage4)
        Me.PanelTodo4.Controls.Add(Me.LblMessage4)
        Me.PanelTodo4.Controls.Add(Me.txtMessage4)
        Me.PanelTodo4.Location = New System.Drawing.Point(13, 26)
        Me.PanelTodo4.Name = "PanelTodo4"
        Me.PanelTodo4.Size = New System.Drawing.Size(305, 264)
        Me.PanelTodo4.TabIndex = 9
        '
        'cmdMessage4
        '
        Me.cmdMessage4.Location = New System.Drawing.Point(265, 26)
        Me.cmdMessage4.Name = "cmdMessage4"
        Me.cmdMessage4.Size = New System.Drawing.Size(37, 23)
        Me.cmdMessage4.TabIndex = 8
        Me.cmdMessage4.Text = "..."
        Me.cmdMessage4.UseVisualStyleBackColor = True
        '
        'LblMessage4
        '
        Me.LblMessage4.AutoSize = True
        Me.LblMessage4.Location = New System.Drawing.Point(16, 7)
        Me.LblMessage4.Name = "LblMessage4"
        Me.LblMessage4.Size = New System.Drawing.Size(65, 12)
        Me.LblMessage4.TabIndex = 6
        Me.LblMessage4.Tag = "消息内容："
        Me.LblMessage4.Text = "消息内容："
        '
        'txtMessage4
        '
        Me.txtMessage4.Location = New System.Drawing.Point(20, 26)
        Me.txtMessage4.Multiline = True
        Me.txtMessage4.Name = "txtMessage4"
        Me.txtMessage4.Size = New System.Drawing.Size(239, 236)
        Me.txtMessage4.TabIndex = 7
        '
        'chkIfMsg4
        '
        Me.chkIfMsg4.AutoSize = True
        Me.chkIfMsg4.Location = New System.Drawing.Point(13, 3)
        Me.chkIfMsg4.Name = "chkIfMsg4"
        Me.chkIfMsg4.Size = New System.Drawing.Size(144, 16)
        Me.chkIfMsg4.TabIndex = 2
        Me.chkIfMsg4.Tag = "任务接收到时发送消息"
        Me.chkIfMsg4.Text = "任务接收到时发送消息"
        Me.chkIfMsg4.UseVisualStyleBackColor = True
        '
        'cmdDefault
        '
        Me.cmdDefault.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDefault.Location = New System.Drawing.Point(39, 316)
        Me.cmdDefault.Name = "cmdDefault"
        Me.cmdDefault.Size = New System.Drawing.Size(120, 25)
        Me.cmdDefault.TabIndex = 1
        Me.cmdDefault.Tag = "使用默认模板"
        Me.cmdDefault.Text = "使用默认模板Ctrl+D"
        Me.cmdDefault.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 13)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 12)
        Me.Label4.TabIndex = 1
        Me.Label4.Tag = "消息类型："
        Me.Label4.Text = "消息类型："
        '
        'tv
        '
        Me.tv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tv.HideSelection = False
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(8, 32)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.Scrollable = False
        Me.tv.Size = New System.Drawing.Size(161, 332)
        Me.tv.TabIndex = 0
        '
        'P5
        '
        Me.P5.BackColor = System.Drawing.Color.Transparent
        Me.P5.Controls.Add(Me.grdTrans)
        Me.P5.Location = New System.Drawing.Point(4, 22)
        Me.P5.Name = "P5"
        Me.P5.Size = New System.Drawing.Size(606, 390)
        Me.P5.TabIndex = 5
        Me.P5.Tag = "任务走向"
        Me.P5.Text = "任务走向"
        Me.P5.UseVisualStyleBackColor = True
        '
        'grdTrans
        '
        Me.grdTrans.AllowUserToAddRows = False
        Me.grdTrans.AllowUserToDeleteRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdTrans.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.grdTrans.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdTrans.AutoSort = True
        Me.grdTrans.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdTrans.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdTrans.ChkMultiSelect = False
        Me.grdTrans.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTrans.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.grdTrans.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdTrans.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdTrans.ImageValue = Nothing
        Me.grdTrans.Location = New System.Drawing.Point(8, 10)
        Me.grdTrans.MultiSelectChecked = False
        Me.grdTrans.Name = "grdTrans"
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle17.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdTrans.RowHeadersDefaultCellStyle = DataGridViewCellStyle17
        Me.grdTrans.RowHeadersWidth = 30
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Window
        Me.grdTrans.RowsDefaultCellStyle = DataGridViewCellStyle16
        Me.grdTrans.RowTemplate.Height = 23
        Me.grdTrans.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdTrans.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdTrans.Size = New System.Drawing.Size(513, 349)
        Me.grdTrans.TabIndex = 32
        Me.grdTrans.Value = Nothing
        Me.grdTrans.ValueIsIcon = False
        '
        'P6
        '
        Me.P6.BackColor = System.Drawing.Color.Transparent
        Me.P6.Controls.Add(Me.chkLogout)
        Me.P6.Controls.Add(Me.txtSavePrompt)
        Me.P6.Controls.Add(Me.txtSaveCaption)
        Me.P6.Controls.Add(Me.cmdSelPrompt)
        Me.P6.Controls.Add(Me.chkSavePrompt)
        Me.P6.Controls.Add(Me.chkSaveCaption)
        Me.P6.Location = New System.Drawing.Point(4, 22)
        Me.P6.Name = "P6"
        Me.P6.Size = New System.Drawing.Size(606, 390)
        Me.P6.TabIndex = 6
        Me.P6.Tag = "保存设置"
        Me.P6.Text = "保存设置"
        Me.P6.UseVisualStyleBackColor = True
        '
        'chkLogout
        '
        Me.chkLogout.BackColor = System.Drawing.Color.Transparent
        Me.chkLogout.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkLogout.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLogout.Location = New System.Drawing.Point(20, 15)
        Me.chkLogout.Name = "chkLogout"
        Me.chkLogout.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLogout.Size = New System.Drawing.Size(265, 19)
        Me.chkLogout.TabIndex = 84
        Me.chkLogout.Tag = "任务保存后自动退出登录"
        Me.chkLogout.Text = "任务保存后自动退出登录"
        Me.chkLogout.UseVisualStyleBackColor = False
        '
        'txtSavePrompt
        '
        Me.txtSavePrompt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSavePrompt.Enabled = False
        Me.txtSavePrompt.Location = New System.Drawing.Point(40, 125)
        Me.txtSavePrompt.MaxLength = 300
        Me.txtSavePrompt.Multiline = True
        Me.txtSavePrompt.Name = "txtSavePrompt"
        Me.txtSavePrompt.Size = New System.Drawing.Size(477, 234)
        Me.txtSavePrompt.TabIndex = 37
        '
        'txtSaveCaption
        '
        Me.txtSaveCaption.Enabled = False
        Me.txtSaveCaption.Location = New System.Drawing.Point(40, 61)
        Me.txtSaveCaption.MaxLength = 50
        Me.txtSaveCaption.Name = "txtSaveCaption"
        Me.txtSaveCaption.Size = New System.Drawing.Size(185, 21)
        Me.txtSaveCaption.TabIndex = 34
        '
        'cmdSelPrompt
        '
        Me.cmdSelPrompt.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSelPrompt.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelPrompt.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelPrompt.Enabled = False
        Me.cmdSelPrompt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelPrompt.Location = New System.Drawing.Point(421, 96)
        Me.cmdSelPrompt.Name = "cmdSelPrompt"
        Me.cmdSelPrompt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelPrompt.Size = New System.Drawing.Size(96, 25)
        Me.cmdSelPrompt.TabIndex = 36
        Me.cmdSelPrompt.Tag = "读入文件"
        Me.cmdSelPrompt.Text = "读入文件..."
        Me.cmdSelPrompt.UseVisualStyleBackColor = True
        '
        'chkSavePrompt
        '
        Me.chkSavePrompt.BackColor = System.Drawing.Color.Transparent
        Me.chkSavePrompt.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSavePrompt.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSavePrompt.Location = New System.Drawing.Point(20, 100)
        Me.chkSavePrompt.Name = "chkSavePrompt"
        Me.chkSavePrompt.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSavePrompt.Size = New System.Drawing.Size(265, 19)
        Me.chkSavePrompt.TabIndex = 35
        Me.chkSavePrompt.Tag = "转入时进行提示"
        Me.chkSavePrompt.Text = "转入时进行提示 ,提示文本内容："
        Me.chkSavePrompt.UseVisualStyleBackColor = False
        '
        'chkSaveCaption
        '
        Me.chkSaveCaption.BackColor = System.Drawing.Color.Transparent
        Me.chkSaveCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSaveCaption.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSaveCaption.Location = New System.Drawing.Point(20, 40)
        Me.chkSaveCaption.Name = "chkSaveCaption"
        Me.chkSaveCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSaveCaption.Size = New System.Drawing.Size(293, 19)
        Me.chkSaveCaption.TabIndex = 33
        Me.chkSaveCaption.Tag = "目录标签保存时提示，标签："
        Me.chkSaveCaption.Text = "目录标签保存时提示，标签："
        Me.chkSaveCaption.UseVisualStyleBackColor = False
        '
        'frmDgn_wfTask
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(632, 465)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.CmdOk)
        Me.Controls.Add(Me.SSTab1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.ImeMode = System.Windows.Forms.ImeMode.Hangul
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = True
        Me.MinimumSize = New System.Drawing.Size(648, 503)
        Me.Name = "frmDgn_wfTask"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "任务定义"
        Me.Text = "任务定义"
        Me.SSTab1.ResumeLayout(False)
        Me.P0.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.frTrans.ResumeLayout(False)
        Me.frTrans.PerformLayout()
        Me.Frame5.ResumeLayout(False)
        Me.Frame5.PerformLayout()
        Me.P1.ResumeLayout(False)
        Me.FrmAuths.ResumeLayout(False)
        Me.FrmAuths.PerformLayout()
        Me.Picture2.ResumeLayout(False)
        Me.Picture1.ResumeLayout(False)
        Me.Frame4.ResumeLayout(False)
        Me.P2.ResumeLayout(False)
        Me.Frame3.ResumeLayout(False)
        Me.Frame3.PerformLayout()
        Me.Picture4.ResumeLayout(False)
        Me.Picture4.PerformLayout()
        Me.Frame6.ResumeLayout(False)
        Me.Frame6.PerformLayout()
        Me._picDlTi_1.ResumeLayout(False)
        Me._picDlTi_1.PerformLayout()
        Me.P3.ResumeLayout(False)
        Me.P3.PerformLayout()
        CType(Me.grdFlds, System.ComponentModel.ISupportInitialize).EndInit()
        Me.P4.ResumeLayout(False)
        Me.spt.Panel1.ResumeLayout(False)
        Me.spt.Panel2.ResumeLayout(False)
        Me.spt.ResumeLayout(False)
        CType(Me.grdRuleRead, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdRuleWrite, System.ComponentModel.ISupportInitialize).EndInit()
        Me.P7.ResumeLayout(False)
        Me.P7.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.panelMessage6.ResumeLayout(False)
        Me.panelMessage6.PerformLayout()
        Me.PanelTodo6.ResumeLayout(False)
        Me.PanelTodo6.PerformLayout()
        Me.panelMessage5.ResumeLayout(False)
        Me.panelMessage5.PerformLayout()
        Me.PanelTodo5.ResumeLayout(False)
        Me.PanelTodo5.PerformLayout()
        Me.panelMessage1.ResumeLayout(False)
        Me.panelMessage1.PerformLayout()
        Me.PanelTodo1.ResumeLayout(False)
        Me.PanelTodo1.PerformLayout()
        Me.panelMessage2.ResumeLayout(False)
        Me.panelMessage2.PerformLayout()
        Me.PanelTodo2.ResumeLayout(False)
        Me.PanelTodo2.PerformLayout()
        Me.panelMessage3.ResumeLayout(False)
        Me.panelMessage3.PerformLayout()
        Me.PanelTodo3.ResumeLayout(False)
        Me.PanelTodo3.PerformLayout()
        Me.panelMessage4.ResumeLayout(False)
        Me.panelMessage4.PerformLayout()
        Me.PanelTodo4.ResumeLayout(False)
        Me.PanelTodo4.PerformLayout()
        Me.P5.ResumeLayout(False)
        CType(Me.grdTrans, System.ComponentModel.ISupportInitialize).EndInit()
        Me.P6.ResumeLayout(False)
        Me.P6.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
