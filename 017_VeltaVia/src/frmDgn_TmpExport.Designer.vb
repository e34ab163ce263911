<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TmpExport

    Private components As System.ComponentModel.IContainer

    Private WithEvents txtDir As System.Windows.Forms.TextBox
    Private WithEvents grdDepend As Ocx11.MyGrid
    Private WithEvents P0 As System.Windows.Forms.TabPage
    Private WithEvents grdResult As Ocx11.MyGrid
    Private WithEvents P1 As System.Windows.Forms.TabPage
    Private WithEvents SSTab1 As System.Windows.Forms.TabControl
    Private WithEvents cmdMore As System.Windows.Forms.Button
    Private WithEvents cndCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents cmdBrowse As System.Windows.Forms.Button
    Private WithEvents chkDepend As System.Windows.Forms.CheckBox
    Private WithEvents chkData As System.Windows.Forms.CheckBox
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cboTmp As Ocx11.MyCbo
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents optDepend As System.Windows.Forms.RadioButton
    Private WithEvents _optDepend_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optDepend_1 As System.Windows.Forms.RadioButton
    Friend WithEvents txtTmps As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.txtDir = New System.Windows.Forms.TextBox()
        Me.SSTab1 = New System.Windows.Forms.TabControl()
        Me.P0 = New System.Windows.Forms.TabPage()
        Me.grdDepend = New Ocx11.MyGrid()
        Me.P1 = New System.Windows.Forms.TabPage()
        Me.grdResult = New Ocx11.MyGrid()
        Me.cmdMore = New System.Windows.Forms.Button()
        Me.cndCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me._optDepend_0 = New System.Windows.Forms.RadioButton()
        Me._optDepend_1 = New System.Windows.Forms.RadioButton()
        Me.chkDepend = New System.Windows.Forms.CheckBox()
        Me.chkData = New System.Windows.Forms.CheckBox()
        Me.cboTmp = New Ocx11.MyCbo()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.optDepend = New System.Windows.Forms.RadioButton()
        Me.txtTmps = New System.Windows.Forms.TextBox()
        Me.SSTab1.SuspendLayout()
        Me.P0.SuspendLayout()
        CType(Me.grdDepend, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.P1.SuspendLayout()
        CType(Me.grdResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtDir
        '
        Me.txtDir.Enabled = False
        Me.txtDir.Location = New System.Drawing.Point(124, 44)
        Me.txtDir.Name = "txtDir"
        Me.txtDir.Size = New System.Drawing.Size(305, 21)
        Me.txtDir.TabIndex = 2
        '
        'SSTab1
        '
        Me.SSTab1.Controls.Add(Me.P0)
        Me.SSTab1.Controls.Add(Me.P1)
        Me.SSTab1.ItemSize = New System.Drawing.Size(42, 18)
        Me.SSTab1.Location = New System.Drawing.Point(8, 248)
        Me.SSTab1.Name = "SSTab1"
        Me.SSTab1.SelectedIndex = 0
        Me.SSTab1.Size = New System.Drawing.Size(457, 221)
        Me.SSTab1.TabIndex = 8
        Me.SSTab1.Tag = ""
        '
        'P0
        '
        Me.P0.Controls.Add(Me.grdDepend)
        Me.P0.Location = New System.Drawing.Point(4, 22)
        Me.P0.Name = "P0"
        Me.P0.Size = New System.Drawing.Size(449, 195)
        Me.P0.TabIndex = 0
        Me.P0.Tag = ""
        Me.P0.Text = ""
        Me.P0.UseVisualStyleBackColor = True
        '
        'grdDepend
        '
        Me.grdDepend.AllowUserToAddRows = False
        Me.grdDepend.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(224, 224, 224)
        Me.grdDepend.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdDepend.AutoSort = True
        Me.grdDepend.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdDepend.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdDepend.ChkMultiSelect = True
        Me.grdDepend.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDepend.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdDepend.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdDepend.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdDepend.ImageValue = Nothing
        Me.grdDepend.Location = New System.Drawing.Point(8, 8)
        Me.grdDepend.MultiSelectChecked = False
        Me.grdDepend.Name = "grdDepend"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDepend.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdDepend.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdDepend.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdDepend.RowTemplate.Height = 23
        Me.grdDepend.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdDepend.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDepend.Size = New System.Drawing.Size(434, 180)
        Me.grdDepend.TabIndex = 9
        Me.grdDepend.Value = Nothing
        Me.grdDepend.ValueIsIcon = False
        '
        'P1
        '
        Me.P1.Controls.Add(Me.grdResult)
        Me.P1.Location = New System.Drawing.Point(4, 22)
        Me.P1.Name = "P1"
        Me.P1.Size = New System.Drawing.Size(449, 195)
        Me.P1.TabIndex = 1
        Me.P1.Tag = ""
        Me.P1.Text = ""
        Me.P1.UseVisualStyleBackColor = True
        '
        'grdResult
        '
        Me.grdResult.AllowUserToAddRows = False
        Me.grdResult.AllowUserToDeleteRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(224, 224, 224)
        Me.grdResult.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdResult.AutoSort = True
        Me.grdResult.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdResult.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdResult.ChkMultiSelect = False
        Me.grdResult.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle6.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdResult.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.grdResult.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdResult.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdResult.ImageValue = Nothing
        Me.grdResult.Location = New System.Drawing.Point(8, 8)
        Me.grdResult.MultiSelectChecked = False
        Me.grdResult.Name = "grdResult"
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdResult.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdResult.RowHeadersWidth = 30
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Window
        Me.grdResult.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.grdResult.RowTemplate.Height = 23
        Me.grdResult.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdResult.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdResult.Size = New System.Drawing.Size(434, 180)
        Me.grdResult.TabIndex = 10
        Me.grdResult.Value = Nothing
        Me.grdResult.ValueIsIcon = False
        '
        'cmdMore
        '
        Me.cmdMore.BackColor = System.Drawing.SystemColors.Control
        Me.cmdMore.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdMore.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdMore.Location = New System.Drawing.Point(8, 212)
        Me.cmdMore.Name = "cmdMore"
        Me.cmdMore.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdMore.Size = New System.Drawing.Size(77, 25)
        Me.cmdMore.TabIndex = 7
        Me.cmdMore.Tag = ""
        Me.cmdMore.Text = ""
        Me.cmdMore.UseVisualStyleBackColor = True
        '
        'cndCancel
        '
        Me.cndCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cndCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cndCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cndCancel.Location = New System.Drawing.Point(388, 212)
        Me.cndCancel.Name = "cndCancel"
        Me.cndCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cndCancel.Size = New System.Drawing.Size(77, 25)
        Me.cndCancel.TabIndex = 6
        Me.cndCancel.Tag = ""
        Me.cndCancel.Text = ""
        Me.cndCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(304, 212)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(77, 25)
        Me.cmdOk.TabIndex = 5
        Me.cmdOk.Tag = ""
        Me.cmdOk.Text = ""
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdBrowse
        '
        Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdBrowse.Location = New System.Drawing.Point(432, 44)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdBrowse.Size = New System.Drawing.Size(29, 21)
        Me.cmdBrowse.TabIndex = 4
        Me.cmdBrowse.Tag = ""
        Me.cmdBrowse.Text = ""
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me._optDepend_0)
        Me.Frame1.Controls.Add(Me._optDepend_1)
        Me.Frame1.Controls.Add(Me.chkDepend)
        Me.Frame1.Controls.Add(Me.chkData)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 80)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(457, 125)
        Me.Frame1.TabIndex = 3
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = ""
        Me.Frame1.Text = ""
        '
        '_optDepend_0
        '
        Me._optDepend_0.BackColor = System.Drawing.Color.Transparent
        Me._optDepend_0.Checked = True
        Me._optDepend_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optDepend_0.Enabled = False
        Me._optDepend_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optDepend_0.Location = New System.Drawing.Point(48, 68)
        Me._optDepend_0.Name = "_optDepend_0"
        Me._optDepend_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optDepend_0.Size = New System.Drawing.Size(162, 21)
        Me._optDepend_0.TabIndex = 18
        Me._optDepend_0.TabStop = True
        Me._optDepend_0.Tag = ""
        Me._optDepend_0.Text = ""
        Me._optDepend_0.UseVisualStyleBackColor = False
        '
        '_optDepend_1
        '
        Me._optDepend_1.BackColor = System.Drawing.Color.Transparent
        Me._optDepend_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optDepend_1.Enabled = False
        Me._optDepend_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optDepend_1.Location = New System.Drawing.Point(48, 92)
        Me._optDepend_1.Name = "_optDepend_1"
        Me._optDepend_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optDepend_1.Size = New System.Drawing.Size(162, 21)
        Me._optDepend_1.TabIndex = 17
        Me._optDepend_1.TabStop = True
        Me._optDepend_1.Tag = ""
        Me._optDepend_1.Text = ""
        Me._optDepend_1.UseVisualStyleBackColor = False
        '
        'chkDepend
        '
        Me.chkDepend.BackColor = System.Drawing.Color.Transparent
        Me.chkDepend.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkDepend.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkDepend.Location = New System.Drawing.Point(28, 42)
        Me.chkDepend.Name = "chkDepend"
        Me.chkDepend.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkDepend.Size = New System.Drawing.Size(197, 19)
        Me.chkDepend.TabIndex = 13
        Me.chkDepend.Tag = ""
        Me.chkDepend.Text = ""
        Me.chkDepend.UseVisualStyleBackColor = False
        '
        'chkData
        '
        Me.chkData.BackColor = System.Drawing.Color.Transparent
        Me.chkData.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkData.Location = New System.Drawing.Point(28, 20)
        Me.chkData.Name = "chkData"
        Me.chkData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkData.Size = New System.Drawing.Size(197, 19)
        Me.chkData.TabIndex = 12
        Me.chkData.Tag = ""
        Me.chkData.Text = ""
        Me.chkData.UseVisualStyleBackColor = False
        '
        'cboTmp
        '
        Me.cboTmp.DisplayMember = ""
        Me.cboTmp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTmp.ItemData = Nothing
        Me.cboTmp.Location = New System.Drawing.Point(124, 12)
        Me.cboTmp.Name = "cboTmp"
        Me.cboTmp.Size = New System.Drawing.Size(337, 20)
        Me.cboTmp.TabIndex = 11
        Me.cboTmp.ValueMember = ""
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(109, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Tag = ""
        Me.Label2.Text = ""
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(12, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(73, 17)
        Me.Label1.TabIndex = 0
        Me.Label1.Tag = ""
        Me.Label1.Text = ""
        '
        'optDepend
        '
        Me.optDepend.Location = New System.Drawing.Point(0, 0)
        Me.optDepend.Name = "optDepend"
        Me.optDepend.Size = New System.Drawing.Size(104, 24)
        Me.optDepend.TabIndex = 0
        '
        'txtTmps
        '
        Me.txtTmps.Location = New System.Drawing.Point(124, 11)
        Me.txtTmps.Name = "txtTmps"
        Me.txtTmps.ReadOnly = True
        Me.txtTmps.Size = New System.Drawing.Size(337, 21)
        Me.txtTmps.TabIndex = 12
        Me.txtTmps.Visible = False
        '
        'frmDgn_TmpExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(474, 476)
        Me.Controls.Add(Me.txtDir)
        Me.Controls.Add(Me.SSTab1)
        Me.Controls.Add(Me.cmdMore)
        Me.Controls.Add(Me.cndCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cboTmp)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtTmps)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_TmpExport"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = ""
        Me.Text = ""
        Me.SSTab1.ResumeLayout(False)
        Me.P0.ResumeLayout(False)
        CType(Me.grdDepend, System.ComponentModel.ISupportInitialize).EndInit()
        Me.P1.ResumeLayout(False)
        CType(Me.grdResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
