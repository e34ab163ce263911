<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_CheckIn
    Inherits BaseDialogForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim CellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim CellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.grpMessage = New System.Windows.Forms.GroupBox()
        Me.txtCheckInMessage = New System.Windows.Forms.TextBox()
        Me.grpDocs = New System.Windows.Forms.GroupBox()
        Me.grdCheckInDocs = New Ocx11.MyGrid()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblCheckInTo = New System.Windows.Forms.Label()
        Me.lblCheckInPath = New System.Windows.Forms.Label()
        Me.chkKeepCheckedOut = New System.Windows.Forms.CheckBox()
        Me.txtDmName = New System.Windows.Forms.TextBox()
        Me.grpMessage.SuspendLayout()
        Me.grpDocs.SuspendLayout()
        CType(Me.grdCheckInDocs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpMessage
        '
        Me.grpMessage.Controls.Add(Me.txtCheckInMessage)
        Me.grpMessage.Location = New System.Drawing.Point(12, 47)
        Me.grpMessage.Name = "grpMessage"
        Me.grpMessage.Size = New System.Drawing.Size(476, 127)
        Me.grpMessage.TabIndex = 0
        Me.grpMessage.TabStop = False
        Me.grpMessage.Tag = "190"
        Me.grpMessage.Text = "签入信息"
        '
        'txtCheckInMessage
        '
        Me.txtCheckInMessage.Location = New System.Drawing.Point(16, 20)
        Me.txtCheckInMessage.Multiline = True
        Me.txtCheckInMessage.Name = "txtCheckInMessage"
        Me.txtCheckInMessage.Size = New System.Drawing.Size(445, 89)
        Me.txtCheckInMessage.TabIndex = 0
        '
        'grpDocs
        '
        Me.grpDocs.Controls.Add(Me.grdCheckInDocs)
        Me.grpDocs.Location = New System.Drawing.Point(12, 189)
        Me.grpDocs.Name = "grpDocs"
        Me.grpDocs.Size = New System.Drawing.Size(476, 307)
        Me.grpDocs.TabIndex = 1
        Me.grpDocs.TabStop = False
        Me.grpDocs.Tag = "609"
        Me.grpDocs.Text = "签入文档"
        '
        'grdCheckInDocs
        '
        Me.grdCheckInDocs.AllowUserToAddRows = False
        Me.grdCheckInDocs.AllowUserToDeleteRows = False
        Me.grdCheckInDocs.AutoSort = True
        Me.grdCheckInDocs.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdCheckInDocs.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdCheckInDocs.ChkMultiSelect = True
        Me.grdCheckInDocs.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        CellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        CellStyle11.BackColor = System.Drawing.SystemColors.Control
        CellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        CellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
        CellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdCheckInDocs.ColumnHeadersDefaultCellStyle = CellStyle11
        Me.grdCheckInDocs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdCheckInDocs.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.Column1, Me.Id})
        Me.grdCheckInDocs.ImageValue = Nothing
        Me.grdCheckInDocs.Location = New System.Drawing.Point(16, 20)
        Me.grdCheckInDocs.MultiSelectChecked = True
        Me.grdCheckInDocs.Name = "grdCheckInDocs"
        CellStyle12.BackColor = System.Drawing.SystemColors.Control
        CellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        CellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        CellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        CellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdCheckInDocs.RowHeadersDefaultCellStyle = CellStyle12
        Me.grdCheckInDocs.RowHeadersVisible = False
        Me.grdCheckInDocs.RowHeadersWidth = 30
        Me.grdCheckInDocs.RowTemplate.Height = 23
        Me.grdCheckInDocs.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdCheckInDocs.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdCheckInDocs.Size = New System.Drawing.Size(445, 268)
        Me.grdCheckInDocs.TabIndex = 1
        Me.grdCheckInDocs.ValueIsIcon = False
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DataGridViewTextBoxColumn1.HeaderText = ""
        Me.DataGridViewTextBoxColumn1.Name = "Checked"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        Me.DataGridViewTextBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Column1
        '
        Me.Column1.HeaderText = "抽出路径"
        Me.Column1.Name = "抽出路径"
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 435
        '
        'Id
        '
        Me.Id.HeaderText = "docId"
        Me.Id.Name = "docId"
        Me.Id.Width = 5
        '
        'btnOk
        '
        Me.btnOk.Location = New System.Drawing.Point(332, 511)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 25)
        Me.btnOk.TabIndex = 3
        Me.btnOk.Tag = "105"
        Me.btnOk.Text = "确定"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(413, 511)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Tag = "102"
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblCheckInTo
        '
        Me.lblCheckInTo.AutoSize = True
        Me.lblCheckInTo.Location = New System.Drawing.Point(10, 20)
        Me.lblCheckInTo.Name = "lblCheckInTo"
        Me.lblCheckInTo.Size = New System.Drawing.Size(161, 12)
        Me.lblCheckInTo.TabIndex = 4
        Me.lblCheckInTo.Tag = "378"
        Me.lblCheckInTo.Text = "签入文档到方案仓库："
        '
        'lblCheckInPath
        '
        Me.lblCheckInPath.AutoSize = True
        Me.lblCheckInPath.Location = New System.Drawing.Point(65, 20)
        Me.lblCheckInPath.Name = "lblCheckInPath"
        Me.lblCheckInPath.Size = New System.Drawing.Size(0, 12)
        Me.lblCheckInPath.TabIndex = 5
        '
        'chkKeepCheckedOut
        '
        Me.chkKeepCheckedOut.AutoSize = True
        Me.chkKeepCheckedOut.ForeColor = System.Drawing.SystemColors.Highlight
        Me.chkKeepCheckedOut.Location = New System.Drawing.Point(12, 511)
        Me.chkKeepCheckedOut.Name = "chkKeepCheckedOut"
        Me.chkKeepCheckedOut.Size = New System.Drawing.Size(174, 16)
        Me.chkKeepCheckedOut.TabIndex = 2
        Me.chkKeepCheckedOut.Tag = "379"
        Me.chkKeepCheckedOut.Text = "文档签出后保留锁定状态"
        Me.chkKeepCheckedOut.UseVisualStyleBackColor = True
        '
        'txtDmName
        '
        Me.txtDmName.Location = New System.Drawing.Point(208, 17)
        Me.txtDmName.Name = "txtDmName"
        Me.txtDmName.ReadOnly = True
        Me.txtDmName.Size = New System.Drawing.Size(280, 21)
        Me.txtDmName.TabIndex = 105
        Me.txtDmName.TabStop = False
        '
        'frmDm_CheckIn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 548)
        Me.Controls.Add(Me.txtDmName)
        Me.Controls.Add(Me.chkKeepCheckedOut)
        Me.Controls.Add(Me.lblCheckInPath)
        Me.Controls.Add(Me.lblCheckInTo)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.grpDocs)
        Me.Controls.Add(Me.grpMessage)
        Me.Name = "frmDm_CheckIn"
        Me.Tag = "377"
        Me.Text = "签入"
        Me.grpMessage.ResumeLayout(False)
        Me.grpMessage.PerformLayout()
        Me.grpDocs.ResumeLayout(False)
        CType(Me.grdCheckInDocs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpMessage As System.Windows.Forms.GroupBox
    Friend WithEvents txtCheckInMessage As System.Windows.Forms.TextBox
    Friend WithEvents grpDocs As System.Windows.Forms.GroupBox
    Friend WithEvents grdCheckInDocs As Ocx11.MyGrid
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblCheckInTo As System.Windows.Forms.Label
    Friend WithEvents lblCheckInPath As System.Windows.Forms.Label
    Friend WithEvents chkKeepCheckedOut As System.Windows.Forms.CheckBox
    Friend WithEvents txtDmName As System.Windows.Forms.TextBox
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Id As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
End Class
