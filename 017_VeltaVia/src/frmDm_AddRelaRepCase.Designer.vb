Partial Class frmDm_AddRelaRepCase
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
        Me.lblDoc = New System.Windows.Forms.Label
        Me.lblRtName = New System.Windows.Forms.Label
        Me.tabSearch = New System.Windows.Forms.TabControl
        Me.tpgCond = New System.Windows.Forms.TabPage
        Me.UoFilter = New Global.VeltaVia.uo_DataFilter
        Me.btnSearch = New System.Windows.Forms.Button
        Me.tpgResult = New System.Windows.Forms.TabPage
        Me.UoResult = New Global.VeltaVia.Uo_PageData
        Me.btnNew = New System.Windows.Forms.Button
        Me.btnAdd = New System.Windows.Forms.Button
        Me.lblDocName = New System.Windows.Forms.Label
        Me.cboTmp = New Ocx11.MyCbo
        Me.tabSearch.SuspendLayout()
        Me.tpgCond.SuspendLayout()
        Me.tpgResult.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDoc
        '
        Me.lblDoc.AutoSize = True
        Me.lblDoc.Location = New System.Drawing.Point(24, 22)
        Me.lblDoc.Name = "lblDoc"
        Me.lblDoc.Size = New System.Drawing.Size(65, 12)
        Me.lblDoc.TabIndex = 0
        Me.lblDoc.Tag = "185"
        Me.lblDoc.Text = "已选案件："
        '
        'lblRtName
        '
        Me.lblRtName.AutoSize = True
        Me.lblRtName.Location = New System.Drawing.Point(24, 56)
        Me.lblRtName.Name = "lblRtName"
        Me.lblRtName.Size = New System.Drawing.Size(95, 12)
        Me.lblRtName.TabIndex = 1
        Me.lblRtName.Tag = "186"
        Me.lblRtName.Text = "请选择案件类型："
        '
        'tabSearch
        '
        Me.tabSearch.Controls.Add(Me.tpgCond)
        Me.tabSearch.Controls.Add(Me.tpgResult)
        Me.tabSearch.Location = New System.Drawing.Point(12, 87)
        Me.tabSearch.Name = "tabSearch"
        Me.tabSearch.SelectedIndex = 0
        Me.tabSearch.Size = New System.Drawing.Size(544, 393)
        Me.tabSearch.TabIndex = 4
        '
        'tpgCond
        '
        Me.tpgCond.Controls.Add(Me.UoFilter)
        Me.tpgCond.Controls.Add(Me.btnSearch)
        Me.tpgCond.Location = New System.Drawing.Point(4, 22)
        Me.tpgCond.Name = "tpgCond"
        Me.tpgCond.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgCond.Size = New System.Drawing.Size(536, 367)
        Me.tpgCond.TabIndex = 0
        Me.tpgCond.Tag = "6473"
        Me.tpgCond.Text = "查找条件"
        Me.tpgCond.UseVisualStyleBackColor = True
        '
        'UoFilter
        '
        Me.UoFilter.BackColor = System.Drawing.SystemColors.Window
        Me.UoFilter.Location = New System.Drawing.Point(6, 6)
        Me.UoFilter.Name = "UoFilter"
        Me.UoFilter.Size = New System.Drawing.Size(524, 320)
        Me.UoFilter.TabIndex = 8
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(445, 335)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(85, 25)
        Me.btnSearch.TabIndex = 7
        Me.btnSearch.Tag = "5844"
        Me.btnSearch.Text = "查找"
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'tpgResult
        '
        Me.tpgResult.Controls.Add(Me.UoResult)
        Me.tpgResult.Controls.Add(Me.btnNew)
        Me.tpgResult.Controls.Add(Me.btnAdd)
        Me.tpgResult.Location = New System.Drawing.Point(4, 22)
        Me.tpgResult.Name = "tpgResult"
        Me.tpgResult.Padding = New System.Windows.Forms.Padding(3)
        Me.tpgResult.Size = New System.Drawing.Size(536, 367)
        Me.tpgResult.TabIndex = 1
        Me.tpgResult.Tag = "6544"
        Me.tpgResult.Text = "查找结果"
        Me.tpgResult.UseVisualStyleBackColor = True
        '
        'UoResult
        '
        Me.UoResult.BackColor = System.Drawing.SystemColors.Window
        Me.UoResult.CurrentPageIndex = 1
        Me.UoResult.Location = New System.Drawing.Point(6, 6)
        Me.UoResult.MultiChecked = False
        Me.UoResult.Name = "UoResult"
        Me.UoResult.PageOnTop = True
        Me.UoResult.RefreshData = True
        Me.UoResult.ShowMultiSelect = False
        Me.UoResult.ShowTitle = False
        Me.UoResult.Size = New System.Drawing.Size(524, 320)
        Me.UoResult.TabIndex = 11
        '
        'btnNew
        '
        Me.btnNew.Location = New System.Drawing.Point(6, 332)
        Me.btnNew.Name = "btnNew"
        Me.btnNew.Size = New System.Drawing.Size(85, 25)
        Me.btnNew.TabIndex = 9
        Me.btnNew.Tag = "6057"
        Me.btnNew.Text = "新建"
        Me.btnNew.UseVisualStyleBackColor = True
        Me.btnNew.Visible = False
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(445, 332)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(85, 25)
        Me.btnAdd.TabIndex = 8
        Me.btnAdd.Tag = "5907"
        Me.btnAdd.Text = "添加"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'lblDocName
        '
        Me.lblDocName.AutoSize = True
        Me.lblDocName.Location = New System.Drawing.Point(121, 22)
        Me.lblDocName.Name = "lblDocName"
        Me.lblDocName.Size = New System.Drawing.Size(89, 12)
        Me.lblDocName.TabIndex = 5
        Me.lblDocName.Text = "收文标题文字"
        '
        'cboTmp
        '
        Me.cboTmp.AutoSize = False
        Me.cboTmp.DisplayMember = "RtName"
        Me.cboTmp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTmp.FormattingEnabled = True
        Me.cboTmp.ItemData = Nothing
        Me.cboTmp.Location = New System.Drawing.Point(123, 52)
        Me.cboTmp.Name = "cboTmp"
        Me.cboTmp.Size = New System.Drawing.Size(261, 20)
        Me.cboTmp.TabIndex = 6
        Me.cboTmp.ValueMember = "RtId"
        '
        'frmDm_AddRelaRepCase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(568, 491)
        Me.Controls.Add(Me.lblRtName)
        Me.Controls.Add(Me.cboTmp)
        Me.Controls.Add(Me.lblDocName)
        Me.Controls.Add(Me.tabSearch)
        Me.Controls.Add(Me.lblDoc)
        Me.Name = "frmDm_AddRelaRepCase"
        Me.Tag = "208"
        Me.Text = "收文关联结果案件"
        Me.tabSearch.ResumeLayout(False)
        Me.tpgCond.ResumeLayout(False)
        Me.tpgResult.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblDoc As System.Windows.Forms.Label
    Friend WithEvents lblRtName As System.Windows.Forms.Label
    Friend WithEvents tabSearch As System.Windows.Forms.TabControl
    Friend WithEvents tpgCond As System.Windows.Forms.TabPage
    Friend WithEvents tpgResult As System.Windows.Forms.TabPage
    Friend WithEvents btnSearch As System.Windows.Forms.Button
    Friend WithEvents btnNew As System.Windows.Forms.Button
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents lblDocName As System.Windows.Forms.Label
    Friend WithEvents cboTmp As Ocx11.MyCbo
    Friend WithEvents UoFilter As VeltaVia.uo_DataFilter
    Friend WithEvents UoResult As Global.VeltaVia.Uo_PageData
End Class
