<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleDet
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private WithEvents txtRuleName As System.Windows.Forms.TextBox
    Private WithEvents cmdGuide As System.Windows.Forms.Button
    Private WithEvents tabs As System.Windows.Forms.TabControl
    Private WithEvents cmdSetManner As System.Windows.Forms.Button
    Private WithEvents cmdSelTab As System.Windows.Forms.Button
    Private WithEvents cmdWhere As System.Windows.Forms.Button
    Private WithEvents rtxRule As System.Windows.Forms.RichTextBox
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdCancle As System.Windows.Forms.Button
    Private WithEvents cmdSaveAs As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Line1 As System.Windows.Forms.Label
    Private WithEvents fra_tab As System.Windows.Forms.GroupBox
    Private WithEvents optOp As System.Windows.Forms.RadioButton
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.txtRuleName = New System.Windows.Forms.TextBox()
        Me.cmdGuide = New System.Windows.Forms.Button()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me._optOp_4 = New System.Windows.Forms.CheckBox()
        Me._optOp_2 = New System.Windows.Forms.CheckBox()
        Me._optOp_3 = New System.Windows.Forms.CheckBox()
        Me._optOp_1 = New System.Windows.Forms.CheckBox()
        Me._optOp_0 = New System.Windows.Forms.CheckBox()
        Me.chkOpUpd = New System.Windows.Forms.CheckBox()
        Me.chkAppMenu = New System.Windows.Forms.CheckBox()
        Me.chkAppHide = New System.Windows.Forms.CheckBox()
        Me.Picture1 = New System.Windows.Forms.Panel()
        Me._Line1_0 = New System.Windows.Forms.Label()
        Me.chkRollBack = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.grd = New Ocx11.MyGrid()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.chkUpdWfHisData = New System.Windows.Forms.CheckBox()
        Me.chkUpdTmpCase = New System.Windows.Forms.CheckBox()
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.cmdSetManner = New System.Windows.Forms.Button()
        Me.cmdSelTab = New System.Windows.Forms.Button()
        Me.cmdWhere = New System.Windows.Forms.Button()
        Me.rtxRule = New System.Windows.Forms.RichTextBox()
        Me.cmdCancle = New System.Windows.Forms.Button()
        Me.cmdSaveAs = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Line1 = New System.Windows.Forms.Label()
        Me.fra_tab = New System.Windows.Forms.GroupBox()
        Me.optOp = New System.Windows.Forms.RadioButton()
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Picture1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtRuleName
        '
        Me.txtRuleName.Location = New System.Drawing.Point(118, 10)
        Me.txtRuleName.MaxLength = 100
        Me.txtRuleName.Name = "txtRuleName"
        Me.txtRuleName.Size = New System.Drawing.Size(391, 21)
        Me.txtRuleName.TabIndex = 1
        '
        'cmdGuide
        '
        Me.cmdGuide.BackColor = System.Drawing.SystemColors.Control
        Me.cmdGuide.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdGuide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdGuide.Location = New System.Drawing.Point(522, 10)
        Me.cmdGuide.Name = "cmdGuide"
        Me.cmdGuide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdGuide.Size = New System.Drawing.Size(100, 25)
        Me.cmdGuide.TabIndex = 12
        Me.cmdGuide.Tag = "3000"
        Me.cmdGuide.Text = "¸¨ÖúÏòµ¼(&H)"
        Me.cmdGuide.UseVisualStyleBackColor = True
        Me.cmdGuide.Visible = False
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(9, 271)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(623, 186)
        Me.tabs.TabIndex = 9
        Me.tabs.Tag = ""
        '
        'TabPage1
        '
        Me.TabPage1.AutoScroll = True
        Me.TabPage1.Controls.Add(Me._optOp_4)
        Me.TabPage1.Controls.Add(Me._optOp_2)
        Me.TabPage1.Controls.Add(Me._optOp_3)
        Me.TabPage1.Controls.Add(Me._optOp_1)
        Me.TabPage1.Controls.Add(Me._optOp_0)
        Me.TabPage1.Controls.Add(Me.chkOpUpd)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Controls.Add(Me.Picture1)
        Me.TabPage1.Controls.Add(Me.chkRollBack)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(615, 160)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "3000"
        Me.TabPage1.Text = "ÔËËãÇ°/ºóÆ¬¶Î(&O)"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        '_optOp_4
        '
        Me._optOp_4.AutoSize = True
        Me._optOp_4.Location = New System.Drawing.Point(242, 12)
        Me._optOp_4.Name = "_optOp_4"
        Me._optOp_4.Size = New System.Drawing.Size(144, 16)
        Me._optOp_4.TabIndex = 51
        Me._optOp_4.Tag = "3001"
        Me._optOp_4.Text = "½ñÈÕ×îÖÕÏù(¹«ÓÃ2)"
        Me._optOp_4.UseVisualStyleBackColor = True
        '
        '_optOp_2
        '
        Me._optOp_2.AutoSize = True
        Me._optOp_2.Location = New System.Drawing.Point(12, 122)
        Me._optOp_2.Name = "_optOp_2"
        Me._optOp_2.Size = New System.Drawing.Size(96, 16)
        Me._optOp_2.TabIndex = 50
        Me._optOp_2.Tag = "3002"
        Me._optOp_2.Text = "µ±Ç°×îÖÕÏù"
        Me._optOp_2.UseVisualStyleBackColor = True
        '
        '_optOp_3
        '
        Me._optOp_3.AutoSize = True
        Me._optOp_3.Location = New System.Drawing.Point(12, 56)
        Me._optOp_3.Name = "_optOp_3"
        Me._optOp_3.Size = New System.Drawing.Size(108, 16)
        Me._optOp_3.TabIndex = 49
        Me._optOp_3.Tag = "3003"
        Me._optOp_3.Text = "¹«ÓÃ×îÖÕ°å¿é"
        Me._optOp_3.UseVisualStyleBackColor = True
        '
        '_optOp_1
        '
        Me._optOp_1.AutoSize = True
        Me._optOp_1.Location = New System.Drawing.Point(12, 34)
        Me._optOp_1.Name = "_optOp_1"
        Me._optOp_1.Size = New System.Drawing.Size(120, 16)
        Me._optOp_1.TabIndex = 48
        Me._optOp_1.Tag = "3004"
        Me._optOp_1.Text = "¶ÌÐÅ/ÓÊ¼þ/µçÑ¶"
        Me._optOp_1.UseVisualStyleBackColor = True
        '
        '_optOp_0
        '
        Me._optOp_0.AutoSize = True
        Me._optOp_0.Location = New System.Drawing.Point(12, 12)
        Me._optOp_0.Name = "_optOp_0"
        Me._optOp_0.Size = New System.Drawing.Size(120, 16)
        Me._optOp_0.TabIndex = 47
        Me._optOp_0.Tag = "3005"
        Me._optOp_0.Text = "ÎÞÇ°/ºóÆ¬¶Î"
        Me._optOp_0.UseVisualStyleBackColor = True
        '
        'chkOpUpd
        '
        Me.chkOpUpd.BackColor = System.Drawing.Color.Transparent
        Me.chkOpUpd.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkOpUpd.Enabled = False
        Me.chkOpUpd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkOpUpd.Location = New System.Drawing.Point(30, 141)
        Me.chkOpUpd.Name = "chkOpUpd"
        Me.chkOpUpd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkOpUpd.Size = New System.Drawing.Size(321, 21)
        Me.chkOpUpd.TabIndex = 46
        Me.chkOpUpd.Tag = "3006"
        Me.chkOpUpd.Text = "¸üÐÂ×ÊÁÏ¿â"
        Me.chkOpUpd.UseVisualStyleBackColor = False
        '
        'chkAppMenu
        '
        Me.chkAppMenu.BackColor = System.Drawing.Color.Transparent
        Me.chkAppMenu.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppMenu.Location = New System.Drawing.Point(30, 98)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppMenu.Size = New System.Drawing.Size(197, 18)
        Me.chkAppMenu.TabIndex = 44
        Me.chkAppMenu.Tag = "3007"
        Me.chkAppMenu.Text = "Ó¦ÓÃ°å¿é¼ÓÔÚÏîÄ¿²Ëµ¥ÖÐ"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.BackColor = System.Drawing.Color.Transparent
        Me.chkAppHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppHide.Location = New System.Drawing.Point(30, 78)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppHide.Size = New System.Drawing.Size(221, 18)
        Me.chkAppHide.TabIndex = 43
        Me.chkAppHide.Tag = "3008"
        Me.chkAppHide.Text = "Ó¦ÓÃ°å¿é¼ÓÔÚÏÂÀ­×ßÏßÖÐ"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.Controls.Add(Me._Line1_0)
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(6, 163)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(603, 2)
        Me.Picture1.TabIndex = 27
        Me.Picture1.TabStop = True
        '
        '_Line1_0
        '
        Me._Line1_0.BackColor = System.Drawing.Color.White
        Me._Line1_0.Location = New System.Drawing.Point(2, 5)
        Me._Line1_0.Name = "_Line1_0"
        Me._Line1_0.Size = New System.Drawing.Size(798, 1)
        Me._Line1_0.TabIndex = 1
        '
        'chkRollBack
        '
        Me.chkRollBack.BackColor = System.Drawing.Color.Transparent
        Me.chkRollBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkRollBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkRollBack.Location = New System.Drawing.Point(11, 169)
        Me.chkRollBack.Name = "chkRollBack"
        Me.chkRollBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkRollBack.Size = New System.Drawing.Size(598, 32)
        Me.chkRollBack.TabIndex = 26
        Me.chkRollBack.Tag = "3009"
        Me.chkRollBack.Text = "½«Ô¶³Ì°å¿é¼ÓÔÚ±¾°å¿é×îÎ²´¦"
        Me.chkRollBack.UseVisualStyleBackColor = False
        Me.chkRollBack.Visible = False
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.grd)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(615, 160)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "3010"
        Me.TabPage2.Text = "¹ØÁªÁ÷³Ì»·½Ú(&W)"
        Me.TabPage2.UseVisualStyleBackColor = True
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
        Me.grd.ChkMultiSelect = True
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(6, 6)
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
        Me.grd.Size = New System.Drawing.Size(602, 148)
        Me.grd.TabIndex = 19
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.chkUpdWfHisData)
        Me.TabPage3.Controls.Add(Me.chkUpdTmpCase)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(615, 160)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "3011"
        Me.TabPage3.Text = "¸ßÆÚ(&H)"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkUpdWfHisData
        '
        Me.chkUpdWfHisData.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdWfHisData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdWfHisData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdWfHisData.Location = New System.Drawing.Point(10, 70)
        Me.chkUpdWfHisData.Name = "chkUpdWfHisData"
        Me.chkUpdWfHisData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdWfHisData.Size = New System.Drawing.Size(321, 21)
        Me.chkUpdWfHisData.TabIndex = 26
        Me.chkUpdWfHisData.Tag = "3012"
        Me.chkUpdWfHisData.Text = "¸üÐÂÈÎÎñÈÕÖ¾⮶Ⱦ⮻¼¶ÌÐÅ"
        Me.chkUpdWfHisData.UseVisualStyleBackColor = False
        '
        'chkUpdTmpCase
        '
        Me.chkUpdTmpCase.BackColor = System.Drawing.Color.Transparent
        Me.chkUpdTmpCase.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUpdTmpCase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUpdTmpCase.Location = New System.Drawing.Point(10, 43)
        Me.chkUpdTmpCase.Name = "chkUpdTmpCase"
        Me.chkUpdTmpCase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUpdTmpCase.Size = New System.Drawing.Size(321, 21)
        Me.chkUpdTmpCase.TabIndex = 25
        Me.chkUpdTmpCase.Tag = "3013"
        Me.chkUpdTmpCase.Text = "¸üÐÂÏîÄ¿ÔÝ´æµµÊý¾Ý¿âºÍÎÄ¼þ¿â"
        Me.chkUpdTmpCase.UseVisualStyleBackColor = False
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(10, 16)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(321, 21)
        Me.chkUseIsNull.TabIndex = 25
        Me.chkUseIsNull.Tag = "3014"
        Me.chkUseIsNull.Text = "Ìî³äÈÎÎñÌØ¶¨×Ö¶ÎÊ±¡Ê¹ÓÃ ISNULLº¯Êý"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.cmdSetManner)
        Me.Frame1.Controls.Add(Me.cmdSelTab)
        Me.Frame1.Controls.Add(Me.cmdWhere)
        Me.Frame1.Controls.Add(Me.rtxRule)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(9, 40)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(623, 225)
        Me.Frame1.TabIndex = 6
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "3015"
        Me.Frame1.Text = "¹æÔòÃèÊö(&D)"
        '
        'cmdSetManner
        '
        Me.cmdSetManner.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSetManner.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSetManner.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSetManner.Location = New System.Drawing.Point(512, 84)
        Me.cmdSetManner.Name = "cmdSetManner"
        Me.cmdSetManner.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSetManner.Size = New System.Drawing.Size(101, 25)
        Me.cmdSetManner.TabIndex = 13
        Me.cmdSetManner.Tag = "3016"
        Me.cmdSetManner.Text = "Ìî³ä·½Ê½(&F)"
        Me.cmdSetManner.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSetManner.UseVisualStyleBackColor = True
        '
        'cmdSelTab
        '
        Me.cmdSelTab.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSelTab.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSelTab.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSelTab.Location = New System.Drawing.Point(512, 22)
        Me.cmdSelTab.Name = "cmdSelTab"
        Me.cmdSelTab.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSelTab.Size = New System.Drawing.Size(101, 25)
        Me.cmdSelTab.TabIndex = 8
        Me.cmdSelTab.Tag = "3017"
        Me.cmdSelTab.Text = "Ä¿±ê±í(&T)"
        Me.cmdSelTab.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSelTab.UseVisualStyleBackColor = True
        '
        'cmdWhere
        '
        Me.cmdWhere.BackColor = System.Drawing.SystemColors.Control
        Me.cmdWhere.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdWhere.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdWhere.Location = New System.Drawing.Point(512, 53)
        Me.cmdWhere.Name = "cmdWhere"
        Me.cmdWhere.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdWhere.Size = New System.Drawing.Size(101, 25)
        Me.cmdWhere.TabIndex = 7
        Me.cmdWhere.Tag = "3018"
        Me.cmdWhere.Text = "ÍÆËãÌõ¼þ(&E)"
        Me.cmdWhere.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdWhere.UseVisualStyleBackColor = True
        '
        'rtxRule
        '
        Me.rtxRule.BackColor = System.Drawing.SystemColors.Window
        Me.rtxRule.Location = New System.Drawing.Point(14, 22)
        Me.rtxRule.Name = "rtxRule"
        Me.rtxRule.ReadOnly = True
        Me.rtxRule.Size = New System.Drawing.Size(487, 191)
        Me.rtxRule.TabIndex = 11
        Me.rtxRule.Text = ""
        '
        'cmdCancle
        '
        Me.cmdCancle.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancle.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancle.Location = New System.Drawing.Point(539, 463)
        Me.cmdCancle.Name = "cmdCancle"
        Me.cmdCancle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancle.Size = New System.Drawing.Size(93, 25)
        Me.cmdCancle.TabIndex = 4
        Me.cmdCancle.Tag = "1000"
        Me.cmdCancle.Text = "È¡Ïû(&C)"
        Me.cmdCancle.UseVisualStyleBackColor = True
        '
        'cmdSaveAs
        '
        Me.cmdSaveAs.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSaveAs.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdSaveAs.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdSaveAs.Location = New System.Drawing.Point(440, 463)
        Me.cmdSaveAs.Name = "cmdSaveAs"
        Me.cmdSaveAs.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdSaveAs.Size = New System.Drawing.Size(93, 25)
        Me.cmdSaveAs.TabIndex = 3
        Me.cmdSaveAs.Tag = "3019"
        Me.cmdSaveAs.Text = "ÁíÊå(&S)"
        Me.cmdSaveAs.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(341, 463)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(93, 25)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Tag = "3020"
        Me.cmdOk.Text = "È·¶¨(&O)"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(18, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(101, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = "3021"
        Me.Label1.Text = "¹æÔòÃû³Æ(&N):"
        '
        'Line1
        '
        Me.Line1.Location = New System.Drawing.Point(0, 0)
        Me.Line1.Name = "Line1"
        Me.Line1.Size = New System.Drawing.Size(100, 23)
        Me.Line1.TabIndex = 0
        '
        'fra_tab
        '
        Me.fra_tab.Location = New System.Drawing.Point(0, 0)
        Me.fra_tab.Name = "fra_tab"
        Me.fra_tab.Size = New System.Drawing.Size(200, 100)
        Me.fra_tab.TabIndex = 0
        Me.fra_tab.TabStop = False
        '
        'optOp
        '
        Me.optOp.Location = New System.Drawing.Point(0, 0)
        Me.optOp.Name = "optOp"
        Me.optOp.Size = New System.Drawing.Size(104, 24)
        Me.optOp.TabIndex = 0
        '
        'frmDgn_RuleDet
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(640, 500)
        Me.Controls.Add(Me.txtRuleName)
        Me.Controls.Add(Me.cmdGuide)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdCancle)
        Me.Controls.Add(Me.cmdSaveAs)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_RuleDet"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "3022"
        Me.Text = "½ÓµãÌî³ä¹æÔòÉúÃüÖÜÆÚ¹æÔò×éÉè¼Æ"
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.Picture1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents Picture1 As System.Windows.Forms.Panel
    Private WithEvents _Line1_0 As System.Windows.Forms.Label
    Private WithEvents chkRollBack As System.Windows.Forms.CheckBox
    Private WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Private WithEvents chkOpUpd As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdTmpCase As System.Windows.Forms.CheckBox
    Private WithEvents chkUpdWfHisData As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_4 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_2 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_3 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_1 As System.Windows.Forms.CheckBox
    Friend WithEvents _optOp_0 As System.Windows.Forms.CheckBox
End Class
