<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDm_SelectOpenApp
    Inherits BaseDialogForm

    'Form 重写 Dispose，以清理组件列表。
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

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDm_SelectOpenApp))
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.chkAlways = New System.Windows.Forms.CheckBox()
        Me.tvw = New Ocx11.MyTree()
        Me.img = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel3.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.btnOk)
        Me.Panel3.Controls.Add(Me.btnCancel)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel3.Location = New System.Drawing.Point(0, 396)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(388, 45)
        Me.Panel3.TabIndex = 2
        '
        'btnOk
        '
        Me.btnOk.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnOk.BackColor = System.Drawing.SystemColors.Control
        Me.btnOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOk.Location = New System.Drawing.Point(207, 10)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(76, 24)
        Me.btnOk.TabIndex = 10
        Me.btnOk.Tag = "RuleSel.dll,frmSelectRule,BtnRuleSelOK,37048"
        Me.btnOk.Text = "确定(&O)"
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(290, 10)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(77, 24)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Tag = "RuleSel.dll,frmSelectRule,BtnRuleSelCancel,37049"
        Me.btnCancel.Text = "取消(&C)"
        Me.btnCancel.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblFile)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.PictureBox1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(388, 52)
        Me.Panel1.TabIndex = 3
        '
        'lblFile
        '
        Me.lblFile.AutoSize = True
        Me.lblFile.Location = New System.Drawing.Point(59, 39)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(47, 12)
        Me.lblFile.TabIndex = 1
        Me.lblFile.Tag = "DocMgr.dll,frmDrm_SelectOpenApp,Label1,38479"
        Me.lblFile.Text = "文件："
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(59, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(179, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Tag = "DocMgr.dll,frmDrm_SelectOpenApp,Label2,38478"
        Me.Label1.Text = "请选择打开电子档案的应用程序："
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(13, 11)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(34, 36)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnBrowse)
        Me.GroupBox1.Controls.Add(Me.chkAlways)
        Me.GroupBox1.Controls.Add(Me.tvw)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 61)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(369, 331)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Tag = "DocMgr.dll,frmDrm_SelectOpenApp,GroupBox2,38481"
        Me.GroupBox1.Text = "应用程序"
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnBrowse.BackColor = System.Drawing.SystemColors.Control
        Me.btnBrowse.Enabled = False
        Me.btnBrowse.Location = New System.Drawing.Point(280, 297)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(76, 24)
        Me.btnBrowse.TabIndex = 13
        Me.btnBrowse.Tag = "DocMgr.dll,frmDrm_SelectOpenApp,BtnBrowse,38482"
        Me.btnBrowse.Text = "浏览(&R)"
        Me.btnBrowse.UseVisualStyleBackColor = False
        Me.btnBrowse.Visible = False
        '
        'chkAlways
        '
        Me.chkAlways.AutoSize = True
        Me.chkAlways.Enabled = False
        Me.chkAlways.Location = New System.Drawing.Point(14, 281)
        Me.chkAlways.Name = "chkAlways"
        Me.chkAlways.Size = New System.Drawing.Size(222, 16)
        Me.chkAlways.TabIndex = 1
        Me.chkAlways.Tag = "DocMgr.dll,frmDrm_SelectOpenApp,ChkAlways,38483"
        Me.chkAlways.Text = "总是使用我选中的这个程序打开这个文件类型"
        Me.chkAlways.UseVisualStyleBackColor = True
        Me.chkAlways.Visible = False
        '
        'tvw
        '
        Me.tvw.HideSelection = False
        Me.tvw.ImageIndex = 0
        Me.tvw.ImageList = Me.img
        Me.tvw.ItemHeight = 18
        Me.tvw.LeafOnly = False
        Me.tvw.Location = New System.Drawing.Point(14, 19)
        Me.tvw.MultiSelect = False
        Me.tvw.Name = "tvw"
        Me.tvw.SelectedImageIndex = 0
        Me.tvw.ShowLines = False
        Me.tvw.ShowPlusMinus = False
        Me.tvw.ShowRootLines = False
        Me.tvw.Size = New System.Drawing.Size(342, 295)
        Me.tvw.TabIndex = 14
        '
        'img
        '
        Me.img.ImageStream = CType(resources.GetObject("img.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.img.TransparentColor = System.Drawing.Color.Transparent
        Me.img.Images.SetKeyName(0, "emptyIcon.bmp")
        Me.img.Images.SetKeyName(1, "empty.ico")
        Me.img.Images.SetKeyName(2, "comment.png")
        Me.img.Images.SetKeyName(3, "drm.png")
        Me.img.Images.SetKeyName(4, "App.ico")
        Me.img.Images.SetKeyName(5, "antenna.png")
        '
        'frmDm_SelectOpenApp
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(388, 441)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel3)
        Me.Name = "frmDm_SelectOpenApp"
        Me.Tag = "DocMgr.dll,frmDrm_SelectOpenApp,frmDrm_SelectOpenApp,0"
        Me.Text = "请选择打开文件的程序"
        Me.Panel3.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Private WithEvents btnOk As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Private WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents chkAlways As System.Windows.Forms.CheckBox
    Friend WithEvents tvw As Ocx11.MyTree
    Friend WithEvents img As System.Windows.Forms.ImageList
End Class
