<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_wf
    Inherits VeltaVia.BaseDialogForm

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

    '注意:  以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_wf))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.btnTask = New System.Windows.Forms.ToolStripButton
        Me.btnFlow = New System.Windows.Forms.ToolStripButton
        Me.btnTranTask = New System.Windows.Forms.ToolStripButton
        Me.btnJoin = New System.Windows.Forms.ToolStripButton
        Me.btnInsert = New System.Windows.Forms.ToolStripButton
        Me.btnEnd = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.btnProp = New System.Windows.Forms.ToolStripButton
        Me.btnDel = New System.Windows.Forms.ToolStripButton
        Me.tbalign = New System.Windows.Forms.ToolStripDropDownButton
        Me.tbLeft = New System.Windows.Forms.ToolStripMenuItem
        Me.tbRight = New System.Windows.Forms.ToolStripMenuItem
        Me.tbUp = New System.Windows.Forms.ToolStripMenuItem
        Me.tbDown = New System.Windows.Forms.ToolStripMenuItem
        Me.tbCenter = New System.Windows.Forms.ToolStripMenuItem
        Me.tbMiddle = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton
        Me.btnWfProp = New System.Windows.Forms.ToolStripMenuItem
        Me.btnCopyFrom = New System.Windows.Forms.ToolStripMenuItem
        Me.btnPrint = New System.Windows.Forms.ToolStripButton
        Me.label1 = New System.Windows.Forms.ToolStripLabel
        Me.txtTaskNode = New System.Windows.Forms.ToolStripTextBox
        Me.btnTaskNodeSearch = New System.Windows.Forms.ToolStripButton
        Me.btnSave = New System.Windows.Forms.ToolStripButton
        Me.btnClose = New System.Windows.Forms.ToolStripButton
        Me.picGraphic = New VeltaVia.ObtaTor.Uo_BaseGraphic
        Me.cms = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mTask = New System.Windows.Forms.ToolStripMenuItem
        Me.mRoute = New System.Windows.Forms.ToolStripMenuItem
        Me.mTranTask = New System.Windows.Forms.ToolStripMenuItem
        Me.mJointTask = New System.Windows.Forms.ToolStripMenuItem
        Me.mInTask = New System.Windows.Forms.ToolStripMenuItem
        Me.mProperty = New System.Windows.Forms.ToolStripMenuItem
        Me.mDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.mCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStrip1.SuspendLayout()
        Me.cms.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnTask, Me.btnFlow, Me.btnTranTask, Me.btnJoin, Me.btnInsert, Me.btnEnd, Me.ToolStripSeparator1, Me.btnProp, Me.btnDel, Me.tbalign, Me.ToolStripSeparator2, Me.ToolStripDropDownButton1, Me.btnPrint, Me.label1, Me.txtTaskNode, Me.btnTaskNodeSearch, Me.btnSave, Me.btnClose})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(888, 40)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btnTask
        '
        Me.btnTask.Image = CType(resources.GetObject("btnTask.Image"), System.Drawing.Image)
        Me.btnTask.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnTask.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnTask.Name = "btnTask"
        Me.btnTask.Size = New System.Drawing.Size(60, 37)
        Me.btnTask.Tag = "1"
        Me.btnTask.Text = "任务"
        Me.btnTask.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnTask.TextDirection = System.Windows.Forms.ToolStripTextDirection.Horizontal
        Me.btnTask.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnFlow
        '
        Me.btnFlow.Image = CType(resources.GetObject("btnFlow.Image"), System.Drawing.Image)
        Me.btnFlow.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnFlow.Name = "btnFlow"
        Me.btnFlow.Size = New System.Drawing.Size(36, 37)
        Me.btnFlow.Tag = "line"
        Me.btnFlow.Text = "路由"
        Me.btnFlow.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnTranTask
        '
        Me.btnTranTask.Image = CType(resources.GetObject("btnTranTask.Image"), System.Drawing.Image)
        Me.btnTranTask.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnTranTask.Name = "btnTranTask"
        Me.btnTranTask.Size = New System.Drawing.Size(60, 37)
        Me.btnTranTask.Tag = "6"
        Me.btnTranTask.Text = "转发任务"
        Me.btnTranTask.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnJoin
        '
        Me.btnJoin.Image = CType(resources.GetObject("btnJoin.Image"), System.Drawing.Image)
        Me.btnJoin.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnJoin.Name = "btnJoin"
        Me.btnJoin.Size = New System.Drawing.Size(48, 37)
        Me.btnJoin.Tag = "3"
        Me.btnJoin.Text = "接合点"
        Me.btnJoin.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnInsert
        '
        Me.btnInsert.Image = CType(resources.GetObject("btnInsert.Image"), System.Drawing.Image)
        Me.btnInsert.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.Size = New System.Drawing.Size(48, 37)
        Me.btnInsert.Tag = "4"
        Me.btnInsert.Text = "插入点"
        Me.btnInsert.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnEnd
        '
        Me.btnEnd.Image = CType(resources.GetObject("btnEnd.Image"), System.Drawing.Image)
        Me.btnEnd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnEnd.Name = "btnEnd"
        Me.btnEnd.Size = New System.Drawing.Size(48, 37)
        Me.btnEnd.Tag = "股权"
        Me.btnEnd.Text = "结束点"
        Me.btnEnd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 40)
        '
        'btnProp
        '
        Me.btnProp.Image = CType(resources.GetObject("btnProp.Image"), System.Drawing.Image)
        Me.btnProp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnProp.Name = "btnProp"
        Me.btnProp.Size = New System.Drawing.Size(36, 37)
        Me.btnProp.Tag = "workflowProp"
        Me.btnProp.Text = "属性"
        Me.btnProp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnDel
        '
        Me.btnDel.Image = CType(resources.GetObject("btnDel.Image"), System.Drawing.Image)
        Me.btnDel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDel.Name = "btnDel"
        Me.btnDel.Size = New System.Drawing.Size(36, 37)
        Me.btnDel.Tag = "deltail"
        Me.btnDel.Text = "删除"
        Me.btnDel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tbalign
        '
        Me.tbalign.AutoSize = False
        Me.tbalign.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbLeft, Me.tbRight, Me.tbUp, Me.tbDown, Me.tbCenter, Me.tbMiddle})
        Me.tbalign.Image = CType(resources.GetObject("tbalign.Image"), System.Drawing.Image)
        Me.tbalign.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.tbalign.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbalign.Name = "tbalign"
        Me.tbalign.Size = New System.Drawing.Size(45, 37)
        Me.tbalign.Tag = "10"
        Me.tbalign.Text = "对齐"
        Me.tbalign.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tbLeft
        '
        Me.tbLeft.Image = CType(resources.GetObject("tbLeft.Image"), System.Drawing.Image)
        Me.tbLeft.Name = "tbLeft"
        Me.tbLeft.Size = New System.Drawing.Size(152, 22)
        Me.tbLeft.Tag = "2"
        Me.tbLeft.Text = "左对齐"
        '
        'tbRight
        '
        Me.tbRight.Image = CType(resources.GetObject("tbRight.Image"), System.Drawing.Image)
        Me.tbRight.Name = "tbRight"
        Me.tbRight.Size = New System.Drawing.Size(152, 22)
        Me.tbRight.Tag = "1"
        Me.tbRight.Text = "右对齐"
        '
        'tbUp
        '
        Me.tbUp.Image = CType(resources.GetObject("tbUp.Image"), System.Drawing.Image)
        Me.tbUp.Name = "tbUp"
        Me.tbUp.Size = New System.Drawing.Size(152, 22)
        Me.tbUp.Tag = "3"
        Me.tbUp.Text = "上对齐"
        '
        'tbDown
        '
        Me.tbDown.Image = CType(resources.GetObject("tbDown.Image"), System.Drawing.Image)
        Me.tbDown.Name = "tbDown"
        Me.tbDown.Size = New System.Drawing.Size(152, 22)
        Me.tbDown.Tag = "4"
        Me.tbDown.Text = "下对齐"
        '
        'tbCenter
        '
        Me.tbCenter.Image = CType(resources.GetObject("tbCenter.Image"), System.Drawing.Image)
        Me.tbCenter.Name = "tbCenter"
        Me.tbCenter.Size = New System.Drawing.Size(152, 22)
        Me.tbCenter.Tag = "5"
        Me.tbCenter.Text = "纵向中对齐"
        '
        'tbMiddle
        '
        Me.tbMiddle.Image = CType(resources.GetObject("tbMiddle.Image"), System.Drawing.Image)
        Me.tbMiddle.Name = "tbMiddle"
        Me.tbMiddle.Size = New System.Drawing.Size(152, 22)
        Me.tbMiddle.Tag = "6"
        Me.tbMiddle.Text = "横向中对齐"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 40)
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnWfProp, Me.btnCopyFrom})
        Me.ToolStripDropDownButton1.Image = CType(resources.GetObject("ToolStripDropDownButton1.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(45, 37)
        Me.ToolStripDropDownButton1.Tag = "10"
        Me.ToolStripDropDownButton1.Text = "设置"
        Me.ToolStripDropDownButton1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnWfProp
        '
        Me.btnWfProp.Name = "btnWfProp"
        Me.btnWfProp.Size = New System.Drawing.Size(160, 22)
        Me.btnWfProp.Tag = "wfproperty"
        Me.btnWfProp.Text = "工作流属性"
        '
        'btnCopyFrom
        '
        Me.btnCopyFrom.Name = "btnCopyFrom"
        Me.btnCopyFrom.Size = New System.Drawing.Size(160, 22)
        Me.btnCopyFrom.Tag = "copyfrom"
        Me.btnCopyFrom.Text = "从其它模板复制"
        '
        'btnPrint
        '
        Me.btnPrint.Image = CType(resources.GetObject("btnPrint.Image"), System.Drawing.Image)
        Me.btnPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(36, 37)
        Me.btnPrint.Tag = "print"
        Me.btnPrint.Text = "打印"
        Me.btnPrint.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'label1
        '
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(32, 37)
        Me.label1.Tag = "label"
        Me.label1.Text = "节点:"
        '
        'txtTaskNode
        '
        Me.txtTaskNode.Name = "txtTaskNode"
        Me.txtTaskNode.Size = New System.Drawing.Size(100, 40)
        '
        'btnTaskNodeSearch
        '
        Me.btnTaskNodeSearch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnTaskNodeSearch.Image = CType(resources.GetObject("btnTaskNodeSearch.Image"), System.Drawing.Image)
        Me.btnTaskNodeSearch.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnTaskNodeSearch.Name = "btnTaskNodeSearch"
        Me.btnTaskNodeSearch.Size = New System.Drawing.Size(36, 37)
        Me.btnTaskNodeSearch.Tag = "nodesearch"
        Me.btnTaskNodeSearch.Text = "搜索"
        '
        'btnSave
        '
        Me.btnSave.Image = CType(resources.GetObject("btnSave.Image"), System.Drawing.Image)
        Me.btnSave.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(36, 37)
        Me.btnSave.Tag = "save"
        Me.btnSave.Text = "保存"
        Me.btnSave.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'btnClose
        '
        Me.btnClose.Image = CType(resources.GetObject("btnClose.Image"), System.Drawing.Image)
        Me.btnClose.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(36, 37)
        Me.btnClose.Tag = "close"
        Me.btnClose.Text = "关闭"
        Me.btnClose.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'picGraphic
        '
        Me.picGraphic.BackColor = System.Drawing.SystemColors.Window
        Me.picGraphic.ContextMenuStrip = Me.cms
        Me.picGraphic.CurrentL = Nothing
        Me.picGraphic.CurrentS = Nothing
        Me.picGraphic.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picGraphic.FisSelect = CType(0, Short)
        Me.picGraphic.IsLine = False
        Me.picGraphic.LinesNum = 0
        Me.picGraphic.Location = New System.Drawing.Point(0, 40)
        Me.picGraphic.Name = "picGraphic"
        Me.picGraphic.NodesNum = 0
        Me.picGraphic.ScrollH = 6000.0!
        Me.picGraphic.ScrollV = 8000.0!
        Me.picGraphic.Size = New System.Drawing.Size(888, 547)
        Me.picGraphic.TabIndex = 1
        Me.picGraphic.Tag = "figure"
        Me.picGraphic.Use = False
        '
        'cms
        '
        Me.cms.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mTask, Me.mRoute, Me.mTranTask, Me.mJointTask, Me.mInTask, Me.mProperty, Me.mDelete, Me.mCopy})
        Me.cms.Name = "cms"
        Me.cms.Size = New System.Drawing.Size(125, 180)
        '
        'mTask
        '
        Me.mTask.Image = CType(resources.GetObject("mTask.Image"), System.Drawing.Image)
        Me.mTask.Name = "mTask"
        Me.mTask.Size = New System.Drawing.Size(124, 22)
        Me.mTask.Tag = "1"
        Me.mTask.Text = "任务"
        '
        'mRoute
        '
        Me.mRoute.Image = CType(resources.GetObject("mRoute.Image"), System.Drawing.Image)
        Me.mRoute.Name = "mRoute"
        Me.mRoute.Size = New System.Drawing.Size(124, 22)
        Me.mRoute.Tag = "0"
        Me.mRoute.Text = "路由"
        '
        'mTranTask
        '
        Me.mTranTask.Image = CType(resources.GetObject("mTranTask.Image"), System.Drawing.Image)
        Me.mTranTask.Name = "mTranTask"
        Me.mTranTask.Size = New System.Drawing.Size(124, 22)
        Me.mTranTask.Tag = "5"
        Me.mTranTask.Text = "转发任务"
        '
        'mJointTask
        '
        Me.mJointTask.Image = CType(resources.GetObject("mJointTask.Image"), System.Drawing.Image)
        Me.mJointTask.Name = "mJointTask"
        Me.mJointTask.Size = New System.Drawing.Size(124, 22)
        Me.mJointTask.Tag = "2"
        Me.mJointTask.Text = "结合点"
        '
        'mInTask
        '
        Me.mInTask.Image = CType(resources.GetObject("mInTask.Image"), System.Drawing.Image)
        Me.mInTask.Name = "mInTask"
        Me.mInTask.Size = New System.Drawing.Size(124, 22)
        Me.mInTask.Tag = "3"
        Me.mInTask.Text = "插入点"
        '
        'mProperty
        '
        Me.mProperty.Image = CType(resources.GetObject("mProperty.Image"), System.Drawing.Image)
        Me.mProperty.Name = "mProperty"
        Me.mProperty.Size = New System.Drawing.Size(124, 22)
        Me.mProperty.Tag = ""
        Me.mProperty.Text = "属性"
        '
        'mDelete
        '
        Me.mDelete.Image = CType(resources.GetObject("mDelete.Image"), System.Drawing.Image)
        Me.mDelete.Name = "mDelete"
        Me.mDelete.Size = New System.Drawing.Size(124, 22)
        Me.mDelete.Tag = ""
        Me.mDelete.Text = "删除"
        '
        'mCopy
        '
        Me.mCopy.Name = "mCopy"
        Me.mCopy.Size = New System.Drawing.Size(124, 22)
        Me.mCopy.Tag = ""
        Me.mCopy.Text = "复制"
        '
        'frmDgn_wf
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(888, 587)
        Me.Controls.Add(Me.picGraphic)
        Me.Controls.Add(Me.ToolStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.Name = "frmDgn_wf"
        Me.Tag = "flow"
        Me.Text = "工作流设计"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.cms.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Private WithEvents btnTask As System.Windows.Forms.ToolStripButton
    Private WithEvents btnFlow As System.Windows.Forms.ToolStripButton
    Private WithEvents btnTranTask As System.Windows.Forms.ToolStripButton
    Private WithEvents btnJoin As System.Windows.Forms.ToolStripButton
    Private WithEvents btnInsert As System.Windows.Forms.ToolStripButton
    Private WithEvents btnEnd As System.Windows.Forms.ToolStripButton
    Private WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents btnProp As System.Windows.Forms.ToolStripButton
    Private WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents btnDel As System.Windows.Forms.ToolStripButton
    Private WithEvents btnPrint As System.Windows.Forms.ToolStripButton
    Private WithEvents btnSave As System.Windows.Forms.ToolStripButton
    Private WithEvents btnClose As System.Windows.Forms.ToolStripButton
    Private WithEvents picGraphic As VeltaVia.ObtaTor.Uo_BaseGraphic
    Private WithEvents cms As System.Windows.Forms.ContextMenuStrip
    Private WithEvents mTask As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mRoute As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mTranTask As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mJointTask As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mInTask As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mProperty As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents mDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbUp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbDown As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbCenter As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbMiddle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbalign As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnWfProp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCopyFrom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtTaskNode As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents btnTaskNodeSearch As System.Windows.Forms.ToolStripButton
    Friend WithEvents label1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents mCopy As System.Windows.Forms.ToolStripMenuItem
End Class
