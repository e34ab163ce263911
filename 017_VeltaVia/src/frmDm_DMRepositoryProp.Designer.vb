<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_DMRepositoryProp
    Inherits VeltaVia.BaseDialogForm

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
        Me.grpPos = New System.Windows.Forms.GroupBox
        Me.txtWinUserPwd = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtWinUser = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.txtFileNum = New System.Windows.Forms.TextBox
        Me.lblFileNum = New System.Windows.Forms.Label
        Me.txtSpace = New System.Windows.Forms.TextBox
        Me.lblSpace = New System.Windows.Forms.Label
        Me.txtDMDir = New System.Windows.Forms.TextBox
        Me.lblDMDir = New System.Windows.Forms.Label
        Me.txtDMPort = New System.Windows.Forms.TextBox
        Me.lblDMPort = New System.Windows.Forms.Label
        Me.txtDMServer = New System.Windows.Forms.TextBox
        Me.lblDMServer = New System.Windows.Forms.Label
        Me.txtDMDesc = New System.Windows.Forms.TextBox
        Me.txtDMName = New System.Windows.Forms.TextBox
        Me.lblDMDesc = New System.Windows.Forms.Label
        Me.lblDMName = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.lblDMHistory = New System.Windows.Forms.Label
        Me.rdoDMHistoryAll = New System.Windows.Forms.RadioButton
        Me.rdoDMHistoryPart = New System.Windows.Forms.RadioButton
        Me.txtDMHistoryRecords = New System.Windows.Forms.TextBox
        Me.lblDMHistoryRecords = New System.Windows.Forms.Label
        Me.chkDMClearTempFile = New System.Windows.Forms.CheckBox
        Me.grpPos.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpPos
        '
        Me.grpPos.Controls.Add(Me.txtWinUserPwd)
        Me.grpPos.Controls.Add(Me.Label12)
        Me.grpPos.Controls.Add(Me.txtWinUser)
        Me.grpPos.Controls.Add(Me.Label13)
        Me.grpPos.Controls.Add(Me.txtFileNum)
        Me.grpPos.Controls.Add(Me.lblFileNum)
        Me.grpPos.Controls.Add(Me.txtSpace)
        Me.grpPos.Controls.Add(Me.lblSpace)
        Me.grpPos.Controls.Add(Me.txtDMDir)
        Me.grpPos.Controls.Add(Me.lblDMDir)
        Me.grpPos.Controls.Add(Me.txtDMPort)
        Me.grpPos.Controls.Add(Me.lblDMPort)
        Me.grpPos.Controls.Add(Me.txtDMServer)
        Me.grpPos.Controls.Add(Me.lblDMServer)
        Me.grpPos.Location = New System.Drawing.Point(12, 190)
        Me.grpPos.Name = "grpPos"
        Me.grpPos.Size = New System.Drawing.Size(422, 173)
        Me.grpPos.TabIndex = 13
        Me.grpPos.TabStop = False
        Me.grpPos.Tag = "3009"
        Me.grpPos.Text = "物理属性"
        '
        'txtWinUserPwd
        '
        Me.txtWinUserPwd.Location = New System.Drawing.Point(112, 78)
        Me.txtWinUserPwd.MaxLength = 50
        Me.txtWinUserPwd.Name = "txtWinUserPwd"
        Me.txtWinUserPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtWinUserPwd.Size = New System.Drawing.Size(290, 21)
        Me.txtWinUserPwd.TabIndex = 38
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(16, 81)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(35, 12)
        Me.Label12.TabIndex = 37
        Me.Label12.Tag = "9008"
        Me.Label12.Text = "口令："
        '
        'txtWinUser
        '
        Me.txtWinUser.Location = New System.Drawing.Point(112, 51)
        Me.txtWinUser.MaxLength = 50
        Me.txtWinUser.Name = "txtWinUser"
        Me.txtWinUser.Size = New System.Drawing.Size(290, 21)
        Me.txtWinUser.TabIndex = 36
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(16, 54)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(95, 12)
        Me.Label13.TabIndex = 35
        Me.Label13.Tag = "3566"
        Me.Label13.Text = "操作系统用户名："
        '
        'txtFileNum
        '
        Me.txtFileNum.Location = New System.Drawing.Point(320, 132)
        Me.txtFileNum.Name = "txtFileNum"
        Me.txtFileNum.Size = New System.Drawing.Size(82, 21)
        Me.txtFileNum.TabIndex = 10
        '
        'lblFileNum
        '
        Me.lblFileNum.AutoSize = True
        Me.lblFileNum.Location = New System.Drawing.Point(267, 135)
        Me.lblFileNum.Name = "lblFileNum"
        Me.lblFileNum.Size = New System.Drawing.Size(53, 12)
        Me.lblFileNum.TabIndex = 9
        Me.lblFileNum.Tag = "3567"
        Me.lblFileNum.Text = "文件数："
        '
        'txtSpace
        '
        Me.txtSpace.Location = New System.Drawing.Point(112, 132)
        Me.txtSpace.Name = "txtSpace"
        Me.txtSpace.Size = New System.Drawing.Size(135, 21)
        Me.txtSpace.TabIndex = 8
        '
        'lblSpace
        '
        Me.lblSpace.AutoSize = True
        Me.lblSpace.Location = New System.Drawing.Point(16, 135)
        Me.lblSpace.Name = "lblSpace"
        Me.lblSpace.Size = New System.Drawing.Size(65, 12)
        Me.lblSpace.TabIndex = 7
        Me.lblSpace.Tag = "3563"
        Me.lblSpace.Text = "占用空间："
        '
        'txtDMDir
        '
        Me.txtDMDir.Location = New System.Drawing.Point(112, 105)
        Me.txtDMDir.Name = "txtDMDir"
        Me.txtDMDir.Size = New System.Drawing.Size(290, 21)
        Me.txtDMDir.TabIndex = 5
        '
        'lblDMDir
        '
        Me.lblDMDir.AutoSize = True
        Me.lblDMDir.Location = New System.Drawing.Point(16, 108)
        Me.lblDMDir.Name = "lblDMDir"
        Me.lblDMDir.Size = New System.Drawing.Size(41, 12)
        Me.lblDMDir.TabIndex = 4
        Me.lblDMDir.Tag = "3561"
        Me.lblDMDir.Text = "目录："
        '
        'txtDMPort
        '
        Me.txtDMPort.Location = New System.Drawing.Point(320, 24)
        Me.txtDMPort.Name = "txtDMPort"
        Me.txtDMPort.Size = New System.Drawing.Size(82, 21)
        Me.txtDMPort.TabIndex = 3
        '
        'lblDMPort
        '
        Me.lblDMPort.AutoSize = True
        Me.lblDMPort.Location = New System.Drawing.Point(267, 27)
        Me.lblDMPort.Name = "lblDMPort"
        Me.lblDMPort.Size = New System.Drawing.Size(53, 12)
        Me.lblDMPort.TabIndex = 2
        Me.lblDMPort.Tag = "4013"
        Me.lblDMPort.Text = "端口号："
        '
        'txtDMServer
        '
        Me.txtDMServer.Location = New System.Drawing.Point(112, 24)
        Me.txtDMServer.Name = "txtDMServer"
        Me.txtDMServer.Size = New System.Drawing.Size(135, 21)
        Me.txtDMServer.TabIndex = 1
        '
        'lblDMServer
        '
        Me.lblDMServer.AutoSize = True
        Me.lblDMServer.Location = New System.Drawing.Point(16, 27)
        Me.lblDMServer.Name = "lblDMServer"
        Me.lblDMServer.Size = New System.Drawing.Size(77, 12)
        Me.lblDMServer.TabIndex = 0
        Me.lblDMServer.Tag = "4013"
        Me.lblDMServer.Text = "DM Server："
        '
        'txtDMDesc
        '
        Me.txtDMDesc.Location = New System.Drawing.Point(110, 54)
        Me.txtDMDesc.MaxLength = 500
        Me.txtDMDesc.Multiline = True
        Me.txtDMDesc.Name = "txtDMDesc"
        Me.txtDMDesc.Size = New System.Drawing.Size(304, 63)
        Me.txtDMDesc.TabIndex = 12
        '
        'txtDMName
        '
        Me.txtDMName.Location = New System.Drawing.Point(110, 23)
        Me.txtDMName.Name = "txtDMName"
        Me.txtDMName.Size = New System.Drawing.Size(304, 21)
        Me.txtDMName.TabIndex = 11
        '
        'lblDMDesc
        '
        Me.lblDMDesc.AutoSize = True
        Me.lblDMDesc.Location = New System.Drawing.Point(28, 57)
        Me.lblDMDesc.Name = "lblDMDesc"
        Me.lblDMDesc.Size = New System.Drawing.Size(41, 12)
        Me.lblDMDesc.TabIndex = 10
        Me.lblDMDesc.Tag = "4008"
        Me.lblDMDesc.Text = "描述："
        '
        'lblDMName
        '
        Me.lblDMName.AutoSize = True
        Me.lblDMName.Location = New System.Drawing.Point(28, 26)
        Me.lblDMName.Name = "lblDMName"
        Me.lblDMName.Size = New System.Drawing.Size(41, 12)
        Me.lblDMName.TabIndex = 9
        Me.lblDMName.Tag = "4007"
        Me.lblDMName.Text = "名称："
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(362, 379)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Tag = "9556"
        Me.btnCancel.Text = "取消"
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnOK.Location = New System.Drawing.Point(281, 379)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 7
        Me.btnOK.Tag = "9557"
        Me.btnOK.Text = "确定"
        '
        'lblDMHistory
        '
        Me.lblDMHistory.AutoSize = True
        Me.lblDMHistory.Location = New System.Drawing.Point(28, 128)
        Me.lblDMHistory.Name = "lblDMHistory"
        Me.lblDMHistory.Size = New System.Drawing.Size(65, 12)
        Me.lblDMHistory.TabIndex = 14
        Me.lblDMHistory.Tag = "4009"
        Me.lblDMHistory.Text = "历史过滤"
        '
        'rdoDMHistoryAll
        '
        Me.rdoDMHistoryAll.AutoSize = True
        Me.rdoDMHistoryAll.Checked = True
        Me.rdoDMHistoryAll.Location = New System.Drawing.Point(124, 126)
        Me.rdoDMHistoryAll.Name = "rdoDMHistoryAll"
        Me.rdoDMHistoryAll.Size = New System.Drawing.Size(71, 16)
        Me.rdoDMHistoryAll.TabIndex = 15
        Me.rdoDMHistoryAll.TabStop = True
        Me.rdoDMHistoryAll.Tag = "4009"
        Me.rdoDMHistoryAll.Text = "全部过滤"
        Me.rdoDMHistoryAll.UseVisualStyleBackColor = True
        '
        'rdoDMHistoryPart
        '
        Me.rdoDMHistoryPart.AutoSize = True
        Me.rdoDMHistoryPart.Location = New System.Drawing.Point(257, 126)
        Me.rdoDMHistoryPart.Name = "rdoDMHistoryPart"
        Me.rdoDMHistoryPart.Size = New System.Drawing.Size(47, 16)
        Me.rdoDMHistoryPart.TabIndex = 16
        Me.rdoDMHistoryPart.Tag = "4010"
        Me.rdoDMHistoryPart.Text = "保留"
        Me.rdoDMHistoryPart.UseVisualStyleBackColor = True
        '
        'txtDMHistoryRecords
        '
        Me.txtDMHistoryRecords.Location = New System.Drawing.Point(310, 125)
        Me.txtDMHistoryRecords.Name = "txtDMHistoryRecords"
        Me.txtDMHistoryRecords.Size = New System.Drawing.Size(46, 21)
        Me.txtDMHistoryRecords.TabIndex = 17
        '
        'lblDMHistoryRecords
        '
        Me.lblDMHistoryRecords.AutoSize = True
        Me.lblDMHistoryRecords.Location = New System.Drawing.Point(364, 128)
        Me.lblDMHistoryRecords.Name = "lblDMHistoryRecords"
        Me.lblDMHistoryRecords.Size = New System.Drawing.Size(17, 12)
        Me.lblDMHistoryRecords.TabIndex = 14
        Me.lblDMHistoryRecords.Tag = "4012"
        Me.lblDMHistoryRecords.Text = "条"
        '
        'chkDMClearTempFile
        '
        Me.chkDMClearTempFile.AutoSize = True
        Me.chkDMClearTempFile.Location = New System.Drawing.Point(124, 154)
        Me.chkDMClearTempFile.Name = "chkDMClearTempFile"
        Me.chkDMClearTempFile.Size = New System.Drawing.Size(168, 16)
        Me.chkDMClearTempFile.TabIndex = 26
        Me.chkDMClearTempFile.Tag = "4011"
        Me.chkDMClearTempFile.Text = "自动删除查看的临时文件"
        Me.chkDMClearTempFile.UseVisualStyleBackColor = True
        '
        'frmDm_DMRepositoryProp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(444, 418)
        Me.Controls.Add(Me.chkDMClearTempFile)
        Me.Controls.Add(Me.txtDMHistoryRecords)
        Me.Controls.Add(Me.rdoDMHistoryPart)
        Me.Controls.Add(Me.rdoDMHistoryAll)
        Me.Controls.Add(Me.lblDMHistoryRecords)
        Me.Controls.Add(Me.lblDMHistory)
        Me.Controls.Add(Me.grpPos)
        Me.Controls.Add(Me.txtDMDesc)
        Me.Controls.Add(Me.txtDMName)
        Me.Controls.Add(Me.lblDMDesc)
        Me.Controls.Add(Me.lblDMName)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmDm_DMProp"
        Me.Tag = "4015"
        Me.Text = "文件仓库属性"
        Me.grpPos.ResumeLayout(False)
        Me.grpPos.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpPos As System.Windows.Forms.GroupBox
    Friend WithEvents txtDMDir As System.Windows.Forms.TextBox
    Friend WithEvents lblDMDir As System.Windows.Forms.Label
    Friend WithEvents txtDMPort As System.Windows.Forms.TextBox
    Friend WithEvents lblDMPort As System.Windows.Forms.Label
    Friend WithEvents txtDMServer As System.Windows.Forms.TextBox
    Friend WithEvents lblDMServer As System.Windows.Forms.Label
    Friend WithEvents txtDMDesc As System.Windows.Forms.TextBox
    Friend WithEvents txtDMName As System.Windows.Forms.TextBox
    Friend WithEvents lblDMDesc As System.Windows.Forms.Label
    Friend WithEvents lblDMName As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblSpace As System.Windows.Forms.Label
    Friend WithEvents txtFileNum As System.Windows.Forms.TextBox
    Friend WithEvents lblFileNum As System.Windows.Forms.Label
    Friend WithEvents txtSpace As System.Windows.Forms.TextBox
    Friend WithEvents txtWinUserPwd As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtWinUser As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents lblDMHistory As System.Windows.Forms.Label
    Friend WithEvents rdoDMHistoryAll As System.Windows.Forms.RadioButton
    Friend WithEvents rdoDMHistoryPart As System.Windows.Forms.RadioButton
    Friend WithEvents txtDMHistoryRecords As System.Windows.Forms.TextBox
    Friend WithEvents lblDMHistoryRecords As System.Windows.Forms.Label
    Friend WithEvents chkDMClearTempFile As System.Windows.Forms.CheckBox
End Class
