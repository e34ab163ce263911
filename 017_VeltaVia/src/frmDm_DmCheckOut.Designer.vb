<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_DmCheckOut
    Inherits BaseDialogForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.lblSource = New System.Windows.Forms.Label
        Me.lblTarget = New System.Windows.Forms.Label
        Me.txtSource = New System.Windows.Forms.TextBox
        Me.txtTarget = New System.Windows.Forms.TextBox
        Me.btnOk = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpDepend = New System.Windows.Forms.GroupBox
        Me.grdDepend = New Ocx11.MyGrid
        Me.DataGridViewTextBoxColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColIsCheckOut = New System.Windows.Forms.DataGridViewCheckBoxColumn
        Me.ColDocName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColFileName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColDocType = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColCurVersion = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColState = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ColUpdateTime = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.lblDesc = New System.Windows.Forms.Label
        Me.pgbCheckOut = New System.Windows.Forms.ProgressBar
        Me.btnCheckOutAndOpen = New System.Windows.Forms.Button
        Me.grpDepend.SuspendLayout()
        CType(Me.grdDepend, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSource
        '
        Me.lblSource.AutoSize = True
        Me.lblSource.Location = New System.Drawing.Point(10, 27)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(29, 12)
        Me.lblSource.TabIndex = 0
        Me.lblSource.Tag = "##Source"
        Me.lblSource.Text = "源目录"
        '
        'lblTarget
        '
        Me.lblTarget.AutoSize = True
        Me.lblTarget.Location = New System.Drawing.Point(10, 58)
        Me.lblTarget.Name = "lblTarget"
        Me.lblTarget.Size = New System.Drawing.Size(53, 12)
        Me.lblTarget.TabIndex = 1
        Me.lblTarget.Tag = "##Target"
        Me.lblTarget.Text = "目标目录"
        '
        'txtSource
        '
        Me.txtSource.Enabled = False
        Me.txtSource.Location = New System.Drawing.Point(98, 24)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.Size = New System.Drawing.Size(312, 21)
        Me.txtSource.TabIndex = 2
        '
        'txtTarget
        '
        Me.txtTarget.Enabled = False
        Me.txtTarget.Location = New System.Drawing.Point(98, 55)
        Me.txtTarget.Name = "txtTarget"
        Me.txtTarget.Size = New System.Drawing.Size(312, 21)
        Me.txtTarget.TabIndex = 3
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(444, 21)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 4
        Me.btnOk.Tag = "##O&K"
        Me.btnOk.Text = "确定(&O)"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(526, 21)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Tag = "##Cancel"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'grpDepend
        '
        Me.grpDepend.Controls.Add(Me.grdDepend)
        Me.grpDepend.Controls.Add(Me.lblDesc)
        Me.grpDepend.Location = New System.Drawing.Point(12, 93)
        Me.grpDepend.Name = "grpDepend"
        Me.grpDepend.Size = New System.Drawing.Size(606, 326)
        Me.grpDepend.TabIndex = 0
        Me.grpDepend.TabStop = False
        Me.grpDepend.Tag = "##Files to be checked-out:"
        Me.grpDepend.Text = "将检出的文件:"
        '
        'grdDepend
        '
        Me.grdDepend.AllowUserToAddRows = False
        Me.grdDepend.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdDepend.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.grdDepend.AutoSort = True
        Me.grdDepend.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdDepend.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdDepend.ChkMultiSelect = True
        Me.grdDepend.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDepend.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.grdDepend.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdDepend.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn7, Me.DataGridViewTextBoxColumn6, Me.DataGridViewTextBoxColumn5, Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn3, Me.DataGridViewTextBoxColumn2, Me.DataGridViewTextBoxColumn1, Me.ColIsCheckOut, Me.ColDocName, Me.ColFileName, Me.ColDocType, Me.ColCurVersion, Me.ColState, Me.ColUpdateTime})
        Me.grdDepend.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdDepend.ImageValue = Nothing
        Me.grdDepend.Location = New System.Drawing.Point(14, 52)
        Me.grdDepend.MultiSelectChecked = True
        Me.grdDepend.Name = "grdDepend"
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdDepend.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.grdDepend.RowHeadersVisible = False
        Me.grdDepend.RowHeadersWidth = 30
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        Me.grdDepend.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.grdDepend.RowTemplate.Height = 23
        Me.grdDepend.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdDepend.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdDepend.Size = New System.Drawing.Size(575, 260)
        Me.grdDepend.TabIndex = 2
        Me.grdDepend.Value = Nothing
        Me.grdDepend.ValueIsIcon = False
        '
        'DataGridViewTextBoxColumn7
        '
        Me.DataGridViewTextBoxColumn7.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn7.HeaderText = ""
        Me.DataGridViewTextBoxColumn7.Name = "DataGridViewTextBoxColumn7"
        Me.DataGridViewTextBoxColumn7.ReadOnly = True
        Me.DataGridViewTextBoxColumn7.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn7.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn6.HeaderText = ""
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.ReadOnly = True
        Me.DataGridViewTextBoxColumn6.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn6.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn5.HeaderText = ""
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        Me.DataGridViewTextBoxColumn5.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        Me.DataGridViewTextBoxColumn4.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn3
        '
        Me.DataGridViewTextBoxColumn3.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.ReadOnly = True
        Me.DataGridViewTextBoxColumn3.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'ColIsCheckOut
        '
        Me.ColIsCheckOut.Name = "ColIsCheckOut"
        Me.ColIsCheckOut.Width = 50
        '
        'ColDocName
        '
        Me.ColDocName.HeaderText = "文档名称"
        Me.ColDocName.Name = "ColDocName"
        Me.ColDocName.Width = 80
        '
        'ColFileName
        '
        Me.ColFileName.HeaderText = "文件名称"
        Me.ColFileName.Name = "ColFileName"
        Me.ColFileName.Width = 80
        '
        'ColDocType
        '
        Me.ColDocType.HeaderText = "文件类型"
        Me.ColDocType.Name = "ColDocType"
        Me.ColDocType.Width = 80
        '
        'ColCurVersion
        '
        Me.ColCurVersion.HeaderText = "当前版本"
        Me.ColCurVersion.Name = "ColCurVersion"
        Me.ColCurVersion.Width = 80
        '
        'ColState
        '
        Me.ColState.HeaderText = "状态"
        Me.ColState.Name = "ColState"
        Me.ColState.Width = 80
        '
        'ColUpdateTime
        '
        Me.ColUpdateTime.HeaderText = "更新时间"
        Me.ColUpdateTime.Name = "ColUpdateTime"
        Me.ColUpdateTime.Width = 120
        '
        'lblDesc
        '
        Me.lblDesc.AutoSize = True
        Me.lblDesc.Location = New System.Drawing.Point(12, 32)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.Size = New System.Drawing.Size(365, 12)
        Me.lblDesc.TabIndex = 0
        Me.lblDesc.Tag = "##List the documents in the folder can be depended documents to other documents" & _
            ":"
        Me.lblDesc.Text = "列出该文档可能依赖的文档,选择要更新的文档:"
        '
        'pgbCheckOut
        '
        Me.pgbCheckOut.Location = New System.Drawing.Point(12, 445)
        Me.pgbCheckOut.Name = "pgbCheckOut"
        Me.pgbCheckOut.Size = New System.Drawing.Size(606, 18)
        Me.pgbCheckOut.TabIndex = 7
        '
        'btnCheckOutAndOpen
        '
        Me.btnCheckOutAndOpen.Location = New System.Drawing.Point(444, 52)
        Me.btnCheckOutAndOpen.Name = "btnCheckOutAndOpen"
        Me.btnCheckOutAndOpen.Size = New System.Drawing.Size(157, 23)
        Me.btnCheckOutAndOpen.TabIndex = 9
        Me.btnCheckOutAndOpen.Tag = "##Check-Out and Open"
        Me.btnCheckOutAndOpen.Text = "检出并打开(&C)"
        Me.btnCheckOutAndOpen.UseVisualStyleBackColor = True
        '
        'frmDm_DmCheckOut
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(631, 469)
        Me.Controls.Add(Me.btnCheckOutAndOpen)
        Me.Controls.Add(Me.pgbCheckOut)
        Me.Controls.Add(Me.grpDepend)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.txtTarget)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.lblTarget)
        Me.Controls.Add(Me.lblSource)
        Me.Name = "frmDm_DmCheckOut"
        Me.Tag = "##Files check-out"
        Me.Text = "检出文件"
        Me.grpDepend.ResumeLayout(False)
        Me.grpDepend.PerformLayout()
        CType(Me.grdDepend, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSource As System.Windows.Forms.Label
    Friend WithEvents lblTarget As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents txtTarget As System.Windows.Forms.TextBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents grpDepend As System.Windows.Forms.GroupBox
    Friend WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents grdDepend As Ocx11.MyGrid
    Friend WithEvents ColIsCheckOut As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ColDocName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColFileName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColDocType As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColCurVersion As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColUpdateTime As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pgbCheckOut As System.Windows.Forms.ProgressBar
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnCheckOutAndOpen As System.Windows.Forms.Button
End Class
