<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAdm_StdTree
    Inherits VeltaVia.BaseDialogForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private WithEvents cboType As Ocx11.MyCbo
    Private WithEvents cboOrdType1 As Ocx11.MyCbo
    Private WithEvents cboOrdBy1 As Ocx11.MyCbo
    Private WithEvents cboRtnFld1 As Ocx11.MyCbo
    Private WithEvents cboDispFld1 As Ocx11.MyCbo
    Private WithEvents txtCodeLen As System.Windows.Forms.TextBox
    Private WithEvents cboCodeFld As Ocx11.MyCbo
    Private WithEvents Label21 As System.Windows.Forms.Label
    Private WithEvents Label20 As System.Windows.Forms.Label
    Private WithEvents Label19 As System.Windows.Forms.Label
    Private WithEvents Label18 As System.Windows.Forms.Label
    Private WithEvents Label12 As System.Windows.Forms.Label
    Private WithEvents fr1 As System.Windows.Forms.GroupBox
    Private WithEvents cboFKeyFld As Ocx11.MyCbo
    Private WithEvents cboKeyFld As Ocx11.MyCbo
    Private WithEvents cboDispFld2 As Ocx11.MyCbo
    Private WithEvents cboRtnFld2 As Ocx11.MyCbo
    Private WithEvents cboOrdBy2 As Ocx11.MyCbo
    Private WithEvents cboOrdType2 As Ocx11.MyCbo
    Private WithEvents Label26 As System.Windows.Forms.Label
    Private WithEvents Label25 As System.Windows.Forms.Label
    Private WithEvents Label24 As System.Windows.Forms.Label
    Private WithEvents Label23 As System.Windows.Forms.Label
    Private WithEvents Label22 As System.Windows.Forms.Label
    Private WithEvents fr2 As System.Windows.Forms.GroupBox
    Private WithEvents cmdDown As System.Windows.Forms.Button
    Private WithEvents cmdUp As System.Windows.Forms.Button
    Private WithEvents cmdDelRow As System.Windows.Forms.Button
    Private WithEvents cmdAddRow As System.Windows.Forms.Button
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents fr0 As System.Windows.Forms.GroupBox
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents PicTree1 As System.Windows.Forms.Panel
    Private WithEvents TabPage0 As System.Windows.Forms.TabPage
    Private WithEvents chkLeafOnly As System.Windows.Forms.CheckBox
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents STab As System.Windows.Forms.TabControl
    Private WithEvents cmdSelect As System.Windows.Forms.Button
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents txtFilter As System.Windows.Forms.TextBox
    Private WithEvents cmdExpression As System.Windows.Forms.Button
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents Label1 As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.txtStdName = New System.Windows.Forms.TextBox
        Me.STab = New System.Windows.Forms.TabControl
        Me.TabPage0 = New System.Windows.Forms.TabPage
        Me.PicTree1 = New System.Windows.Forms.Panel
        Me.fr1 = New System.Windows.Forms.GroupBox
        Me.cboOrdType1 = New Ocx11.MyCbo
        Me.cboOrdBy1 = New Ocx11.MyCbo
        Me.cboRtnFld1 = New Ocx11.MyCbo
        Me.cboDispFld1 = New Ocx11.MyCbo
        Me.txtCodeLen = New System.Windows.Forms.TextBox
        Me.cboCodeFld = New Ocx11.MyCbo
        Me.Label21 = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.cboType = New Ocx11.MyCbo
        Me.fr2 = New System.Windows.Forms.GroupBox
        Me.cboFKeyFld = New Ocx11.MyCbo
        Me.cboKeyFld = New Ocx11.MyCbo
        Me.cboDispFld2 = New Ocx11.MyCbo
        Me.cboRtnFld2 = New Ocx11.MyCbo
        Me.cboOrdBy2 = New Ocx11.MyCbo
        Me.cboOrdType2 = New Ocx11.MyCbo
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.fr0 = New System.Windows.Forms.GroupBox
        Me.cmdDown = New System.Windows.Forms.Button
        Me.cmdUp = New System.Windows.Forms.Button
        Me.cmdDelRow = New System.Windows.Forms.Button
        Me.cmdAddRow = New System.Windows.Forms.Button
        Me.grd = New Ocx11.MyGrid
        Me.Label3 = New System.Windows.Forms.Label
        Me.PicTree0 = New System.Windows.Forms.Panel
        Me.cmdDelNode = New System.Windows.Forms.Button
        Me.cmdUpdNode = New System.Windows.Forms.Button
        Me.cmdAddSon = New System.Windows.Forms.Button
        Me.cmdAddNode = New System.Windows.Forms.Button
        Me.cmdMoveUp = New System.Windows.Forms.Button
        Me.cmdMoveDown = New System.Windows.Forms.Button
        Me.tvValues = New Ocx11.MyTree
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.txtSplitChar = New System.Windows.Forms.TextBox
        Me.lblSplitChar = New System.Windows.Forms.Label
        Me.chkLeafOnly = New System.Windows.Forms.CheckBox
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.optDs1 = New System.Windows.Forms.RadioButton
        Me.optDs0 = New System.Windows.Forms.RadioButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.cmdSelect = New System.Windows.Forms.Button
        Me.cboDatatables = New Ocx11.MyCbo
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.cmdExpression = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.chkOtherCanUpd = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.lblStdClass = New System.Windows.Forms.Label
        Me.txtStdClass = New System.Windows.Forms.TextBox
        Me.btnSelectClass = New System.Windows.Forms.Button
        Me.STab.SuspendLayout()
        Me.TabPage0.SuspendLayout()
        Me.PicTree1.SuspendLayout()
        Me.fr1.SuspendLayout()
        Me.fr2.SuspendLayout()
        Me.fr0.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PicTree0.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtStdName
        '
        Me.txtStdName.Location = New System.Drawing.Point(109, 14)
        Me.txtStdName.MaxLength = 100
        Me.txtStdName.Name = "txtStdName"
        Me.txtStdName.Size = New System.Drawing.Size(384, 21)
        Me.txtStdName.TabIndex = 0
        '
        'STab
        '
        Me.STab.Controls.Add(Me.TabPage0)
        Me.STab.Controls.Add(Me.TabPage1)
        Me.STab.ItemSize = New System.Drawing.Size(42, 18)
        Me.STab.Location = New System.Drawing.Point(4, 237)
        Me.STab.Name = "STab"
        Me.STab.SelectedIndex = 0
        Me.STab.Size = New System.Drawing.Size(534, 279)
        Me.STab.TabIndex = 4
        '
        'TabPage0
        '
        Me.TabPage0.BackColor = System.Drawing.Color.Transparent
        Me.TabPage0.Controls.Add(Me.PicTree1)
        Me.TabPage0.Controls.Add(Me.PicTree0)
        Me.TabPage0.Location = New System.Drawing.Point(4, 22)
        Me.TabPage0.Name = "TabPage0"
        Me.TabPage0.Size = New System.Drawing.Size(526, 253)
        Me.TabPage0.TabIndex = 0
        Me.TabPage0.Tag = "2"
        Me.TabPage0.Text = "字典树"
        Me.TabPage0.UseVisualStyleBackColor = True
        '
        'PicTree1
        '
        Me.PicTree1.BackColor = System.Drawing.Color.Transparent
        Me.PicTree1.Controls.Add(Me.fr1)
        Me.PicTree1.Controls.Add(Me.cboType)
        Me.PicTree1.Controls.Add(Me.fr2)
        Me.PicTree1.Controls.Add(Me.fr0)
        Me.PicTree1.Controls.Add(Me.Label3)
        Me.PicTree1.Cursor = System.Windows.Forms.Cursors.Default
        Me.PicTree1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PicTree1.Location = New System.Drawing.Point(4, 5)
        Me.PicTree1.Name = "PicTree1"
        Me.PicTree1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PicTree1.Size = New System.Drawing.Size(513, 248)
        Me.PicTree1.TabIndex = 16
        Me.PicTree1.TabStop = True
        '
        'fr1
        '
        Me.fr1.BackColor = System.Drawing.Color.Transparent
        Me.fr1.Controls.Add(Me.cboOrdType1)
        Me.fr1.Controls.Add(Me.cboOrdBy1)
        Me.fr1.Controls.Add(Me.cboRtnFld1)
        Me.fr1.Controls.Add(Me.cboDispFld1)
        Me.fr1.Controls.Add(Me.txtCodeLen)
        Me.fr1.Controls.Add(Me.cboCodeFld)
        Me.fr1.Controls.Add(Me.Label21)
        Me.fr1.Controls.Add(Me.Label20)
        Me.fr1.Controls.Add(Me.Label19)
        Me.fr1.Controls.Add(Me.Label18)
        Me.fr1.Controls.Add(Me.Label12)
        Me.fr1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fr1.Location = New System.Drawing.Point(8, 40)
        Me.fr1.Name = "fr1"
        Me.fr1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fr1.Size = New System.Drawing.Size(492, 189)
        Me.fr1.TabIndex = 28
        Me.fr1.TabStop = False
        Me.fr1.Tag = "12"
        Me.fr1.Text = "树型"
        '
        'cboOrdType1
        '
        Me.cboOrdType1.DisplayMember = "Text"
        Me.cboOrdType1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdType1.ItemData = Nothing
        Me.cboOrdType1.Location = New System.Drawing.Point(308, 156)
        Me.cboOrdType1.Name = "cboOrdType1"
        Me.cboOrdType1.Size = New System.Drawing.Size(97, 20)
        Me.cboOrdType1.TabIndex = 39
        Me.cboOrdType1.ValueMember = "Value"
        '
        'cboOrdBy1
        '
        Me.cboOrdBy1.DisplayMember = "Text"
        Me.cboOrdBy1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdBy1.ItemData = Nothing
        Me.cboOrdBy1.Location = New System.Drawing.Point(116, 156)
        Me.cboOrdBy1.Name = "cboOrdBy1"
        Me.cboOrdBy1.Size = New System.Drawing.Size(185, 20)
        Me.cboOrdBy1.TabIndex = 38
        Me.cboOrdBy1.ValueMember = "Value"
        '
        'cboRtnFld1
        '
        Me.cboRtnFld1.DisplayMember = "Text"
        Me.cboRtnFld1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRtnFld1.ItemData = Nothing
        Me.cboRtnFld1.Location = New System.Drawing.Point(116, 108)
        Me.cboRtnFld1.Name = "cboRtnFld1"
        Me.cboRtnFld1.Size = New System.Drawing.Size(289, 20)
        Me.cboRtnFld1.TabIndex = 36
        Me.cboRtnFld1.ValueMember = "Value"
        Me.cboRtnFld1.Visible = False
        '
        'cboDispFld1
        '
        Me.cboDispFld1.DisplayMember = "Text"
        Me.cboDispFld1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDispFld1.ItemData = Nothing
        Me.cboDispFld1.Location = New System.Drawing.Point(116, 80)
        Me.cboDispFld1.Name = "cboDispFld1"
        Me.cboDispFld1.Size = New System.Drawing.Size(289, 20)
        Me.cboDispFld1.TabIndex = 34
        Me.cboDispFld1.ValueMember = "Value"
        '
        'txtCodeLen
        '
        Me.txtCodeLen.Location = New System.Drawing.Point(116, 52)
        Me.txtCodeLen.MaxLength = 100
        Me.txtCodeLen.Name = "txtCodeLen"
        Me.txtCodeLen.Size = New System.Drawing.Size(289, 21)
        Me.txtCodeLen.TabIndex = 32
        '
        'cboCodeFld
        '
        Me.cboCodeFld.DisplayMember = "Text"
        Me.cboCodeFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCodeFld.ItemData = Nothing
        Me.cboCodeFld.Location = New System.Drawing.Point(116, 24)
        Me.cboCodeFld.Name = "cboCodeFld"
        Me.cboCodeFld.Size = New System.Drawing.Size(289, 20)
        Me.cboCodeFld.TabIndex = 30
        Me.cboCodeFld.ValueMember = "Value"
        '
        'Label21
        '
        Me.Label21.BackColor = System.Drawing.Color.Transparent
        Me.Label21.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label21.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label21.Location = New System.Drawing.Point(16, 160)
        Me.Label21.Name = "Label21"
        Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label21.Size = New System.Drawing.Size(81, 17)
        Me.Label21.TabIndex = 37
        Me.Label21.Tag = "25"
        Me.Label21.Text = "排序规则(&N)"
        '
        'Label20
        '
        Me.Label20.BackColor = System.Drawing.Color.Transparent
        Me.Label20.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label20.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label20.Location = New System.Drawing.Point(16, 112)
        Me.Label20.Name = "Label20"
        Me.Label20.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label20.Size = New System.Drawing.Size(89, 17)
        Me.Label20.TabIndex = 35
        Me.Label20.Tag = "24"
        Me.Label20.Text = "父码字段(&2)"
        Me.Label20.Visible = False
        '
        'Label19
        '
        Me.Label19.BackColor = System.Drawing.Color.Transparent
        Me.Label19.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label19.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label19.Location = New System.Drawing.Point(16, 84)
        Me.Label19.Name = "Label19"
        Me.Label19.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label19.Size = New System.Drawing.Size(101, 21)
        Me.Label19.TabIndex = 33
        Me.Label19.Tag = "23"
        Me.Label19.Text = "显示码字段(&Y)"
        '
        'Label18
        '
        Me.Label18.BackColor = System.Drawing.Color.Transparent
        Me.Label18.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label18.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label18.Location = New System.Drawing.Point(16, 56)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(81, 21)
        Me.Label18.TabIndex = 31
        Me.Label18.Tag = "22"
        Me.Label18.Text = "码长度(&C)"
        '
        'Label12
        '
        Me.Label12.BackColor = System.Drawing.Color.Transparent
        Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label12.Location = New System.Drawing.Point(16, 28)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(81, 17)
        Me.Label12.TabIndex = 29
        Me.Label12.Tag = "21"
        Me.Label12.Text = "码字段(&M)"
        '
        'cboType
        '
        Me.cboType.DisplayMember = "Text"
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.ItemData = Nothing
        Me.cboType.Location = New System.Drawing.Point(116, 12)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(289, 20)
        Me.cboType.TabIndex = 20
        Me.cboType.ValueMember = "Value"
        '
        'fr2
        '
        Me.fr2.BackColor = System.Drawing.Color.Transparent
        Me.fr2.Controls.Add(Me.cboFKeyFld)
        Me.fr2.Controls.Add(Me.cboKeyFld)
        Me.fr2.Controls.Add(Me.cboDispFld2)
        Me.fr2.Controls.Add(Me.cboRtnFld2)
        Me.fr2.Controls.Add(Me.cboOrdBy2)
        Me.fr2.Controls.Add(Me.cboOrdType2)
        Me.fr2.Controls.Add(Me.Label26)
        Me.fr2.Controls.Add(Me.Label25)
        Me.fr2.Controls.Add(Me.Label24)
        Me.fr2.Controls.Add(Me.Label23)
        Me.fr2.Controls.Add(Me.Label22)
        Me.fr2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fr2.Location = New System.Drawing.Point(8, 40)
        Me.fr2.Name = "fr2"
        Me.fr2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fr2.Size = New System.Drawing.Size(492, 189)
        Me.fr2.TabIndex = 40
        Me.fr2.TabStop = False
        Me.fr2.Tag = "31"
        Me.fr2.Text = "父子"
        '
        'cboFKeyFld
        '
        Me.cboFKeyFld.DisplayMember = "Text"
        Me.cboFKeyFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFKeyFld.ItemData = Nothing
        Me.cboFKeyFld.Location = New System.Drawing.Point(116, 52)
        Me.cboFKeyFld.Name = "cboFKeyFld"
        Me.cboFKeyFld.Size = New System.Drawing.Size(289, 20)
        Me.cboFKeyFld.TabIndex = 51
        Me.cboFKeyFld.ValueMember = "Value"
        '
        'cboKeyFld
        '
        Me.cboKeyFld.DisplayMember = "Text"
        Me.cboKeyFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboKeyFld.ItemData = Nothing
        Me.cboKeyFld.Location = New System.Drawing.Point(116, 24)
        Me.cboKeyFld.Name = "cboKeyFld"
        Me.cboKeyFld.Size = New System.Drawing.Size(289, 20)
        Me.cboKeyFld.TabIndex = 45
        Me.cboKeyFld.ValueMember = "Value"
        '
        'cboDispFld2
        '
        Me.cboDispFld2.DisplayMember = "Text"
        Me.cboDispFld2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDispFld2.ItemData = Nothing
        Me.cboDispFld2.Location = New System.Drawing.Point(116, 80)
        Me.cboDispFld2.Name = "cboDispFld2"
        Me.cboDispFld2.Size = New System.Drawing.Size(289, 20)
        Me.cboDispFld2.TabIndex = 44
        Me.cboDispFld2.ValueMember = "Value"
        '
        'cboRtnFld2
        '
        Me.cboRtnFld2.DisplayMember = "Text"
        Me.cboRtnFld2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRtnFld2.ItemData = Nothing
        Me.cboRtnFld2.Location = New System.Drawing.Point(116, 108)
        Me.cboRtnFld2.Name = "cboRtnFld2"
        Me.cboRtnFld2.Size = New System.Drawing.Size(289, 20)
        Me.cboRtnFld2.TabIndex = 43
        Me.cboRtnFld2.ValueMember = "Value"
        Me.cboRtnFld2.Visible = False
        '
        'cboOrdBy2
        '
        Me.cboOrdBy2.DisplayMember = "Text"
        Me.cboOrdBy2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdBy2.ItemData = Nothing
        Me.cboOrdBy2.Location = New System.Drawing.Point(116, 156)
        Me.cboOrdBy2.Name = "cboOrdBy2"
        Me.cboOrdBy2.Size = New System.Drawing.Size(185, 20)
        Me.cboOrdBy2.TabIndex = 42
        Me.cboOrdBy2.ValueMember = "Value"
        '
        'cboOrdType2
        '
        Me.cboOrdType2.DisplayMember = "Text"
        Me.cboOrdType2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdType2.ItemData = Nothing
        Me.cboOrdType2.Location = New System.Drawing.Point(308, 156)
        Me.cboOrdType2.Name = "cboOrdType2"
        Me.cboOrdType2.Size = New System.Drawing.Size(97, 20)
        Me.cboOrdType2.TabIndex = 41
        Me.cboOrdType2.ValueMember = "Value"
        '
        'Label26
        '
        Me.Label26.BackColor = System.Drawing.Color.Transparent
        Me.Label26.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label26.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label26.Location = New System.Drawing.Point(16, 28)
        Me.Label26.Name = "Label26"
        Me.Label26.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label26.Size = New System.Drawing.Size(81, 16)
        Me.Label26.TabIndex = 50
        Me.Label26.Tag = "32"
        Me.Label26.Text = "关键字段(&i)"
        '
        'Label25
        '
        Me.Label25.BackColor = System.Drawing.Color.Transparent
        Me.Label25.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label25.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label25.Location = New System.Drawing.Point(16, 56)
        Me.Label25.Name = "Label25"
        Me.Label25.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label25.Size = New System.Drawing.Size(81, 20)
        Me.Label25.TabIndex = 49
        Me.Label25.Tag = "33"
        Me.Label25.Text = "父键字段(&f)"
        '
        'Label24
        '
        Me.Label24.BackColor = System.Drawing.Color.Transparent
        Me.Label24.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label24.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label24.Location = New System.Drawing.Point(16, 84)
        Me.Label24.Name = "Label24"
        Me.Label24.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label24.Size = New System.Drawing.Size(101, 20)
        Me.Label24.TabIndex = 48
        Me.Label24.Tag = "34"
        Me.Label24.Text = "显示值字段(&Y)"
        '
        'Label23
        '
        Me.Label23.BackColor = System.Drawing.Color.Transparent
        Me.Label23.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label23.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label23.Location = New System.Drawing.Point(16, 112)
        Me.Label23.Name = "Label23"
        Me.Label23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label23.Size = New System.Drawing.Size(89, 16)
        Me.Label23.TabIndex = 47
        Me.Label23.Tag = "35"
        Me.Label23.Text = "返回码字段(&U)"
        Me.Label23.Visible = False
        '
        'Label22
        '
        Me.Label22.BackColor = System.Drawing.Color.Transparent
        Me.Label22.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label22.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label22.Location = New System.Drawing.Point(16, 160)
        Me.Label22.Name = "Label22"
        Me.Label22.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label22.Size = New System.Drawing.Size(81, 16)
        Me.Label22.TabIndex = 46
        Me.Label22.Tag = "36"
        Me.Label22.Text = "排序规则(&N)"
        '
        'fr0
        '
        Me.fr0.BackColor = System.Drawing.Color.Transparent
        Me.fr0.Controls.Add(Me.cmdDown)
        Me.fr0.Controls.Add(Me.cmdUp)
        Me.fr0.Controls.Add(Me.cmdDelRow)
        Me.fr0.Controls.Add(Me.cmdAddRow)
        Me.fr0.Controls.Add(Me.grd)
        Me.fr0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fr0.Location = New System.Drawing.Point(8, 40)
        Me.fr0.Name = "fr0"
        Me.fr0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fr0.Size = New System.Drawing.Size(494, 189)
        Me.fr0.TabIndex = 22
        Me.fr0.TabStop = False
        Me.fr0.Tag = "11"
        Me.fr0.Text = "分级"
        '
        'cmdDown
        '
        Me.cmdDown.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDown.Location = New System.Drawing.Point(424, 156)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDown.Size = New System.Drawing.Size(65, 25)
        Me.cmdDown.TabIndex = 27
        Me.cmdDown.Tag = "14"
        Me.cmdDown.Text = "下移(&D)"
        Me.cmdDown.UseVisualStyleBackColor = True
        '
        'cmdUp
        '
        Me.cmdUp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdUp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUp.Location = New System.Drawing.Point(424, 128)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUp.Size = New System.Drawing.Size(65, 25)
        Me.cmdUp.TabIndex = 26
        Me.cmdUp.Tag = "13"
        Me.cmdUp.Text = "上移(&U)"
        Me.cmdUp.UseVisualStyleBackColor = True
        '
        'cmdDelRow
        '
        Me.cmdDelRow.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDelRow.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDelRow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDelRow.Location = New System.Drawing.Point(424, 49)
        Me.cmdDelRow.Name = "cmdDelRow"
        Me.cmdDelRow.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDelRow.Size = New System.Drawing.Size(65, 25)
        Me.cmdDelRow.TabIndex = 25
        Me.cmdDelRow.Tag = "12"
        Me.cmdDelRow.Text = "删行(&L)"
        Me.cmdDelRow.UseVisualStyleBackColor = True
        '
        'cmdAddRow
        '
        Me.cmdAddRow.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddRow.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddRow.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddRow.Location = New System.Drawing.Point(424, 21)
        Me.cmdAddRow.Name = "cmdAddRow"
        Me.cmdAddRow.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddRow.Size = New System.Drawing.Size(65, 25)
        Me.cmdAddRow.TabIndex = 24
        Me.cmdAddRow.Tag = "11"
        Me.cmdAddRow.Text = "添行(&A)"
        Me.cmdAddRow.UseVisualStyleBackColor = True
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grd.AutoSort = False
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("新宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(8, 20)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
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
        Me.grd.Size = New System.Drawing.Size(410, 161)
        Me.grd.TabIndex = 23
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(16, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(85, 17)
        Me.Label3.TabIndex = 21
        Me.Label3.Tag = "1"
        Me.Label3.Text = "树型类型(&T)"
        '
        'PicTree0
        '
        Me.PicTree0.BackColor = System.Drawing.Color.Transparent
        Me.PicTree0.Controls.Add(Me.cmdDelNode)
        Me.PicTree0.Controls.Add(Me.cmdUpdNode)
        Me.PicTree0.Controls.Add(Me.cmdAddSon)
        Me.PicTree0.Controls.Add(Me.cmdAddNode)
        Me.PicTree0.Controls.Add(Me.cmdMoveUp)
        Me.PicTree0.Controls.Add(Me.cmdMoveDown)
        Me.PicTree0.Controls.Add(Me.tvValues)
        Me.PicTree0.Cursor = System.Windows.Forms.Cursors.Default
        Me.PicTree0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PicTree0.Location = New System.Drawing.Point(4, 3)
        Me.PicTree0.Name = "PicTree0"
        Me.PicTree0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PicTree0.Size = New System.Drawing.Size(522, 247)
        Me.PicTree0.TabIndex = 10
        Me.PicTree0.TabStop = True
        '
        'cmdDelNode
        '
        Me.cmdDelNode.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDelNode.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDelNode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDelNode.Location = New System.Drawing.Point(432, 104)
        Me.cmdDelNode.Name = "cmdDelNode"
        Me.cmdDelNode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDelNode.Size = New System.Drawing.Size(75, 25)
        Me.cmdDelNode.TabIndex = 15
        Me.cmdDelNode.Tag = "8"
        Me.cmdDelNode.Text = "删除(&D)"
        Me.cmdDelNode.UseVisualStyleBackColor = True
        '
        'cmdUpdNode
        '
        Me.cmdUpdNode.BackColor = System.Drawing.SystemColors.Control
        Me.cmdUpdNode.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdUpdNode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdUpdNode.Location = New System.Drawing.Point(432, 72)
        Me.cmdUpdNode.Name = "cmdUpdNode"
        Me.cmdUpdNode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdUpdNode.Size = New System.Drawing.Size(75, 25)
        Me.cmdUpdNode.TabIndex = 14
        Me.cmdUpdNode.Tag = "7"
        Me.cmdUpdNode.Text = "修改(&U)"
        Me.cmdUpdNode.UseVisualStyleBackColor = True
        '
        'cmdAddSon
        '
        Me.cmdAddSon.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddSon.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddSon.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddSon.Location = New System.Drawing.Point(432, 39)
        Me.cmdAddSon.Name = "cmdAddSon"
        Me.cmdAddSon.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddSon.Size = New System.Drawing.Size(75, 25)
        Me.cmdAddSon.TabIndex = 13
        Me.cmdAddSon.Tag = "6"
        Me.cmdAddSon.Text = "添加子(&S)"
        Me.cmdAddSon.UseVisualStyleBackColor = True
        '
        'cmdAddNode
        '
        Me.cmdAddNode.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddNode.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddNode.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddNode.Location = New System.Drawing.Point(432, 8)
        Me.cmdAddNode.Name = "cmdAddNode"
        Me.cmdAddNode.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddNode.Size = New System.Drawing.Size(75, 25)
        Me.cmdAddNode.TabIndex = 12
        Me.cmdAddNode.Tag = "5"
        Me.cmdAddNode.Text = "添加(&A)"
        Me.cmdAddNode.UseVisualStyleBackColor = True
        '
        'cmdMoveUp
        '
        Me.cmdMoveUp.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMoveUp.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdMoveUp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMoveUp.Location = New System.Drawing.Point(432, 182)
        Me.cmdMoveUp.Name = "cmdMoveUp"
        Me.cmdMoveUp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdMoveUp.Size = New System.Drawing.Size(75, 25)
        Me.cmdMoveUp.TabIndex = 60
        Me.cmdMoveUp.Tag = "54"
        Me.cmdMoveUp.Text = "上移(&U)"
        Me.cmdMoveUp.UseVisualStyleBackColor = True
        '
        'cmdMoveDown
        '
        Me.cmdMoveDown.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMoveDown.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdMoveDown.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMoveDown.Location = New System.Drawing.Point(432, 214)
        Me.cmdMoveDown.Name = "cmdMoveDown"
        Me.cmdMoveDown.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdMoveDown.Size = New System.Drawing.Size(75, 25)
        Me.cmdMoveDown.TabIndex = 60
        Me.cmdMoveDown.Tag = "53"
        Me.cmdMoveDown.Text = "下移(&D)"
        Me.cmdMoveDown.UseVisualStyleBackColor = True
        '
        'tvValues
        '
        Me.tvValues.HideSelection = False
        Me.tvValues.ItemHeight = 16
        Me.tvValues.LeafOnly = False
        Me.tvValues.Location = New System.Drawing.Point(3, 4)
        Me.tvValues.MultiSelect = False
        Me.tvValues.Name = "tvValues"
        Me.tvValues.Size = New System.Drawing.Size(423, 238)
        Me.tvValues.TabIndex = 11
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Transparent
        Me.TabPage1.Controls.Add(Me.txtSplitChar)
        Me.TabPage1.Controls.Add(Me.lblSplitChar)
        Me.TabPage1.Controls.Add(Me.chkLeafOnly)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(526, 253)
        Me.TabPage1.TabIndex = 1
        Me.TabPage1.Tag = "3"
        Me.TabPage1.Text = "创建值来源"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'txtSplitChar
        '
        Me.txtSplitChar.Location = New System.Drawing.Point(195, 49)
        Me.txtSplitChar.MaxLength = 20
        Me.txtSplitChar.Name = "txtSplitChar"
        Me.txtSplitChar.Size = New System.Drawing.Size(124, 21)
        Me.txtSplitChar.TabIndex = 21
        '
        'lblSplitChar
        '
        Me.lblSplitChar.AutoSize = True
        Me.lblSplitChar.Location = New System.Drawing.Point(16, 52)
        Me.lblSplitChar.Name = "lblSplitChar"
        Me.lblSplitChar.Size = New System.Drawing.Size(173, 12)
        Me.lblSplitChar.TabIndex = 20
        Me.lblSplitChar.Tag = "10"
        Me.lblSplitChar.Text = "模拟父子建树时层间隔符(&H)"
        '
        'chkLeafOnly
        '
        Me.chkLeafOnly.BackColor = System.Drawing.Color.Transparent
        Me.chkLeafOnly.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkLeafOnly.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkLeafOnly.Location = New System.Drawing.Point(18, 16)
        Me.chkLeafOnly.Name = "chkLeafOnly"
        Me.chkLeafOnly.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkLeafOnly.Size = New System.Drawing.Size(177, 21)
        Me.chkLeafOnly.TabIndex = 18
        Me.chkLeafOnly.Tag = "2"
        Me.chkLeafOnly.Text = "只选叶子(&A)"
        Me.chkLeafOnly.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.optDs1)
        Me.Frame1.Controls.Add(Me.optDs0)
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.Controls.Add(Me.cmdSelect)
        Me.Frame1.Controls.Add(Me.cboDatatables)
        Me.Frame1.Controls.Add(Me.chkUseIsNull)
        Me.Frame1.Controls.Add(Me.txtFilter)
        Me.Frame1.Controls.Add(Me.cmdExpression)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(4, 81)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(534, 153)
        Me.Frame1.TabIndex = 9
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "101"
        Me.Frame1.Text = "数据来源"
        '
        'optDs1
        '
        Me.optDs1.BackColor = System.Drawing.Color.Transparent
        Me.optDs1.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDs1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDs1.Location = New System.Drawing.Point(12, 45)
        Me.optDs1.Name = "optDs1"
        Me.optDs1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDs1.Size = New System.Drawing.Size(101, 21)
        Me.optDs1.TabIndex = 60
        Me.optDs1.TabStop = True
        Me.optDs1.Tag = "103"
        Me.optDs1.Text = "数据表建树(&T)"
        Me.optDs1.UseVisualStyleBackColor = False
        '
        'optDs0
        '
        Me.optDs0.BackColor = System.Drawing.Color.Transparent
        Me.optDs0.Checked = True
        Me.optDs0.Cursor = System.Windows.Forms.Cursors.Default
        Me.optDs0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.optDs0.Location = New System.Drawing.Point(12, 20)
        Me.optDs0.Name = "optDs0"
        Me.optDs0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.optDs0.Size = New System.Drawing.Size(101, 21)
        Me.optDs0.TabIndex = 59
        Me.optDs0.TabStop = True
        Me.optDs0.Tag = "102"
        Me.optDs0.Text = "值集建树(&T)"
        Me.optDs0.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(32, 74)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(77, 25)
        Me.Label2.TabIndex = 61
        Me.Label2.Tag = "104"
        Me.Label2.Text = "值过滤条件(&P)"
        '
        'cmdSelect
        '
        Me.cmdSelect.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelect.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelect.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelect.Location = New System.Drawing.Point(437, 42)
        Me.cmdSelect.Name = "cmdSelect"
        Me.cmdSelect.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelect.Size = New System.Drawing.Size(75, 25)
        Me.cmdSelect.TabIndex = 58
        Me.cmdSelect.Tag = "109"
        Me.cmdSelect.Text = "选择(&S)"
        Me.cmdSelect.UseVisualStyleBackColor = True
        '
        'cboDatatables
        '
        Me.cboDatatables.DisplayMember = "Text"
        Me.cboDatatables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDatatables.ItemData = Nothing
        Me.cboDatatables.Location = New System.Drawing.Point(124, 44)
        Me.cboDatatables.Name = "cboDatatables"
        Me.cboDatatables.Size = New System.Drawing.Size(311, 20)
        Me.cboDatatables.TabIndex = 1
        Me.cboDatatables.ValueMember = "Value"
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(124, 126)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(301, 21)
        Me.chkUseIsNull.TabIndex = 57
        Me.chkUseIsNull.Tag = "110"
        Me.chkUseIsNull.Text = "使用空值标志(&U)"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'txtFilter
        '
        Me.txtFilter.BackColor = System.Drawing.SystemColors.Control
        Me.txtFilter.Location = New System.Drawing.Point(124, 72)
        Me.txtFilter.Multiline = True
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.ReadOnly = True
        Me.txtFilter.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtFilter.Size = New System.Drawing.Size(311, 49)
        Me.txtFilter.TabIndex = 2
        '
        'cmdExpression
        '
        Me.cmdExpression.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExpression.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExpression.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExpression.Location = New System.Drawing.Point(437, 96)
        Me.cmdExpression.Name = "cmdExpression"
        Me.cmdExpression.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdExpression.Size = New System.Drawing.Size(75, 25)
        Me.cmdExpression.TabIndex = 3
        Me.cmdExpression.Tag = "111"
        Me.cmdExpression.Text = "条件(&E)"
        Me.cmdExpression.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(12, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(113, 17)
        Me.Label1.TabIndex = 8
        Me.Label1.Tag = "100"
        Me.Label1.Text = "标准名称(&N)"
        '
        'btnCancel
        '
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Location = New System.Drawing.Point(463, 524)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 57
        Me.btnCancel.Tag = "2"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkOtherCanUpd
        '
        Me.chkOtherCanUpd.BackColor = System.Drawing.Color.Transparent
        Me.chkOtherCanUpd.Checked = True
        Me.chkOtherCanUpd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOtherCanUpd.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkOtherCanUpd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkOtherCanUpd.Location = New System.Drawing.Point(12, 527)
        Me.chkOtherCanUpd.Name = "chkOtherCanUpd"
        Me.chkOtherCanUpd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOtherCanUpd.Size = New System.Drawing.Size(205, 20)
        Me.chkOtherCanUpd.TabIndex = 58
        Me.chkOtherCanUpd.Tag = "44"
        Me.chkOtherCanUpd.Text = "其他组织机构可以使用(&E)"
        Me.chkOtherCanUpd.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.SystemColors.Control
        Me.btnOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOK.Location = New System.Drawing.Point(382, 524)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 56
        Me.btnOK.Tag = "1"
        Me.btnOK.Text = "确认"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblStdClass
        '
        Me.lblStdClass.AutoSize = True
        Me.lblStdClass.Location = New System.Drawing.Point(12, 54)
        Me.lblStdClass.Name = "lblStdClass"
        Me.lblStdClass.Size = New System.Drawing.Size(83, 12)
        Me.lblStdClass.TabIndex = 59
        Me.lblStdClass.Tag = "73"
        Me.lblStdClass.Text = "标准分类(&C):"
        '
        'txtStdClass
        '
        Me.txtStdClass.Location = New System.Drawing.Point(109, 51)
        Me.txtStdClass.Name = "txtStdClass"
        Me.txtStdClass.ReadOnly = True
        Me.txtStdClass.Size = New System.Drawing.Size(384, 21)
        Me.txtStdClass.TabIndex = 60
        '
        'btnSelectClass
        '
        Me.btnSelectClass.Location = New System.Drawing.Point(499, 51)
        Me.btnSelectClass.Name = "btnSelectClass"
        Me.btnSelectClass.Size = New System.Drawing.Size(39, 21)
        Me.btnSelectClass.TabIndex = 61
        Me.btnSelectClass.Text = "..."
        Me.btnSelectClass.UseVisualStyleBackColor = True
        '
        'frmAdm_StdTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(550, 566)
        Me.Controls.Add(Me.btnSelectClass)
        Me.Controls.Add(Me.txtStdClass)
        Me.Controls.Add(Me.lblStdClass)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.chkOtherCanUpd)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtStdName)
        Me.Controls.Add(Me.STab)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(184, 250)
        Me.Name = "frmAdm_StdTree"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = "1"
        Me.Text = "设计树"
        Me.STab.ResumeLayout(False)
        Me.TabPage0.ResumeLayout(False)
        Me.PicTree1.ResumeLayout(False)
        Me.fr1.ResumeLayout(False)
        Me.fr1.PerformLayout()
        Me.fr2.ResumeLayout(False)
        Me.fr0.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PicTree0.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.Frame1.ResumeLayout(False)
        Me.Frame1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents optDs1 As System.Windows.Forms.RadioButton
    Private WithEvents optDs0 As System.Windows.Forms.RadioButton
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents chkOtherCanUpd As System.Windows.Forms.CheckBox
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents txtStdName As System.Windows.Forms.TextBox
    Private WithEvents cboDatatables As Ocx11.MyCbo
    Private WithEvents PicTree0 As System.Windows.Forms.Panel
    Private WithEvents tvValues As Ocx11.MyTree
    Private WithEvents cmdDelNode As System.Windows.Forms.Button
    Private WithEvents cmdUpdNode As System.Windows.Forms.Button
    Private WithEvents cmdAddSon As System.Windows.Forms.Button
    Private WithEvents cmdAddNode As System.Windows.Forms.Button
    Private WithEvents cmdMoveUp As System.Windows.Forms.Button
    Private WithEvents cmdMoveDown As System.Windows.Forms.Button
    Friend WithEvents lblStdClass As System.Windows.Forms.Label
    Friend WithEvents txtStdClass As System.Windows.Forms.TextBox
    Friend WithEvents btnSelectClass As System.Windows.Forms.Button
    Friend WithEvents txtSplitChar As System.Windows.Forms.TextBox
    Friend WithEvents lblSplitChar As System.Windows.Forms.Label
End Class
