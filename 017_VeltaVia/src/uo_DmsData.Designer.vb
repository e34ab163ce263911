<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class uo_DmsData
    Inherits VeltaVia.Uo_BaseControl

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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(uo_DmsData))
        Me.splDms = New System.Windows.Forms.SplitContainer
        Me.tvwDms = New Ocx11.MyTree
        Me.imlIcon = New System.Windows.Forms.ImageList(Me.components)
        Me.tsrOperations = New System.Windows.Forms.ToolStrip
        Me.trpddbutOperations = New System.Windows.Forms.ToolStripDropDownButton
        Me.tspMenuItemOpen = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuSepopendoc = New System.Windows.Forms.ToolStripSeparator
        Me.tspMenuItemCheckOut = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuItemCnlCheckOut = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuItemCheckIn = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuSepCheck = New System.Windows.Forms.ToolStripSeparator
        Me.tspMenuItemRename = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuItemMoveDoc = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuItemDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuSepDelete = New System.Windows.Forms.ToolStripSeparator
        Me.tspMenuItemDocRelatedForm = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuItemDocRelatedDocs = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuItemDocDependStru = New System.Windows.Forms.ToolStripMenuItem
        Me.tspMenuSepRelaDoc = New System.Windows.Forms.ToolStripSeparator
        Me.tspMenuItemRecords = New System.Windows.Forms.ToolStripMenuItem
        Me.tspSepOperations = New System.Windows.Forms.ToolStripSeparator
        Me.tspButDocOpen = New System.Windows.Forms.ToolStripButton
        Me.tspSepDocOpen = New System.Windows.Forms.ToolStripSeparator
        Me.tspButDocCheckOut = New System.Windows.Forms.ToolStripButton
        Me.tspButDocCnlCheckOut = New System.Windows.Forms.ToolStripButton
        Me.tspButDocCheckIn = New System.Windows.Forms.ToolStripButton
        Me.tspSepCheckIn = New System.Windows.Forms.ToolStripSeparator
        Me.tspButDocRename = New System.Windows.Forms.ToolStripButton
        Me.tspButDocDelete = New System.Windows.Forms.ToolStripButton
        Me.tspSepDelete = New System.Windows.Forms.ToolStripSeparator
        Me.tspddButRelated = New System.Windows.Forms.ToolStripDropDownButton
        Me.tspButDocRelatedForm = New System.Windows.Forms.ToolStripMenuItem
        Me.tspButDocRelatedDocs = New System.Windows.Forms.ToolStripMenuItem
        Me.tspButDocDependStru = New System.Windows.Forms.ToolStripMenuItem
        Me.tspSepRelaDoc = New System.Windows.Forms.ToolStripSeparator
        Me.tspButDocRecords = New System.Windows.Forms.ToolStripButton
        Me.UoData = New VeltaVia.Uo_PageData
        Me.ToolStripButton1 = New System.Windows.Forms.ToolStripButton
        Me.splDms.Panel1.SuspendLayout()
        Me.splDms.Panel2.SuspendLayout()
        Me.splDms.SuspendLayout()
        Me.tsrOperations.SuspendLayout()
        Me.SuspendLayout()
        '
        'splDms
        '
        Me.splDms.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splDms.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splDms.Location = New System.Drawing.Point(0, 0)
        Me.splDms.Name = "splDms"
        '
        'splDms.Panel1
        '
        Me.splDms.Panel1.Controls.Add(Me.tvwDms)
        '
        'splDms.Panel2
        '
        Me.splDms.Panel2.Controls.Add(Me.tsrOperations)
        Me.splDms.Panel2.Controls.Add(Me.UoData)
        Me.splDms.Size = New System.Drawing.Size(664, 526)
        Me.splDms.SplitterDistance = 200
        Me.splDms.TabIndex = 0
        '
        'tvwDms
        '
        Me.tvwDms.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwDms.HideSelection = False
        Me.tvwDms.ImageIndex = 0
        Me.tvwDms.ImageList = Me.imlIcon
        Me.tvwDms.ItemHeight = 16
        Me.tvwDms.LeafOnly = False
        Me.tvwDms.Location = New System.Drawing.Point(0, 0)
        Me.tvwDms.MultiSelect = False
        Me.tvwDms.Name = "tvwDms"
        Me.tvwDms.SelectedImageIndex = 0
        Me.tvwDms.ShowNodeToolTips = True
        Me.tvwDms.Size = New System.Drawing.Size(200, 526)
        Me.tvwDms.TabIndex = 2
        '
        'imlIcon
        '
        Me.imlIcon.ImageStream = CType(resources.GetObject("imlIcon.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlIcon.TransparentColor = System.Drawing.Color.Transparent
        Me.imlIcon.Images.SetKeyName(0, "RootDocs")
        Me.imlIcon.Images.SetKeyName(1, "FolderR")
        Me.imlIcon.Images.SetKeyName(2, "Folder")
        Me.imlIcon.Images.SetKeyName(3, "FolderW")
        Me.imlIcon.Images.SetKeyName(4, "Doc")
        Me.imlIcon.Images.SetKeyName(5, "EffectFrom")
        Me.imlIcon.Images.SetKeyName(6, "RepForm")
        Me.imlIcon.Images.SetKeyName(7, "DocByCheckin")
        Me.imlIcon.Images.SetKeyName(8, "MultiFile")
        Me.imlIcon.Images.SetKeyName(9, "DocP")
        Me.imlIcon.Images.SetKeyName(10, "DocLocal")
        Me.imlIcon.Images.SetKeyName(11, "DocOutBound")
        '
        'tsrOperations
        '
        Me.tsrOperations.AutoSize = False
        Me.tsrOperations.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.trpddbutOperations, Me.tspSepOperations, Me.tspButDocOpen, Me.tspSepDocOpen, Me.tspButDocCheckOut, Me.tspButDocCnlCheckOut, Me.tspButDocCheckIn, Me.tspSepCheckIn, Me.tspButDocRename, Me.tspButDocDelete, Me.tspSepDelete, Me.tspddButRelated, Me.tspSepRelaDoc, Me.tspButDocRecords})
        Me.tsrOperations.Location = New System.Drawing.Point(0, 0)
        Me.tsrOperations.Name = "tsrOperations"
        Me.tsrOperations.Size = New System.Drawing.Size(460, 30)
        Me.tsrOperations.TabIndex = 1
        Me.tsrOperations.Text = "ToolStrip1"
        '
        'trpddbutOperations
        '
        Me.trpddbutOperations.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.trpddbutOperations.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tspMenuItemOpen, Me.tspMenuSepopendoc, Me.tspMenuItemCheckOut, Me.tspMenuItemCnlCheckOut, Me.tspMenuItemCheckIn, Me.tspMenuSepCheck, Me.tspMenuItemRename, Me.tspMenuItemMoveDoc, Me.tspMenuItemDelete, Me.tspMenuSepDelete, Me.tspMenuItemDocRelatedForm, Me.tspMenuItemDocRelatedDocs, Me.tspMenuItemDocDependStru, Me.tspMenuSepRelaDoc, Me.tspMenuItemRecords})
        Me.trpddbutOperations.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.trpddbutOperations.Name = "trpddbutOperations"
        Me.trpddbutOperations.Size = New System.Drawing.Size(45, 27)
        Me.trpddbutOperations.Tag = "Upload"
        Me.trpddbutOperations.Text = "操作"
        '
        'tspMenuItemOpen
        '
        Me.tspMenuItemOpen.Name = "tspMenuItemOpen"
        Me.tspMenuItemOpen.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemOpen.Tag = "DocOpen"
        Me.tspMenuItemOpen.Text = "打开"
        '
        'tspMenuSepopendoc
        '
        Me.tspMenuSepopendoc.Name = "tspMenuSepopendoc"
        Me.tspMenuSepopendoc.Size = New System.Drawing.Size(121, 6)
        '
        'tspMenuItemCheckOut
        '
        Me.tspMenuItemCheckOut.Name = "tspMenuItemCheckOut"
        Me.tspMenuItemCheckOut.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemCheckOut.Tag = "ChkOut"
        Me.tspMenuItemCheckOut.Text = "检出"
        '
        'tspMenuItemCnlCheckOut
        '
        Me.tspMenuItemCnlCheckOut.Name = "tspMenuItemCnlCheckOut"
        Me.tspMenuItemCnlCheckOut.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemCnlCheckOut.Tag = "CancelChkOut"
        Me.tspMenuItemCnlCheckOut.Text = "检出取消"
        '
        'tspMenuItemCheckIn
        '
        Me.tspMenuItemCheckIn.Name = "tspMenuItemCheckIn"
        Me.tspMenuItemCheckIn.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemCheckIn.Tag = "ChkIn"
        Me.tspMenuItemCheckIn.Text = "检入"
        '
        'tspMenuSepCheck
        '
        Me.tspMenuSepCheck.Name = "tspMenuSepCheck"
        Me.tspMenuSepCheck.Size = New System.Drawing.Size(121, 6)
        '
        'tspMenuItemRename
        '
        Me.tspMenuItemRename.Name = "tspMenuItemRename"
        Me.tspMenuItemRename.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemRename.Tag = "ReNameDoc"
        Me.tspMenuItemRename.Text = "重命名"
        '
        'tspMenuItemMoveDoc
        '
        Me.tspMenuItemMoveDoc.Name = "tspMenuItemMoveDoc"
        Me.tspMenuItemMoveDoc.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemMoveDoc.Tag = "ChangeDoc"
        Me.tspMenuItemMoveDoc.Text = "移动文档"
        '
        'tspMenuItemDelete
        '
        Me.tspMenuItemDelete.Name = "tspMenuItemDelete"
        Me.tspMenuItemDelete.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemDelete.Tag = "DeleteDoc"
        Me.tspMenuItemDelete.Text = "删除"
        '
        'tspMenuSepDelete
        '
        Me.tspMenuSepDelete.Name = "tspMenuSepDelete"
        Me.tspMenuSepDelete.Size = New System.Drawing.Size(121, 6)
        '
        'tspMenuItemDocRelatedForm
        '
        Me.tspMenuItemDocRelatedForm.Name = "tspMenuItemDocRelatedForm"
        Me.tspMenuItemDocRelatedForm.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemDocRelatedForm.Tag = "RelaForm"
        Me.tspMenuItemDocRelatedForm.Text = "相关单据"
        '
        'tspMenuItemDocRelatedDocs
        '
        Me.tspMenuItemDocRelatedDocs.Name = "tspMenuItemDocRelatedDocs"
        Me.tspMenuItemDocRelatedDocs.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemDocRelatedDocs.Tag = "RelaDocs"
        Me.tspMenuItemDocRelatedDocs.Text = "相关文档"
        '
        'tspMenuItemDocDependStru
        '
        Me.tspMenuItemDocDependStru.Name = "tspMenuItemDocDependStru"
        Me.tspMenuItemDocDependStru.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemDocDependStru.Tag = "DocDepStru"
        Me.tspMenuItemDocDependStru.Text = "依赖关系"
        '
        'tspMenuSepRelaDoc
        '
        Me.tspMenuSepRelaDoc.Name = "tspMenuSepRelaDoc"
        Me.tspMenuSepRelaDoc.Size = New System.Drawing.Size(121, 6)
        '
        'tspMenuItemRecords
        '
        Me.tspMenuItemRecords.Name = "tspMenuItemRecords"
        Me.tspMenuItemRecords.Size = New System.Drawing.Size(124, 22)
        Me.tspMenuItemRecords.Tag = "Reco"
        Me.tspMenuItemRecords.Text = "记录"
        '
        'tspSepOperations
        '
        Me.tspSepOperations.Name = "tspSepOperations"
        Me.tspSepOperations.Size = New System.Drawing.Size(6, 30)
        '
        'tspButDocOpen
        '
        Me.tspButDocOpen.Image = CType(resources.GetObject("tspButDocOpen.Image"), System.Drawing.Image)
        Me.tspButDocOpen.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocOpen.Name = "tspButDocOpen"
        Me.tspButDocOpen.Size = New System.Drawing.Size(52, 27)
        Me.tspButDocOpen.Tag = "DocOpen"
        Me.tspButDocOpen.Text = "打开"
        '
        'tspSepDocOpen
        '
        Me.tspSepDocOpen.Name = "tspSepDocOpen"
        Me.tspSepDocOpen.Size = New System.Drawing.Size(6, 30)
        '
        'tspButDocCheckOut
        '
        Me.tspButDocCheckOut.Image = CType(resources.GetObject("tspButDocCheckOut.Image"), System.Drawing.Image)
        Me.tspButDocCheckOut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocCheckOut.Name = "tspButDocCheckOut"
        Me.tspButDocCheckOut.Size = New System.Drawing.Size(52, 27)
        Me.tspButDocCheckOut.Tag = "ChkOut"
        Me.tspButDocCheckOut.Text = "检出"
        '
        'tspButDocCnlCheckOut
        '
        Me.tspButDocCnlCheckOut.Image = CType(resources.GetObject("tspButDocCnlCheckOut.Image"), System.Drawing.Image)
        Me.tspButDocCnlCheckOut.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocCnlCheckOut.Name = "tspButDocCnlCheckOut"
        Me.tspButDocCnlCheckOut.Size = New System.Drawing.Size(76, 27)
        Me.tspButDocCnlCheckOut.Tag = "CancelChkOut"
        Me.tspButDocCnlCheckOut.Text = "检出取消"
        '
        'tspButDocCheckIn
        '
        Me.tspButDocCheckIn.Image = CType(resources.GetObject("tspButDocCheckIn.Image"), System.Drawing.Image)
        Me.tspButDocCheckIn.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocCheckIn.Name = "tspButDocCheckIn"
        Me.tspButDocCheckIn.Size = New System.Drawing.Size(52, 27)
        Me.tspButDocCheckIn.Tag = "ChkIn"
        Me.tspButDocCheckIn.Text = "检入"
        '
        'tspSepCheckIn
        '
        Me.tspSepCheckIn.Name = "tspSepCheckIn"
        Me.tspSepCheckIn.Size = New System.Drawing.Size(6, 30)
        '
        'tspButDocRename
        '
        Me.tspButDocRename.Image = CType(resources.GetObject("tspButDocRename.Image"), System.Drawing.Image)
        Me.tspButDocRename.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocRename.Name = "tspButDocRename"
        Me.tspButDocRename.Size = New System.Drawing.Size(52, 27)
        Me.tspButDocRename.Tag = "ReNameDoc"
        Me.tspButDocRename.Text = "重命名"
        '
        'tspButDocDelete
        '
        Me.tspButDocDelete.Image = CType(resources.GetObject("tspButDocDelete.Image"), System.Drawing.Image)
        Me.tspButDocDelete.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocDelete.Name = "tspButDocDelete"
        Me.tspButDocDelete.Size = New System.Drawing.Size(52, 27)
        Me.tspButDocDelete.Tag = "DeleteDoc"
        Me.tspButDocDelete.Text = "删除"
        '
        'tspSepDelete
        '
        Me.tspSepDelete.Name = "tspSepDelete"
        Me.tspSepDelete.Size = New System.Drawing.Size(6, 30)
        '
        'tspddButRelated
        '
        Me.tspddButRelated.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tspButDocRelatedForm, Me.tspButDocRelatedDocs, Me.tspButDocDependStru})
        Me.tspddButRelated.Image = CType(resources.GetObject("tspddButRelated.Image"), System.Drawing.Image)
        Me.tspddButRelated.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspddButRelated.Name = "tspddButRelated"
        Me.tspddButRelated.Size = New System.Drawing.Size(61, 21)
        Me.tspddButRelated.Tag = "RelaForm"
        Me.tspddButRelated.Text = "关联"
        '
        'tspButDocRelatedForm
        '
        Me.tspButDocRelatedForm.Name = "tspButDocRelatedForm"
        Me.tspButDocRelatedForm.Size = New System.Drawing.Size(124, 22)
        Me.tspButDocRelatedForm.Tag = "RelaForm"
        Me.tspButDocRelatedForm.Text = "相关单据"
        '
        'tspButDocRelatedDocs
        '
        Me.tspButDocRelatedDocs.Name = "tspButDocRelatedDocs"
        Me.tspButDocRelatedDocs.Size = New System.Drawing.Size(124, 22)
        Me.tspButDocRelatedDocs.Tag = "RelaDocs"
        Me.tspButDocRelatedDocs.Text = "相关文档"
        '
        'tspButDocDependStru
        '
        Me.tspButDocDependStru.Name = "tspButDocDependStru"
        Me.tspButDocDependStru.Size = New System.Drawing.Size(124, 22)
        Me.tspButDocDependStru.Tag = "DocDepStru"
        Me.tspButDocDependStru.Text = "依赖关系"
        '
        'tspSepRelaDoc
        '
        Me.tspSepRelaDoc.Name = "tspSepRelaDoc"
        Me.tspSepRelaDoc.Size = New System.Drawing.Size(6, 30)
        '
        'tspButDocRecords
        '
        Me.tspButDocRecords.Image = CType(resources.GetObject("tspButDocRecords.Image"), System.Drawing.Image)
        Me.tspButDocRecords.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tspButDocRecords.Name = "tspButDocRecords"
        Me.tspButDocRecords.Size = New System.Drawing.Size(76, 21)
        Me.tspButDocRecords.Tag = "Reco"
        Me.tspButDocRecords.Text = "记录"
        '
        'UoData
        '
        Me.UoData.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UoData.BackColor = System.Drawing.SystemColors.Window
        Me.UoData.CurrentPageIndex = 1
        Me.UoData.Location = New System.Drawing.Point(0, 33)
        Me.UoData.MultiChecked = False
        Me.UoData.Name = "UoData"
        Me.UoData.PageOnTop = True
        Me.UoData.PreviewChecked = False
        Me.UoData.RefreshData = True
        Me.UoData.ShowMultiSelect = False
        Me.UoData.ShowPreviewSelect = True
        Me.UoData.ShowStatisticSelect = False
        Me.UoData.ShowTitle = False
        Me.UoData.Size = New System.Drawing.Size(460, 493)
        Me.UoData.StatisticChecked = False
        Me.UoData.TabIndex = 0
        '
        'ToolStripButton1
        '
        Me.ToolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripButton1.Image = CType(resources.GetObject("ToolStripButton1.Image"), System.Drawing.Image)
        Me.ToolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripButton1.Name = "ToolStripButton1"
        Me.ToolStripButton1.Size = New System.Drawing.Size(23, 22)
        Me.ToolStripButton1.Text = "相关文档"
        '
        'uo_DmsData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.Controls.Add(Me.splDms)
        Me.Name = "uo_DmsData"
        Me.Size = New System.Drawing.Size(664, 526)
        Me.splDms.Panel1.ResumeLayout(False)
        Me.splDms.Panel2.ResumeLayout(False)
        Me.splDms.ResumeLayout(False)
        Me.tsrOperations.ResumeLayout(False)
        Me.tsrOperations.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents splDms As System.Windows.Forms.SplitContainer
    Friend WithEvents UoData As Uo_PageData
    Friend WithEvents imlIcon As System.Windows.Forms.ImageList
    Friend WithEvents tsrOperations As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
    Private WithEvents tspButDocDelete As System.Windows.Forms.ToolStripButton
    Private WithEvents tspButDocOpen As System.Windows.Forms.ToolStripButton
    Private WithEvents tspButDocRename As System.Windows.Forms.ToolStripButton
    Private WithEvents tspButDocCheckIn As System.Windows.Forms.ToolStripButton
    Private WithEvents tspButDocCheckOut As System.Windows.Forms.ToolStripButton
    Private WithEvents tspButDocCnlCheckOut As System.Windows.Forms.ToolStripButton
    Private WithEvents tspddButRelated As System.Windows.Forms.ToolStripDropDownButton
    Private WithEvents tspButDocRelatedDocs As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspButDocRelatedForm As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspSepDocOpen As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspSepCheckIn As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspSepDelete As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspSepRelaDoc As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspButDocRecords As System.Windows.Forms.ToolStripButton
    Private WithEvents trpddbutOperations As System.Windows.Forms.ToolStripDropDownButton
    Private WithEvents tspMenuItemOpen As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuItemRename As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuItemCheckIn As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuItemCheckOut As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuItemCnlCheckOut As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuItemRecords As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuSepCheck As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspMenuSepopendoc As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspMenuItemDelete As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuSepDelete As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tspMenuItemDocRelatedForm As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuItemDocRelatedDocs As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents tspMenuSepRelaDoc As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tspSepOperations As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tspMenuItemMoveDoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tspMenuItemDocDependStru As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tspButDocDependStru As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tvwDms As Ocx11.MyTree

End Class
