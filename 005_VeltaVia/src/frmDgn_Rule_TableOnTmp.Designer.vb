<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_Rule_TableOnTmp
    Inherits VeltaVia.BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private WithEvents fraCond As System.Windows.Forms.GroupBox
    Private WithEvents txtDtName As System.Windows.Forms.TextBox
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents tv As Ocx11.MyTree
    Private WithEvents lblNote As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents fraTable As System.Windows.Forms.GroupBox
    Private WithEvents imlTreeIcons As System.Windows.Forms.ImageList
    Private WithEvents optType As System.Windows.Forms.RadioButton

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_Rule_TableOnTmp))
        Me.fraCond = New System.Windows.Forms.GroupBox()
        Me._optType_0 = New System.Windows.Forms.RadioButton()
        Me._optType_1 = New System.Windows.Forms.RadioButton()
        Me.txtcondition = New System.Windows.Forms.TextBox()
        Me.cmdExpr = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.fraTable = New System.Windows.Forms.GroupBox()
        Me.txtDtName = New System.Windows.Forms.TextBox()
        Me.grd = New Ocx11.MyGrid()
        Me.tv = New Ocx11.MyTree()
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lblNote = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.optType = New System.Windows.Forms.RadioButton()
        Me.uo_Search = New Ocx11.SearchBoxControl()
        Me.fraCond.SuspendLayout()
        Me.fraTable.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fraCond
        '
        Me.fraCond.BackColor = System.Drawing.SystemColors.Control
        Me.fraCond.Controls.Add(Me._optType_0)
        Me.fraCond.Controls.Add(Me._optType_1)
        Me.fraCond.Controls.Add(Me.txtcondition)
        Me.fraCond.Controls.Add(Me.cmdExpr)
        Me.fraCond.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraCond.Location = New System.Drawing.Point(8, 314)
        Me.fraCond.Name = "fraCond"
        Me.fraCond.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraCond.Size = New System.Drawing.Size(577, 145)
        Me.fraCond.TabIndex = 6
        Me.fraCond.TabStop = False
        Me.fraCond.Tag = "3180,2100,677,435"
        Me.fraCond.Text = ""
        '
        '_optType_0
        '
        Me._optType_0.BackColor = System.Drawing.Color.Transparent
        Me._optType_0.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_0.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_0.Location = New System.Drawing.Point(9, 20)
        Me._optType_0.Name = "_optType_0"
        Me._optType_0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_0.Size = New System.Drawing.Size(201, 21)
        Me._optType_0.TabIndex = 16
        Me._optType_0.TabStop = True
        Me._optType_0.Tag = "705,180,629,105"
        Me._optType_0.Text = ""
        Me._optType_0.UseVisualStyleBackColor = False
        '
        '_optType_1
        '
        Me._optType_1.BackColor = System.Drawing.Color.Transparent
        Me._optType_1.Checked = True
        Me._optType_1.Cursor = System.Windows.Forms.Cursors.Default
        Me._optType_1.ForeColor = System.Drawing.SystemColors.ControlText
        Me._optType_1.Location = New System.Drawing.Point(9, 42)
        Me._optType_1.Name = "_optType_1"
        Me._optType_1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me._optType_1.Size = New System.Drawing.Size(261, 21)
        Me._optType_1.TabIndex = 15
        Me._optType_1.TabStop = True
        Me._optType_1.Tag = "701,180,629,105"
        Me._optType_1.Text = ""
        Me._optType_1.UseVisualStyleBackColor = False
        '
        'txtcondition
        '
        Me.txtcondition.BackColor = System.Drawing.SystemColors.Window
        Me.txtcondition.Location = New System.Drawing.Point(9, 65)
        Me.txtcondition.Multiline = True
        Me.txtcondition.Name = "txtcondition"
        Me.txtcondition.ReadOnly = True
        Me.txtcondition.Size = New System.Drawing.Size(556, 74)
        Me.txtcondition.TabIndex = 7
        '
        'cmdExpr
        '
        Me.cmdExpr.BackColor = System.Drawing.SystemColors.Control
        Me.cmdExpr.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdExpr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdExpr.Location = New System.Drawing.Point(484, 40)
        Me.cmdExpr.Name = "cmdExpr"
        Me.cmdExpr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdExpr.Size = New System.Drawing.Size(81, 23)
        Me.cmdExpr.TabIndex = 8
        Me.cmdExpr.Tag = "125,180,41,45"
        Me.cmdExpr.Text = ""
        Me.cmdExpr.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.Enabled = False
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(421, 465)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 23)
        Me.cmdOk.TabIndex = 5
        Me.cmdOk.Tag = "67,490,41,15"
        Me.cmdOk.Text = ""
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(504, 465)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 23)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Tag = "412,490,41,15"
        Me.cmdCancel.Text = ""
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'fraTable
        '
        Me.fraTable.BackColor = System.Drawing.SystemColors.Control
        Me.fraTable.Controls.Add(Me.uo_Search)
        Me.fraTable.Controls.Add(Me.txtDtName)
        Me.fraTable.Controls.Add(Me.grd)
        Me.fraTable.Controls.Add(Me.tv)
        Me.fraTable.Controls.Add(Me.lblNote)
        Me.fraTable.Controls.Add(Me.Label2)
        Me.fraTable.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraTable.Location = New System.Drawing.Point(8, 8)
        Me.fraTable.Name = "fraTable"
        Me.fraTable.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraTable.Size = New System.Drawing.Size(577, 296)
        Me.fraTable.TabIndex = 0
        Me.fraTable.TabStop = False
        Me.fraTable.Tag = "6,68,741,233"
        Me.fraTable.Text = ""
        '
        'txtDtName
        '
        Me.txtDtName.BackColor = System.Drawing.SystemColors.Window
        Me.txtDtName.Location = New System.Drawing.Point(131, 17)
        Me.txtDtName.MaxLength = 100
        Me.txtDtName.Name = "txtDtName"
        Me.txtDtName.ReadOnly = True
        Me.txtDtName.Size = New System.Drawing.Size(280, 21)
        Me.txtDtName.TabIndex = 1
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle14.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle14
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle15.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle15.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle15.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle15.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle15
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(255, 72)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = "grd"
        DataGridViewCellStyle16.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle16.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle16
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle17.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle17
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(312, 213)
        Me.grd.TabIndex = 9
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'tv
        '
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.imlTreeIcons
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(8, 46)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(241, 239)
        Me.tv.TabIndex = 10
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ImageStream = CType(resources.GetObject("imlTreeIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlTreeIcons.Images.SetKeyName(0, "")
        Me.imlTreeIcons.Images.SetKeyName(1, "")
        '
        'lblNote
        '
        Me.lblNote.AutoSize = True
        Me.lblNote.BackColor = System.Drawing.Color.Transparent
        Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNote.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNote.Location = New System.Drawing.Point(411, 28)
        Me.lblNote.Name = "lblNote"
        Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNote.Size = New System.Drawing.Size(197, 12)
        Me.lblNote.TabIndex = 11
        Me.lblNote.Tag = "5604,2052"
        Me.lblNote.Text = ""
        Me.lblNote.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(12, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(113, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Tag = "17,62,656,40"
        Me.Label2.Text = ""
        '
        'optType
        '
        Me.optType.Location = New System.Drawing.Point(0, 0)
        Me.optType.Name = "optType"
        Me.optType.Size = New System.Drawing.Size(104, 24)
        Me.optType.TabIndex = 0
        '
        'uo_Search
        '
        Me.uo_Search.BackColor = System.Drawing.SystemColors.Control
        Me.uo_Search.Cursor = System.Windows.Forms.Cursors.Default
        Me.uo_Search.Grid = Nothing
        Me.uo_Search.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.uo_Search.Location = New System.Drawing.Point(256, 48)
        Me.uo_Search.Margin = New System.Windows.Forms.Padding(0)
        Me.uo_Search.Name = "uo_Search"
        Me.uo_Search.Size = New System.Drawing.Size(311, 21)
        Me.uo_Search.TabIndex = 12
        '
        'frmDgn_Rule_TableOnTmp
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(592, 500)
        Me.Controls.Add(Me.fraCond)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraTable)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = False
        Me.Location = New System.Drawing.Point(3, 22)
        Me.Name = "frmDgn_Rule_TableOnTmp"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Tag = "1605,3308,761,550"
        Me.Text = ""
        Me.fraCond.ResumeLayout(False)
        Me.fraCond.PerformLayout()
        Me.fraTable.ResumeLayout(False)
        Me.fraTable.PerformLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents txtcondition As System.Windows.Forms.TextBox
    Private WithEvents cmdExpr As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents _optType_0 As System.Windows.Forms.RadioButton
    Private WithEvents _optType_1 As System.Windows.Forms.RadioButton
    Friend WithEvents uo_Search As Ocx11.SearchBoxControl
End Class
