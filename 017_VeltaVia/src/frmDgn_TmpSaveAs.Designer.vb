<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpSaveAs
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
	Private WithEvents rtxRule As System.Windows.Forms.RichTextBox
    Private WithEvents txtRepName As System.Windows.Forms.TextBox
    Private WithEvents txtRepNo As System.Windows.Forms.TextBox
    Private WithEvents chkWorkFlow As System.Windows.Forms.CheckBox
    Private WithEvents chkRule As System.Windows.Forms.CheckBox
    Private WithEvents chkTable As System.Windows.Forms.CheckBox
    Private WithEvents Label2_0 As System.Windows.Forms.Label
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents picPage0 As System.Windows.Forms.Panel
    Private WithEvents cmdOK As System.Windows.Forms.Button
    Private WithEvents cmdNext As System.Windows.Forms.Button
    Private WithEvents cmdBack As System.Windows.Forms.Button
    Private WithEvents Line2 As System.Windows.Forms.Label
    Private WithEvents Line1 As System.Windows.Forms.Label
    Private WithEvents Picture1 As System.Windows.Forms.Panel
    Private WithEvents txtProcDesc As System.Windows.Forms.TextBox
    Private WithEvents txtProcName As System.Windows.Forms.TextBox
    Private WithEvents Label2_1 As System.Windows.Forms.Label
    Private WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents picPage3 As System.Windows.Forms.Panel
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.rtxRule = New System.Windows.Forms.RichTextBox()
        Me.picPage0 = New System.Windows.Forms.Panel()
        Me.btnSelectTmpClass = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtTmpClass = New System.Windows.Forms.TextBox()
        Me.txtRepName = New System.Windows.Forms.TextBox()
        Me.txtRepNo = New System.Windows.Forms.TextBox()
        Me.chkWorkFlow = New System.Windows.Forms.CheckBox()
        Me.chkRule = New System.Windows.Forms.CheckBox()
        Me.chkTable = New System.Windows.Forms.CheckBox()
        Me.Label2_0 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.picPage3 = New System.Windows.Forms.Panel()
        Me.txtProcDesc = New System.Windows.Forms.TextBox()
        Me.txtProcName = New System.Windows.Forms.TextBox()
        Me.Label2_1 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Picture1 = New System.Windows.Forms.Panel()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.Line2 = New System.Windows.Forms.Label()
        Me.Line1 = New System.Windows.Forms.Label()
        Me.picPage1 = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.gridTab = New Ocx11.MyGrid()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.picPage2 = New System.Windows.Forms.Panel()
        Me.grdRules = New Ocx11.MyGrid()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.picPage0.SuspendLayout
        Me.picPage3.SuspendLayout
        Me.Picture1.SuspendLayout
        Me.picPage1.SuspendLayout
        CType(Me.gridTab,System.ComponentModel.ISupportInitialize).BeginInit
        Me.picPage2.SuspendLayout
        CType(Me.grdRules,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'rtxRule
        '
        Me.rtxRule.Location = New System.Drawing.Point(586, 206)
        Me.rtxRule.Name = "rtxRule"
        Me.rtxRule.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None
        Me.rtxRule.Size = New System.Drawing.Size(59, 39)
        Me.rtxRule.TabIndex = 24
        Me.rtxRule.Text = ""
        Me.rtxRule.Visible = false
        '
        'picPage0
        '
        Me.picPage0.BackColor = System.Drawing.SystemColors.Control
        Me.picPage0.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picPage0.Controls.Add(Me.btnSelectTmpClass)
        Me.picPage0.Controls.Add(Me.Label6)
        Me.picPage0.Controls.Add(Me.txtTmpClass)
        Me.picPage0.Controls.Add(Me.txtRepName)
        Me.picPage0.Controls.Add(Me.txtRepNo)
        Me.picPage0.Controls.Add(Me.chkWorkFlow)
        Me.picPage0.Controls.Add(Me.chkRule)
        Me.picPage0.Controls.Add(Me.chkTable)
        Me.picPage0.Controls.Add(Me.Label2_0)
        Me.picPage0.Controls.Add(Me.Label3)
        Me.picPage0.Cursor = System.Windows.Forms.Cursors.Default
        Me.picPage0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picPage0.Location = New System.Drawing.Point(0, 0)
        Me.picPage0.Name = "picPage0"
        Me.picPage0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picPage0.Size = New System.Drawing.Size(542, 281)
        Me.picPage0.TabIndex = 4
        Me.picPage0.TabStop = true
        '
        'btnSelectTmpClass
        '
        Me.btnSelectTmpClass.Location = New System.Drawing.Point(424, 99)
        Me.btnSelectTmpClass.Name = "btnSelectTmpClass"
        Me.btnSelectTmpClass.Size = New System.Drawing.Size(35, 23)
        Me.btnSelectTmpClass.TabIndex = 17
        Me.btnSelectTmpClass.Text = "..."
        Me.btnSelectTmpClass.UseVisualStyleBackColor = true
        '
        'Label6
        '
        Me.Label6.AutoSize = true
        Me.Label6.Location = New System.Drawing.Point(46, 104)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(59, 12)
        Me.Label6.TabIndex = 16
        Me.Label6.Tag = "1748"
        Me.Label6.Text = "所属分类:"
        '
        'txtTmpClass
        '
        Me.txtTmpClass.BackColor = System.Drawing.Color.LightCyan
        Me.txtTmpClass.Location = New System.Drawing.Point(136, 101)
        Me.txtTmpClass.Name = "txtTmpClass"
        Me.txtTmpClass.ReadOnly = true
        Me.txtTmpClass.Size = New System.Drawing.Size(281, 21)
        Me.txtTmpClass.TabIndex = 15
        '
        'txtRepName
        '
        Me.txtRepName.BackColor = System.Drawing.Color.LightCyan
        Me.txtRepName.Location = New System.Drawing.Point(136, 74)
        Me.txtRepName.MaxLength = 49
        Me.txtRepName.Name = "txtRepName"
        Me.txtRepName.Size = New System.Drawing.Size(281, 21)
        Me.txtRepName.TabIndex = 2
        '
        'txtRepNo
        '
        Me.txtRepNo.BackColor = System.Drawing.Color.LightCyan
        Me.txtRepNo.Location = New System.Drawing.Point(136, 48)
        Me.txtRepNo.MaxLength = 49
        Me.txtRepNo.Name = "txtRepNo"
        Me.txtRepNo.Size = New System.Drawing.Size(281, 21)
        Me.txtRepNo.TabIndex = 1
        '
        'chkWorkFlow
        '
        Me.chkWorkFlow.BackColor = System.Drawing.Color.Transparent
        Me.chkWorkFlow.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkWorkFlow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkWorkFlow.Location = New System.Drawing.Point(136, 220)
        Me.chkWorkFlow.Name = "chkWorkFlow"
        Me.chkWorkFlow.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkWorkFlow.Size = New System.Drawing.Size(351, 19)
        Me.chkWorkFlow.TabIndex = 14
        Me.chkWorkFlow.Tag = "1748"
        Me.chkWorkFlow.Text = "附加工作流到此记录类型."
        Me.chkWorkFlow.UseVisualStyleBackColor = false
        '
        'chkRule
        '
        Me.chkRule.BackColor = System.Drawing.Color.Transparent
        Me.chkRule.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkRule.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkRule.Location = New System.Drawing.Point(136, 186)
        Me.chkRule.Name = "chkRule"
        Me.chkRule.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRule.Size = New System.Drawing.Size(351, 19)
        Me.chkRule.TabIndex = 13
        Me.chkRule.Tag = "1748"
        Me.chkRule.Text = "附加规则到此记录类型."
        Me.chkRule.UseVisualStyleBackColor = false
        '
        'chkTable
        '
        Me.chkTable.BackColor = System.Drawing.Color.Transparent
        Me.chkTable.Checked = true
        Me.chkTable.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTable.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkTable.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkTable.Location = New System.Drawing.Point(136, 152)
        Me.chkTable.Name = "chkTable"
        Me.chkTable.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkTable.Size = New System.Drawing.Size(351, 19)
        Me.chkTable.TabIndex = 12
        Me.chkTable.Tag = "1748"
        Me.chkTable.Text = "拷贝表到此记录类型."
        Me.chkTable.UseVisualStyleBackColor = false
        '
        'Label2_0
        '
        Me.Label2_0.AutoSize = true
        Me.Label2_0.BackColor = System.Drawing.Color.Transparent
        Me.Label2_0.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2_0.Location = New System.Drawing.Point(44, 74)
        Me.Label2_0.Name = "Label2_0"
        Me.Label2_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2_0.Size = New System.Drawing.Size(113, 12)
        Me.Label2_0.TabIndex = 11
        Me.Label2_0.Tag = "1748"
        Me.Label2_0.Text = "记录模板名称(&N):"
        '
        'Label3
        '
        Me.Label3.AutoSize = true
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(44, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(101, 12)
        Me.Label3.TabIndex = 10
        Me.Label3.Tag = "1748"
        Me.Label3.Text = "记录模板编号(&I):"
        '
        'picPage3
        '
        Me.picPage3.BackColor = System.Drawing.SystemColors.Control
        Me.picPage3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picPage3.Controls.Add(Me.txtProcDesc)
        Me.picPage3.Controls.Add(Me.txtProcName)
        Me.picPage3.Controls.Add(Me.Label2_1)
        Me.picPage3.Controls.Add(Me.Label5)
        Me.picPage3.Cursor = System.Windows.Forms.Cursors.Default
        Me.picPage3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picPage3.Location = New System.Drawing.Point(604, 463)
        Me.picPage3.Name = "picPage3"
        Me.picPage3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picPage3.Size = New System.Drawing.Size(553, 281)
        Me.picPage3.TabIndex = 15
        Me.picPage3.TabStop = true
        '
        'txtProcDesc
        '
        Me.txtProcDesc.Location = New System.Drawing.Point(162, 68)
        Me.txtProcDesc.Multiline = true
        Me.txtProcDesc.Name = "txtProcDesc"
        Me.txtProcDesc.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtProcDesc.Size = New System.Drawing.Size(289, 180)
        Me.txtProcDesc.TabIndex = 17
        '
        'txtProcName
        '
        Me.txtProcName.Location = New System.Drawing.Point(162, 40)
        Me.txtProcName.Name = "txtProcName"
        Me.txtProcName.Size = New System.Drawing.Size(289, 21)
        Me.txtProcName.TabIndex = 16
        '
        'Label2_1
        '
        Me.Label2_1.AutoSize = true
        Me.Label2_1.BackColor = System.Drawing.Color.Transparent
        Me.Label2_1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2_1.Location = New System.Drawing.Point(48, 68)
        Me.Label2_1.Name = "Label2_1"
        Me.Label2_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2_1.Size = New System.Drawing.Size(125, 12)
        Me.Label2_1.TabIndex = 19
        Me.Label2_1.Tag = "1009"
        Me.Label2_1.Text = "工作流描述(&R):"
        '
        'Label5
        '
        Me.Label5.AutoSize = true
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(48, 40)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(83, 12)
        Me.Label5.TabIndex = 18
        Me.Label5.Tag = "1008"
        Me.Label5.Text = "工作流名称(&N):"
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.Controls.Add(Me.cmdOK)
        Me.Picture1.Controls.Add(Me.cmdNext)
        Me.Picture1.Controls.Add(Me.cmdBack)
        Me.Picture1.Controls.Add(Me.Line2)
        Me.Picture1.Controls.Add(Me.Line1)
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(-5, 281)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(547, 63)
        Me.Picture1.TabIndex = 5
        Me.Picture1.TabStop = true
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(460, 16)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(80, 25)
        Me.cmdOK.TabIndex = 8
        Me.cmdOK.Tag = "1006"
        Me.cmdOK.Text = "完成(&F)"
        Me.cmdOK.UseVisualStyleBackColor = true
        '
        'cmdNext
        '
        Me.cmdNext.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNext.Location = New System.Drawing.Point(372, 16)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNext.Size = New System.Drawing.Size(80, 25)
        Me.cmdNext.TabIndex = 7
        Me.cmdNext.Tag = "1005"
        Me.cmdNext.Text = "下一步(&N) >"
        Me.cmdNext.UseVisualStyleBackColor = true
        '
        'cmdBack
        '
        Me.cmdBack.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBack.Enabled = false
        Me.cmdBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBack.Location = New System.Drawing.Point(284, 16)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBack.Size = New System.Drawing.Size(80, 25)
        Me.cmdBack.TabIndex = 6
        Me.cmdBack.Tag = "1004"
        Me.cmdBack.Text = "< 上一步(&B)"
        Me.cmdBack.UseVisualStyleBackColor = true
        '
        'Line2
        '
        Me.Line2.BackColor = System.Drawing.SystemColors.Window
        Me.Line2.Location = New System.Drawing.Point(12, 5)
        Me.Line2.Name = "Line2"
        Me.Line2.Size = New System.Drawing.Size(565, 1)
        Me.Line2.TabIndex = 10
        '
        'Line1
        '
        Me.Line1.BackColor = System.Drawing.SystemColors.InactiveCaption
        Me.Line1.Location = New System.Drawing.Point(12, 4)
        Me.Line1.Name = "Line1"
        Me.Line1.Size = New System.Drawing.Size(565, 1)
        Me.Line1.TabIndex = 11
        '
        'picPage1
        '
        Me.picPage1.BackColor = System.Drawing.SystemColors.Control
        Me.picPage1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picPage1.Controls.Add(Me.Label2)
        Me.picPage1.Controls.Add(Me.gridTab)
        Me.picPage1.Controls.Add(Me.Label4)
        Me.picPage1.Cursor = System.Windows.Forms.Cursors.Default
        Me.picPage1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picPage1.Location = New System.Drawing.Point(14, 369)
        Me.picPage1.Name = "picPage1"
        Me.picPage1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picPage1.Size = New System.Drawing.Size(553, 281)
        Me.picPage1.TabIndex = 25
        Me.picPage1.TabStop = true
        Me.picPage1.Visible = false
        '
        'Label2
        '
        Me.Label2.AutoSize = true
        Me.Label2.Location = New System.Drawing.Point(28, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 12)
        Me.Label2.TabIndex = 27
        Me.Label2.Tag = "28027"
        '
        'gridTab
        '
        Me.gridTab.AllowUserToAddRows = false
        Me.gridTab.AllowUserToDeleteRows = false
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224,Byte),Integer), CType(CType(224,Byte),Integer), CType(CType(224,Byte),Integer))
        Me.gridTab.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.gridTab.AutoSort = true
        Me.gridTab.BackgroundColor = System.Drawing.SystemColors.Window
        Me.gridTab.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.gridTab.ChkMultiSelect = false
        Me.gridTab.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134,Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.gridTab.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.gridTab.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.gridTab.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.gridTab.ImageValue = Nothing
        Me.gridTab.Location = New System.Drawing.Point(28, 64)
        Me.gridTab.MultiSelectChecked = false
        Me.gridTab.Name = "gridTab"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134,Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.gridTab.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.gridTab.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.gridTab.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.gridTab.RowTemplate.Height = 23
        Me.gridTab.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.gridTab.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.gridTab.Size = New System.Drawing.Size(493, 197)
        Me.gridTab.TabIndex = 26
        Me.gridTab.Value = Nothing
        Me.gridTab.ValueIsIcon = false
        '
        'Label4
        '
        Me.Label4.AutoSize = true
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(28, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(41, 12)
        Me.Label4.TabIndex = 21
        Me.Label4.Tag = "1012"
        Me.Label4.Text = "表名:"
        '
        'picPage2
        '
        Me.picPage2.BackColor = System.Drawing.SystemColors.Control
        Me.picPage2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picPage2.Controls.Add(Me.grdRules)
        Me.picPage2.Controls.Add(Me.Label1)
        Me.picPage2.Cursor = System.Windows.Forms.Cursors.Default
        Me.picPage2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picPage2.Location = New System.Drawing.Point(12, 669)
        Me.picPage2.Name = "picPage2"
        Me.picPage2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picPage2.Size = New System.Drawing.Size(553, 281)
        Me.picPage2.TabIndex = 26
        Me.picPage2.TabStop = true
        '
        'grdRules
        '
        Me.grdRules.AllowUserToAddRows = false
        Me.grdRules.AllowUserToDeleteRows = false
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224,Byte),Integer), CType(CType(224,Byte),Integer), CType(CType(224,Byte),Integer))
        Me.grdRules.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdRules.AutoSort = true
        Me.grdRules.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdRules.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdRules.ChkMultiSelect = true
        Me.grdRules.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134,Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRules.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdRules.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdRules.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdRules.ImageValue = Nothing
        Me.grdRules.Location = New System.Drawing.Point(34, 50)
        Me.grdRules.MultiSelectChecked = false
        Me.grdRules.Name = "grdRules"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134,Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRules.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdRules.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.grdRules.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.grdRules.RowTemplate.Height = 23
        Me.grdRules.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdRules.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRules.Size = New System.Drawing.Size(473, 220)
        Me.grdRules.TabIndex = 25
        Me.grdRules.Value = Nothing
        Me.grdRules.ValueIsIcon = false
        '
        'Label1
        '
        Me.Label1.AutoSize = true
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(34, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(137, 12)
        Me.Label1.TabIndex = 22
        Me.Label1.Tag = "29660"
        Me.Label1.Text = "待保存的规则列表:"
        '
        'frmDgn_TmpSaveAs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 12!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(550, 339)
        Me.Controls.Add(Me.picPage2)
        Me.Controls.Add(Me.picPage1)
        Me.Controls.Add(Me.rtxRule)
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.picPage0)
        Me.Controls.Add(Me.picPage3)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = false
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_TmpSaveAs"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "1003"
        Me.Text = "记录类型另存为"
        Me.picPage0.ResumeLayout(false)
        Me.picPage0.PerformLayout
        Me.picPage3.ResumeLayout(false)
        Me.picPage3.PerformLayout
        Me.Picture1.ResumeLayout(false)
        Me.picPage1.ResumeLayout(false)
        Me.picPage1.PerformLayout
        CType(Me.gridTab,System.ComponentModel.ISupportInitialize).EndInit
        Me.picPage2.ResumeLayout(false)
        Me.picPage2.PerformLayout
        CType(Me.grdRules,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)

End Sub
    Private WithEvents picPage1 As System.Windows.Forms.Panel
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents gridTab As Ocx11.MyGrid
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents picPage2 As System.Windows.Forms.Panel
    Private WithEvents grdRules As Ocx11.MyGrid
    Private WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTmpClass As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnSelectTmpClass As System.Windows.Forms.Button
#End Region
End Class
