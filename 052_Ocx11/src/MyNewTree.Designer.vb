<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MyNewTree
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
    Public Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MyNewTree))
        Me.btnSearchNode = New System.Windows.Forms.Button
        Me.txtSearchNode = New System.Windows.Forms.TextBox
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.MyTree1 = New Ocx11.MyTree
        Me.SuspendLayout()
        '
        'btnSearchNode
        '
        Me.btnSearchNode.Image = CType(resources.GetObject("btnSearchNode.Image"), System.Drawing.Image)
        Me.btnSearchNode.Location = New System.Drawing.Point(95, -1)
        Me.btnSearchNode.Name = "btnSearchNode"
        Me.btnSearchNode.Size = New System.Drawing.Size(25, 23)
        Me.btnSearchNode.TabIndex = 0
        Me.btnSearchNode.UseVisualStyleBackColor = True
        '
        'txtSearchNode
        '
        Me.txtSearchNode.Location = New System.Drawing.Point(0, 0)
        Me.txtSearchNode.Name = "txtSearchNode"
        Me.txtSearchNode.Size = New System.Drawing.Size(100, 21)
        Me.txtSearchNode.TabIndex = 1
        '
        'ImageList1
        '
        Me.ImageList1.Images.AddRange(New System.Drawing.Image() {CType(resources.GetObject("treeFind.png"), System.Drawing.Image), CType(resources.GetObject("clear.png"), System.Drawing.Image)})
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "treeFind.png")
        Me.ImageList1.Images.SetKeyName(1, "clear.png")
        '
        'MyTree1
        '
        Me.MyTree1.HideSelection = False
        Me.MyTree1.ItemHeight = 16
        Me.MyTree1.LeafOnly = False
        Me.MyTree1.Location = New System.Drawing.Point(0, 27)
        Me.MyTree1.MultiSelect = False
        Me.MyTree1.Name = "MyTree1"
        Me.MyTree1.Scrollable = False
        Me.MyTree1.Size = New System.Drawing.Size(201, 183)
        Me.MyTree1.TabIndex = 0
        '
        'MyNewTree
        '
        Me.Controls.Add(Me.btnSearchNode)
        Me.Controls.Add(Me.txtSearchNode)
        Me.Controls.Add(Me.MyTree1)
        Me.Name = "MyNewTree"
        Me.Size = New System.Drawing.Size(202, 213)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSearchNode As System.Windows.Forms.Button
    Friend WithEvents txtSearchNode As System.Windows.Forms.TextBox
    Public WithEvents MyTree1 As Ocx11.MyTree
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

End Class
