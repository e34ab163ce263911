<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SearchBoxControl
    Inherits System.Windows.Forms.UserControl

    'UserControl 重写 Dispose，以清理组件列表。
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SearchBoxControl))
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblResult = New System.Windows.Forms.Label
        Me.btnUp = New System.Windows.Forms.Button
        Me.btnDown = New System.Windows.Forms.Button
        Me.btnClear = New System.Windows.Forms.Button
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.txtContent = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 22)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Label1"
        '
        'lblResult
        '
        Me.lblResult.BackColor = System.Drawing.Color.LightGray
        Me.lblResult.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblResult.Location = New System.Drawing.Point(90, 0)
        Me.lblResult.MaximumSize = New System.Drawing.Size(300, 22)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Padding = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.lblResult.Size = New System.Drawing.Size(150, 22)
        Me.lblResult.TabIndex = 3
        Me.lblResult.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnUp
        '
        Me.btnUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnUp.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnUp.Image = CType(resources.GetObject("btnUp.Image"), System.Drawing.Image)
        Me.btnUp.Location = New System.Drawing.Point(240, 0)
        Me.btnUp.MaximumSize = New System.Drawing.Size(35, 22)
        Me.btnUp.MinimumSize = New System.Drawing.Size(35, 22)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(35, 22)
        Me.btnUp.TabIndex = 2
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'btnDown
        '
        Me.btnDown.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnDown.Image = CType(resources.GetObject("btnDown.Image"), System.Drawing.Image)
        Me.btnDown.Location = New System.Drawing.Point(275, 0)
        Me.btnDown.MaximumSize = New System.Drawing.Size(35, 22)
        Me.btnDown.MinimumSize = New System.Drawing.Size(35, 22)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(35, 22)
        Me.btnDown.TabIndex = 1
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'btnClear
        '
        Me.btnClear.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnClear.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnClear.ImageIndex = 0
        Me.btnClear.ImageList = Me.ImageList1
        Me.btnClear.Location = New System.Drawing.Point(310, 0)
        Me.btnClear.MaximumSize = New System.Drawing.Size(35, 22)
        Me.btnClear.MinimumSize = New System.Drawing.Size(35, 22)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(35, 22)
        Me.btnClear.TabIndex = 0
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'ImageList1
        '
        Me.ImageList1.Images.AddRange(New System.Drawing.Image() {CType(resources.GetObject("find"), System.Drawing.Image), CType(resources.GetObject("delete"), System.Drawing.Image)})
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "find")
        Me.ImageList1.Images.SetKeyName(1, "delete")
        '
        'txtContent
        '
        Me.txtContent.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtContent.Dock = System.Windows.Forms.DockStyle.Left
        Me.txtContent.Location = New System.Drawing.Point(0, 0)
        Me.txtContent.Name = "txtContent"
        Me.txtContent.Size = New System.Drawing.Size(90, 21)
        Me.txtContent.TabIndex = 5
        '
        'SearchBoxControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.Controls.Add(Me.txtContent)
        Me.Controls.Add(Me.lblResult)
        Me.Controls.Add(Me.btnUp)
        Me.Controls.Add(Me.btnDown)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.Label1)
        Me.Name = "SearchBoxControl"
        Me.Size = New System.Drawing.Size(345, 22)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents lblResult As System.Windows.Forms.Label
    Friend WithEvents txtContent As System.Windows.Forms.TextBox

End Class
