Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

<System.Drawing.ToolboxBitmap(GetType(TreeView))> _
Partial Public Class MyTree

    '------------------ Cau hinh cay ------------------------
    'Chi cho phep chon các node ở cấp cuối cùng (Node nhánh)
    ''' <summary>
    ''' Chọn ở cấp cuối cùng. Cho phép chọn các node là node nhánh
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LeafOnly() As Boolean
        Get
            Return m_bLeafOnly
        End Get
        Set(ByVal bLeafOnly As Boolean)
            ' The setter does nothing while CheckBoxes is False, so LeafOnly only takes effect if
            ' it is set after CheckBoxes is turned on.
            If Not Me.CheckBoxes Then Exit Property
            If m_bLeafOnly = bLeafOnly Then Exit Property

            m_bLeafOnly = bLeafOnly
            ' Changing the mode reapplies the checkbox state image to every node that has
            ' children. Leaf nodes are left untouched.
            ShowOrHideCheckBoxes()
        End Set
    End Property
    Private m_bLeafOnly As Boolean

    'Cho phep chon nhieu Node
    ''' <summary>
    ''' Chọn được nhiều node
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MultiSelect() As Boolean
        Get
            Return m_bMultiSelect
        End Get
        Set(ByVal bMultiSelect As Boolean)
            ' MultiSelect has the same precondition as LeafOnly: it is ignored until CheckBoxes is
            ' True.
            If Not Me.CheckBoxes Then Exit Property
            If m_bMultiSelect = bMultiSelect Then Exit Property

            m_bMultiSelect = bMultiSelect
            ' Switching to multi-select drops the single tracked node. Switching back does not
            ' rebuild it, so CheckedNode stays Nothing until the next check change.
            If bMultiSelect Then
                m_oCheckedNode = Nothing
            End If
        End Set
    End Property
    Private m_bMultiSelect As Boolean

    ''' <summary>
    ''' Ẩn hoặc hiện checkbox
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowOrHideCheckBoxes()
        If Not Me.CheckBoxes Then Exit Sub
        If Me.Nodes.Count = 0 Then Exit Sub
        ShowOrHideCheckBoxes(Me.Nodes(0))
    End Sub

    Private Sub ShowOrHideCheckBoxes(ByVal node As TreeNode)
        Dim iIndex As Integer

        ' Siblings are walked in this loop and children by recursion. Only nodes with children get
        ' a state image: 0 hides their box in leaf-only mode, and 1 shows it.
        While Not (node Is Nothing)
            If node.FirstNode IsNot Nothing Then
                iIndex = CInt(IIf(m_bLeafOnly, 0, 1))
                SetNodeStateImageIndex(node, iIndex)
                ShowOrHideCheckBoxes(node.FirstNode)
            End If
            node = node.NextNode
        End While
    End Sub

    ''' <summary>
    ''' Trả về một Node tại thời điểm được chọn
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CheckedNode() As TreeNode
        Get
            Return m_oCheckedNode
        End Get
    End Property
    ''' <summary>
    ''' This field is only kept up to date in single-select mode, by SetCheckedNode.
    ''' </summary>
    Protected m_oCheckedNode As TreeNode

    ''' <summary>
    ''' Trả về một mảng các Node được chọn
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckedNodes() As TreeNode()
        'Mảng chứa node trả về
        Dim nodeList As TreeNode() = Nothing

        ' The result is Nothing, not an empty array, when checkboxes are off or when nothing is
        ' checked.
        If Me.CheckBoxes Then
            'Có hiện checkbox
            If m_bMultiSelect Then
                'Cho phep chon nhieu Node
                CheckedNodes(Me.Nodes, nodeList)
            Else
                'Chỉ Một Node được phép check
                If m_oCheckedNode IsNot Nothing Then
                    ' Single-select mode returns the tracked node and does not scan the tree.
                    nodeList = New TreeNode(0) {}
                    nodeList(0) = m_oCheckedNode
                End If
            End If
        End If
        Dim arry As TreeNode() = nodeList
        nodeList = Nothing
        Return arry
    End Function

    ''' <summary>
    ''' This is a depth-first walk, so a parent comes before its children. ByRef lets every level of
    ''' the recursion append to the same array.
    ''' </summary>
    Private Sub CheckedNodes(ByVal nodes As TreeNodeCollection, ByRef nodeList As TreeNode())
        Dim node As TreeNode
        For Each node In nodes
            'Nếu Node đó được kiểm tra
            If node.Checked Then
                If nodeList Is Nothing Then
                    nodeList = New TreeNode(0) {}
                Else
                    ReDim Preserve nodeList(UBound(nodeList) + 1)
                End If
                nodeList(UBound(nodeList)) = node
            End If
            If node.Nodes.Count > 0 Then
                CheckedNodes(node.Nodes, nodeList)
            End If
        Next
    End Sub

    'Điều chỉnh trạng thái của node theo index
    Private Shared Sub SetNodeStateImageIndex(ByVal node As TreeNode, ByVal index As Integer)
        Dim tvItem As Win32.TVITEMEX = New Win32.TVITEMEX()
        ' The node must already belong to a tree, because both its handle and node.TreeView are
        ' used.
        tvItem.hItem = node.Handle
        tvItem.mask = Win32.TVIF_HANDLE Or Win32.TVIF_STATE
        tvItem.stateMask = Win32.TVIS_STATEIMAGEMASK
        If index > 0 Then
            ' Bắt buộc Win32.TVIS_EX_DISABLED bằng giá trị, 
            '  bởi vì Win32.TVITEMEX.uStateEx ban đầu là đọc-chỉ với .Net
            Win32.SendMessage(node.TreeView.Handle, Win32.TVM_GETITEM, 0, tvItem)
            tvItem.state = &H1060
        Else
            tvItem.state = Win32.IndexToStateIndexMask(index)
        End If
        Win32.SendMessage(node.TreeView.Handle, Win32.TVM_SETITEM, 0, tvItem)
    End Sub


    ''' <summary>
    ''' Xu ly khi kich chuot
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnNodeMouseClick(ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        ' The base handler runs first, so NodeMouseClick subscribers see the click before the
        ' check state is toggled.
        MyBase.OnNodeMouseClick(e)
        If Not Me.CheckBoxes Then Exit Sub

        ' Clicking the node's label toggles its check. A click on the box itself is toggled by the
        ' control. Branch nodes are skipped in leaf-only mode.
        If (m_bLeafOnly And e.Node.FirstNode Is Nothing) Or Not m_bLeafOnly Then
            'Kiem tra xem click vao button hay khong?
            If e.Node.Bounds.Contains(e.X, e.Y) Then
                e.Node.Checked = (Not (e.Node.Checked))
            End If
        End If
    End Sub


    'Danh dau tat ca cac node trong cay bi thay doi
    Public Sub CheckedAllNodes(ByVal checked As Boolean)
        ' Only top-level nodes are changed here, not their descendants. In single-select mode the
        ' call does nothing.
        If Not Me.CheckBoxes Then Exit Sub
        'Chi xu ly cho truong hop dang cho phep chon nhieu muc
        If Not m_bMultiSelect Then Exit Sub
        If Me.GetNodeCount(False) = 0 Then Exit Sub

        Dim bChecked1 As Boolean
        Dim bHasChild As Boolean
        Dim node As TreeNode
        For Each node In Me.Nodes
            bHasChild = (node.GetNodeCount(False) > 0)
            If m_bLeafOnly AndAlso bHasChild Then
                bChecked1 = False
            Else
                bChecked1 = True
            End If
            If bChecked1 Then node.Checked = checked
        Next
    End Sub

    'Danh dau tat ca cac node con cua node bi thay doi
    Public Sub CheckedAllChildNodes(ByVal node As TreeNode, ByVal checked As Boolean)
        ' Only the node's direct children are changed, one level deep.
        If Not Me.CheckBoxes Then Exit Sub
        'Chi xu ly cho truong hop dang cho phep chon nhieu muc
        If Not m_bMultiSelect Then Exit Sub

        Dim bHasChild As Boolean = (node.GetNodeCount(False) > 0)
        If Not bHasChild Then Exit Sub

        Dim bChecked1 As Boolean
        Dim child As TreeNode
        For Each child In node.Nodes
            bHasChild = (child.GetNodeCount(False) > 0)
            If m_bLeafOnly AndAlso bHasChild Then
                bChecked1 = False
            Else
                bChecked1 = True
            End If
            If bChecked1 Then child.Checked = checked
        Next
    End Sub
    'Khai bao tham bien giong nhu ben duoi
    Public Function AddNode(ByVal node As TreeNode, Optional ByVal fkey As String = "", Optional ByVal noCheckBoxes As Boolean = False, Optional ByVal checked As Boolean = False) As Integer

        Dim pParentNode As TreeNodeCollection
        ' An empty or unknown fkey adds the node at the top level.
        pParentNode = Me.GetParentNodes(fkey)
        Dim iIndex As Integer
        iIndex = pParentNode.Add(node)
        Dim key As String
        key = node.Name
        ' The key is node.Name. A duplicate name replaces the map entry, and the earlier node
        ' stays in the tree but can no longer be found by key.
        If (m_hNode.ContainsKey(key)) = True Then
            m_hNode(key) = node

        Else
            m_hNode.Add(key, node)
        End If
        If Me.CheckBoxes = False Then
            ' Xet trueng hop Not CheckBoxes
            Return iIndex
        End If
        ' ShowCheckBox runs after the node is added, because hiding boxes needs the node's handle.
        Me.ShowCheckBox(node, noCheckBoxes, checked)
        ' Xet trueng hop showCheckbox
        AddNode = iIndex
    End Function
    ''' <summary>
    ''' Lay danh sach cay cha
    ''' </summary>
    ''' <param name="fkey">Khoá cha</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetParentNodes(ByVal fkey As String) As TreeNodeCollection
        Dim pParentNode As TreeNode = Nothing
        ' An empty or unknown parent key falls back to the root collection without raising an
        ' error.
        If Not String.IsNullOrEmpty(fkey) Then

            If m_hNode.ContainsKey(fkey) Then
                pParentNode = m_hNode(fkey)

            End If
        End If
        If pParentNode Is Nothing Then
            GetParentNodes = Me.Nodes
        Else
            GetParentNodes = pParentNode.Nodes
        End If
    End Function

    ''' <summary>
    ''' Them node
    ''' </summary>
    ''' <param name="key">Khoa xac dinh duy nhat</param>
    ''' <param name="text">Noi dung hien thi cuar Node</param>
    ''' <param name="parentNodes">TreeNodeCollection. Noi sẽ chứa thêm node</param>
    ''' <param name="icon">So thu logic cua hinh khi Node khong duoc chon, hoac xau chi duong dan day du cua file icon</param>
    ''' <param name="selectedIcon">So thu logic cua hinh khi Node duoc chon, hoac xau chi duong dan day du cua file icon</param>
    ''' <param name="NoCheckBoxes">Khong cho phep check vao node nay</param>
    ''' <param name="Expand">True: xổ ra tất cả các nhánh con</param>
    ''' <param name="checked">Đánh dấu node đang được chọn</param>
    ''' <param name="color">Mầu sắc node. Mặc định không đổi màu. Theo màu sắc của máy</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddNode(ByVal key As String,
              ByVal text As String,
              ByVal parentNodes As TreeNodeCollection,
              Optional ByVal icon As String = "",
              Optional ByVal selectedIcon As String = "",
              Optional ByVal NoCheckBoxes As Boolean = False,
              Optional ByVal Expand As Boolean = False,
              Optional ByVal checked As Boolean = False,
              Optional ByVal color As Drawing.Color = Nothing,
              Optional ByVal index As Integer = -1) As TreeNode
        Dim node As TreeNode
        ' An empty icon gives no image. A numeric icon is used as an image index, and any other
        ' text as an image key. An empty selectedIcon reuses icon.
        If Len(icon) = 0 Then
            'Truong hop khong quy dinh icon
            node = parentNodes.Add(key, text)
        ElseIf IsNumeric(icon) Then
            'icon la so thu dieu khien hinh Node
            node = parentNodes.Add(key, text,
                            CInt(icon), CInt(IIf(selectedIcon = "", icon, selectedIcon)))
        Else
            'icon la chuoi chi duong dan hinh anh
            node = parentNodes.Add(key, text, icon, CStr(IIf(selectedIcon = "", icon, selectedIcon)))
        End If
        node.ToolTipText = text
        ' A node given a position goes there among its siblings; -1 leaves it last.
        If index >= 0 Then
            node.Remove()
            parentNodes.Insert(index, node)
        End If

        'Luu key cay vao hash table
        If m_hNode.ContainsKey(key) = True Then
            m_hNode(key) = node
        Else
            m_hNode.Add(key, node)
        End If

        'Dat mau cho node neu co quy dinh mau
        Dim setcolor As Drawing.Color
        ' setcolor holds the default Color, the same as the parameter's default, so an omitted
        ' color leaves ForeColor unchanged.
        If color <> setcolor Then
            node.ForeColor = color
        End If

        'Mo rong cay neu duoc yeu cau
        If Expand Then node.Expand()

        'Khong phai show checkbox thi ket thuc
        If Not Me.CheckBoxes Then Return node

        'Co show checkbox
        ShowCheckBox(node, NoCheckBoxes, checked)
        Return node
    End Function
    ''' <summary>
    ''' Them node
    ''' </summary>
    ''' <param name="key">Khoa xac dinh duy nhat</param>
    ''' <param name="text">Noi dung hien thi cuar Node</param>
    ''' <param name="fkey">Khoa xac dinh node cha</param>
    ''' <param name="icon">So thu logic cua hinh khi Node khong duoc chon, hoac xau chi duong dan day du cua file icon</param>
    ''' <param name="selectedIcon">So thu logic cua hinh khi Node duoc chon, hoac xau chi duong dan day du cua file icon</param>
    ''' <param name="NoCheckBoxes">Khong cho phep check vao node nay</param>
    ''' <param name="Expand">True: xổ ra tất cả các nhánh con</param>
    ''' <param name="checked">Đánh dấu node đang được chọn</param>
    ''' <param name="color">Mầu sắc node. Mặc định không đổi màu. Theo màu sắc của máy</param>
    ''' <param name="index">The node's position among its siblings; -1 adds it last</param>
    ''' <returns></returns>
    Public Function AddNode(ByVal key As String,
        ByVal text As String,
        Optional ByVal fkey As String = "",
        Optional ByVal icon As String = "",
        Optional ByVal selectedIcon As String = "",
              Optional ByVal NoCheckBoxes As Boolean = False,
              Optional ByVal Expand As Boolean = False,
              Optional ByVal checked As Boolean = False,
              Optional ByVal color As Drawing.Color = Nothing,
              Optional ByVal index As Integer = -1) As TreeNode
        Dim pParentNodes As TreeNodeCollection = GetParentNodes(fkey)
        AddNode = AddNode(key, text, pParentNodes, icon, selectedIcon, NoCheckBoxes, Expand, checked, color, index)
    End Function

    ' Hien thi checkbox
    Private Sub ShowCheckBox(ByRef oNode As TreeNode, Optional ByVal NoCheckBoxes As Boolean = False, Optional ByVal checked As Boolean = False)
        ' Setting Checked here goes through OnBeforeCheck and OnAfterCheck. In single-select mode
        ' this unchecks the previous node and raises NodeCheckChanged.
        If checked Then
            Me.ExpandAllParent(oNode)
            Me.SelectedNode = oNode
            ' In leaf-only mode, a node added with NoCheckBoxes is never checked here.
            If (m_bLeafOnly And (Not NoCheckBoxes)) Or Not m_bLeafOnly Then
                oNode.Checked = checked
            End If
        End If

        'Neu trong trang thai chi co node nhanh cuoi duoc chon
        If m_bLeafOnly Then
            If NoCheckBoxes Then
                SetNodeStateImageIndex(oNode, 0)
            Else
                Me.HideParentCheckBoxes(oNode)
            End If
        End If
    End Sub


    'Set lai trang thai cua node cha
    Private Sub HideParentCheckBoxes(ByVal Node As TreeNode)
        If Node Is Nothing Then Exit Sub
        If Not m_bLeafOnly Then Exit Sub
        Dim ParentNode As TreeNode = Node.Parent
        While Not (ParentNode Is Nothing)
            'Chi cho phep nhung node con duoc phep chon
            SetNodeStateImageIndex(ParentNode, 0)
            ParentNode = ParentNode.Parent
        End While
    End Sub

    'Xổ ra tất cả các nhánh cha
    Public Sub ExpandAllParent(ByVal Node As TreeNode)
        ' Node must not be Nothing. Only its ancestors are expanded, not the node itself.
        Dim ParentNode = Node.Parent
        While Not ParentNode Is Nothing
            If Not ParentNode.IsExpanded Then
                ParentNode.Expand()
            End If
            ParentNode = ParentNode.Parent
        End While
    End Sub

    ''' <summary>
    ''' Xu ly truoc khi check
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnBeforeCheck(ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
        ' Subscribers run first. Even if they allow the check, branch nodes are still refused in
        ' leaf-only mode, and this also applies to programmatic Checked changes.
        MyBase.OnBeforeCheck(e)
        If Not Me.CheckBoxes Then Exit Sub

        'Neu Node check la Node nhanh thi khong cho phep
        If m_bLeafOnly And (Not e.Node.FirstNode Is Nothing) Then
            e.Cancel = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Xu ly sau khi check
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnAfterCheck(ByVal e As System.Windows.Forms.TreeViewEventArgs)
        MyBase.OnAfterCheck(e)
        If Not Me.CheckBoxes Then Exit Sub

        ' The single-select bookkeeping runs before the event, so handlers already see the updated
        ' CheckedNode.
        If Not m_bMultiSelect Then
            Me.SetCheckedNode(e.Node)
        End If
        Me.SelectedNode = e.Node

        ' The event is raised for every completed check change, including programmatic ones.
        RaiseEvent NodeCheckChanged(e.Node)
    End Sub

    'Xac dinh node dang dc check theo dang don
    Private Sub SetCheckedNode(ByVal node As TreeNode)
        'Chi cho phep mot node dang dc check
        If node.Checked Then 'Check node
            If Not (m_oCheckedNode Is Nothing) Then
                'Truong hop da co mot cai dang dc check roi
                If Not (m_oCheckedNode.Name = node.Name) Then
                    ' Unchecking re-enters OnAfterCheck, which sets m_oCheckedNode to Nothing. The
                    ' assignment below must therefore come after this line. The event fires for
                    ' the old node first, then for the new one.
                    m_oCheckedNode.Checked = False
                End If
            End If
            m_oCheckedNode = node
        Else
            'Truong hop node dang duoc uncheck
            m_oCheckedNode = Nothing
        End If
    End Sub

    'Khai node theo khóa
    Public Function GetNode(ByVal key As String) As TreeNode
        ' key must not be Nothing, because Dictionary lookups reject a null key.
        If m_hNode.ContainsKey(key) Then
            Return m_hNode(key)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Xoa node
    ''' </summary>
    ''' <param name="key">Khoa cua node can xoa</param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal key As String)
        Dim node As TreeNode
        node = GetNode(key)
        If Not (node Is Nothing) Then
            If node.Parent Is Nothing Then
                Me.Nodes.Remove(node)
            Else
                node.Parent.Nodes.Remove(node)
            End If
            ' Only the node's own key is dropped here. RemoveChild is the method that drops the
            ' keys of its descendants.
            m_hNode.Remove(key)
        End If

        ' The tracked node is cleared whenever its Name matches key, even when no node was found
        ' under that key.
        If m_oCheckedNode Is Nothing Then Exit Sub
        'Loai bo cai dang dc check
        If m_oCheckedNode.Name = key Then
            m_oCheckedNode = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Xóa node con theo khoá
    ''' </summary>
    ''' <param name="key"></param>
    ''' <remarks></remarks>
    Public Sub RemoveChild(ByVal key As String)
        Dim node As TreeNode
        node = GetNode(key)
        If node Is Nothing Then Exit Sub
        RemoveChild(node)
        node = Nothing
    End Sub
    ''' <summary>
    ''' Xóa node con theo node
    ''' </summary>
    ''' <param name="node"></param>
    ''' <remarks></remarks>
    Public Sub RemoveChild(ByVal node As TreeNode)
        If node.Nodes.Count <= 0 Then Exit Sub
        ' Keys are dropped before Clear so the children can still be enumerated. The node itself
        ' is kept.
        RemoveChildKey(node)

        node.Nodes.Clear()
    End Sub
    ''' <summary>
    ''' Xóa khóa nút con
    ''' </summary>
    ''' <param name="node">Nút cần xóa</param>
    ''' <remarks></remarks>
    Private Sub RemoveChildKey(ByVal node As TreeNode)
        If node.Nodes.Count <= 0 Then Exit Sub
        Dim child As TreeNode
        For Each child In node.Nodes
            If child.Nodes.Count > 0 Then
                RemoveChildKey(child)
            End If
            ' Only the map is changed here, never node.Nodes, so the enumeration stays valid.
            m_hNode.Remove(child.Name)
        Next
    End Sub

    ''' <summary>
    ''' Xoa tat ca cac node
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        m_hNode.Clear()
        Me.Nodes.Clear()
        m_oCheckedNode = Nothing
    End Sub

    'Trả về một node được chọn tại thời điểm
    Public Function CurrentNode() As TreeNode
        ' The result is Nothing when no node is selected.
        CurrentNode = CType(Me.SelectedNode, TreeNode)
    End Function

    ''' <summary>
    ''' Lay key theo node
    ''' </summary>
    ''' <param name="tn">Node con cần lấy khóa</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetKeyByNode(Optional ByRef tn As TreeNode = Nothing) As String
        If tn Is Nothing Then
            'Tra ve key cua node hien tai
            tn = Me.CurrentNode
        End If
        Dim key As String
        ' This is a linear scan by reference. It returns the first key mapped to the node, or ""
        ' when there is none or nothing is selected.
        For Each key In m_hNode.Keys
            Dim node As TreeNode
            node = m_hNode(key)
            If node Is tn Then
                Return key
            End If
        Next
        Return ""
    End Function

#Region "'------------ Truyen thong bao -----------------"
    'Khai bao thong bao
    Public Event NodeCheckChanged(ByVal node As TreeNode)
#End Region

#Region "'------------ Khong dung cho vao vung nay --------------"
    ''' <summary>
    ''' The map uses the default string comparer, so keys are case-sensitive.
    ''' </summary>
    Private m_hNode As New Dictionary(Of String, TreeNode)

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.ItemHeight = 16
        Me.HideSelection = False
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

    ''' <summary>Whether the owner draws the nodes' texts (the DrawNode event) instead of the tree.</summary>
    Public Property NeedDrawNodeCustom As Boolean
        Get
            Return DrawMode <> TreeViewDrawMode.Normal
        End Get
        Set(ByVal value As Boolean)
            DrawMode = If(value, TreeViewDrawMode.OwnerDrawText, TreeViewDrawMode.Normal)
        End Set
    End Property

    ''' <summary>
    ''' The selected node, also after the tree's window is gone: Mono's tree forgets its selection when a closed dialog
    ''' destroys its window, and the dialogs read the choice after they close, as on Windows.
    ''' </summary>
    Public Shadows Property SelectedNode As TreeNode
        Get
            If Not IsHandleCreated AndAlso MyBase.SelectedNode Is Nothing Then Return m_oSelectedBeforeDestroy
            Return MyBase.SelectedNode
        End Get
        Set(ByVal value As TreeNode)
            m_oSelectedBeforeDestroy = Nothing
            MyBase.SelectedNode = value
        End Set
    End Property
    Private m_oSelectedBeforeDestroy As TreeNode

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        m_oSelectedBeforeDestroy = MyBase.SelectedNode
        MyBase.OnHandleDestroyed(e)
    End Sub
End Class
