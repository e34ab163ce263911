<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmDgn_Rule_SelTmp
#Region "Windows 窗体设计器生成的代码 "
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
    Private WithEvents txtRtNameDest As System.Windows.Forms.TextBox
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents tv As Ocx11.MyTree
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents ImageLst As System.Windows.Forms.ImageList
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents Label1 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_Rule_SelTmp))
		Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
		Me.txtRtNameDest = New System.Windows.Forms.TextBox()
		Me.cmdCancel = New System.Windows.Forms.Button()
		Me.cmdOk = New System.Windows.Forms.Button()
		Me.Frame1 = New System.Windows.Forms.GroupBox()
		Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
		Me.tv = New Ocx11.MyTree()
		Me.ImageLst = New System.Windows.Forms.ImageList(Me.components)
		Me.Label2 = New System.Windows.Forms.Label()
		Me.TmpSearchBox = New Ocx11.SearchBoxControl()
		Me.grd = New Ocx11.MyGrid()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.Frame1.SuspendLayout()
		Me.SplitContainer1.Panel1.SuspendLayout()
		Me.SplitContainer1.Panel2.SuspendLayout()
		Me.SplitContainer1.SuspendLayout()
		CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'txtRtNameDest
		'
		Me.txtRtNameDest.Location = New System.Drawing.Point(86, 4)
		Me.txtRtNameDest.MaxLength = 100
		Me.txtRtNameDest.Name = "txtRtNameDest"
		Me.txtRtNameDest.ReadOnly = True
		Me.txtRtNameDest.Size = New System.Drawing.Size(313, 21)
		Me.txtRtNameDest.TabIndex = 3
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
		Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdCancel.Location = New System.Drawing.Point(589, 492)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdCancel.Size = New System.Drawing.Size(81, 23)
		Me.cmdCancel.TabIndex = 8
		Me.cmdCancel.Tag = "SDC_S0001"
		Me.cmdCancel.Text = "退出(&X)"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdOk
		'
		Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
		Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdOk.Enabled = False
		Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdOk.Location = New System.Drawing.Point(502, 492)
		Me.cmdOk.Name = "cmdOk"
		Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdOk.Size = New System.Drawing.Size(81, 23)
		Me.cmdOk.TabIndex = 7
		Me.cmdOk.Tag = "SDC_S0002"
		Me.cmdOk.Text = "确定(&S)"
		Me.cmdOk.UseVisualStyleBackColor = True
		'
		'Frame1
		'
		Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Frame1.BackColor = System.Drawing.SystemColors.Control
		Me.Frame1.Controls.Add(Me.SplitContainer1)
		Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Frame1.Location = New System.Drawing.Point(6, 33)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(671, 453)
		Me.Frame1.TabIndex = 0
		Me.Frame1.TabStop = False
		Me.Frame1.Tag = "SDC_L000100000"
		Me.Frame1.Text = "选择模板数据"
		'
		'SplitContainer1
		'
		Me.SplitContainer1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
		Me.SplitContainer1.Location = New System.Drawing.Point(6, 20)
		Me.SplitContainer1.Name = "SplitContainer1"
		'
		'SplitContainer1.Panel1
		'
		Me.SplitContainer1.Panel1.Controls.Add(Me.tv)
		Me.SplitContainer1.Panel1.Controls.Add(Me.Label2)
		'
		'SplitContainer1.Panel2
		'
		Me.SplitContainer1.Panel2.Controls.Add(Me.TmpSearchBox)
		Me.SplitContainer1.Panel2.Controls.Add(Me.grd)
		Me.SplitContainer1.Size = New System.Drawing.Size(658, 423)
		Me.SplitContainer1.SplitterDistance = 274
		Me.SplitContainer1.TabIndex = 9
		'
		'tv
		'
		Me.tv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tv.HideSelection = False
		Me.tv.ImageIndex = 0
		Me.tv.ImageList = Me.ImageLst
		Me.tv.ItemHeight = 16
		Me.tv.LeafOnly = False
		Me.tv.Location = New System.Drawing.Point(3, 36)
		Me.tv.MultiSelect = False
		Me.tv.Name = "tv"
		Me.tv.SelectedImageIndex = 0
		Me.tv.Size = New System.Drawing.Size(268, 383)
		Me.tv.TabIndex = 6
		'
		'ImageLst
		'
		Me.ImageLst.ImageStream = CType(resources.GetObject("ImageLst.ImageStream"), System.Windows.Forms.ImageListStreamer)
		Me.ImageLst.TransparentColor = System.Drawing.Color.Transparent
		Me.ImageLst.Images.SetKeyName(0, "")
		Me.ImageLst.Images.SetKeyName(1, "")
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.BackColor = System.Drawing.Color.Transparent
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(6, 10)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(89, 12)
		Me.Label2.TabIndex = 2
		Me.Label2.Tag = "SDC_L000100106"
		Me.Label2.Text = "模板分类树型目录:"
		'
		'TmpSearchBox
		'
		Me.TmpSearchBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.TmpSearchBox.BackColor = System.Drawing.SystemColors.Control
		Me.TmpSearchBox.Cursor = System.Windows.Forms.Cursors.Default
		Me.TmpSearchBox.Grid = Nothing
		Me.TmpSearchBox.ImeMode = System.Windows.Forms.ImeMode.[On]
		Me.TmpSearchBox.Location = New System.Drawing.Point(31, 10)
		Me.TmpSearchBox.Margin = New System.Windows.Forms.Padding(0)
		Me.TmpSearchBox.Name = "TmpSearchBox"
		Me.TmpSearchBox.Size = New System.Drawing.Size(344, 21)
		Me.TmpSearchBox.TabIndex = 6
		'
		'grd
		'
		Me.grd.AllowUserToAddRows = False
		Me.grd.AllowUserToDeleteRows = False
		DataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
		Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle7
		Me.grd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.grd.AutoSort = True
		Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
		Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
		Me.grd.ChkMultiSelect = False
		Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
		DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
		DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
		DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle8
		Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
		Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
		Me.grd.ImageValue = Nothing
		Me.grd.Location = New System.Drawing.Point(3, 36)
		Me.grd.MultiSelectChecked = False
		Me.grd.Name = "grd"
		DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
		DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
		DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
		DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
		DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
		Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
		Me.grd.RowHeadersWidth = 30
		DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
		Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle10
		Me.grd.RowTemplate.Height = 23
		Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
		Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
		Me.grd.Size = New System.Drawing.Size(372, 384)
		Me.grd.TabIndex = 5
		Me.grd.Value = Nothing
		Me.grd.ValueIsIcon = False
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.BackColor = System.Drawing.Color.Transparent
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(14, 9)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(107, 12)
		Me.Label1.TabIndex = 4
		Me.Label1.Tag = "SDC_L000100166"
		Me.Label1.Text = "目标模板文件名称:"
		'
		'frmDgn_Rule_SelTmp
		'
		Me.AcceptButton = Me.cmdOk
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(689, 522)
		Me.Controls.Add(Me.txtRtNameDest)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.cmdOk)
		Me.Controls.Add(Me.Label1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
		Me.KeyPreview = False
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = True
		Me.MinimizeBox = True
		Me.Name = "frmDgn_Rule_SelTmp"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = "选择数据-模板文件"
		Me.Frame1.ResumeLayout(False)
		Me.SplitContainer1.Panel1.ResumeLayout(False)
		Me.SplitContainer1.Panel1.PerformLayout()
		Me.SplitContainer1.Panel2.ResumeLayout(False)
		Me.SplitContainer1.ResumeLayout(False)
		CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TmpSearchBox As Ocx11.SearchBoxControl
#End Region
End Class
