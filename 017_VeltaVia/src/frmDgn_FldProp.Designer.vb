<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_FldProp
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Private WithEvents cmdHelp As System.Windows.Forms.Button
	Private WithEvents cmdCancel As System.Windows.Forms.Button
	Private WithEvents cmdOk As System.Windows.Forms.Button
	Private WithEvents Label2 As System.Windows.Forms.Label
	Private WithEvents Label3 As System.Windows.Forms.Label
	Private WithEvents Label4 As System.Windows.Forms.Label
	Private WithEvents Label5 As System.Windows.Forms.Label
	Private WithEvents Label1 As System.Windows.Forms.Label
	Private WithEvents cboDataType As Ocx11.MyCbo
	Private WithEvents txtFldName As System.Windows.Forms.TextBox
	Private WithEvents txtDataRng As System.Windows.Forms.TextBox
	Private WithEvents txtDtName As System.Windows.Forms.TextBox
	Private WithEvents chkSpecial As System.Windows.Forms.CheckBox
	Private WithEvents chkIsMerge As System.Windows.Forms.CheckBox
	Private WithEvents chkNoClear As System.Windows.Forms.CheckBox
	Private WithEvents chkLocked As System.Windows.Forms.CheckBox
	Private WithEvents chkNotNull As System.Windows.Forms.CheckBox
	Private WithEvents Frame1 As System.Windows.Forms.GroupBox
	Private WithEvents chkIsFindFld As System.Windows.Forms.CheckBox
	Private WithEvents chkHidden As System.Windows.Forms.CheckBox
	Private WithEvents Frame2 As System.Windows.Forms.GroupBox
	Private WithEvents txtSheetName As System.Windows.Forms.TextBox
	Private WithEvents TabPage0 As System.Windows.Forms.TabPage
	Private WithEvents Label10 As System.Windows.Forms.Label
	Private WithEvents Label9 As System.Windows.Forms.Label
	Private WithEvents txtAlias As System.Windows.Forms.TextBox
	Private WithEvents txtPrompt As System.Windows.Forms.TextBox
	Private WithEvents TabPage1 As System.Windows.Forms.TabPage
	Private WithEvents tabs As System.Windows.Forms.TabControl
    Private WithEvents chkInputFinger As System.Windows.Forms.CheckBox
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Private WithEvents Label11 As System.Windows.Forms.Label
    Private WithEvents Label8 As System.Windows.Forms.Label
    Private WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents txtFailContent As System.Windows.Forms.TextBox
    Private WithEvents txtSuccContent As System.Windows.Forms.TextBox
    Private WithEvents cboContentType As Ocx11.MyCbo
    Private WithEvents Label7 As System.Windows.Forms.Label
    Private WithEvents Label6 As System.Windows.Forms.Label
    Private WithEvents cboFldMean As Ocx11.MyCbo
    Private WithEvents cboRtfld As Ocx11.MyCbo
    Private WithEvents rboRep As System.Windows.Forms.RadioButton
    Private WithEvents rboDealWith As System.Windows.Forms.RadioButton
    Private WithEvents rboAll As System.Windows.Forms.RadioButton
    Private WithEvents rboLogin As System.Windows.Forms.RadioButton
    Friend WithEvents OptFpTmpSource1 As System.Windows.Forms.RadioButton
    Friend WithEvents OptFpTmpSource0 As System.Windows.Forms.RadioButton
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents FramFldTmp As System.Windows.Forms.GroupBox
    Friend WithEvents txtFailShowContent As System.Windows.Forms.TextBox
    Friend WithEvents txtSuccShowContent As System.Windows.Forms.TextBox
    Friend WithEvents CboShowFld As Ocx11.MyCbo
    Friend WithEvents CboFpTmpFld As Ocx11.MyCbo
    Friend WithEvents CboFpTmpTable As Ocx11.MyCbo
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.chkSpecial = New System.Windows.Forms.CheckBox
        Me.chkIsMerge = New System.Windows.Forms.CheckBox
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOk = New System.Windows.Forms.Button
        Me.tabs = New System.Windows.Forms.TabControl
        Me.TabPage0 = New System.Windows.Forms.TabPage
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboDataType = New Ocx11.MyCbo
        Me.txtFldName = New System.Windows.Forms.TextBox
        Me.txtDataRng = New System.Windows.Forms.TextBox
        Me.txtDtName = New System.Windows.Forms.TextBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.chkInputFinger = New System.Windows.Forms.CheckBox
        Me.chkNoClear = New System.Windows.Forms.CheckBox
        Me.chkLocked = New System.Windows.Forms.CheckBox
        Me.chkNotNull = New System.Windows.Forms.CheckBox
        Me.Frame2 = New System.Windows.Forms.GroupBox
        Me.chkIsFindFld = New System.Windows.Forms.CheckBox
        Me.chkHidden = New System.Windows.Forms.CheckBox
        Me.txtSheetName = New System.Windows.Forms.TextBox
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.txtAlias = New System.Windows.Forms.TextBox
        Me.txtPrompt = New System.Windows.Forms.TextBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.FramFldTmp = New System.Windows.Forms.GroupBox
        Me.txtFailShowContent = New System.Windows.Forms.TextBox
        Me.txtSuccShowContent = New System.Windows.Forms.TextBox
        Me.CboShowFld = New Ocx11.MyCbo
        Me.CboFpTmpFld = New Ocx11.MyCbo
        Me.CboFpTmpTable = New Ocx11.MyCbo
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.OptFpTmpSource1 = New System.Windows.Forms.RadioButton
        Me.OptFpTmpSource0 = New System.Windows.Forms.RadioButton
        Me.Label12 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cboFldMean = New Ocx11.MyCbo
        Me.cboRtfld = New Ocx11.MyCbo
        Me.rboRep = New System.Windows.Forms.RadioButton
        Me.rboDealWith = New System.Windows.Forms.RadioButton
        Me.rboAll = New System.Windows.Forms.RadioButton
        Me.rboLogin = New System.Windows.Forms.RadioButton
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtFailContent = New System.Windows.Forms.TextBox
        Me.txtSuccContent = New System.Windows.Forms.TextBox
        Me.cboContentType = New Ocx11.MyCbo
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.tabs.SuspendLayout()
        Me.TabPage0.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.Frame2.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.FramFldTmp.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkSpecial
        '
        Me.chkSpecial.BackColor = System.Drawing.Color.Transparent
        Me.chkSpecial.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkSpecial.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkSpecial.Location = New System.Drawing.Point(20, 139)
        Me.chkSpecial.Name = "chkSpecial"
        Me.chkSpecial.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkSpecial.Size = New System.Drawing.Size(174, 21)
        Me.chkSpecial.TabIndex = 17
        Me.chkSpecial.Tag = "0323119"
        Me.chkSpecial.Text = "特殊字段，不可删除"
        Me.chkSpecial.UseVisualStyleBackColor = False
        '
        'chkIsMerge
        '
        Me.chkIsMerge.BackColor = System.Drawing.Color.Transparent
        Me.chkIsMerge.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIsMerge.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIsMerge.Location = New System.Drawing.Point(20, 176)
        Me.chkIsMerge.Name = "chkIsMerge"
        Me.chkIsMerge.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIsMerge.Size = New System.Drawing.Size(174, 21)
        Me.chkIsMerge.TabIndex = 16
        Me.chkIsMerge.Tag = "0323117"
        Me.chkIsMerge.Text = "作为合并块标记字段"
        Me.chkIsMerge.UseVisualStyleBackColor = False
        '
        'cmdHelp
        '
        Me.cmdHelp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdHelp.Location = New System.Drawing.Point(450, 376)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdHelp.Size = New System.Drawing.Size(0, 0)
        Me.cmdHelp.TabIndex = 15
        Me.cmdHelp.Tag = "3000301"
        Me.cmdHelp.Text = "帮助(&H)"
        Me.cmdHelp.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(437, 439)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(75, 25)
        Me.cmdCancel.TabIndex = 14
        Me.cmdCancel.Tag = "818"
        Me.cmdCancel.Text = "取消"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(356, 439)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(75, 25)
        Me.cmdOk.TabIndex = 13
        Me.cmdOk.Tag = "810"
        Me.cmdOk.Text = "确定"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage0)
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.ItemSize = New System.Drawing.Size(42, 18)
        Me.tabs.Location = New System.Drawing.Point(8, 8)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(504, 425)
        Me.tabs.TabIndex = 0
        '
        'TabPage0
        '
        Me.TabPage0.Controls.Add(Me.Label4)
        Me.TabPage0.Controls.Add(Me.Label2)
        Me.TabPage0.Controls.Add(Me.Label3)
        Me.TabPage0.Controls.Add(Me.Label5)
        Me.TabPage0.Controls.Add(Me.Label1)
        Me.TabPage0.Controls.Add(Me.cboDataType)
        Me.TabPage0.Controls.Add(Me.txtFldName)
        Me.TabPage0.Controls.Add(Me.txtDataRng)
        Me.TabPage0.Controls.Add(Me.txtDtName)
        Me.TabPage0.Controls.Add(Me.Frame1)
        Me.TabPage0.Controls.Add(Me.Frame2)
        Me.TabPage0.Controls.Add(Me.txtSheetName)
        Me.TabPage0.Location = New System.Drawing.Point(4, 22)
        Me.TabPage0.Name = "TabPage0"
        Me.TabPage0.Size = New System.Drawing.Size(496, 399)
        Me.TabPage0.TabIndex = 0
        Me.TabPage0.Tag = "0323068"
        Me.TabPage0.Text = "基本属性"
        Me.TabPage0.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(246, 75)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(74, 13)
        Me.Label4.TabIndex = 3
        Me.Label4.Tag = "0323069"
        Me.Label4.Text = "工作表名称："
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(15, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Tag = "0100006"
        Me.Label2.Text = "名称："
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(15, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(70, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Tag = "0100007"
        Me.Label3.Text = "数据范围："
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(15, 102)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(70, 17)
        Me.Label5.TabIndex = 5
        Me.Label5.Tag = "0100009"
        Me.Label5.Text = "数据类型："
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(15, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(70, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Tag = "0323070"
        Me.Label1.Text = "所属表："
        '
        'cboDataType
        '
        Me.cboDataType.AutoSize = False
        Me.cboDataType.DisplayMember = "Name"
        Me.cboDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDataType.ItemData = Nothing
        Me.cboDataType.Location = New System.Drawing.Point(101, 99)
        Me.cboDataType.Name = "cboDataType"
        Me.cboDataType.Size = New System.Drawing.Size(377, 20)
        Me.cboDataType.TabIndex = 26
        Me.cboDataType.ValueMember = "Tag"
        '
        'txtFldName
        '
        Me.txtFldName.Location = New System.Drawing.Point(101, 43)
        Me.txtFldName.Name = "txtFldName"
        Me.txtFldName.Size = New System.Drawing.Size(377, 21)
        Me.txtFldName.TabIndex = 25
        '
        'txtDataRng
        '
        Me.txtDataRng.Location = New System.Drawing.Point(101, 71)
        Me.txtDataRng.Name = "txtDataRng"
        Me.txtDataRng.ReadOnly = True
        Me.txtDataRng.Size = New System.Drawing.Size(117, 21)
        Me.txtDataRng.TabIndex = 24
        '
        'txtDtName
        '
        Me.txtDtName.BackColor = System.Drawing.SystemColors.Window
        Me.txtDtName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDtName.Location = New System.Drawing.Point(101, 19)
        Me.txtDtName.Name = "txtDtName"
        Me.txtDtName.ReadOnly = True
        Me.txtDtName.Size = New System.Drawing.Size(377, 14)
        Me.txtDtName.TabIndex = 22
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.Color.Transparent
        Me.Frame1.Controls.Add(Me.chkInputFinger)
        Me.Frame1.Controls.Add(Me.chkSpecial)
        Me.Frame1.Controls.Add(Me.chkIsMerge)
        Me.Frame1.Controls.Add(Me.chkNoClear)
        Me.Frame1.Controls.Add(Me.chkLocked)
        Me.Frame1.Controls.Add(Me.chkNotNull)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(15, 129)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(202, 257)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "0323071"
        Me.Frame1.Text = "字段属性"
        '
        'chkInputFinger
        '
        Me.chkInputFinger.AutoSize = True
        Me.chkInputFinger.Location = New System.Drawing.Point(20, 213)
        Me.chkInputFinger.Name = "chkInputFinger"
        Me.chkInputFinger.Size = New System.Drawing.Size(132, 16)
        Me.chkInputFinger.TabIndex = 13
        Me.chkInputFinger.Tag = "9940301"
        Me.chkInputFinger.Text = "字段需要输入指纹"
        Me.chkInputFinger.UseVisualStyleBackColor = True
        '
        'chkNoClear
        '
        Me.chkNoClear.BackColor = System.Drawing.Color.Transparent
        Me.chkNoClear.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNoClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNoClear.Location = New System.Drawing.Point(20, 102)
        Me.chkNoClear.Name = "chkNoClear"
        Me.chkNoClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNoClear.Size = New System.Drawing.Size(174, 21)
        Me.chkNoClear.TabIndex = 9
        Me.chkNoClear.Tag = "0323075"
        Me.chkNoClear.Text = "字段迁移不清空数据"
        Me.chkNoClear.UseVisualStyleBackColor = False
        '
        'chkLocked
        '
        Me.chkLocked.BackColor = System.Drawing.Color.Transparent
        Me.chkLocked.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkLocked.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLocked.Location = New System.Drawing.Point(20, 65)
        Me.chkLocked.Name = "chkLocked"
        Me.chkLocked.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLocked.Size = New System.Drawing.Size(174, 21)
        Me.chkLocked.TabIndex = 8
        Me.chkLocked.Tag = "0323076"
        Me.chkLocked.Text = "已锁定，不可更改"
        Me.chkLocked.UseVisualStyleBackColor = False
        '
        'chkNotNull
        '
        Me.chkNotNull.BackColor = System.Drawing.Color.Transparent
        Me.chkNotNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkNotNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkNotNull.Location = New System.Drawing.Point(20, 28)
        Me.chkNotNull.Name = "chkNotNull"
        Me.chkNotNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkNotNull.Size = New System.Drawing.Size(174, 21)
        Me.chkNotNull.TabIndex = 7
        Me.chkNotNull.Tag = "0323077"
        Me.chkNotNull.Text = "不能为空"
        Me.chkNotNull.UseVisualStyleBackColor = False
        '
        'Frame2
        '
        Me.Frame2.BackColor = System.Drawing.Color.Transparent
        Me.Frame2.Controls.Add(Me.chkIsFindFld)
        Me.Frame2.Controls.Add(Me.chkHidden)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(222, 129)
        Me.Frame2.Name = "Frame2"
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(255, 257)
        Me.Frame2.TabIndex = 10
        Me.Frame2.TabStop = False
        Me.Frame2.Tag = "0323072"
        Me.Frame2.Text = "显示属性"
        '
        'chkIsFindFld
        '
        Me.chkIsFindFld.BackColor = System.Drawing.Color.Transparent
        Me.chkIsFindFld.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkIsFindFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkIsFindFld.Location = New System.Drawing.Point(20, 65)
        Me.chkIsFindFld.Name = "chkIsFindFld"
        Me.chkIsFindFld.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkIsFindFld.Size = New System.Drawing.Size(229, 21)
        Me.chkIsFindFld.TabIndex = 12
        Me.chkIsFindFld.Tag = "9840308"
        Me.chkIsFindFld.Text = "作为文档\案卷查询条件"
        Me.chkIsFindFld.UseVisualStyleBackColor = False
        '
        'chkHidden
        '
        Me.chkHidden.BackColor = System.Drawing.Color.Transparent
        Me.chkHidden.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkHidden.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkHidden.Location = New System.Drawing.Point(20, 28)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkHidden.Size = New System.Drawing.Size(229, 21)
        Me.chkHidden.TabIndex = 11
        Me.chkHidden.Tag = "0323078"
        Me.chkHidden.Text = "字段不隐藏"
        Me.chkHidden.UseVisualStyleBackColor = False
        '
        'txtSheetName
        '
        Me.txtSheetName.Location = New System.Drawing.Point(323, 71)
        Me.txtSheetName.Name = "txtSheetName"
        Me.txtSheetName.ReadOnly = True
        Me.txtSheetName.Size = New System.Drawing.Size(155, 21)
        Me.txtSheetName.TabIndex = 4
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.txtAlias)
        Me.TabPage1.Controls.Add(Me.txtPrompt)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(496, 399)
        Me.TabPage1.TabIndex = 1
        Me.TabPage1.Tag = "0323079"
        Me.TabPage1.Text = "附加属性"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label10.Location = New System.Drawing.Point(16, 60)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(80, 42)
        Me.Label10.TabIndex = 19
        Me.Label10.Tag = "0323080"
        Me.Label10.Text = "提示信息："
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(16, 30)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(80, 17)
        Me.Label9.TabIndex = 21
        Me.Label9.Tag = "0100010"
        Me.Label9.Text = "标题："
        '
        'txtAlias
        '
        Me.txtAlias.Location = New System.Drawing.Point(96, 28)
        Me.txtAlias.Name = "txtAlias"
        Me.txtAlias.Size = New System.Drawing.Size(157, 21)
        Me.txtAlias.TabIndex = 20
        '
        'txtPrompt
        '
        Me.txtPrompt.Location = New System.Drawing.Point(96, 56)
        Me.txtPrompt.Multiline = True
        Me.txtPrompt.Name = "txtPrompt"
        Me.txtPrompt.Size = New System.Drawing.Size(383, 83)
        Me.txtPrompt.TabIndex = 18
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.FramFldTmp)
        Me.TabPage2.Controls.Add(Me.OptFpTmpSource1)
        Me.TabPage2.Controls.Add(Me.OptFpTmpSource0)
        Me.TabPage2.Controls.Add(Me.Label12)
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(496, 399)
        Me.TabPage2.TabIndex = 2
        Me.TabPage2.Tag = "fingerPrintTabPage"
        Me.TabPage2.Text = "指纹设置"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'FramFldTmp
        '
        Me.FramFldTmp.Controls.Add(Me.txtFailShowContent)
        Me.FramFldTmp.Controls.Add(Me.txtSuccShowContent)
        Me.FramFldTmp.Controls.Add(Me.CboShowFld)
        Me.FramFldTmp.Controls.Add(Me.CboFpTmpFld)
        Me.FramFldTmp.Controls.Add(Me.CboFpTmpTable)
        Me.FramFldTmp.Controls.Add(Me.Label16)
        Me.FramFldTmp.Controls.Add(Me.Label15)
        Me.FramFldTmp.Controls.Add(Me.Label14)
        Me.FramFldTmp.Controls.Add(Me.Label13)
        Me.FramFldTmp.Location = New System.Drawing.Point(11, 63)
        Me.FramFldTmp.Name = "FramFldTmp"
        Me.FramFldTmp.Size = New System.Drawing.Size(472, 330)
        Me.FramFldTmp.TabIndex = 5
        Me.FramFldTmp.TabStop = False
        Me.FramFldTmp.Tag = "meanOnMatchSuccess"
        Me.FramFldTmp.Text = "模板库匹配"
        '
        'txtFailShowContent
        '
        Me.txtFailShowContent.Location = New System.Drawing.Point(218, 232)
        Me.txtFailShowContent.MaxLength = 256
        Me.txtFailShowContent.Name = "txtFailShowContent"
        Me.txtFailShowContent.Size = New System.Drawing.Size(201, 21)
        Me.txtFailShowContent.TabIndex = 8
        '
        'txtSuccShowContent
        '
        Me.txtSuccShowContent.Enabled = False
        Me.txtSuccShowContent.Location = New System.Drawing.Point(218, 186)
        Me.txtSuccShowContent.MaxLength = 256
        Me.txtSuccShowContent.Name = "txtSuccShowContent"
        Me.txtSuccShowContent.Size = New System.Drawing.Size(201, 21)
        Me.txtSuccShowContent.TabIndex = 7
        '
        'CboShowFld
        '
        Me.CboShowFld.AutoSize = False
        Me.CboShowFld.DisplayMember = "Name"
        Me.CboShowFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboShowFld.FormattingEnabled = True
        Me.CboShowFld.ItemData = Nothing
        Me.CboShowFld.Location = New System.Drawing.Point(22, 187)
        Me.CboShowFld.Name = "CboShowFld"
        Me.CboShowFld.Size = New System.Drawing.Size(176, 20)
        Me.CboShowFld.TabIndex = 6
        Me.CboShowFld.ValueMember = "Tag"
        '
        'CboFpTmpFld
        '
        Me.CboFpTmpFld.AutoSize = False
        Me.CboFpTmpFld.DisplayMember = "Name"
        Me.CboFpTmpFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboFpTmpFld.FormattingEnabled = True
        Me.CboFpTmpFld.ItemData = Nothing
        Me.CboFpTmpFld.Location = New System.Drawing.Point(201, 74)
        Me.CboFpTmpFld.Name = "CboFpTmpFld"
        Me.CboFpTmpFld.Size = New System.Drawing.Size(218, 20)
        Me.CboFpTmpFld.TabIndex = 5
        Me.CboFpTmpFld.ValueMember = "Tag"
        '
        'CboFpTmpTable
        '
        Me.CboFpTmpTable.AutoSize = False
        Me.CboFpTmpTable.DisplayMember = "Name"
        Me.CboFpTmpTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CboFpTmpTable.FormattingEnabled = True
        Me.CboFpTmpTable.ItemData = Nothing
        Me.CboFpTmpTable.Location = New System.Drawing.Point(201, 36)
        Me.CboFpTmpTable.Name = "CboFpTmpTable"
        Me.CboFpTmpTable.Size = New System.Drawing.Size(218, 20)
        Me.CboFpTmpTable.TabIndex = 4
        Me.CboFpTmpTable.ValueMember = "Tag"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(20, 232)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(203, 12)
        Me.Label16.TabIndex = 3
        Me.Label16.Tag = "fingerPrintCheckNotOKReturn"
        Me.Label16.Text = "指纹比对失败时的返回信息:    "
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(20, 161)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(311, 12)
        Me.Label15.TabIndex = 2
        Me.Label15.Tag = "fingerPrintCheckOKReturn"
        Me.Label15.Text = "指纹比对成功时在窗体上显示指定字段的值:    "
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(20, 77)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(65, 12)
        Me.Label14.TabIndex = 1
        Me.Label14.Tag = "targetField"
        Me.Label14.Text = "目标字段:"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(20, 36)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(125, 12)
        Me.Label13.TabIndex = 0
        Me.Label13.Tag = "ComparedTable"
        Me.Label13.Text = "被比对的模板所在表 :"
        '
        'OptFpTmpSource1
        '
        Me.OptFpTmpSource1.AutoSize = True
        Me.OptFpTmpSource1.Location = New System.Drawing.Point(229, 35)
        Me.OptFpTmpSource1.Name = "OptFpTmpSource1"
        Me.OptFpTmpSource1.Size = New System.Drawing.Size(83, 16)
        Me.OptFpTmpSource1.TabIndex = 4
        Me.OptFpTmpSource1.TabStop = True
        Me.OptFpTmpSource1.Tag = "CheckTemplateFromTempTable"
        Me.OptFpTmpSource1.Text = "模板表比对"
        Me.OptFpTmpSource1.UseVisualStyleBackColor = True
        '
        'OptFpTmpSource0
        '
        Me.OptFpTmpSource0.AutoSize = True
        Me.OptFpTmpSource0.Checked = True
        Me.OptFpTmpSource0.Location = New System.Drawing.Point(30, 35)
        Me.OptFpTmpSource0.Name = "OptFpTmpSource0"
        Me.OptFpTmpSource0.Size = New System.Drawing.Size(71, 16)
        Me.OptFpTmpSource0.TabIndex = 3
        Me.OptFpTmpSource0.TabStop = True
        Me.OptFpTmpSource0.Tag = "CheckTemplateFromLibary"
        Me.OptFpTmpSource0.Text = "模板库比对"
        Me.OptFpTmpSource0.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(9, 12)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(65, 12)
        Me.Label12.TabIndex = 2
        Me.Label12.Tag = "meanOnMatchOK"
        Me.Label12.Text = "比对的类型"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cboFldMean)
        Me.GroupBox2.Controls.Add(Me.cboRtfld)
        Me.GroupBox2.Controls.Add(Me.rboRep)
        Me.GroupBox2.Controls.Add(Me.rboDealWith)
        Me.GroupBox2.Controls.Add(Me.rboAll)
        Me.GroupBox2.Controls.Add(Me.rboLogin)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Location = New System.Drawing.Point(11, 194)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(472, 199)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Tag = "meanOnMatchOK"
        Me.GroupBox2.Text = "指纹比对范围"
        '
        'cboFldMean
        '
        Me.cboFldMean.AutoSize = False
        Me.cboFldMean.DisplayMember = "Name"
        Me.cboFldMean.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFldMean.Enabled = False
        Me.cboFldMean.FormattingEnabled = True
        Me.cboFldMean.ItemData = Nothing
        Me.cboFldMean.Location = New System.Drawing.Point(123, 163)
        Me.cboFldMean.Name = "cboFldMean"
        Me.cboFldMean.Size = New System.Drawing.Size(230, 20)
        Me.cboFldMean.TabIndex = 7
        Me.cboFldMean.ValueMember = "Tag"
        '
        'cboRtfld
        '
        Me.cboRtfld.AutoSize = False
        Me.cboRtfld.DisplayMember = "Name"
        Me.cboRtfld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRtfld.Enabled = False
        Me.cboRtfld.FormattingEnabled = True
        Me.cboRtfld.ItemData = Nothing
        Me.cboRtfld.Location = New System.Drawing.Point(123, 134)
        Me.cboRtfld.Name = "cboRtfld"
        Me.cboRtfld.Size = New System.Drawing.Size(230, 20)
        Me.cboRtfld.TabIndex = 6
        Me.cboRtfld.ValueMember = "Tag"
        '
        'rboRep
        '
        Me.rboRep.AutoSize = True
        Me.rboRep.Location = New System.Drawing.Point(19, 109)
        Me.rboRep.Name = "rboRep"
        Me.rboRep.Size = New System.Drawing.Size(155, 16)
        Me.rboRep.TabIndex = 5
        Me.rboRep.TabStop = True
        Me.rboRep.Tag = "meanmeanOnFilterField"
        Me.rboRep.Text = "根据代表性字段过滤"
        Me.rboRep.UseVisualStyleBackColor = True
        '
        'rboDealWith
        '
        Me.rboDealWith.AutoSize = True
        Me.rboDealWith.Location = New System.Drawing.Point(19, 82)
        Me.rboDealWith.Name = "rboDealWith"
        Me.rboDealWith.Size = New System.Drawing.Size(215, 16)
        Me.rboDealWith.TabIndex = 4
        Me.rboDealWith.TabStop = True
        Me.rboDealWith.Tag = "meanOnSameDealWith"
        Me.rboDealWith.Text = "与登录后选择的处理过程相同的指纹"
        Me.rboDealWith.UseVisualStyleBackColor = True
        '
        'rboAll
        '
        Me.rboAll.AutoSize = True
        Me.rboAll.Location = New System.Drawing.Point(19, 55)
        Me.rboAll.Name = "rboAll"
        Me.rboAll.Size = New System.Drawing.Size(203, 16)
        Me.rboAll.TabIndex = 3
        Me.rboAll.TabStop = True
        Me.rboAll.Tag = "meanOnAll"
        Me.rboAll.Text = "没有限制，比对所有的指纹模板"
        Me.rboAll.UseVisualStyleBackColor = True
        '
        'rboLogin
        '
        Me.rboLogin.AutoSize = True
        Me.rboLogin.Location = New System.Drawing.Point(19, 28)
        Me.rboLogin.Name = "rboLogin"
        Me.rboLogin.Size = New System.Drawing.Size(143, 16)
        Me.rboLogin.TabIndex = 2
        Me.rboLogin.TabStop = True
        Me.rboLogin.Tag = "meanOnOperatorLog"
        Me.rboLogin.Text = "用户登录时选择的身份"
        Me.rboLogin.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(38, 167)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(77, 12)
        Me.Label11.TabIndex = 1
        Me.Label11.Tag = "meanOnMeanField"
        Me.Label11.Text = "(代表性字段)："
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(38, 138)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(101, 12)
        Me.Label8.TabIndex = 0
        Me.Label8.Tag = "meanOnRT"
        Me.Label8.Text = "(主表或从表名称)："
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtFailContent)
        Me.GroupBox1.Controls.Add(Me.txtSuccContent)
        Me.GroupBox1.Controls.Add(Me.cboContentType)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 63)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(472, 125)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "meanOnMatchFailed"
        Me.GroupBox1.Text = "对比失败"
        '
        'txtFailContent
        '
        Me.txtFailContent.Location = New System.Drawing.Point(218, 85)
        Me.txtFailContent.MaxLength = 256
        Me.txtFailContent.Name = "txtFailContent"
        Me.txtFailContent.Size = New System.Drawing.Size(201, 21)
        Me.txtFailContent.TabIndex = 4
        '
        'txtSuccContent
        '
        Me.txtSuccContent.Location = New System.Drawing.Point(218, 52)
        Me.txtSuccContent.MaxLength = 256
        Me.txtSuccContent.Name = "txtSuccContent"
        Me.txtSuccContent.Size = New System.Drawing.Size(201, 21)
        Me.txtSuccContent.TabIndex = 3
        '
        'cboContentType
        '
        Me.cboContentType.AutoSize = False
        Me.cboContentType.DisplayMember = "Name"
        Me.cboContentType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboContentType.FormattingEnabled = True
        Me.cboContentType.ItemData = Nothing
        Me.cboContentType.Location = New System.Drawing.Point(19, 54)
        Me.cboContentType.Name = "cboContentType"
        Me.cboContentType.Size = New System.Drawing.Size(167, 20)
        Me.cboContentType.TabIndex = 2
        Me.cboContentType.ValueMember = "Tag"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(19, 88)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(209, 26)
        Me.Label7.TabIndex = 1
        Me.Label7.Tag = "meanOnMatchFailed"
        Me.Label7.Text = "对比失败时页面中显示的字符:"
        '
        'Label6
        '
        Me.Label6.AutoEllipsis = True
        Me.Label6.Location = New System.Drawing.Point(19, 26)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(388, 23)
        Me.Label6.TabIndex = 0
        Me.Label6.Tag = "meanOnMatchOK"
        Me.Label6.Text = "对比成功时返回值:"
        '
        'frmDgn_FldProp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(524, 476)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.tabs)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_FldProp"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "0323067"
        Me.Text = "字段属性"
        Me.tabs.ResumeLayout(False)
        Me.TabPage0.ResumeLayout(False)
        Me.TabPage0.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.Frame2.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.FramFldTmp.ResumeLayout(False)
        Me.FramFldTmp.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
