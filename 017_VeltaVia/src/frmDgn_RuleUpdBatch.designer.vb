<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_RuleUpdBatch
    Inherits VeltaVia.BaseDialogForm

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.chkTriggers = New System.Windows.Forms.CheckBox()
        Me.chkWorkFlowTask = New System.Windows.Forms.CheckBox()
        Me.chkSelectOptions = New System.Windows.Forms.CheckBox()
        Me.chkAdvanced = New System.Windows.Forms.CheckBox()
        Me.tabs = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtInterval = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboInterval = New Ocx11.MyCbo()
        Me._chkop_8 = New System.Windows.Forms.CheckBox()
        Me.chkAppMenu = New System.Windows.Forms.CheckBox()
        Me._chkop_7 = New System.Windows.Forms.CheckBox()
        Me.chkAppHide = New System.Windows.Forms.CheckBox()
        Me._chkop_0 = New System.Windows.Forms.CheckBox()
        Me._chkop_5 = New System.Windows.Forms.CheckBox()
        Me._chkop_6 = New System.Windows.Forms.CheckBox()
        Me._chkop_4 = New System.Windows.Forms.CheckBox()
        Me._chkop_3 = New System.Windows.Forms.CheckBox()
        Me._chkop_2 = New System.Windows.Forms.CheckBox()
        Me._chkop_1 = New System.Windows.Forms.CheckBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.grd = New Ocx11.MyGrid()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me._optTop_0 = New System.Windows.Forms.RadioButton()
        Me._optTop_1 = New System.Windows.Forms.RadioButton()
        Me.chkDistinct = New System.Windows.Forms.CheckBox()
        Me.txtTop = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.chkNotAddRcIdRel = New System.Windows.Forms.CheckBox()
        Me.ChkDistinctFromSelf = New System.Windows.Forms.CheckBox()
        Me.chkUseIsNull = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblTip = New System.Windows.Forms.Label()
        Me.tabs.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        CType(Me.txtInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkTriggers
        '
        Me.chkTriggers.AutoSize = True
        Me.chkTriggers.Location = New System.Drawing.Point(16, 40)
        Me.chkTriggers.Name = "chkTriggers"
        Me.chkTriggers.Size = New System.Drawing.Size(72, 16)
        Me.chkTriggers.TabIndex = 0
        Me.chkTriggers.Tag = "778"
        Me.chkTriggers.Text = "動作設定"
        Me.chkTriggers.UseVisualStyleBackColor = True
        '
        'chkWorkFlowTask
        '
        Me.chkWorkFlowTask.AutoSize = True
        Me.chkWorkFlowTask.Location = New System.Drawing.Point(94, 40)
        Me.chkWorkFlowTask.Name = "chkWorkFlowTask"
        Me.chkWorkFlowTask.Size = New System.Drawing.Size(84, 16)
        Me.chkWorkFlowTask.TabIndex = 0
        Me.chkWorkFlowTask.Tag = "425"
        Me.chkWorkFlowTask.Text = "流程任務設定"
        Me.chkWorkFlowTask.UseVisualStyleBackColor = True
        '
        'chkSelectOptions
        '
        Me.chkSelectOptions.AutoSize = True
        Me.chkSelectOptions.Location = New System.Drawing.Point(191, 40)
        Me.chkSelectOptions.Name = "chkSelectOptions"
        Me.chkSelectOptions.Size = New System.Drawing.Size(72, 16)
        Me.chkSelectOptions.TabIndex = 0
        Me.chkSelectOptions.Tag = "5864"
        Me.chkSelectOptions.Text = "選項設定"
        Me.chkSelectOptions.UseVisualStyleBackColor = True
        '
        'chkAdvanced
        '
        Me.chkAdvanced.AutoSize = True
        Me.chkAdvanced.Location = New System.Drawing.Point(281, 40)
        Me.chkAdvanced.Name = "chkAdvanced"
        Me.chkAdvanced.Size = New System.Drawing.Size(48, 16)
        Me.chkAdvanced.TabIndex = 0
        Me.chkAdvanced.Tag = "188"
        Me.chkAdvanced.Text = "進階"
        Me.chkAdvanced.UseVisualStyleBackColor = True
        '
        'tabs
        '
        Me.tabs.Controls.Add(Me.TabPage1)
        Me.tabs.Controls.Add(Me.TabPage4)
        Me.tabs.Controls.Add(Me.TabPage2)
        Me.tabs.Controls.Add(Me.TabPage3)
        Me.tabs.Location = New System.Drawing.Point(12, 71)
        Me.tabs.Name = "tabs"
        Me.tabs.SelectedIndex = 0
        Me.tabs.Size = New System.Drawing.Size(553, 164)
        Me.tabs.TabIndex = 12
        Me.tabs.Tag = "9121"
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Transparent
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.txtInterval)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.cboInterval)
        Me.TabPage1.Controls.Add(Me._chkop_8)
        Me.TabPage1.Controls.Add(Me.chkAppMenu)
        Me.TabPage1.Controls.Add(Me._chkop_7)
        Me.TabPage1.Controls.Add(Me.chkAppHide)
        Me.TabPage1.Controls.Add(Me._chkop_0)
        Me.TabPage1.Controls.Add(Me._chkop_5)
        Me.TabPage1.Controls.Add(Me._chkop_6)
        Me.TabPage1.Controls.Add(Me._chkop_4)
        Me.TabPage1.Controls.Add(Me._chkop_3)
        Me.TabPage1.Controls.Add(Me._chkop_2)
        Me.TabPage1.Controls.Add(Me._chkop_1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(545, 138)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Tag = "423"
        Me.TabPage1.Text = "動作設定"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(297, 114)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(77, 12)
        Me.Label4.TabIndex = 50
        Me.Label4.Tag = "6067"
        Me.Label4.Text = "重復動作周期:"
        '
        'txtInterval
        '
        Me.txtInterval.Enabled = False
        Me.txtInterval.Location = New System.Drawing.Point(382, 110)
        Me.txtInterval.Maximum = New Decimal(New Integer() {32767, 0, 0, 0})
        Me.txtInterval.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(54, 21)
        Me.txtInterval.TabIndex = 49
        Me.txtInterval.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(510, 114)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 12)
        Me.Label2.TabIndex = 48
        Me.Label2.Tag = "6678"
        '
        'cboInterval
        '
        Me.cboInterval.DisplayMember = ""
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.Enabled = False
        Me.cboInterval.FormattingEnabled = True
        Me.cboInterval.ItemData = Nothing
        Me.cboInterval.Location = New System.Drawing.Point(442, 111)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(62, 20)
        Me.cboInterval.TabIndex = 47
        Me.cboInterval.ValueMember = ""
        '
        '_chkop_8
        '
        Me._chkop_8.BackColor = System.Drawing.Color.Transparent
        Me._chkop_8.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_8.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_8.Location = New System.Drawing.Point(280, 92)
        Me._chkop_8.Name = "_chkop_8"
        Me._chkop_8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_8.Size = New System.Drawing.Size(243, 19)
        Me._chkop_8.TabIndex = 45
        Me._chkop_8.Tag = "1001"
        Me._chkop_8.Text = "重復動作"
        Me._chkop_8.UseVisualStyleBackColor = True
        '
        'chkAppMenu
        '
        Me.chkAppMenu.BackColor = System.Drawing.Color.Transparent
        Me.chkAppMenu.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppMenu.Enabled = False
        Me.chkAppMenu.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppMenu.Location = New System.Drawing.Point(26, 72)
        Me.chkAppMenu.Name = "chkAppMenu"
        Me.chkAppMenu.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppMenu.Size = New System.Drawing.Size(197, 18)
        Me.chkAppMenu.TabIndex = 38
        Me.chkAppMenu.Tag = "1014"
        Me.chkAppMenu.Text = "程序菜單中顯示"
        Me.chkAppMenu.UseVisualStyleBackColor = True
        '
        '_chkop_7
        '
        Me._chkop_7.BackColor = System.Drawing.Color.Transparent
        Me._chkop_7.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_7.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_7.Location = New System.Drawing.Point(280, 72)
        Me._chkop_7.Name = "_chkop_7"
        Me._chkop_7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_7.Size = New System.Drawing.Size(243, 19)
        Me._chkop_7.TabIndex = 44
        Me._chkop_7.Tag = "2126"
        Me._chkop_7.Text = "建立通知"
        Me._chkop_7.UseVisualStyleBackColor = True
        '
        'chkAppHide
        '
        Me.chkAppHide.BackColor = System.Drawing.Color.Transparent
        Me.chkAppHide.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkAppHide.Enabled = False
        Me.chkAppHide.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAppHide.Location = New System.Drawing.Point(26, 52)
        Me.chkAppHide.Name = "chkAppHide"
        Me.chkAppHide.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkAppHide.Size = New System.Drawing.Size(221, 18)
        Me.chkAppHide.TabIndex = 37
        Me.chkAppHide.Tag = "1016"
        Me.chkAppHide.Text = "程序操作中隱藏選項"
        Me.chkAppHide.UseVisualStyleBackColor = True
        '
        '_chkop_0
        '
        Me._chkop_0.BackColor = System.Drawing.Color.Transparent
        Me._chkop_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_0.Location = New System.Drawing.Point(8, 32)
        Me._chkop_0.Name = "_chkop_0"
        Me._chkop_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_0.Size = New System.Drawing.Size(243, 18)
        Me._chkop_0.TabIndex = 36
        Me._chkop_0.Tag = "1002"
        Me._chkop_0.Text = "啟用同一行資料連動更新"
        Me._chkop_0.UseVisualStyleBackColor = True
        '
        '_chkop_5
        '
        Me._chkop_5.BackColor = System.Drawing.Color.Transparent
        Me._chkop_5.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_5.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_5.Location = New System.Drawing.Point(280, 52)
        Me._chkop_5.Name = "_chkop_5"
        Me._chkop_5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_5.Size = New System.Drawing.Size(241, 19)
        Me._chkop_5.TabIndex = 43
        Me._chkop_5.Tag = "1006"
        Me._chkop_5.Text = "檔案匯入"
        Me._chkop_5.UseVisualStyleBackColor = True
        '
        '_chkop_6
        '
        Me._chkop_6.BackColor = System.Drawing.Color.Transparent
        Me._chkop_6.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_6.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_6.Location = New System.Drawing.Point(280, 32)
        Me._chkop_6.Name = "_chkop_6"
        Me._chkop_6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_6.Size = New System.Drawing.Size(249, 19)
        Me._chkop_6.TabIndex = 42
        Me._chkop_6.Tag = "1006"
        Me._chkop_6.Text = "管線動作"
        Me._chkop_6.UseVisualStyleBackColor = True
        '
        '_chkop_4
        '
        Me._chkop_4.BackColor = System.Drawing.Color.Transparent
        Me._chkop_4.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_4.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_4.Location = New System.Drawing.Point(280, 12)
        Me._chkop_4.Name = "_chkop_4"
        Me._chkop_4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_4.Size = New System.Drawing.Size(251, 19)
        Me._chkop_4.TabIndex = 41
        Me._chkop_4.Tag = "1005"
        Me._chkop_4.Text = "引用函數"
        Me._chkop_4.UseVisualStyleBackColor = True
        '
        '_chkop_3
        '
        Me._chkop_3.BackColor = System.Drawing.Color.Transparent
        Me._chkop_3.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_3.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_3.Location = New System.Drawing.Point(8, 112)
        Me._chkop_3.Name = "_chkop_3"
        Me._chkop_3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_3.Size = New System.Drawing.Size(251, 19)
        Me._chkop_3.TabIndex = 40
        Me._chkop_3.Tag = "1004"
        Me._chkop_3.Text = "前台契約"
        Me._chkop_3.UseVisualStyleBackColor = True
        '
        '_chkop_2
        '
        Me._chkop_2.BackColor = System.Drawing.Color.Transparent
        Me._chkop_2.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_2.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_2.Location = New System.Drawing.Point(8, 92)
        Me._chkop_2.Name = "_chkop_2"
        Me._chkop_2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_2.Size = New System.Drawing.Size(241, 18)
        Me._chkop_2.TabIndex = 39
        Me._chkop_2.Tag = "1003"
        Me._chkop_2.Text = "後台動作"
        Me._chkop_2.UseVisualStyleBackColor = True
        '
        '_chkop_1
        '
        Me._chkop_1.BackColor = System.Drawing.Color.Transparent
        Me._chkop_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._chkop_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._chkop_1.Location = New System.Drawing.Point(8, 12)
        Me._chkop_1.Name = "_chkop_1"
        Me._chkop_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._chkop_1.Size = New System.Drawing.Size(231, 18)
        Me._chkop_1.TabIndex = 35
        Me._chkop_1.Tag = "1000"
        Me._chkop_1.Text = "屏幕調用"
        Me._chkop_1.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.BackColor = System.Drawing.Color.Transparent
        Me.TabPage4.Controls.Add(Me.grd)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(545, 138)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Tag = "425"
        Me.TabPage4.Text = "流程任務設定"
        Me.TabPage4.UseVisualStyleBackColor = True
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
        DataGridViewCellStyle2.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(1, 4)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("新細明體", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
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
        Me.grd.Size = New System.Drawing.Size(542, 119)
        Me.grd.TabIndex = 25
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Transparent
        Me.TabPage2.Controls.Add(Me._optTop_0)
        Me.TabPage2.Controls.Add(Me._optTop_1)
        Me.TabPage2.Controls.Add(Me.chkDistinct)
        Me.TabPage2.Controls.Add(Me.txtTop)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(545, 138)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Tag = "5864"
        Me.TabPage2.Text = "選項設定"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        '_optTop_0
        '
        Me._optTop_0.BackColor = System.Drawing.Color.Transparent
        Me._optTop_0.Checked = True
        Me._optTop_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optTop_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optTop_0.Location = New System.Drawing.Point(8, 14)
        Me._optTop_0.Name = "_optTop_0"
        Me._optTop_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optTop_0.Size = New System.Drawing.Size(471, 21)
        Me._optTop_0.TabIndex = 37
        Me._optTop_0.TabStop = True
        Me._optTop_0.Tag = "5847"
        Me._optTop_0.Text = "全部獲取記錄數"
        Me._optTop_0.UseVisualStyleBackColor = False
        '
        '_optTop_1
        '
        Me._optTop_1.BackColor = System.Drawing.Color.Transparent
        Me._optTop_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optTop_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optTop_1.Location = New System.Drawing.Point(8, 45)
        Me._optTop_1.Name = "_optTop_1"
        Me._optTop_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optTop_1.Size = New System.Drawing.Size(85, 19)
        Me._optTop_1.TabIndex = 36
        Me._optTop_1.TabStop = True
        Me._optTop_1.Tag = "5901"
        Me._optTop_1.Text = "獲取前N筆"
        Me._optTop_1.UseVisualStyleBackColor = False
        '
        'chkDistinct
        '
        Me.chkDistinct.BackColor = System.Drawing.Color.Transparent
        Me.chkDistinct.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDistinct.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDistinct.Location = New System.Drawing.Point(8, 79)
        Me.chkDistinct.Name = "chkDistinct"
        Me.chkDistinct.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDistinct.Size = New System.Drawing.Size(321, 21)
        Me.chkDistinct.TabIndex = 35
        Me.chkDistinct.Tag = "5944"
        Me.chkDistinct.Text = "返回不重復記錄集"
        Me.chkDistinct.UseVisualStyleBackColor = False
        '
        'txtTop
        '
        Me.txtTop.Location = New System.Drawing.Point(99, 42)
        Me.txtTop.MaxLength = 9
        Me.txtTop.Name = "txtTop"
        Me.txtTop.Size = New System.Drawing.Size(85, 21)
        Me.txtTop.TabIndex = 34
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(190, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(125, 12)
        Me.Label3.TabIndex = 38
        Me.Label3.Tag = "5553"
        Me.Label3.Text = "記錄 (0為不限制條數)"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.Color.Transparent
        Me.TabPage3.Controls.Add(Me.chkNotAddRcIdRel)
        Me.TabPage3.Controls.Add(Me.ChkDistinctFromSelf)
        Me.TabPage3.Controls.Add(Me.chkUseIsNull)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(545, 138)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Tag = "188"
        Me.TabPage3.Text = "進階"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'chkNotAddRcIdRel
        '
        Me.chkNotAddRcIdRel.AutoSize = True
        Me.chkNotAddRcIdRel.Location = New System.Drawing.Point(8, 60)
        Me.chkNotAddRcIdRel.Name = "chkNotAddRcIdRel"
        Me.chkNotAddRcIdRel.Size = New System.Drawing.Size(204, 16)
        Me.chkNotAddRcIdRel.TabIndex = 39
        Me.chkNotAddRcIdRel.Tag = "5555"
        Me.chkNotAddRcIdRel.Text = "勾選則不取記錄標識字段名稱"
        Me.chkNotAddRcIdRel.UseVisualStyleBackColor = True
        '
        'ChkDistinctFromSelf
        '
        Me.ChkDistinctFromSelf.AutoSize = True
        Me.ChkDistinctFromSelf.Checked = True
        Me.ChkDistinctFromSelf.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ChkDistinctFromSelf.Location = New System.Drawing.Point(8, 38)
        Me.ChkDistinctFromSelf.Name = "ChkDistinctFromSelf"
        Me.ChkDistinctFromSelf.Size = New System.Drawing.Size(228, 16)
        Me.ChkDistinctFromSelf.TabIndex = 38
        Me.ChkDistinctFromSelf.Tag = "5862"
        Me.ChkDistinctFromSelf.Text = "去重操作時把自關聯記錄認定為重复"
        Me.ChkDistinctFromSelf.UseVisualStyleBackColor = True
        '
        'chkUseIsNull
        '
        Me.chkUseIsNull.BackColor = System.Drawing.Color.Transparent
        Me.chkUseIsNull.Checked = True
        Me.chkUseIsNull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUseIsNull.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkUseIsNull.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkUseIsNull.Location = New System.Drawing.Point(8, 16)
        Me.chkUseIsNull.Name = "chkUseIsNull"
        Me.chkUseIsNull.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkUseIsNull.Size = New System.Drawing.Size(321, 16)
        Me.chkUseIsNull.TabIndex = 37
        Me.chkUseIsNull.Tag = "5950"
        Me.chkUseIsNull.Text = "為空值字段構建IsNull函數NVL函數或| |連接符"
        Me.chkUseIsNull.UseVisualStyleBackColor = False
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(409, 245)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Tag = "1"
        Me.btnOK.Text = "確定(&Y)"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(490, 245)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 13
        Me.btnCancel.Tag = "2"
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblTip
        '
        Me.lblTip.AutoSize = True
        Me.lblTip.Location = New System.Drawing.Point(14, 9)
        Me.lblTip.Name = "lblTip"
        Me.lblTip.Size = New System.Drawing.Size(155, 12)
        Me.lblTip.TabIndex = 14
        Me.lblTip.Tag = "9122"
        Me.lblTip.Text = "請設置規則的屬性,確定保存"
        '
        'frmDgn_RuleUpdBatch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(574, 277)
        Me.Controls.Add(Me.lblTip)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tabs)
        Me.Controls.Add(Me.chkAdvanced)
        Me.Controls.Add(Me.chkSelectOptions)
        Me.Controls.Add(Me.chkWorkFlowTask)
        Me.Controls.Add(Me.chkTriggers)
        Me.Name = "frmDgn_RuleUpdBatch"
        Me.Tag = "9123"
        Me.Text = "規則更新"
        Me.tabs.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        CType(Me.txtInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkTriggers As System.Windows.Forms.CheckBox
    Friend WithEvents chkWorkFlowTask As System.Windows.Forms.CheckBox
    Friend WithEvents chkSelectOptions As System.Windows.Forms.CheckBox
    Friend WithEvents chkAdvanced As System.Windows.Forms.CheckBox
    Private WithEvents tabs As System.Windows.Forms.TabControl
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents Label4 As System.Windows.Forms.Label
    Private WithEvents txtInterval As System.Windows.Forms.NumericUpDown
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents cboInterval As Ocx11.MyCbo
    Private WithEvents _chkop_8 As System.Windows.Forms.CheckBox
    Private WithEvents chkAppMenu As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_7 As System.Windows.Forms.CheckBox
    Private WithEvents chkAppHide As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_0 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_5 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_6 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_4 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_3 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_2 As System.Windows.Forms.CheckBox
    Private WithEvents _chkop_1 As System.Windows.Forms.CheckBox
    Private WithEvents TabPage4 As System.Windows.Forms.TabPage
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents _optTop_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optTop_1 As System.Windows.Forms.RadioButton
    Private WithEvents chkDistinct As System.Windows.Forms.CheckBox
    Private WithEvents txtTop As System.Windows.Forms.TextBox
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents ChkDistinctFromSelf As System.Windows.Forms.CheckBox
    Private WithEvents chkUseIsNull As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblTip As System.Windows.Forms.Label
    Friend WithEvents chkNotAddRcIdRel As System.Windows.Forms.CheckBox
End Class
