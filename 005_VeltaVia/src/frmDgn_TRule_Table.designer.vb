<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDgn_TRule_Table
    Inherits BaseDialogForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents grd As Ocx11.MyGrid
    Private WithEvents Frame2 As System.Windows.Forms.GroupBox
    Private WithEvents grdYtables As Ocx11.MyGrid
    Private WithEvents grdNtables As Ocx11.MyGrid
    Private WithEvents cmdDelAll As System.Windows.Forms.Button
    Private WithEvents cmdAddAll As System.Windows.Forms.Button
    Private WithEvents cmdAdd As System.Windows.Forms.Button
    Private WithEvents cmdDel As System.Windows.Forms.Button
    Private WithEvents tv As Ocx11.MyTree
    Private WithEvents Label3 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Frame1 As System.Windows.Forms.GroupBox
    Private WithEvents cmdAddJoin As System.Windows.Forms.Button
    Private WithEvents cmdDelJoin As System.Windows.Forms.Button
    Private WithEvents cmdCancel As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents imlTreeIcons As System.Windows.Forms.ImageList
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4, DataGridViewCellStyle5, DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11, DataGridViewCellStyle12, DataGridViewCellStyle1, DataGridViewCellStyle2, DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDgn_TRule_Table))
        DataGridViewCellStyle11 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle12 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle1 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle2 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle3 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle4 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle5 = New System.Windows.Forms.DataGridViewCellStyle()
        DataGridViewCellStyle6 = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Frame2 = New System.Windows.Forms.GroupBox()
        Me.grd = New Ocx11.MyGrid()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.spt1 = New System.Windows.Forms.SplitContainer()
        Me.spt2 = New System.Windows.Forms.SplitContainer()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tv = New Ocx11.MyTree()
        Me.imlTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.uo_Search = New Ocx11.SearchBoxControl()
        Me.grdNtables = New Ocx11.MyGrid()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.cmdDelAll = New System.Windows.Forms.Button()
        Me.cmdAddAll = New System.Windows.Forms.Button()
        Me.cmdDel = New System.Windows.Forms.Button()
        Me.grdYtables = New Ocx11.MyGrid()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdAddJoin = New System.Windows.Forms.Button()
        Me.cmdDelJoin = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.Frame2.SuspendLayout()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame1.SuspendLayout()
        Me.spt1.Panel1.SuspendLayout()
        Me.spt1.Panel2.SuspendLayout()
        Me.spt1.SuspendLayout()
        Me.spt2.Panel1.SuspendLayout()
        Me.spt2.Panel2.SuspendLayout()
        Me.spt2.SuspendLayout()
        CType(Me.grdNtables, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdYtables, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Frame2
        '
        Me.Frame2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame2.BackColor = System.Drawing.SystemColors.Control
        Me.Frame2.Controls.Add(Me.grd)
        Me.Frame2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame2.Location = New System.Drawing.Point(8, 354)
        Me.Frame2.Name = GetMyStr(120020)
        Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame2.Size = New System.Drawing.Size(799, 153)
        Me.Frame2.TabIndex = 10
        Me.Frame2.TabStop = False
        Me.Frame2.Tag = GetMyStr(120036)
        Me.Frame2.Text = GetMyStr(120050)
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        DataGridViewCellStyle13.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grd.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle13
        Me.grd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grd.AutoSort = True
        Me.grd.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grd.ChkMultiSelect = False
        Me.grd.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle8.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle8.Font = New System.Drawing.Font(GetMyStr(120072), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle8
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grd.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grd.ImageValue = Nothing
        Me.grd.Location = New System.Drawing.Point(10, 18)
        Me.grd.MultiSelectChecked = False
        Me.grd.Name = GetMyStr(120080)
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font(GetMyStr(120090), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grd.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.grd.RowHeadersVisible = False
        Me.grd.RowHeadersWidth = 30
        DataGridViewCellStyle10.BackColor = System.Drawing.SystemColors.Window
        Me.grd.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.grd.RowTemplate.Height = 23
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grd.Size = New System.Drawing.Size(781, 127)
        Me.grd.TabIndex = 14
        Me.grd.Value = Nothing
        Me.grd.ValueIsIcon = False
        '
        'Frame1
        '
        Me.Frame1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.spt1)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(8, 4)
        Me.Frame1.Name = GetMyStr(120098)
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(799, 345)
        Me.Frame1.TabIndex = 5
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = GetMyStr(120114)
        Me.Frame1.Text = GetMyStr(120128)
        '
        'spt1
        '
        Me.spt1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.spt1.Location = New System.Drawing.Point(10, 16)
        Me.spt1.Name = GetMyStr(120152)
        '
        'spt1.Panel1
        '
        Me.spt1.Panel1.Controls.Add(Me.spt2)
        '
        'spt1.Panel2
        '
        Me.spt1.Panel2.Controls.Add(Me.grdYtables)
        Me.spt1.Panel2.Controls.Add(Me.Label2)
        Me.spt1.Size = New System.Drawing.Size(781, 323)
        Me.spt1.SplitterDistance = 549
        Me.spt1.TabIndex = 18
        '
        'spt2
        '
        Me.spt2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.spt2.Location = New System.Drawing.Point(0, 0)
        Me.spt2.Name = GetMyStr(120164)
        '
        'spt2.Panel1
        '
        Me.spt2.Panel1.Controls.Add(Me.Label3)
        Me.spt2.Panel1.Controls.Add(Me.tv)
        '
        'spt2.Panel2
        '
        Me.spt2.Panel2.Controls.Add(Me.uo_Search)
        Me.spt2.Panel2.Controls.Add(Me.grdNtables)
        Me.spt2.Panel2.Controls.Add(Me.Label1)
        Me.spt2.Panel2.Controls.Add(Me.cmdAdd)
        Me.spt2.Panel2.Controls.Add(Me.cmdDelAll)
        Me.spt2.Panel2.Controls.Add(Me.cmdAddAll)
        Me.spt2.Panel2.Controls.Add(Me.cmdDel)
        Me.spt2.Size = New System.Drawing.Size(549, 323)
        Me.spt2.SplitterDistance = 205
        Me.spt2.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(6, 8)
        Me.Label3.Name = GetMyStr(120176)
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(101, 12)
        Me.Label3.TabIndex = 11
        Me.Label3.Tag = GetMyStr(120192)
        Me.Label3.Text = GetMyStr(120206)
        '
        'tv
        '
        Me.tv.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tv.HideSelection = False
        Me.tv.ImageIndex = 0
        Me.tv.ImageList = Me.imlTreeIcons
        Me.tv.ItemHeight = 16
        Me.tv.LeafOnly = False
        Me.tv.Location = New System.Drawing.Point(3, 27)
        Me.tv.MultiSelect = False
        Me.tv.Name = GetMyStr(120232)
        Me.tv.SelectedImageIndex = 0
        Me.tv.Size = New System.Drawing.Size(199, 293)
        Me.tv.TabIndex = 15
        '
        'imlTreeIcons
        '
        Me.imlTreeIcons.ImageStream = CType(resources.GetObject(GetMyStr(120240)), System.Windows.Forms.ImageListStreamer)
        Me.imlTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imlTreeIcons.Images.SetKeyName(0, GetMyStr(120292))
        Me.imlTreeIcons.Images.SetKeyName(1, GetMyStr(120308))
        '
        'uo_Search
        '
        Me.uo_Search.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.uo_Search.BackColor = System.Drawing.SystemColors.Control
        Me.uo_Search.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.uo_Search.Grid = Nothing
        Me.uo_Search.ImeMode = System.Windows.Forms.ImeMode.[On]
        Me.uo_Search.Location = New System.Drawing.Point(79, 4)
        Me.uo_Search.Margin = New System.Windows.Forms.Padding(0)
        Me.uo_Search.Name = GetMyStr(120318)
        Me.uo_Search.Size = New System.Drawing.Size(198, 21)
        Me.uo_Search.TabIndex = 19
        '
        'grdNtables
        '
        Me.grdNtables.AllowUserToAddRows = False
        Me.grdNtables.AllowUserToDeleteRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdNtables.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.grdNtables.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdNtables.AutoSort = True
        Me.grdNtables.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdNtables.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdNtables.ChkMultiSelect = False
        Me.grdNtables.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle12.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle12.Font = New System.Drawing.Font(GetMyStr(120340), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdNtables.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.grdNtables.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdNtables.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdNtables.ImageValue = Nothing
        Me.grdNtables.Location = New System.Drawing.Point(6, 27)
        Me.grdNtables.MultiSelectChecked = False
        Me.grdNtables.Name = GetMyStr(120348)
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font(GetMyStr(120372), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdNtables.RowHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdNtables.RowHeadersWidth = 30
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        Me.grdNtables.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.grdNtables.RowTemplate.Height = 23
        Me.grdNtables.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdNtables.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdNtables.Size = New System.Drawing.Size(271, 293)
        Me.grdNtables.TabIndex = 16
        Me.grdNtables.Value = Nothing
        Me.grdNtables.ValueIsIcon = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(4, 7)
        Me.Label1.Name = GetMyStr(120380)
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(101, 12)
        Me.Label1.TabIndex = 9
        Me.Label1.Tag = GetMyStr(120396)
        Me.Label1.Text = GetMyStr(120410)
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(283, 106)
        Me.cmdAdd.Name = GetMyStr(120436)
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(57, 25)
        Me.cmdAdd.TabIndex = 7
        Me.cmdAdd.Text = GetMyStr(120452)
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'cmdDelAll
        '
        Me.cmdDelAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDelAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDelAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDelAll.Location = New System.Drawing.Point(283, 168)
        Me.cmdDelAll.Name = GetMyStr(120458)
        Me.cmdDelAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDelAll.Size = New System.Drawing.Size(57, 25)
        Me.cmdDelAll.TabIndex = 13
        Me.cmdDelAll.Text = GetMyStr(120480)
        Me.cmdDelAll.UseVisualStyleBackColor = True
        '
        'cmdAddAll
        '
        Me.cmdAddAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddAll.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddAll.Location = New System.Drawing.Point(283, 73)
        Me.cmdAddAll.Name = GetMyStr(120488)
        Me.cmdAddAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddAll.Size = New System.Drawing.Size(57, 25)
        Me.cmdAddAll.TabIndex = 12
        Me.cmdAddAll.Text = GetMyStr(120510)
        Me.cmdAddAll.UseVisualStyleBackColor = True
        '
        'cmdDel
        '
        Me.cmdDel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDel.Location = New System.Drawing.Point(283, 137)
        Me.cmdDel.Name = GetMyStr(120518)
        Me.cmdDel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDel.Size = New System.Drawing.Size(57, 25)
        Me.cmdDel.TabIndex = 6
        Me.cmdDel.Text = GetMyStr(120534)
        Me.cmdDel.UseVisualStyleBackColor = True
        '
        'grdYtables
        '
        Me.grdYtables.AllowUserToAddRows = False
        Me.grdYtables.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdYtables.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        Me.grdYtables.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdYtables.AutoSort = True
        Me.grdYtables.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdYtables.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdYtables.ChkMultiSelect = False
        Me.grdYtables.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font(GetMyStr(120540), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdYtables.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.grdYtables.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdYtables.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdYtables.ImageValue = Nothing
        Me.grdYtables.Location = New System.Drawing.Point(5, 27)
        Me.grdYtables.MultiSelectChecked = False
        Me.grdYtables.Name = GetMyStr(120548)
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font(GetMyStr(120572), 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdYtables.RowHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.grdYtables.RowHeadersWidth = 30
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        Me.grdYtables.RowsDefaultCellStyle = DataGridViewCellStyle6
        Me.grdYtables.RowTemplate.Height = 23
        Me.grdYtables.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdYtables.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdYtables.Size = New System.Drawing.Size(220, 293)
        Me.grdYtables.TabIndex = 17
        Me.grdYtables.Value = Nothing
        Me.grdYtables.ValueIsIcon = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(3, 7)
        Me.Label2.Name = GetMyStr(120580)
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(101, 12)
        Me.Label2.TabIndex = 8
        Me.Label2.Tag = GetMyStr(120596)
        Me.Label2.Text = GetMyStr(120610)
        '
        'cmdAddJoin
        '
        Me.cmdAddJoin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddJoin.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAddJoin.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAddJoin.Enabled = False
        Me.cmdAddJoin.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAddJoin.Location = New System.Drawing.Point(8, 514)
        Me.cmdAddJoin.Name = GetMyStr(120636)
        Me.cmdAddJoin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAddJoin.Size = New System.Drawing.Size(81, 25)
        Me.cmdAddJoin.TabIndex = 4
        Me.cmdAddJoin.Tag = GetMyStr(120660)
        Me.cmdAddJoin.Text = GetMyStr(120674)
        Me.cmdAddJoin.UseVisualStyleBackColor = True
        '
        'cmdDelJoin
        '
        Me.cmdDelJoin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDelJoin.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDelJoin.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdDelJoin.Enabled = False
        Me.cmdDelJoin.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdDelJoin.Location = New System.Drawing.Point(96, 514)
        Me.cmdDelJoin.Name = GetMyStr(120694)
        Me.cmdDelJoin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdDelJoin.Size = New System.Drawing.Size(81, 25)
        Me.cmdDelJoin.TabIndex = 3
        Me.cmdDelJoin.Tag = GetMyStr(120718)
        Me.cmdDelJoin.Text = GetMyStr(120732)
        Me.cmdDelJoin.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(726, 513)
        Me.cmdCancel.Name = GetMyStr(120758)
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(81, 25)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Tag = GetMyStr(120780)
        Me.cmdCancel.Text = GetMyStr(120786)
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOk.Location = New System.Drawing.Point(639, 514)
        Me.cmdOk.Name = GetMyStr(120802)
        Me.cmdOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOk.Size = New System.Drawing.Size(81, 25)
        Me.cmdOk.TabIndex = 0
        Me.cmdOk.Tag = GetMyStr(120816)
        Me.cmdOk.Text = GetMyStr(120822)
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'frmDgn_TRule_Table
        '
        Me.AcceptButton = Me.cmdOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(813, 550)
        Me.Controls.Add(Me.Frame2)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.cmdAddJoin)
        Me.Controls.Add(Me.cmdDelJoin)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.Location = New System.Drawing.Point(184, 250)
        Me.MaximizeBox = True
        Me.MinimumSize = New System.Drawing.Size(829, 588)
        Me.Name = GetMyStr(120830)
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Tag = GetMyStr(120870)
        Me.Text = GetMyStr(120886)
        Me.Frame2.ResumeLayout(False)
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame1.ResumeLayout(False)
        Me.spt1.Panel1.ResumeLayout(False)
        Me.spt1.Panel2.ResumeLayout(False)
        Me.spt1.Panel2.PerformLayout()
        Me.spt1.ResumeLayout(False)
        Me.spt2.Panel1.ResumeLayout(False)
        Me.spt2.Panel1.PerformLayout()
        Me.spt2.Panel2.ResumeLayout(False)
        Me.spt2.Panel2.PerformLayout()
        Me.spt2.ResumeLayout(False)
        CType(Me.grdNtables, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdYtables, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents spt1 As System.Windows.Forms.SplitContainer
    Friend WithEvents spt2 As System.Windows.Forms.SplitContainer
    Friend WithEvents uo_Search As Ocx11.SearchBoxControl
End Class
