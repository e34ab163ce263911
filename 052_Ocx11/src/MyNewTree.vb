' Wraps a MyTree in a control with a search box and button, passing its select, expand and
' double-click events on and handing node adding, lookup and removal to it. Searching works in one
' of two modes chosen by CreateNewTree. By default, each node whose trimmed text contains the
' search text, ignoring case, is painted gold and its ancestors are expanded. With CreateNewTree
' set, the tree's nodes are moved into m_oOldTree and replaced by a pruned copy holding only
' matches and the nodes above them. m_bSearch switches the button between searching and emptying
' the text, m_bSearchAgain stops Enter from filtering twice, and an empty search box returns
' everything to search mode.
Imports System.Windows.Forms

Public Class MyNewTree
    Dim m_oSelectedNode As TreeNode
    Dim m_oImageList As ImageList
    Dim m_bShowSearch As Boolean
    ''' <summary>
    ''' True while the button runs a search (image 0); set False after a search, when the button
    ''' instead empties the search text (image 1).
    ''' </summary>
    Dim m_bSearch As Boolean = True
    Dim m_bScrollable As Boolean
    Dim m_bCreateTree As Boolean = False
    ''' <summary>
    ''' Set by NewTree so that Enter does not filter again; reset by any text change or by Clear.
    ''' </summary>
    Dim m_bSearchAgain As Boolean = False
    ''' <summary>
    ''' Holds the original, unfiltered nodes while a filtered tree is shown; Nothing when no filter
    ''' is active.
    ''' </summary>
    Dim m_oOldTree As MyTree
    ''' <summary>
    ''' Name of the node to reselect after nodes are moved between trees, captured before each move.
    ''' </summary>
    Dim m_sSelectedNode As String

    Public Event AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
    Public Event BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)
    Public Event AfterExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
    Public Event NodeMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)

    <System.ComponentModel.DefaultValue(False)> _
    Public Property ShowSearch As Boolean
        Get
            Return m_bShowSearch
        End Get
        Set(ByVal value As Boolean)
            m_bShowSearch = value
            IsShowSearch(m_bShowSearch)
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Chooses filter mode for searches; it is read only when a search runs, so changing it does
    ''' not rebuild what is already shown.
    ''' </summary>
    Public Property CreateNewTree As Boolean
        Get
            Return m_bCreateTree
        End Get
        Set(ByVal value As Boolean)
            m_bCreateTree = value
        End Set
    End Property


    Public Property SelectedNode As TreeNode
        Get
            ' Returns the last value set here, not MyTree1's live selection, so it can differ
            ' after the user clicks a node.
            Return m_oSelectedNode
        End Get
        Set(value As TreeNode)
            m_oSelectedNode = value
            MyTree1.SelectedNode = m_oSelectedNode
        End Set
    End Property
    Public ReadOnly Property Nodes As TreeNodeCollection
        Get
            ' While a filtered tree is shown this is the filtered collection; the full nodes sit
            ' in m_oOldTree.
            Nodes = MyTree1.Nodes()
        End Get
    End Property

    Public Property ImgTreeList As ImageList
        Get
            Return m_oImageList
        End Get
        Set(ByVal value As ImageList)
            m_oImageList = value
            MyTree1.ImageList = m_oImageList
            Invalidate()
        End Set
    End Property
    Public Property Scrollable As Boolean
        Get
            Return m_bScrollable
        End Get
        Set(ByVal value As Boolean)
            m_bScrollable = value
            MyTree1.Scrollable = m_bScrollable
        End Set
    End Property

    Public Sub IsShowSearch(ByVal IsShowSearch As Boolean)

        If IsShowSearch = True Then
            txtSearchNode.Show()
            btnSearchNode.Show()
            ' Moves the tree down 27 pixels so it sits below the search box and button.
            MyTree1.Location = New Point(0, 27)
        Else
            txtSearchNode.Hide()
            btnSearchNode.Hide()
            MyTree1.Location = New Point(0, 0)
        End If

    End Sub

    Private Sub btnSearchNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearchNode.Click
        If m_bSearch = True Then
            If txtSearchNode.Text = "" Then Exit Sub

            ' In filter mode the saved tree is not restored here first, so a click filters
            ' whatever MyTree1 currently shows.
            If m_bCreateTree = True Then
                NewTree()
            Else
                'clear previously searched nodes
                ClearSearchedNodes(MyTree1.Nodes)
                'search
                SearchNode(MyTree1.Nodes)
            End If

            m_bSearch = False
            btnSearchNode.Image = ImageList1.Images(1)
        Else
            ' Second click: emptying the text fires txtSearchNode_TextChanged, which restores
            ' search mode and the first button image.
            txtSearchNode.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Passes MyTree1 on as sender, not this control; the other forwarded events do the same.
    ''' </summary>
    Private Sub MyTree1_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles MyTree1.AfterSelect
        RaiseEvent AfterSelect(sender, e)
    End Sub

    Private Sub SearchNode(ByVal nodes As TreeNodeCollection)

        If txtSearchNode.Text = "" Then Exit Sub

        Dim oNode As TreeNode
        ' Node text is trimmed but the search text is not, and case is ignored: node text " Apple
        ' " with search "pp" compares "APPLE" with "PP" and matches. Children are searched whether
        ' or not their parent matched.
        For Each oNode In nodes
            'if there is a match
            If InStr(UCase(Trim(oNode.Text)), UCase(txtSearchNode.Text)) > 0 Then
                'expand its parent if any
                ExpandAncestor(oNode)
                'change its background
                oNode.BackColor = Color.Gold
            End If
            'recursive function
            If oNode.Nodes.Count > 0 Then
                SearchNode(oNode.Nodes)
            End If
        Next
    End Sub
    'Expand all ancestors of the matching node
    Private Sub ExpandAncestor(ByVal node As TreeNode)

        Dim oParent As TreeNode
        'expand the parent
        oParent = node.Parent
        ' Climbs to the root, expanding each ancestor so the match is visible; a root-level match
        ' has no parent and expands nothing.
        Do While oParent Is Nothing = False
            oParent.Expand()
            oParent = oParent.Parent
        Loop

    End Sub


    Private Sub txtSearchNode_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSearchNode.KeyPress

        ' Enter (character 13) runs the search; other keys pass through.
        If e.KeyChar = Convert.ToChar(13) Then

            ' m_bSearchAgain is True right after a filter, so pressing Enter again before editing
            ' the text does nothing.
            If txtSearchNode.Text = "" Or m_bSearchAgain = True Then Exit Sub

            If m_bCreateTree = True Then
                'checked if there is an old tree
                If m_oOldTree Is Nothing = False Then
                    ' Restores the full tree and its selection from m_oOldTree, so the new filter
                    ' starts from all nodes rather than from the previous result.
                    MyTree1.Clear()
                    'selected node
                    If m_oOldTree.SelectedNode Is Nothing = True Then
                        m_sSelectedNode = ""
                    Else
                        m_sSelectedNode = m_oOldTree.SelectedNode.Name
                    End If

                    CopyTree(m_oOldTree.Nodes, MyTree1)
                    'set previous selected node
                    MyTree1.SelectedNode = MyTree1.GetNode(m_sSelectedNode)
                    'refresh the previous tree
                    m_oOldTree = Nothing
                End If

                NewTree()
            Else
                'clear previously searched nodes
                ClearSearchedNodes(MyTree1.Nodes)
                'search
                SearchNode(MyTree1.Nodes)
            End If

            m_bSearch = False
            btnSearchNode.Image = ImageList1.Images(1)

        End If
    End Sub

    'Clear previously founded nodes
    Private Sub ClearSearchedNodes(ByVal nodes As TreeNodeCollection)
        Dim oNode As TreeNode
        For Each oNode In nodes
            ' Only nodes painted exactly gold are reset, so other background colors are kept.
            If oNode.BackColor = Color.Gold Then
                oNode.BackColor = Color.Empty
            End If

            If oNode.Nodes.Count > 0 Then
                ClearSearchedNodes(oNode.Nodes)
            End If
        Next
    End Sub

    Private Sub MyNewTree_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        ' Example: Width 200 and a 24-pixel button give a 174-wide text box, the button at left
        ' 175 and a 198-wide tree; the tree's height leaves room for the text box plus 6 pixels.
        txtSearchNode.Width = Width - 2 - btnSearchNode.Width
        MyTree1.Width = Width - 2
        btnSearchNode.Left = Width - btnSearchNode.Width - 1
        MyTree1.Height = Height - txtSearchNode.Height - 6

    End Sub
    Public Sub AddNode(ByVal key As String, ByVal text As String, Optional ByVal fkey As String = "", _
                       Optional ByVal icon As String = "", Optional ByVal selectedIcon As String = "", _
                       Optional ByVal NoCheckBoxes As Boolean = False, Optional ByVal Expand As Boolean = False, _
                       Optional ByVal checked As Boolean = False)
        MyTree1.AddNode(key, text, fkey, icon, selectedIcon, NoCheckBoxes, Expand, checked, Nothing)
    End Sub

    Public Sub AddNode(ByVal node As TreeNode, Optional ByVal fkey As String = "", Optional ByVal noCheckBoxes As Boolean = False, Optional ByVal checked As Boolean = False)
        MyTree1.AddNode(node, fkey, noCheckBoxes, checked)
    End Sub

    ''' <summary>
    ''' Besides emptying the tree, resets the button image, both search flags and the text, and
    ''' drops any saved unfiltered tree.
    ''' </summary>
    Public Sub Clear()
        MyTree1.Clear()
        m_oOldTree = Nothing
        btnSearchNode.Image = ImageList1.Images(0)
        m_bSearch = True
        m_bSearchAgain = False
        txtSearchNode.Text = ""
    End Sub

    Public Function CurrentNode() As TreeNode
        CurrentNode = MyTree1.CurrentNode()
    End Function

    Public Function GetNode(ByVal key As String) As TreeNode
        GetNode = MyTree1.GetNode(key)
    End Function

    Public Function GetNodeAt(ByVal x As Integer, ByVal y As Integer) As TreeNode
        GetNodeAt = MyTree1.GetNodeAt(x, y)
    End Function

    Public Sub Remove(ByVal key As String)
        MyTree1.Remove(key)
    End Sub

    Public Sub RemoveChild(ByVal key As String)
        MyTree1.RemoveChild(key)
    End Sub

    Public Sub RemoveChild(ByVal node As TreeNode)
        MyTree1.RemoveChild(node)
    End Sub

    Public Function GetTree() As MyTree
        ' Hands out the inner tree itself, including any filtered contents it holds.
        GetTree = MyTree1
    End Function

    Private Sub MyTree1_BeforeExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles MyTree1.BeforeExpand
        RaiseEvent BeforeExpand(sender, e)
    End Sub

    Private Sub MyTree1_AfterExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles MyTree1.AfterExpand
        RaiseEvent AfterExpand(sender, e)
    End Sub

    Private Sub txtSearchNode_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSearchNode.TextChanged

        ' In filter mode every text change restores the full tree and rebuilds the filter, so the
        ' result follows each keystroke.
        If m_bCreateTree = True Then
            'checked if there is an old tree
            If m_oOldTree Is Nothing = False Then
                MyTree1.Clear()
                MyTree1.Visible = True
                'selected node
                If m_oOldTree.SelectedNode Is Nothing = True Then
                    m_sSelectedNode = ""
                Else
                    m_sSelectedNode = m_oOldTree.SelectedNode.Name
                End If

                CopyTree(m_oOldTree.Nodes, MyTree1)
                'set previous selected node
                MyTree1.SelectedNode = MyTree1.GetNode(m_sSelectedNode)
                'refresh the previous tree
                m_oOldTree = Nothing
            End If

            NewTree()
            m_bSearch = False
            btnSearchNode.Image = ImageList1.Images(1)
        Else
            'clear previously searched nodes
            If txtSearchNode.Text = "" Then ClearSearchedNodes(MyTree1.Nodes)
        End If

        'change the icon
        If txtSearchNode.Text = "" Then
            ' An empty box returns the button to search mode and forgets the saved tree.
            m_bSearch = True
            btnSearchNode.Image = ImageList1.Images(0)
            'refresh the old tree
            m_oOldTree = Nothing
        End If
        ' Any edit lets Enter filter again.
        m_bSearchAgain = False
    End Sub

    Private Sub MyTree1_NodeMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles MyTree1.NodeMouseDoubleClick
        RaiseEvent NodeMouseDoubleClick(sender, e)
    End Sub

    Private Sub NewTree()

        ' CreateTree reads MyTree1's nodes, so it must run before they are moved into m_oOldTree;
        ' the clone keeps MyTree1 untouched until the pruned copy is ready.
        Dim newTreeOrigin As New MyTree
        Dim newTreeCopy As New MyTree

        'Copy all nodes from my tree to a new tree
        CloneTree(MyTree1.Nodes, newTreeOrigin)

        'Copy the new tree to a copy tree
        CopyTree(newTreeOrigin.Nodes, newTreeCopy)

        'formulate tree that the filtered items only displayed
        CreateTree(MyTree1.Nodes, newTreeCopy)

        'Create Old tree
        If m_oOldTree Is Nothing = True Then
            ' Only the first filter saves the tree; because CopyTree moves nodes, MyTree1 is left
            ' empty here, and later filters keep the first saved originals.
            m_oOldTree = New MyTree

            'selected node
            If MyTree1.SelectedNode Is Nothing = True Then
                m_sSelectedNode = ""
            Else
                m_sSelectedNode = MyTree1.SelectedNode.Name
            End If

            'get the Copy from my tree
            CopyTree(MyTree1.Nodes, m_oOldTree)

            'get the old node
            m_oOldTree.SelectedNode = m_oOldTree.GetNode(m_sSelectedNode)
        End If


        'display the filtered item
        If newTreeCopy.SelectedNode Is Nothing = False Then
            ' newTreeCopy has a selected node only if CreateTree found a match; with no match
            ' MyTree1 is not refilled.
            m_sSelectedNode = newTreeCopy.SelectedNode.Name
            CopyTree(newTreeCopy.Nodes, MyTree1)
            MyTree1.SelectedNode = MyTree1.GetNode(m_sSelectedNode)
            'expand all nodes
            MyTree1.ExpandAll()
        End If
        m_bSearchAgain = True

    End Sub

    ''' <summary>
    ''' Walks the unfiltered nodes and prunes newTree by looking up each node's Name, so names must
    ''' be unique. Example: for A &gt; B &gt; C and search "c", C matches and is selected, so B and
    ''' A keep a child and stay; for search "a", A is selected, C is a non-matching leaf and is
    ''' removed, leaving B empty so it is removed too.
    ''' </summary>
    Private Sub CreateTree(ByVal oNodes As TreeNodeCollection, ByVal newTree As MyTree)
        Dim iIndex As Integer
        For iIndex = 0 To oNodes.Count - 1
            'if not match
            If InStr(UCase(Trim(oNodes(iIndex).Text)), UCase(txtSearchNode.Text)) = 0 Then
                'if no child node
                If newTree.GetNode(oNodes(iIndex).Name).Nodes.Count = 0 Then
                    newTree.Remove(oNodes(iIndex).Name)
                Else
                    CreateTree(oNodes(iIndex).Nodes, newTree)
                    ' Checked again after recursion: a non-matching parent stays only if some
                    ' descendant survived.
                    If newTree.GetNode(oNodes(iIndex).Name).Nodes.Count = 0 Then
                        newTree.Remove(oNodes(iIndex).Name)
                    End If
                End If
                'if match
            Else
                'if no selecte node
                If newTree.SelectedNode Is Nothing Then
                    ' The first match in depth-first order becomes the selection shown after
                    ' filtering.
                    newTree.SelectedNode = newTree.GetNode(oNodes(iIndex).Name)
                End If

                If newTree.GetNode(oNodes(iIndex).Name).Nodes.Count > 0 Then
                    CreateTree(oNodes(iIndex).Nodes, newTree)
                End If

            End If

        Next

    End Sub

    Private Sub CloneTree(ByVal oldTreeNodes As TreeNodeCollection, ByVal newTree As MyTree)

        Dim index As Integer

        For index = 0 To oldTreeNodes.Count - 1
            ' TreeNode.Clone copies the node together with its children, so newTree gets separate
            ' nodes and the source is not changed.
            newTree.AddNode(CType(oldTreeNodes(index).Clone, TreeNode), "", False, False)
        Next
    End Sub

    ''' <summary>
    ''' Moves rather than copies: each node is removed from its source collection before it is added
    ''' to newTree, so the source is left empty.
    ''' </summary>
    Private Sub CopyTree(ByVal oldTreeNodes As TreeNodeCollection, ByVal newTree As MyTree, Optional ByVal fkey As String = "")

        'create node from the existing tree
        Dim arySourceNodes(oldTreeNodes.Count - 1) As TreeNode

        ' Taken as an array because removing nodes from the live collection while indexing it
        ' would skip entries.
        oldTreeNodes.CopyTo(arySourceNodes, 0)

        Dim iIndex As Integer
        For iIndex = 0 To arySourceNodes.Length - 1

            'remove from my tree
            oldTreeNodes.Remove(arySourceNodes(iIndex))

            newTree.AddNode(arySourceNodes(iIndex), fkey, False, False)

            If arySourceNodes(iIndex).Nodes.Count > 0 Then
                ' Children are handled after their parent is added, with the parent's Name passed
                ' as fkey.
                CopyTree(arySourceNodes(iIndex).Nodes, newTree, arySourceNodes(iIndex).Name)
            End If
        Next
    End Sub

End Class
