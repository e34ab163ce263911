' Runs a modal picker over a tree of rows that each hold a key, a value and a parent key.
' ShowAndReturn stores the caller's settings. The Load handler then fetches the tree definition
' and has ESStdTreeRepo copy its rows into a local table. tv is filled from that table in one
' pass, or, above 1000 rows, one level at a time, with placeholder children that are loaded when
' their node expands. Checking nodes keeps txtSelName, and for key-returning trees m_sRetValue, in
' step; bulk operations raise m_bCheckAll so the check handler ignores the events they cause. On
' OK, the chosen text or keys go back through the ByRef argument.
Option Compare Text
Partial Friend Class frmRun_PopTree
    Inherits BaseDialogForm
    ''' <summary>
    ''' Copy of one local-table row, used by BuildTree and BuildTreeNode to look up a parent without
    ''' querying again.
    ''' </summary>
    Private Structure CESType_TreeNode
        Dim key As String
        Dim Fkey As String
        Dim value As String
    End Structure
    ''' <summary>
    ''' Column indices into the two-dimensional array that GetRows returns for search hits, indexed
    ''' as (column, row). They rely on "select *" returning the key first and the parent key second.
    ''' </summary>
    Private Enum EnumColInRs2
        K = 0
        Fk = 1
    End Enum
    Private m_sRtId As String
    Private m_sTreeName As String
    Private m_sLocalConn As String
    Private m_sSelectedItems As String
    Private m_oTree As ESStdTree
    Private m_oTreeRepo As New ESStdTreeRepo

    Private m_oLocalRs As CLDBCommon.IESRecordset
    Private m_oLocalRs2 As CLDBCommon.IESRecordset
    ''' <summary>
    ''' Search hits as a (column, row) array filled by FindText; m_iCursorInArrLocalRs2 is the row
    ''' index that LastText and NextText move and wrap.
    ''' </summary>
    Private m_oArrLocalRs2 As Object
    Private m_iCursorInArrLocalRs2 As Integer

    ''' <summary>
    ''' Row count reported by CreateLocalData. Above 1000, both the first-level loading and the lazy
    ''' child loading in tv_AfterExpand switch on.
    ''' </summary>
    Private m_iNodeCount As Integer
    Private m_oLocalConn As CLDBCommon.IDBAccessor

    ''' <summary>
    ''' Text of the placeholder child. tv_AfterExpand recognises a placeholder by this text alone.
    ''' </summary>
    Private Const cstNodeLoading As String = "..."
    ''' <summary>The key suffix of the placeholder child a node not yet loaded shows, and the key of a root node.</summary>
    Private Const cstNodeFill As String = "_fill"
    ''' <summary>
    ''' Node name that tv_AfterExpand maps to an empty parent key when loading children.
    ''' </summary>
    Private Const cstRootKey As String = "Root"

    Private m_iRtype As CESEnum_TreeStyle

    Private m_iRetType As Integer = 0   'Ret返回类型(0返回key/1返回Value/2返回kv) 在Local初始化时,取设计时的值, 后台弹出选择树,传入进来
    Private m_sRetValue As String = ""  '可选择返回类型,返回的结果, Ret=1时选择返回
    Private m_iRet As Integer = 0   '计算Ret的值(0返回Key/1返回Value/2返回Key/Value对, 2K/2V是依Value返回)

    ''' <summary>
    ''' Kept True while Operation or ShowSelText set check states themselves, so tv_NodeCheckChanged
    ''' returns at once instead of editing the selection text per node.
    ''' </summary>
    Private m_bCheckAll As Boolean
    Private m_bTreeSeparateFill As Boolean '分隔符是否受参数控制
    Private m_bMultiSelect As Boolean '是否多选

    '==============================================================================
    '= 内部函数
    '==============================================================================

    Private m_sKk As String = ""

    Private m_bCheckDescendant As Boolean
    ''' <summary>
    ''' 已有的值，用于弹出的时候默认选中
    ''' </summary>
    ''' <remarks></remarks>
    Private m_sV As String

    ''' <summary>
    ''' When True, Load leaves txtSelName editable, so the text typed there is what OK returns.
    ''' </summary>
    Private m_bStdMia As Boolean = False
    ''' <summary>
    ''' Fields are set before the base dialog is shown, because the Load handler reads them.
    ''' selectedItems is written back only when the dialog closes with OK, so Cancel leaves the
    ''' caller's value untouched.
    ''' </summary>
    Public Function ShowAndReturn(ByVal rtId As String, ByVal stdName As String, _
                                  ByVal v As String, _
                                  ByVal treeRtnType As Integer, ByVal conn As String, ByVal tree As ESStdTree, _
                                  ByRef selectedItems As String, ByVal treeSeparateFill As Boolean, ByVal multiSelect As Boolean, _
                                  Optional ByVal kk As String = "", _
                                  Optional ByVal CheckDescendant As Boolean = False, Optional ByVal stdMia As Boolean = False) As DialogResult
        m_sTreeName = stdName
        m_oTree = tree
        m_sRtId = rtId
        m_sKk = kk
        m_sSelectedItems = selectedItems
        m_sLocalConn = conn
        m_iRetType = treeRtnType
        m_bMultiSelect = multiSelect
        m_bCheckDescendant = CheckDescendant
        m_sV = v
        m_bStdMia = stdMia
        MyBase.ShowAndReturn()

        Dim dr As DialogResult = Me.DialogResult
        If dr = Windows.Forms.DialogResult.OK Then
            selectedItems = m_sSelectedItems
        End If

        Return dr
    End Function

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdClear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClear.Click
        ' An empty box means there is nothing to clear, so the tree walk is skipped.
        If Len(txtSelName.Text) = 0 Then Exit Sub
        txtSelName.Text = ""
        ' Unchecking every node rebuilds txtSelName from nothing and empties m_sRetValue.
        Operation("SelAll", False)
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo EventErr

        m_sSelectedItems = txtSelName.Text
        ' For key-returning trees (m_iRet = 1) the collected keys are returned instead of the
        ' displayed texts.
        If m_iRet = 1 Then
            m_sSelectedItems = m_sRetValue
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub frmRun_PopTree_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo EventErr

        '+取树
        If m_oTree Is Nothing Then
            ' A caller may pass the tree object directly; otherwise it is looked up by name.
            m_oTree = SimpleQry.GetTree(m_sTreeName)
        End If

        If m_sRtId <> "" Then SettingXmlHelper.LoadFormSettingsXml(Me, m_sRtId, m_oTree.Id)

        tv.LeafOnly = m_oTree.LeafOnly
        tv.MultiSelect = m_bMultiSelect

        selall.Visible = m_bMultiSelect
        unselall.Visible = m_bMultiSelect

        m_iRtype = m_oTree.Style
        ' Keys are returned only for the two listed styles when the caller asked for type 1. For
        ' example, a ValueSetTree_One tree with treeRtnType 1 gives m_iRet 1, while any other
        ' style with the same request gives 0 and texts are returned.
        If (m_iRtype = CESEnum_TreeStyle.IDNumberSelectOnlyOnRoot Or m_iRtype = CESEnum_TreeStyle.ValueSetTree_One) And m_iRetType = 1 Then
            m_iRet = 1
        Else
            m_iRet = 0
        End If

        ShowTree()
        ' Runs after ShowTree because it can only check nodes that already exist in tv.
        If m_sSelectedItems <> "" Then ShowSelText(m_sSelectedItems)

        ' txtSelName is read-only unless m_bStdMia is set.
        txtSelName.ReadOnly = Not m_bStdMia

EventExit:
        ' Reached both after a normal load and after an error. An empty tree disables OK, the
        ' toolbar and Clear, so nothing can be chosen.
        If tv.Nodes.Count = 0 Then
            cmdOk.Enabled = False
            Toolbar.Enabled = False
            cmdClear.Enabled = False
        End If

        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume EventExit
    End Sub

#Region "# Tree"
    Private Function ShowTree() As Boolean

        ' An empty connection string falls back to the database in g_newConnState.
        If Len(m_sLocalConn) = 0 Then
            m_sLocalConn = g_newConnState.db
        End If
        m_oLocalConn = DBHelper.CreateDba2Local(m_sLocalConn, "")

        m_oTreeRepo.Connect(g_newConnState, "", "")
        ' CreateLocalData fills the local table and sets m_iNodeCount by reference; a failure is
        ' rethrown with the repository's error number and text, which the Load handler then
        ' reports.
        If Not m_oTreeRepo.CreateLocalData(m_sLocalConn, m_oTree, m_iNodeCount, m_sRtId, m_sKk, Nothing) Then
            Err.Raise(m_oTreeRepo.ErrNumber, , m_oTreeRepo.ErrDescription)
        End If


        ' For example, 1000 rows are all built at once, while 1001 rows show only top-level nodes
        ' and load the rest as nodes expand.
        If m_iNodeCount <= 1000 Then
            ShowTree_all()
        Else
            ShowTree_firstLevel()
        End If

        ShowTree = True
    End Function

    ''' <summary>
    ''' Inserts the tree's value-set items into the local table, numbering ids from 1 and setting
    ''' m_iNodeCount to the item count. An empty set returns True without inserting.
    ''' </summary>
    Private Function CreLocalRs_valSet() As Boolean

        Dim tdb As CLDBCommon.cESParams

        Dim oValSet As New ESStdValSet
        oValSet = m_oTree.ValSet
        If oValSet.Count = 0 Then
            CreLocalRs_valSet = True
            oValSet = Nothing
            Exit Function
        End If

        tdb = New CLDBCommon.cESParams
        Dim c As Integer = 0
        Dim arrS As String = ""
        Dim i As Short
        ' The same parameter object is passed for every item, and InitLocalData sets the same four
        ' columns on it each time.
        For i = 1 To oValSet.Count
            With oValSet.Item(i)
                InitLocalData(i, .Key, .Val, .Fkey, tdb)
            End With
        Next i
        m_iNodeCount = oValSet.Count
        CreLocalRs_valSet = True
        oValSet = Nothing
    End Function

    ''' <summary>
    ''' Sets id, key, value and parent-key columns on arrW, then inserts one row into the table
    ''' named by STD_TREE_TABLENAME_PREX plus the tree id.
    ''' </summary>
    Private Sub InitLocalData(ByVal id As Integer, ByVal k As String, ByVal v As String, ByVal fk As String, ByRef arrW As CLDBCommon.cESParams)
        DBHelper.SetCol(arrW, "id", id, CLDBCommon.ESDataTypes.ESinteger, False, Nothing, False, -1)
        DBHelper.SetCol(arrW, K_COL, k, CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)
        DBHelper.SetCol(arrW, V_COL, v, CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)
        DBHelper.SetCol(arrW, Fk_COL, fk, CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)

        m_oLocalConn.InsertTable(STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id), arrW, Nothing, Nothing, Nothing)
    End Sub

    Private Sub ShowTree_all()
        Dim sFkey As String = ""
        Dim tdb As New CLDBCommon.cESParams
        ' Reads every row of the local table; an empty table leaves tv empty.
        m_oLocalRs = m_oLocalConn.SelectTable(STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id), "", tdb, Nothing, Nothing, Nothing)
        If m_oLocalRs.eof Then Exit Sub
        BuildTree()
    End Sub

    Private Sub ShowTree_firstLevel()
        Dim tdb As New CLDBCommon.cESParams
        Dim sqlText As String
        Dim i As Short
        Dim sKey As String
        Dim sValue As String
        ' The subquery adds to each row a count of the rows whose parent key equals its key, in
        ' column Rs_C_COL, so the loop knows which nodes need a placeholder.
        sqlText = "select t1.*,(select count(1) from " & STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id) & " t2 where t2." & Fk_COL & "=t1." & K_COL & ") as " & Rs_C_COL
        sqlText = sqlText & " from " & STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id)
        ' Keeps only rows whose parent key matches no key in the table. These become the top-level
        ' nodes.
        sqlText = sqlText & " t1 where not exists(select 1 from " & STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id) & " t3 where t3." & K_COL & "=t1." & Fk_COL & ")"

        m_oLocalRs = m_oLocalConn.ExecQuery(sqlText, tdb, Nothing)
        If m_oLocalRs.eof Then Exit Sub

        Dim oColor As System.Drawing.Color
        For i = 0 To m_oLocalRs.rowCount - 1
            sKey = cNODEKEYPREFIX & m_oLocalRs.fields(K_COL)
            sValue = m_oLocalRs.fields(V_COL)
            ' A node key already in tv is not added twice.
            If tv.GetNode(sKey) Is Nothing Then
                tv.AddNode(sKey, sValue, "", "", "", False, False, IsSelected(m_oLocalRs.fields(K_COL), sValue), oColor)

                ' A row with children gets a "..." child so tv shows an expand glyph;
                ' tv_AfterExpand replaces that child with the real rows.
                If m_oLocalRs.fields(Rs_C_COL, 0) > 0 Then
                    tv.AddNode(sKey & cstNodeFill, cstNodeLoading, sKey, "", "", False, False, False, oColor)
                End If
            End If
            m_oLocalRs.MoveNext()
        Next
    End Sub

    Private Sub ShowTree_part(ByVal fk As String)
        Dim tdb As New CLDBCommon.cESParams
        DBHelper.SetCol(tdb, "fkey", fk, CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)
        ' Releases the previous recordset before m_oLocalRs is reused.
        If Not m_oLocalRs Is Nothing Then m_oLocalRs.Dispose()
        m_oLocalRs = m_oLocalConn.SelectTable(STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id), "", tdb, Nothing, Nothing, Nothing)
        If m_oLocalRs.eof Then Exit Sub

        Dim sKey As String
        Dim sValue As String
        Dim oColor As System.Drawing.Color
        Dim sFkey As String

        While Not m_oLocalRs.eof
            sKey = cNODEKEYPREFIX & m_oLocalRs.fields(K_COL)
            sValue = m_oLocalRs.fields(V_COL)
            ' Children go under the node named by the prefix plus fk, which must already be in tv.
            sFkey = cNODEKEYPREFIX & fk
            tv.AddNode(sKey, sValue, sFkey, "", "", False, False, IsSelected(m_oLocalRs.fields(K_COL), sValue), oColor)
            If m_oLocalRs.fields(Rs_C_COL, 0) > 0 Then
                tv.AddNode(sKey & cstNodeFill, cstNodeLoading, sKey, "", "", False, False, False, oColor)
            End If

            m_oLocalRs.MoveNext()
        End While

        ' If this raises AfterExpand again, the handler stops because the first child is no longer
        ' the placeholder.
        tv.GetNode(cNODEKEYPREFIX & fk).Expand()
    End Sub

    ''' <summary>
    ''' Rows of the local table as copied by BuildTree. The last slot is left empty.
    ''' </summary>
    Private m_arrTreeNode() As CESType_TreeNode

    Private Sub BuildTree()
        Dim i As Short
        Dim sKey As String
        Dim sFkey As String
        Dim sValue As String

        sKey = ""
        sFkey = ""
        sValue = ""

        ' ReDim to rowCount gives rowCount + 1 slots. For example, 3 rows give slots 0 to 3, with
        ' 0 to 2 filled and slot 3 left blank.
        ReDim m_arrTreeNode(m_oLocalRs.rowCount)
        For i = 0 To m_oLocalRs.rowCount - 1
            m_arrTreeNode(i).key = m_oLocalRs.fields(K_COL)
            m_arrTreeNode(i).Fkey = m_oLocalRs.fields(Fk_COL)
            m_arrTreeNode(i).value = m_oLocalRs.fields(V_COL)
            m_oLocalRs.MoveNext()
        Next i
        ' Stops before the blank last slot, so only real rows are built.
        For i = 0 To UBound(m_arrTreeNode) - 1
            BuildTreeNode(m_arrTreeNode(i))
        Next i

        tv.Update()
    End Sub

    ''' <summary>
    ''' Adds one row to tv, first adding its ancestors by recursion so the parent node exists. For
    ''' rows A (no parent), B (parent A) and C (parent B), building C first recurses to B, then to
    ''' A. A becomes a root, B goes under A and C under B. Later calls for A and B add nothing,
    ''' because of the GetNode checks. Each level scans the whole array, so a chain of depth d costs
    ''' d scans.
    ''' </summary>
    Private Sub BuildTreeNode(ByRef oTreeNode As CESType_TreeNode)
        Dim i As Short
        Dim oFatherNode As CESType_TreeNode
        oFatherNode = New CESType_TreeNode
        Dim bHasFather As Boolean = False
        Dim sFKey As String
        Dim oColor As System.Drawing.Color

        ' An empty parent key makes the row a root.
        If oTreeNode.Fkey = "" Then
            If tv.GetNode(cNODEKEYPREFIX & oTreeNode.key) Is Nothing Then
                tv.AddNode(cNODEKEYPREFIX & oTreeNode.key, oTreeNode.value, "", "", "", False, False, IsSelected(oTreeNode.key, oTreeNode.value), oColor)
            End If
        Else
            '查找父节点
            For i = 0 To UBound(m_arrTreeNode)
                ' Option Compare Text makes these comparisons case-insensitive. A candidate with
                ' the same key as the child is never taken as its parent, so a
                ' node cannot become its own parent.
                If oTreeNode.Fkey = m_arrTreeNode(i).key And Not oTreeNode.key = m_arrTreeNode(i).key Then
                    oFatherNode = m_arrTreeNode(i)
                    bHasFather = True
                    Exit For
                End If
            Next
            ' The parent is built before the child, so AddNode can attach the child to it.
            If bHasFather Then BuildTreeNode(oFatherNode)
            '加入结点

            '20040809增加得意思是从库里将Value作为Key获取的时候FKey应等于Key得话那疚易鳖Fkey添加到Tree即可
            If Not oTreeNode.Fkey = oTreeNode.key And tv.GetNode(cNODEKEYPREFIX & oTreeNode.Fkey) Is Nothing Then
                tv.AddNode(cNODEKEYPREFIX & oTreeNode.Fkey, oTreeNode.Fkey, "", "", "", False, False, IsSelected(oTreeNode.Fkey, oTreeNode.Fkey), oColor)
            End If

            If tv.GetNode(cNODEKEYPREFIX & oTreeNode.key) Is Nothing Then
                ' A row whose parent key equals its own key is added as a root, not under itself.
                If oTreeNode.Fkey <> oTreeNode.key Then
                    tv.AddNode(cNODEKEYPREFIX & oTreeNode.key, oTreeNode.value, cNODEKEYPREFIX & oTreeNode.Fkey, "", "", False, False, IsSelected(oTreeNode.key, oTreeNode.value), oColor)
                Else
                    tv.AddNode(cNODEKEYPREFIX & oTreeNode.key, oTreeNode.value, "", "", "", False, False, IsSelected(oTreeNode.key, oTreeNode.value), oColor)
                End If
            End If
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Dispatches on the clicked item's Name. Buttons whose name matches no case do nothing.
    ''' </summary>
    Private Sub Toolbar_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles last.Click, theNext.Click, find.Click, _Toolbar_Button4.Click, _Toolbar_Button5.Click
        Dim Button As System.Windows.Forms.ToolStripItem = CType(eventSender, System.Windows.Forms.ToolStripItem)
        Dim sName As String = Button.Name   '定义按钮
        Select Case sName
            Case "find"
                FindText()
            Case "last"
                LastText()
            Case "theNext"
                NextText()
        End Select
    End Sub

    Private Sub Toolbar_ButtonMenuClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles selall.Click, unselall.Click, expandall.Click, shrinkall.Click
        Dim Button As System.Windows.Forms.ToolStripItem = CType(eventSender, System.Windows.Forms.ToolStripMenuItem)
        Dim sName As String = Button.Name
        Select Case sName
            Case "expandall"
                Operation("Expand", True)
            Case "shrinkall"
                Operation("Expand", False)
            Case "selall"
                Operation("SelAll", True)
            Case "unselall"
                Operation("SelAll", False)
        End Select
    End Sub

    ''' <summary>
    ''' Walks every top-level node through SetNodeChk. "SelAll" checks or unchecks all nodes and
    ''' rebuilds the selection text; "Expand" expands or collapses every node that has children.
    ''' </summary>
    Private Sub Operation(ByVal sFlag As String, ByVal bValue As Boolean)
        Dim i As Integer
        Dim sSelText As String
        sSelText = ""
        ' Starting m_sRetValue empty lets SetNodeChk rebuild the key list from scratch; raising
        ' m_bCheckAll stops the per-node check handler from editing the same strings at the same
        ' time.
        If sFlag = "SelAll" Then
            m_sRetValue = ""
            m_bCheckAll = True
        End If
        If tv.Nodes.Count > 0 Then
            For i = 0 To tv.Nodes.Count - 1
                SetNodeChk(sFlag, bValue, tv.Nodes(i), sSelText)
            Next
            If sFlag = "SelAll" Then txtSelName.Text = sSelText : m_bCheckAll = False
        End If
    End Sub

    ''' <summary>
    ''' Recursive worker for Operation. s gathers the texts of checked nodes, and m_sRetValue
    ''' gathers their keys.
    ''' </summary>
    Private Sub SetNodeChk(ByVal sFlag As String, ByVal bValue As Boolean, ByVal node As System.Windows.Forms.TreeNode, ByRef s As String)
        Dim i As Integer
        Dim bSel As Boolean
        If node.Nodes.Count > 0 Then
            If sFlag = "Expand" Then
                If bValue Then
                    node.Expand()
                Else
                    node.Collapse()
                End If
            ElseIf sFlag = "SelAll" Then
                bSel = True
                ' Expanding before recursing makes tv_AfterExpand load the children of a lazily
                ' filled node, so select-all reaches rows not yet shown.
                If bValue Then node.Expand()
                ' In a leaf-only tree a node with children is never checked or listed; only its
                ' descendants are.
                If m_oTree.LeafOnly Then bSel = (node.Nodes.Count = 0)
                If bSel Then node.Checked = bValue
                If bValue And bSel Then
                    AppItemToList(node.Text, s, , False)
                    ' Mid from position 2 drops the node name's first character, which recovers
                    ' the stored key as long as cNODEKEYPREFIX is one character long.
                    AppItemToList(Mid(node.Name, 2, Len(node.Name)), m_sRetValue, , False)
                End If
            End If
            For i = 0 To node.Nodes.Count - 1
                SetNodeChk(sFlag, bValue, node.Nodes(i), s)
            Next
        ElseIf sFlag = "SelAll" Then
            ' A node without children is always checked or unchecked, even in a leaf-only tree.
            node.Checked = bValue
            If bValue Then
                AppItemToList(node.Text, s, , False)
                AppItemToList(Mid(node.Name, 2, Len(node.Name)), m_sRetValue, , False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 展开节点时异步显示下面的节点
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tv_AfterExpand(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterExpand
        ' Only the first-level mode has placeholder children to replace; in full mode every node
        ' is already in tv.
        If m_iNodeCount > 1000 Then
            Dim oTmp As System.Windows.Forms.TreeNode
            oTmp = e.Node.Nodes.Item(0)
            If oTmp Is Nothing Then Exit Sub
            ' Any first child other than the placeholder means the children are already loaded, so
            ' expanding again does not duplicate them.
            If oTmp.Text <> cstNodeLoading Then Exit Sub
            oTmp.Remove()
            ' The root node name maps to an empty parent key; any other name is stripped of its
            ' one-character prefix to get the parent key.
            ShowTree_part(IIf(e.Node.Name = cstRootKey, "", Mid(e.Node.Name, 2, Len(e.Node.Name))))
        End If
    End Sub

    Private Sub tv_NodeCheckChanged(ByVal node As System.Windows.Forms.TreeNode) Handles tv.NodeCheckChanged
        ' Checked before the error handler is set up, so bulk operations pay nothing per node.
        If m_bCheckAll Then Exit Sub
        On Error GoTo EventErr
        Dim s As String
        If m_bMultiSelect Then
            s = txtSelName.Text
            Dim splitChar As String = ""
            ' When m_bTreeSeparateFill is False the tree's SplitChar separates items; otherwise an
            ' empty separator is passed on.
            If Not m_bTreeSeparateFill Then
                splitChar = m_oTree.SplitChar
            End If

            ' Multi-select adds or removes just this node's text, and its key when m_iRet is 1,
            ' instead of rebuilding the whole list.
            If node.Checked Then
                If m_iRet = 1 Then
                    AppItemToList(Mid(node.Name, 2, Len(node.Name)), m_sRetValue, splitChar, False)
                End If
                AppItemToList(node.Text, s, splitChar, False)
            Else
                If m_iRet = 1 Then
                    m_sRetValue = SetMinus(m_sRetValue, Mid(node.Name, 2, Len(node.Name)), splitChar)
                End If
                s = SetMinus(s, node.Text, splitChar)
            End If
        Else
            ' Single select reads the one checked node from tv, and clears both strings when none
            ' is checked.
            If Not tv.CheckedNode Is Nothing Then
                s = tv.CheckedNode.Text
                If m_iRet = 1 Then
                    m_sRetValue = Mid(tv.CheckedNode.Name, 2, Len(tv.CheckedNode.Name))
                End If
            Else
                s = ""
                m_sRetValue = ""
            End If
        End If
        txtSelName.Text = s

        ' Loads lazy children first, so the cascade can reach them, then gives every child node
        ' the same check state as this one.
        If m_bMultiSelect AndAlso m_bCheckDescendant AndAlso node.Nodes.Count > 0 Then
            tv_AfterExpand(tv, New TreeViewEventArgs(node))
            tv.CheckedAllChildNodes(node, node.Checked)
        End If
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub FindText()
        '增加：查找功能 近每次从头开始找
        On Error GoTo EventErr
        Dim oTdb As New CLDBCommon.cESParams
        '查找
        Dim s As String
        Dim sSQL As String
        Dim lTitle As String
        Dim sInitValue As String
        Dim sEsc As String
        Dim bMultiSelect As Boolean
        Dim bCanCreateNew As Boolean
        Dim bCreateNew As Boolean

        lTitle = ResourceControl.LoadResString("clnt42", "提示") '提示
        sInitValue = ResourceControl.LoadResString("Prompt_Find", "请输入查找内容：") '请输入查找内容：
        s = ""
        sEsc = ""
        bMultiSelect = False
        bCanCreateNew = False
        bCreateNew = False
        s = InputText(lTitle, sInitValue, s, sEsc, bMultiSelect, bCanCreateNew, bCreateNew)
        If Len(s) > 0 Then
            ' The search text is wrapped in % on both sides and matched with LIKE against the key
            ' column, not the displayed value.
            DBHelper.SetCol(oTdb, "k", "%" & s & "%", CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)
            sSQL = "select * from " & STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id) & " where key like #k"
            m_oLocalRs2 = m_oLocalConn.ExecQuery(sSQL, oTdb, Nothing)
            ' Copies the hits into an array so LastText and NextText can step through them.
            m_oArrLocalRs2 = m_oLocalRs2.GetRows(0, 0, False)
            m_iCursorInArrLocalRs2 = 0
            ' Previous and Next are enabled only when there is more than one hit.
            Me.last.Enabled = (m_oLocalRs2.rowCount > 1)
            Me.theNext.Enabled = Me.last.Enabled
            If m_oLocalRs2.rowCount = 0 Then
                RaiseError(38206, "", s)
                Exit Sub
            End If
            ' Jumps to the first hit, passing its key and parent key.
            FindNode(m_oArrLocalRs2(EnumColInRs2.K, m_iCursorInArrLocalRs2), m_oArrLocalRs2(EnumColInRs2.Fk, m_iCursorInArrLocalRs2))
        End If
EventExit:
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume EventExit
    End Sub

    ''' <summary>
    ''' Brings the node for key into tv and selects it. In first-level mode a missing node is loaded
    ''' through its parent. For a chain A &gt; B &gt; C &gt; D with only A shown, FindNode(D, C)
    ''' calls ExpandNode(C), which goes up to B and then A. That loads A's children (B), then B's
    ''' (C), and finally C's children (D).
    ''' </summary>
    Private Sub FindNode(ByVal key As String, ByRef fKey As String)
        Dim n As String
        n = cNODEKEYPREFIX & key
        ' A node already in tv needs no loading.
        If tv.GetNode(n) Is Nothing Then
            Dim f As String
            f = cNODEKEYPREFIX & fKey
            If tv.GetNode(f) Is Nothing Then
                ExpandNode(fKey)
            End If
            ' Forces the parent's children to load as if the user had expanded it.
            Call tv_AfterExpand(tv, New TreeViewEventArgs(tv.GetNode(f)))
        End If
        tv.SelectedNode = tv.GetNode(n)
        tv.Focus()
        ' Opens every ancestor so the selected node is visible.
        NodeExpandAll(tv.GetNode(n))
    End Sub

    ''' <summary>
    ''' Expands the parent of node, then that parent's parent, and so on up to the top-level node.
    ''' </summary>
    Private Sub NodeExpandAll(ByVal node As System.Windows.Forms.TreeNode)
        If node Is Nothing Then Exit Sub
        If Not (node.Parent Is Nothing) Then
            node.Parent.Expand()
            If Not node.Parent.Parent Is Nothing Then
                NodeExpandAll(node.Parent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the row for key, makes sure its parent is in tv (recursing upward when it is not),
    ''' then loads that parent's children so the row for key appears.
    ''' </summary>
    Private Sub ExpandNode(ByVal key As String)
        Dim tdb As New CLDBCommon.cESParams
        DBHelper.SetCol(tdb, "k", key, CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)
        Dim oLocalRs As CLDBCommon.IESRecordset = m_oLocalConn.SelectTable(STD_TREE_TABLENAME_PREX & CStr(m_oTree.Id), "", tdb, Nothing, Nothing, Nothing)

        ' Reads the parent key from the first row the lookup returns.
        Dim k As String = cNODEKEYPREFIX & oLocalRs.fields(Fk_COL)
        If tv.GetNode(k) Is Nothing Then
            ExpandNode(oLocalRs.fields(Fk_COL))
        End If
        oLocalRs.Dispose()
        ' Runs after the recursion has added the parent node, which the event args need.
        tv_AfterExpand(tv, New TreeViewEventArgs(tv.GetNode(k)))
    End Sub
    '下一查找
    Private Sub MoveCursorInRs2(ByVal moveStep As Integer)
        ' Moves through the hits and wraps around. With 3 hits, moving forward from index 2 gives
        ' 3, which wraps to 0; moving back from 0 gives -1, which wraps to 2.
        m_iCursorInArrLocalRs2 = m_iCursorInArrLocalRs2 + moveStep
        If m_iCursorInArrLocalRs2 > m_oLocalRs2.rowCount - 1 Then
            m_iCursorInArrLocalRs2 = 0
        End If
        If m_iCursorInArrLocalRs2 < 0 Then
            m_iCursorInArrLocalRs2 = m_oLocalRs2.rowCount - 1
        End If
    End Sub

    Private Sub LastText()
        On Error GoTo EventErr
        ' Does nothing until a search has been run and has found at least one hit.
        If m_oLocalRs2 Is Nothing Then Exit Sub
        If m_oLocalRs2.rowCount <= 0 Then Exit Sub
        MoveCursorInRs2(-1)
        FindNode(m_oArrLocalRs2(EnumColInRs2.K, m_iCursorInArrLocalRs2), m_oArrLocalRs2(EnumColInRs2.Fk, m_iCursorInArrLocalRs2))
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub NextText()
        On Error GoTo EventErr
        If m_oLocalRs2 Is Nothing Then Exit Sub
        If m_oLocalRs2.rowCount <= 0 Then Exit Sub
        MoveCursorInRs2(1)
        FindNode(m_oArrLocalRs2(EnumColInRs2.K, m_iCursorInArrLocalRs2), m_oArrLocalRs2(EnumColInRs2.Fk, m_iCursorInArrLocalRs2))
        Exit Sub
EventErr:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub ShowSelText(ByVal sText As String)
        Dim i As Integer
        Dim sSelText As String
        sSelText = ""
        ' Raises m_bCheckAll so the node checks set below do not run the per-node handler.
        m_bCheckAll = True
        For i = 0 To tv.Nodes.Count - 1
            ShowSelText_(tv.Nodes(i), sText, sSelText)
        Next
        txtSelName.Text = sSelText : m_bCheckAll = False
    End Sub

    ''' <summary>
    ''' Checks node and its descendants when their text (or key when m_iRet is 1) is in sText. It
    ''' appends their texts to selText, so the box shows only items that matched a node in tv. In
    ''' first-level mode, rows not yet loaded cannot be matched.
    ''' </summary>
    Private Sub ShowSelText_(ByVal node As System.Windows.Forms.TreeNode, ByVal sText As String, ByRef selText As String)
        Dim i As Integer
        Dim s As String
        s = node.Name
        s = Mid(s, 2, Len(s))

        ' When keys are returned, preselection matches the stored key; otherwise it matches the
        ' displayed text.
        Dim k As String = IIf(Not m_iRet = 1, node.Text, s)
        If ItemExists(k, sText) Then
            node.Checked = True
            If m_iRet = 1 Then
                AppItemToList(s, m_sRetValue, , False)
            End If
            AppItemToList(node.Text, selText, , False)
        End If
        If node.Nodes.Count > 0 Then
            For i = 0 To node.Nodes.Count - 1
                ShowSelText_(node.Nodes(i), sText, selText)
            Next
        End If
    End Sub

#Region " 关闭窗口时，保存窗口设置。 "

    ''' <summary>
    ''' Disposes both recordsets, then saves the form's settings under the runtime id and tree id,
    ''' matching the load done in frmRun_PopTree_Load.
    ''' </summary>
    Private Sub frmRun_PopTree_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Not m_oLocalRs Is Nothing Then
            ' An empty Using block disposes the recordset when the block ends.
            Using m_oLocalRs
            End Using
        End If
        If Not m_oLocalRs2 Is Nothing Then
            Using m_oLocalRs2
            End Using
        End If

        If m_sRtId <> "" Then SettingXmlHelper.SaveFormSettingsXml(Me, m_sRtId, m_oTree.Id)
    End Sub

    ''' <summary>
    ''' Sets the initial check state for each node added to tv, and applies only in multi-select.
    ''' The key is tested when m_iRetType is 1 and the displayed value otherwise, against the
    ''' existing values in m_sV, split by the tree's SplitChar.
    ''' </summary>
    Private Function IsSelected(ByVal key As String, ByVal v As String) As Boolean
        If m_bMultiSelect = False Then
            Return False
        End If

        Dim i As Boolean = False
        If m_iRetType = 1 Then
            i = ItemExists(key, m_sV, m_oTree.SplitChar)
        Else
            i = ItemExists(v, m_sV, m_oTree.SplitChar)
        End If

        Return i
    End Function

#End Region
End Class
