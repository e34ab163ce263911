<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NFSUI
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NFSUI))
        Me.查看日志ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.查看下载列表ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LocalExplorer1 = New NFS_UI.LocalExplorer()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.RemoteExplorer1 = New NFS_UI.RemoteExplorer()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatMain = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripSplitButton1 = New System.Windows.Forms.ToolStripSplitButton()
        Me.关于ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MatchValue = New System.Windows.Forms.TextBox()
        Me.CaseSentive = New System.Windows.Forms.CheckBox()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Range = New System.Windows.Forms.ComboBox()
        Me.CloseSearch = New System.Windows.Forms.Button()
        Me.Search = New System.Windows.Forms.Button()
        Me.SubFolders = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LocalOrRemote = New System.Windows.Forms.CheckBox()
        Me.下载列表ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.上传列表ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.日志ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.NFSToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuMain = New System.Windows.Forms.MenuStrip()
        Me.操作ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.本地目录ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.服务器目录ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.状态栏ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.搜索ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.帮助ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.帮助ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.StatMain.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.MenuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        '查看日志ToolStripMenuItem
        '
        Me.查看日志ToolStripMenuItem.Name = "查看日志ToolStripMenuItem"
        Me.查看日志ToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.查看日志ToolStripMenuItem.Text = "查看日志"
        '
        '查看下载列表ToolStripMenuItem
        '
        Me.查看下载列表ToolStripMenuItem.Name = "查看下载列表ToolStripMenuItem"
        Me.查看下载列表ToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.查看下载列表ToolStripMenuItem.Text = "下载列表"
        '
        'LocalExplorer1
        '
        Me.LocalExplorer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.LocalExplorer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LocalExplorer1.Location = New System.Drawing.Point(0, 0)
        Me.LocalExplorer1.Name = "LocalExplorer1"
        Me.LocalExplorer1.SearchStatus = System.Windows.Forms.CheckState.Unchecked
        Me.LocalExplorer1.Size = New System.Drawing.Size(440, 517)
        Me.LocalExplorer1.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 55)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.LocalExplorer1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.RemoteExplorer1)
        Me.SplitContainer1.Size = New System.Drawing.Size(921, 517)
        Me.SplitContainer1.SplitterDistance = 440
        Me.SplitContainer1.TabIndex = 33
        '
        'RemoteExplorer1
        '
        Me.RemoteExplorer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RemoteExplorer1.Location = New System.Drawing.Point(0, 0)
        Me.RemoteExplorer1.Name = "RemoteExplorer1"
        Me.RemoteExplorer1.SearchStatus = System.Windows.Forms.CheckState.Unchecked
        Me.RemoteExplorer1.Size = New System.Drawing.Size(477, 517)
        Me.RemoteExplorer1.TabIndex = 0
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(118, 22)
        Me.ToolStripMenuItem1.Text = "上传列表"
        '
        'StatMain
        '
        Me.StatMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripSplitButton1})
        Me.StatMain.Location = New System.Drawing.Point(0, 572)
        Me.StatMain.Name = "StatMain"
        Me.StatMain.Size = New System.Drawing.Size(921, 22)
        Me.StatMain.TabIndex = 32
        Me.StatMain.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(874, 17)
        Me.ToolStripStatusLabel1.Spring = True
        Me.ToolStripStatusLabel1.Text = "已连接"
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripSplitButton1
        '
        Me.ToolStripSplitButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripSplitButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.查看下载列表ToolStripMenuItem, Me.查看日志ToolStripMenuItem})
        Me.ToolStripSplitButton1.Image = CType(resources.GetObject("ToolStripSplitButton1.Image"), System.Drawing.Image)
        Me.ToolStripSplitButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripSplitButton1.Name = "ToolStripSplitButton1"
        Me.ToolStripSplitButton1.Size = New System.Drawing.Size(32, 20)
        Me.ToolStripSplitButton1.Text = "ToolStripSplitButton1"
        '
        '关于ToolStripMenuItem
        '
        Me.关于ToolStripMenuItem.Enabled = False
        Me.关于ToolStripMenuItem.Name = "关于ToolStripMenuItem"
        Me.关于ToolStripMenuItem.Size = New System.Drawing.Size(100, 22)
        Me.关于ToolStripMenuItem.Text = "&About"
        Me.关于ToolStripMenuItem.Visible = False
        '
        'MatchValue
        '
        Me.MatchValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MatchValue.Location = New System.Drawing.Point(258, 5)
        Me.MatchValue.Name = "MatchValue"
        Me.MatchValue.Size = New System.Drawing.Size(312, 21)
        Me.MatchValue.TabIndex = 4
        Me.MatchValue.Text = "Please enter a search for content"
        '
        'CaseSentive
        '
        Me.CaseSentive.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CaseSentive.AutoSize = True
        Me.CaseSentive.Location = New System.Drawing.Point(778, 9)
        Me.CaseSentive.Name = "CaseSentive"
        Me.CaseSentive.Size = New System.Drawing.Size(102, 16)
        Me.CaseSentive.TabIndex = 3
        Me.CaseSentive.Text = "Case Senstive"
        Me.CaseSentive.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "ns-collapse.gif")
        Me.ImageList1.Images.SetKeyName(1, "ns-expand.gif")
        '
        'Range
        '
        Me.Range.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Range.FormattingEnabled = True
        Me.Range.Location = New System.Drawing.Point(94, 5)
        Me.Range.Name = "Range"
        Me.Range.Size = New System.Drawing.Size(158, 20)
        Me.Range.TabIndex = 0
        '
        'CloseSearch
        '
        Me.CloseSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseSearch.Image = CType(resources.GetObject("CloseSearch.Image"), System.Drawing.Image)
        Me.CloseSearch.Location = New System.Drawing.Point(886, 7)
        Me.CloseSearch.Name = "CloseSearch"
        Me.CloseSearch.Size = New System.Drawing.Size(23, 18)
        Me.CloseSearch.TabIndex = 5
        Me.CloseSearch.UseVisualStyleBackColor = True
        '
        'Search
        '
        Me.Search.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Search.Location = New System.Drawing.Point(576, 3)
        Me.Search.Name = "Search"
        Me.Search.Size = New System.Drawing.Size(60, 25)
        Me.Search.TabIndex = 7
        Me.Search.Text = "Button3"
        Me.Search.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.Search.UseVisualStyleBackColor = True
        '
        'SubFolders
        '
        Me.SubFolders.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SubFolders.AutoSize = True
        Me.SubFolders.Location = New System.Drawing.Point(642, 9)
        Me.SubFolders.Name = "SubFolders"
        Me.SubFolders.Size = New System.Drawing.Size(132, 16)
        Me.SubFolders.TabIndex = 2
        Me.SubFolders.Text = "Include subfolders"
        Me.SubFolders.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.Panel1.Controls.Add(Me.Search)
        Me.Panel1.Controls.Add(Me.SubFolders)
        Me.Panel1.Controls.Add(Me.LocalOrRemote)
        Me.Panel1.Controls.Add(Me.CloseSearch)
        Me.Panel1.Controls.Add(Me.MatchValue)
        Me.Panel1.Controls.Add(Me.CaseSentive)
        Me.Panel1.Controls.Add(Me.Range)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 24)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(921, 31)
        Me.Panel1.TabIndex = 34
        Me.Panel1.Visible = False
        '
        'LocalOrRemote
        '
        Me.LocalOrRemote.AutoSize = True
        Me.LocalOrRemote.Checked = True
        Me.LocalOrRemote.CheckState = System.Windows.Forms.CheckState.Indeterminate
        Me.LocalOrRemote.Location = New System.Drawing.Point(12, 7)
        Me.LocalOrRemote.Name = "LocalOrRemote"
        Me.LocalOrRemote.Size = New System.Drawing.Size(72, 16)
        Me.LocalOrRemote.TabIndex = 6
        Me.LocalOrRemote.Text = "远程目录"
        Me.LocalOrRemote.UseVisualStyleBackColor = True
        '
        '下载列表ToolStripMenuItem
        '
        Me.下载列表ToolStripMenuItem.Name = "下载列表ToolStripMenuItem"
        Me.下载列表ToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.下载列表ToolStripMenuItem.Text = "下载列表"
        '
        '上传列表ToolStripMenuItem
        '
        Me.上传列表ToolStripMenuItem.Name = "上传列表ToolStripMenuItem"
        Me.上传列表ToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.上传列表ToolStripMenuItem.Text = "上传列表"
        '
        '日志ToolStripMenuItem
        '
        Me.日志ToolStripMenuItem.Name = "日志ToolStripMenuItem"
        Me.日志ToolStripMenuItem.Size = New System.Drawing.Size(118, 22)
        Me.日志ToolStripMenuItem.Text = "日志"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(115, 6)
        Me.ToolStripSeparator3.Visible = False
        '
        'NFSToolStripMenuItem
        '
        Me.NFSToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripSeparator1, Me.ToolStripMenuItem4, Me.ToolStripSeparator3, Me.上传列表ToolStripMenuItem, Me.下载列表ToolStripMenuItem, Me.日志ToolStripMenuItem})
        Me.NFSToolStripMenuItem.Name = "NFSToolStripMenuItem"
        Me.NFSToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.NFSToolStripMenuItem.Text = "&File"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(115, 6)
        Me.ToolStripSeparator1.Visible = False
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Enabled = False
        Me.ToolStripMenuItem4.Image = CType(resources.GetObject("ToolStripMenuItem4.Image"), System.Drawing.Image)
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(118, 22)
        Me.ToolStripMenuItem4.Text = "选项"
        Me.ToolStripMenuItem4.Visible = False
        '
        'MenuMain
        '
        Me.MenuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NFSToolStripMenuItem, Me.操作ToolStripMenuItem, Me.ToolToolStripMenuItem, Me.帮助ToolStripMenuItem})
        Me.MenuMain.Location = New System.Drawing.Point(0, 0)
        Me.MenuMain.Name = "MenuMain"
        Me.MenuMain.Size = New System.Drawing.Size(921, 24)
        Me.MenuMain.TabIndex = 31
        Me.MenuMain.Text = "MenuStrip1"
        '
        '操作ToolStripMenuItem
        '
        Me.操作ToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.本地目录ToolStripMenuItem, Me.服务器目录ToolStripMenuItem, Me.ToolStripSeparator4, Me.状态栏ToolStripMenuItem})
        Me.操作ToolStripMenuItem.Name = "操作ToolStripMenuItem"
        Me.操作ToolStripMenuItem.Size = New System.Drawing.Size(53, 20)
        Me.操作ToolStripMenuItem.Text = "&Action"
        '
        '本地目录ToolStripMenuItem
        '
        Me.本地目录ToolStripMenuItem.Checked = True
        Me.本地目录ToolStripMenuItem.CheckOnClick = True
        Me.本地目录ToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.本地目录ToolStripMenuItem.Name = "本地目录ToolStripMenuItem"
        Me.本地目录ToolStripMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.本地目录ToolStripMenuItem.Text = "本地目录"
        '
        '服务器目录ToolStripMenuItem
        '
        Me.服务器目录ToolStripMenuItem.Checked = True
        Me.服务器目录ToolStripMenuItem.CheckOnClick = True
        Me.服务器目录ToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.服务器目录ToolStripMenuItem.Name = "服务器目录ToolStripMenuItem"
        Me.服务器目录ToolStripMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.服务器目录ToolStripMenuItem.Text = "服务器目录"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(127, 6)
        '
        '状态栏ToolStripMenuItem
        '
        Me.状态栏ToolStripMenuItem.Checked = True
        Me.状态栏ToolStripMenuItem.CheckOnClick = True
        Me.状态栏ToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.状态栏ToolStripMenuItem.Name = "状态栏ToolStripMenuItem"
        Me.状态栏ToolStripMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.状态栏ToolStripMenuItem.Text = "状态栏"
        '
        'ToolToolStripMenuItem
        '
        Me.ToolToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.搜索ToolStripMenuItem})
        Me.ToolToolStripMenuItem.Name = "ToolToolStripMenuItem"
        Me.ToolToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.ToolToolStripMenuItem.Text = "Tool"
        '
        '搜索ToolStripMenuItem
        '
        Me.搜索ToolStripMenuItem.CheckOnClick = True
        Me.搜索ToolStripMenuItem.Name = "搜索ToolStripMenuItem"
        Me.搜索ToolStripMenuItem.Size = New System.Drawing.Size(94, 22)
        Me.搜索ToolStripMenuItem.Text = "搜索"
        '
        '帮助ToolStripMenuItem
        '
        Me.帮助ToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.帮助ToolStripMenuItem1, Me.关于ToolStripMenuItem})
        Me.帮助ToolStripMenuItem.Name = "帮助ToolStripMenuItem"
        Me.帮助ToolStripMenuItem.Size = New System.Drawing.Size(41, 20)
        Me.帮助ToolStripMenuItem.Text = "&Help"
        '
        '帮助ToolStripMenuItem1
        '
        Me.帮助ToolStripMenuItem1.Enabled = False
        Me.帮助ToolStripMenuItem1.Name = "帮助ToolStripMenuItem1"
        Me.帮助ToolStripMenuItem1.Size = New System.Drawing.Size(100, 22)
        Me.帮助ToolStripMenuItem1.Text = "Help"
        Me.帮助ToolStripMenuItem1.Visible = False
        '
        'NFSUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.StatMain)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.MenuMain)
        Me.Name = "NFSUI"
        Me.Size = New System.Drawing.Size(921, 594)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.StatMain.ResumeLayout(False)
        Me.StatMain.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.MenuMain.ResumeLayout(False)
        Me.MenuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents 查看日志ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 查看下载列表ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LocalExplorer1 As NFS_UI.LocalExplorer
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents RemoteExplorer1 As NFS_UI.RemoteExplorer
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatMain As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripSplitButton1 As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents 关于ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MatchValue As System.Windows.Forms.TextBox
    Friend WithEvents CaseSentive As System.Windows.Forms.CheckBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents Range As System.Windows.Forms.ComboBox
    Friend WithEvents CloseSearch As System.Windows.Forms.Button
    Friend WithEvents Search As System.Windows.Forms.Button
    Friend WithEvents SubFolders As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents LocalOrRemote As System.Windows.Forms.CheckBox
    Friend WithEvents 下载列表ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 上传列表ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 日志ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents NFSToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents 操作ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 本地目录ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 服务器目录ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents 状态栏ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 搜索ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 帮助ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 帮助ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem

End Class
