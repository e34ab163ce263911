<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPub_SelectRole
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPub_SelectRole))
        Me.grdLeft = New Ocx11.MyGrid
        Me.grdRight = New Ocx11.MyGrid
        Me.btnAddOne = New System.Windows.Forms.Button
        Me.btnRemoveOne = New System.Windows.Forms.Button
        Me.btnAddAll = New System.Windows.Forms.Button
        Me.btnRemoveAll = New System.Windows.Forms.Button
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.tv = New Ocx11.MyTree
        Me.TreeImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.spt = New System.Windows.Forms.SplitContainer
        Me.uo_SearchBox = New Ocx11.SearchBoxControl
        CType(Me.grdLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdRight, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spt.Panel1.SuspendLayout()
        Me.spt.Panel2.SuspendLayout()
        Me.spt.SuspendLayout()
        Me.SuspendLayout()
        '
        'grdLeft
        '
        Me.grdLeft.AllowUserToAddRows = False
        Me.grdLeft.AllowUserToDeleteRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdLeft.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.grdLeft.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.grdLeft.AutoSort = True
        Me.grdLeft.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdLeft.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdLeft.ChkMultiSelect = False
        Me.grdLeft.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdLeft.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdLeft.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdLeft.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdLeft.ImageValue = Nothing
        Me.grdLeft.Location = New System.Drawing.Point(3, 3)
        Me.grdLeft.MultiSelectChecked = False
        Me.grdLeft.Name = "grdLeft"
        Me.grdLeft.ReadOnly = True
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdLeft.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdLeft.RowHeadersWidth = 30
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Window
        Me.grdLeft.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdLeft.RowTemplate.Height = 23
        Me.grdLeft.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdLeft.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdLeft.Size = New System.Drawing.Size(222, 395)
        Me.grdLeft.TabIndex = 0
        Me.grdLeft.Value = Nothing
        Me.grdLeft.ValueIsIcon = False
        '
        'grdRight
        '
        Me.grdRight.AllowUserToAddRows = False
        Me.grdRight.AllowUserToDeleteRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdRight.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.grdRight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdRight.AutoSort = True
        Me.grdRight.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdRight.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdRight.ChkMultiSelect = False
        Me.grdRight.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRight.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.grdRight.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdRight.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdRight.ImageValue = Nothing
        Me.grdRight.Location = New System.Drawing.Point(525, 36)
        Me.grdRight.MultiSelectChecked = False
        Me.grdRight.Name = "grdRight"
        Me.grdRight.ReadOnly = True
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdRight.RowHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.grdRight.RowHeadersWidth = 30
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Window
        Me.grdRight.RowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdRight.RowTemplate.Height = 23
        Me.grdRight.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdRight.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRight.Size = New System.Drawing.Size(220, 398)
        Me.grdRight.TabIndex = 1
        Me.grdRight.Value = Nothing
        Me.grdRight.ValueIsIcon = False
        '
        'btnAddOne
        '
        Me.btnAddOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddOne.Location = New System.Drawing.Point(431, 122)
        Me.btnAddOne.Name = "btnAddOne"
        Me.btnAddOne.Size = New System.Drawing.Size(75, 25)
        Me.btnAddOne.TabIndex = 2
        Me.btnAddOne.Text = "添加 >"
        Me.btnAddOne.UseVisualStyleBackColor = True
        '
        'btnRemoveOne
        '
        Me.btnRemoveOne.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveOne.Location = New System.Drawing.Point(431, 152)
        Me.btnRemoveOne.Name = "btnRemoveOne"
        Me.btnRemoveOne.Size = New System.Drawing.Size(75, 25)
        Me.btnRemoveOne.TabIndex = 3
        Me.btnRemoveOne.Text = "< 删除"
        Me.btnRemoveOne.UseVisualStyleBackColor = True
        '
        'btnAddAll
        '
        Me.btnAddAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddAll.Location = New System.Drawing.Point(431, 216)
        Me.btnAddAll.Name = "btnAddAll"
        Me.btnAddAll.Size = New System.Drawing.Size(75, 25)
        Me.btnAddAll.TabIndex = 4
        Me.btnAddAll.Text = "全添加 >>"
        Me.btnAddAll.UseVisualStyleBackColor = True
        '
        'btnRemoveAll
        '
        Me.btnRemoveAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRemoveAll.Location = New System.Drawing.Point(431, 245)
        Me.btnRemoveAll.Name = "btnRemoveAll"
        Me.btnRemoveAll.Size = New System.Drawing.Size(75, 25)
        Me.btnRemoveAll.TabIndex = 5
        Me.btnRemoveAll.Text = "<< 全删除"
        Me.btnRemoveAll.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(584, 449)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 6
        Me.btnOk.Tag = "Wl7appPDTCtrl"
        Me.btnOk.Text = "确定(&O)"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(670, 449)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Tag = "Wl7appPDTCtrl"
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tv
        '
        Me.tv.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.TreeImageList
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(3, 3)
        Me.tv.MultiSelect = False
        Me.tv.Name = "tv"
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(192, 395)
        Me.tv.TabIndex = 8
        '
        'TreeImageList
        '
        Me.TreeImageList.ImageStream = CType(resources.GetObject("TreeImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.TreeImageList.TransparentColor = System.Drawing.Color.Transparent
        Me.TreeImageList.Images.SetKeyName(0, "dtSpace_15367.gif")
        '
        'spt
        '
        Me.spt.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.spt.Location = New System.Drawing.Point(4, 36)
        Me.spt.Name = "spt"
        '
        'spt.Panel1
        '
        Me.spt.Panel1.Controls.Add(Me.tv)
        '
        'spt.Panel2
        '
        Me.spt.Panel2.Controls.Add(Me.grdLeft)
        Me.spt.Size = New System.Drawing.Size(421, 398)
        Me.spt.SplitterDistance = 189
        Me.spt.TabIndex = 9
        '
        'uo_SearchBox
        '
        Me.uo_SearchBox.BackColor = System.Drawing.SystemColors.Control
        Me.uo_SearchBox.Cursor = System.Windows.Forms.Cursors.Default
        Me.uo_SearchBox.Grid = Nothing
        Me.uo_SearchBox.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.uo_SearchBox.Location = New System.Drawing.Point(4, 9)
        Me.uo_SearchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.uo_SearchBox.Name = "uo_SearchBox"
        Me.uo_SearchBox.Size = New System.Drawing.Size(195, 21)
        Me.uo_SearchBox.TabIndex = 10
        '
        'frmPub_SelectRole
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.ClientSize = New System.Drawing.Size(752, 482)
        Me.Controls.Add(Me.uo_SearchBox)
        Me.Controls.Add(Me.spt)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnRemoveAll)
        Me.Controls.Add(Me.btnAddAll)
        Me.Controls.Add(Me.btnRemoveOne)
        Me.Controls.Add(Me.btnAddOne)
        Me.Controls.Add(Me.grdRight)
        Me.Name = "frmPub_SelectRole"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "Wl7appPD"
        Me.Text = "选择角色"
        CType(Me.grdLeft, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdRight, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spt.Panel1.ResumeLayout(False)
        Me.spt.Panel2.ResumeLayout(False)
        Me.spt.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents grdLeft As Ocx11.MyGrid
    Private WithEvents grdRight As Ocx11.MyGrid
    Private WithEvents btnAddOne As System.Windows.Forms.Button
    Private WithEvents btnRemoveOne As System.Windows.Forms.Button
    Private WithEvents btnAddAll As System.Windows.Forms.Button
    Private WithEvents btnRemoveAll As System.Windows.Forms.Button
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tv As Ocx11.MyTree
    Friend WithEvents spt As System.Windows.Forms.SplitContainer
    Friend WithEvents TreeImageList As System.Windows.Forms.ImageList
    Friend WithEvents uo_SearchBox As Ocx11.SearchBoxControl
End Class
