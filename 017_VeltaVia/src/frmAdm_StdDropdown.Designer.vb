<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdm_StdDropdown
#Region "Windows 窗体设计器生成的代码 "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'Windows 窗体设计器所必需的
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
    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer
    Private WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents optDs1 As System.Windows.Forms.RadioButton
    Private WithEvents optDs0 As System.Windows.Forms.RadioButton
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents txtcondition As System.Windows.Forms.TextBox
    Private WithEvents cboDatatables As Ocx11.MyCbo
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdUp As System.Windows.Forms.Button
    Private WithEvents cmdDown As System.Windows.Forms.Button
    Private WithEvents cmdDelete As System.Windows.Forms.Button
    Private WithEvents cmdAdd As System.Windows.Forms.Button
    Private WithEvents grdval As Ocx11.MyGrid
    Private WithEvents picDropdown0 As System.Windows.Forms.Panel
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents chkOtherCanUpd As System.Windows.Forms.CheckBox
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.txtName = New System.Windows.Forms.TextBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.optDs1 = New System.Windows.Forms.RadioButton
        Me.cmdSelect = New System.Windows.Forms.Button
        Me.optDs0 = New System.Windows.Forms.RadioButton
        Me.cmdexpression = New System.Windows.Forms.Button
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox
        Me.txtcondition = New System.Windows.Forms.TextBox
        Me.cboDatatables = New Ocx11.MyCbo
        Me.picDropdown0 = New System.Windows.Forms.Panel
        Me.cmdUp = New System.Windows.Forms.Button
        Me.cmdDown = New System.Windows.Forms.Button
        Me.cmdDelete = New System.Windows.Forms.Button
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.grdval = New Ocx11.MyGrid
        Me.picDropdown1 = New System.Windows.Forms.Panel
        Me.optOrder1 = New System.Windows.Forms.RadioButton
        Me.optOrder0 = New System.Windows.Forms.RadioButton
        Me.cboFields = New Ocx11.MyCbo
        Me.cboOrderFields = New Ocx11.MyCbo
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lblLB = New System.Windows.Forms.Label
        Me.SSTab1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.chkOtherCanUpd = New System.Windows.Forms.CheckBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblDropDownClass = New System.Windows.Forms.Label
        Me.txtStdClass = New System.Windows.Forms.TextBox
        Me.btnSelectClass = New System.Windows.Forms.Button
        Me.Frame1.SuspendLayout()
        Me.picDropdown0.SuspendLayout()
        CType(Me.grdval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.picDropdown1.SuspendLayout()
        Me.SSTab1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(104, 14)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(307, 21)
        Me.txtName.TabIndex = 0
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.Controls.Add(Me.optDs1)
        Me.Frame1.Controls.Add(Me.cmdSelect)
        Me.Frame1.Controls.Add(Me.optDs0)
        Me.Frame1.Controls.Add(Me.cmdexpression)
        Me.Frame1.Controls.Add(Me.chkUseIsNull)
        Me.Frame1.Controls.Add(Me.txtcondition)
        Me.Frame1.Controls.Add(Me.cboDatatables)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(5, 85)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(485, 160)
        Me.Frame1.TabIndex = 19
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "1"
        Me.Frame1.Text = "下拉集合"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(32, 73)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(80, 18)
        Me.Label2.TabIndex = 23
        Me.Label2.Tag = "403"
        Me.Label2.Text = "过滤条件(&C):"
        '
        'optDs1
        '
        Me.optDs1.BackColor = System.Drawing.SystemColors.Control
        Me.optDs1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDs1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDs1.Location = New System.Drawing.Point(15, 47)
        Me.optDs1.Name = "optDs1"
        Me.optDs1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDs1.Size = New System.Drawing.Size(101, 18)
        Me.optDs1.TabIndex = 22
        Me.optDs1.TabStop = True
        Me.optDs1.Tag = "404"
        Me.optDs1.Text = "表达式(&E):"
        Me.optDs1.UseVisualStyleBackColor = False
        '
        'cmdSelect
        '
        Me.cmdSelect.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelect.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelect.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelect.Location = New System.Drawing.Point(412, 46)
        Me.cmdSelect.Name = "cmdSelect"
        Me.cmdSelect.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelect.Size = New System.Drawing.Size(65, 25)
        Me.cmdSelect.TabIndex = 31
        Me.cmdSelect.Tag = "405"
        Me.cmdSelect.Text = "选择(&S)"
        Me.cmdSelect.UseVisualStyleBackColor = True
        '
        'optDs0
        '
        Me.optDs0.BackColor = System.Drawing.SystemColors.Control
        Me.optDs0.Checked = True
        Me.optDs0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDs0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDs0.Location = New System.Drawing.Point(15, 23)
        Me.optDs0.Name = "optDs0"
        Me.optDs0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDs0.Size = New System.Drawing.Size(101, 18)
        Me.optDs0.TabIndex = 21
        Me.optDs0.TabStop = True
        Me.optDs0.Tag = "402"
        Me.optDs0.Text = "字段值集合(&V):"
        Me.optDs0.UseVisualStyleBackColor = False
        '
        'cmdexpression
        '
        Me.cmdexpression.BackColor = System.Drawing.SystemColors.Control
        Me.cmdexpression.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdexpression.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdexpression.Location = New System.Drawing.Point(412, 95)
        Me.cmdexpression.Name = "cmdexpression"
        Me.cmdexpression.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdexpression.Size = New System.Drawing.Size(65, 25)
        Me.cmdexpression.TabIndex = 30
        Me.cmdexpression.Tag = "406"
        Me.cmdexpression.Text = "测试(&T)"
        Me.cmdexpression.UseVisualStyleBackColor = True
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.SystemColors.Control
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(124, 126)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(304, 20)
        Me.chkUseIsNull.TabIndex = 24
        Me.chkUseIsNull.Tag = "407"
        Me.chkUseIsNull.Text = "显示创建下拉集合时的空值(&U)"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'txtcondition
        '
        Me.txtcondition.Location = New System.Drawing.Point(124, 73)
        Me.txtcondition.Multiline = True
        Me.txtcondition.Name = "txtcondition"
        Me.txtcondition.ReadOnly = True
        Me.txtcondition.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtcondition.Size = New System.Drawing.Size(279, 47)
        Me.txtcondition.TabIndex = 2
        '
        'cboDatatables
        '
        Me.cboDatatables.DisplayMember = "Text"
        Me.cboDatatables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDatatables.ItemData = Nothing
        Me.cboDatatables.Location = New System.Drawing.Point(124, 46)
        Me.cboDatatables.Name = "cboDatatables"
        Me.cboDatatables.Size = New System.Drawing.Size(279, 20)
        Me.cboDatatables.TabIndex = 1
        Me.cboDatatables.ValueMember = "Value"
        '
        'picDropdown0
        '
        Me.picDropdown0.BackColor = System.Drawing.SystemColors.Control
        Me.picDropdown0.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picDropdown0.Controls.Add(Me.cmdUp)
        Me.picDropdown0.Controls.Add(Me.cmdDown)
        Me.picDropdown0.Controls.Add(Me.cmdDelete)
        Me.picDropdown0.Controls.Add(Me.cmdAdd)
        Me.picDropdown0.Controls.Add(Me.grdval)
        Me.picDropdown0.Cursor = System.Windows.Forms.Cursors.Default
        Me.picDropdown0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picDropdown0.Location = New System.Drawing.Point(5, 6)
        Me.picDropdown0.Name = "picDropdown0"
        Me.picDropdown0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picDropdown0.Size = New System.Drawing.Size(469, 245)
        Me.picDropdown0.TabIndex = 13
        Me.picDropdown0.TabStop = True
        '
        'cmdUp
        '
        Me.cmdUp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdUp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUp.Location = New System.Drawing.Point(399, 182)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUp.Size = New System.Drawing.Size(65, 25)
        Me.cmdUp.TabIndex = 17
        Me.cmdUp.Tag = "412"
        Me.cmdUp.Text = "上移(&M)"
        Me.cmdUp.UseVisualStyleBackColor = True
        '
        'cmdDown
        '
        Me.cmdDown.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDown.Location = New System.Drawing.Point(399, 213)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDown.Size = New System.Drawing.Size(65, 25)
        Me.cmdDown.TabIndex = 18
        Me.cmdDown.Tag = "413"
        Me.cmdDown.Text = "下移(&N)"
        Me.cmdDown.UseVisualStyleBackColor = True
        '
        'cmdDelete
        '
        Me.cmdDelete.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDelete.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDelete.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDelete.Location = New System.Drawing.Point(400, 35)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDelete.Size = New System.Drawing.Size(65, 25)
        Me.cmdDelete.TabIndex = 16
        Me.cmdDelete.Tag = "414"
        Me.cmdDelete.Text = "删除(&R)"
        Me.cmdDelete.UseVisualStyleBackColor = True
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(400, 4)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(65, 25)
        Me.cmdAdd.TabIndex = 15
        Me.cmdAdd.Tag = "415"
        Me.cmdAdd.Text = "增加(&A)"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'grdval
        '
        Me.grdval.AllowUserToAddRows = False
        Me.grdval.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdval.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdval.AutoSort = True
        Me.grdval.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdval.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdval.ChkMultiSelect = True
        Me.grdval.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdval.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdval.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdval.DefaultCellStyle = DataGridViewCellStyle2
        Me.grdval.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdval.ImageValue = Nothing
        Me.grdval.Location = New System.Drawing.Point(4, 4)
        Me.grdval.MultiSelectChecked = False
        Me.grdval.Name = "grdval"
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdval.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdval.RowHeadersWidth = 30
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        Me.grdval.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdval.RowTemplate.Height = 23
        Me.grdval.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdval.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdval.Size = New System.Drawing.Size(393, 234)
        Me.grdval.TabIndex = 14
        Me.grdval.Value = Nothing
        Me.grdval.ValueIsIcon = False
        '
        'picDropdown1
        '
        Me.picDropdown1.BackColor = System.Drawing.Color.Transparent
        Me.picDropdown1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picDropdown1.Controls.Add(Me.optOrder1)
        Me.picDropdown1.Controls.Add(Me.optOrder0)
        Me.picDropdown1.Controls.Add(Me.cboFields)
        Me.picDropdown1.Controls.Add(Me.cboOrderFields)
        Me.picDropdown1.Controls.Add(Me.Label3)
        Me.picDropdown1.Controls.Add(Me.Label4)
        Me.picDropdown1.Controls.Add(Me.lblLB)
        Me.picDropdown1.Cursor = System.Windows.Forms.Cursors.Default
        Me.picDropdown1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picDropdown1.Location = New System.Drawing.Point(5, 5)
        Me.picDropdown1.Name = "picDropdown1"
        Me.picDropdown1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picDropdown1.Size = New System.Drawing.Size(465, 220)
        Me.picDropdown1.TabIndex = 16
        Me.picDropdown1.TabStop = True
        '
        'optOrder1
        '
        Me.optOrder1.BackColor = System.Drawing.Color.Transparent
        Me.optOrder1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optOrder1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optOrder1.Location = New System.Drawing.Point(220, 90)
        Me.optOrder1.Name = "optOrder1"
        Me.optOrder1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optOrder1.Size = New System.Drawing.Size(115, 20)
        Me.optOrder1.TabIndex = 27
        Me.optOrder1.TabStop = True
        Me.optOrder1.Tag = "176"
        Me.optOrder1.Text = "降序(&D)"
        Me.optOrder1.UseVisualStyleBackColor = False
        '
        'optOrder0
        '
        Me.optOrder0.BackColor = System.Drawing.Color.Transparent
        Me.optOrder0.Checked = True
        Me.optOrder0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optOrder0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optOrder0.Location = New System.Drawing.Point(114, 90)
        Me.optOrder0.Name = "optOrder0"
        Me.optOrder0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optOrder0.Size = New System.Drawing.Size(100, 20)
        Me.optOrder0.TabIndex = 26
        Me.optOrder0.TabStop = True
        Me.optOrder0.Tag = "175"
        Me.optOrder0.Text = "升序(&A)"
        Me.optOrder0.UseVisualStyleBackColor = False
        '
        'cboFields
        '
        Me.cboFields.DisplayMember = "Text"
        Me.cboFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFields.ItemData = Nothing
        Me.cboFields.Location = New System.Drawing.Point(114, 24)
        Me.cboFields.Name = "cboFields"
        Me.cboFields.Size = New System.Drawing.Size(279, 20)
        Me.cboFields.TabIndex = 12
        Me.cboFields.ValueMember = "Value"
        '
        'cboOrderFields
        '
        Me.cboOrderFields.DisplayMember = "Text"
        Me.cboOrderFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrderFields.ItemData = Nothing
        Me.cboOrderFields.Location = New System.Drawing.Point(114, 55)
        Me.cboOrderFields.Name = "cboOrderFields"
        Me.cboOrderFields.Size = New System.Drawing.Size(279, 20)
        Me.cboOrderFields.TabIndex = 28
        Me.cboOrderFields.ValueMember = "Value"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(26, 58)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(76, 21)
        Me.Label3.TabIndex = 29
        Me.Label3.Tag = "177"
        Me.Label3.Text = "排序字段(&O):"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(26, 94)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(82, 20)
        Me.Label4.TabIndex = 25
        Me.Label4.Tag = "174"
        Me.Label4.Text = "排序方式(&S):"
        '
        'lblLB
        '
        Me.lblLB.BackColor = System.Drawing.Color.Transparent
        Me.lblLB.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLB.Location = New System.Drawing.Point(26, 24)
        Me.lblLB.Name = "lblLB"
        Me.lblLB.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLB.Size = New System.Drawing.Size(92, 21)
        Me.lblLB.TabIndex = 11
        Me.lblLB.Tag = "173"
        Me.lblLB.Text = "显示字段(&F):"
        '
        'SSTab1
        '
        Me.SSTab1.Controls.Add(Me.TabPage1)
        Me.SSTab1.Location = New System.Drawing.Point(5, 260)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(485, 283)
        Me.SSTab1.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Transparent
        Me.TabPage1.Controls.Add(Me.picDropdown0)
        Me.TabPage1.Controls.Add(Me.picDropdown1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(477, 257)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "400"
        Me.TabPage1.Text = "下拉集合定义(&U)"
        '
        'chkOtherCanUpd
        '
        Me.chkOtherCanUpd.BackColor = System.Drawing.SystemColors.Control
        Me.chkOtherCanUpd.Checked = True
        Me.chkOtherCanUpd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOtherCanUpd.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkOtherCanUpd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkOtherCanUpd.Location = New System.Drawing.Point(5, 553)
        Me.chkOtherCanUpd.Name = "chkOtherCanUpd"
        Me.chkOtherCanUpd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOtherCanUpd.Size = New System.Drawing.Size(205, 18)
        Me.chkOtherCanUpd.TabIndex = 4
        Me.chkOtherCanUpd.Tag = "23"
        Me.chkOtherCanUpd.Text = "其他人具有与创建者相同权限(&U)"
        Me.chkOtherCanUpd.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(415, 549)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Tag = "2"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.SystemColors.Control
        Me.btnOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOK.Location = New System.Drawing.Point(334, 549)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Tag = "1"
        Me.btnOK.Text = "确定"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(113, 17)
        Me.Label1.TabIndex = 6
        Me.Label1.Tag = "401"
        Me.Label1.Text = "下拉集合定义名(&N): "
        '
        'lblDropDownClass
        '
        Me.lblDropDownClass.AutoSize = True
        Me.lblDropDownClass.Location = New System.Drawing.Point(12, 52)
        Me.lblDropDownClass.Name = "lblDropDownClass"
        Me.lblDropDownClass.Size = New System.Drawing.Size(89, 12)
        Me.lblDropDownClass.TabIndex = 20
        Me.lblDropDownClass.Tag = "146"
        Me.lblDropDownClass.Text = "所属标准分类: "
        '
        'txtStdClass
        '
        Me.txtStdClass.Location = New System.Drawing.Point(104, 52)
        Me.txtStdClass.Name = "txtStdClass"
        Me.txtStdClass.ReadOnly = True
        Me.txtStdClass.Size = New System.Drawing.Size(307, 21)
        Me.txtStdClass.TabIndex = 21
        '
        'btnSelectClass
        '
        Me.btnSelectClass.Location = New System.Drawing.Point(417, 52)
        Me.btnSelectClass.Name = "btnSelectClass"
        Me.btnSelectClass.Size = New System.Drawing.Size(46, 21)
        Me.btnSelectClass.TabIndex = 22
        Me.btnSelectClass.Text = "选择"
        Me.btnSelectClass.UseVisualStyleBackColor = True
        '
        'frmAdm_StdDropdown
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(502, 602)
        Me.Controls.Add(Me.btnSelectClass)
        Me.Controls.Add(Me.txtStdClass)
        Me.Controls.Add(Me.lblDropDownClass)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.chkOtherCanUpd)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.SSTab1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmAdm_StdDropdown"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "121"
        Me.Text = "下拉集合定义"
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.picDropdown0.ResumeLayout(False)
        CType(Me.grdval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.picDropdown1.ResumeLayout(False)
        Me.SSTab1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents picDropdown1 As System.Windows.Forms.Panel
    Private WithEvents optOrder1 As System.Windows.Forms.RadioButton
    Private WithEvents optOrder0 As System.Windows.Forms.RadioButton
    Private WithEvents cboFields As Ocx11.MyCbo
    Private WithEvents cboOrderFields As Ocx11.MyCbo
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents lblLB As System.Windows.Forms.Label
    Private WithEvents cmdSelect As System.Windows.Forms.Button
    Private WithEvents cmdexpression As System.Windows.Forms.Button
    Friend WithEvents lblDropDownClass As System.Windows.Forms.Label
    Friend WithEvents txtStdClass As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectClass As System.Windows.Forms.Button
#End Region
End Class
