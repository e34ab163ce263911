' Lets a user create or edit a tree-style standard and save it through ESStdTreeRepo. The tree's
' values come from one of two sources: a hand-built TreeView of values, or a database table
' arranged by one of three styles (levels, code derivation, or parent key). ShowAndReturn stores
' the standard name and class before ShowDialog. During Load, Init_Page builds the controls, and
' GetInfo fills them only when a name was passed in. BtnOK_Click runs Valid, copies the controls
' into m_oEsTree, then calls Add for a new standard (empty name) or Update for an existing one.
' Option Compare Text makes every "=" and "<>" on strings here case-insensitive, including the
' duplicate checks in Valid.
Option Compare Text

Public Class frmAdm_StdTree

#Region "变量声明"
    ''' <summary>
    ''' Empty means a new standard and non-empty means edit mode. BtnOK_Click uses it to choose
    ''' between Add and Update, and it is written back so ShowAndReturn can return the saved name.
    ''' </summary>
    Private m_sStdName As String
    ''' <summary>
    ''' The standard being edited. GetInfo replaces it with the stored copy, and BtnOK_Click fills
    ''' it from the controls before saving.
    ''' </summary>
    Private m_oEsTree As New ESStdTree
    Private m_oRepo As New ESStdTreeRepo
    Private m_oValSet As New ESStdValSet
    ''' <summary>
    ''' Tables listed in cboDatatables. GetTables reloads it, and CmdSelect_Click searches it by id.
    ''' </summary>
    Private m_oTabs As New ESDBTables
    ''' <summary>
    ''' Fields of the currently selected table, reloaded each time cboDatatables changes.
    ''' </summary>
    Private m_oFlds As New ESDBFields
    ''' <summary>
    ''' Set after the first GetTables call from OptDsCheckedChange, so the table list is loaded
    ''' lazily, only once, and only when the table source is chosen.
    ''' </summary>
    Private m_bIsGetTables As Boolean
    Private m_iClassId As Integer
    Private m_sClassName As String
    ''' <summary>
    ''' Set when the class picker reports that a new class was created; ShowAndReturn returns it
    ''' through its addNew argument.
    ''' </summary>
    Private m_bAddNew As Boolean = False
    Private Const cstFindString As Integer = 332 '参考信息选择
#End Region

#Region "界面事件"
    Private Sub BtnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    ''' <summary>
    ''' Any error raised between here and the save, including a failed uniqueness check or a failed
    ''' Add/Update, jumps to L1. The error is shown and the form stays open with its DialogResult
    ''' unchanged.
    ''' </summary>
    Private Sub BtnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnOK.Click
        On Error GoTo L1
        Dim iTmpId As Integer
        Dim sTmp As String = ""

        If Valid() = False Then Exit Sub

        ' Connect runs before CheckUnique because the uniqueness check and the later Add/Update
        ' both go through this repository.
        m_oRepo.Connect(g_newConnState, "", "")
        With m_oEsTree
            ' The name is cleaned first, so the uniqueness check and the save both use the cleaned
            ' text, not the raw text box.
            .Name = PubFunc.ClearSpecChar(Me.txtStdName.Text)
            If m_oRepo.CheckUnique(m_oEsTree, sTmp) = False Then _
                ErrorControl.RaiseError(54351, "", sTmp)

            .ClassId = m_iClassId
            .OtherCanDesign = chkOtherCanUpd.Checked
            .SplitChar = txtSplitChar.Text
            .LeafOnly = chkLeafOnly.Checked
            ' Null handling only applies to a table source, so the checkbox is ignored when
            ' hand-entered values are used.
            .Ds.UseIsNull = (optDs1.Checked And chkUseIsNull.Checked)

            ' Hand-entered values always use the level style. ValSet is cleared and rebuilt from
            ' the TreeView so that deleted or renamed nodes from an earlier load do not survive.
            If optDs0.Checked Then
                .Ds.DsType = 0
                .Style = CESEnum_TreeStyle.cstTreeStyleLevel
                m_oEsTree.ValSet.Clear()
                SetValSet(Me.tvValues.Nodes)

            Else
                .Ds.DsType = 1
                .Ds.DtName = Me.cboDatatables.Text
                .Ds.DtId = CInt(Me.cboDatatables.ItemData)
                .Ds.DtFilter = Me.txtFilter.Text
                ' Assigning SelectedIndex straight to Style relies on cboType's items being added
                ' in the same order as the CESEnum_TreeStyle values (see Init_Page).
                .Style = Me.cboType.SelectedIndex

                Select Case .Style
                    Case CESEnum_TreeStyle.cstTreeStyleLevel
                        .ClearGradeFlds()
                        ' Each grid row becomes one grade level in row order. An empty order cell
                        ' defaults to ascending; for example, a row with field "Dept" and no order
                        ' is saved as ascending.
                        For iTmpId = 0 To grd.RowCount - 1
                            .AddGradeFld(iTmpId, grd.Text(iTmpId, 1), grd.FormattedValue(iTmpId, 1), IIf(Me.grd.Text(iTmpId, 2) = "", cstOrdTypeAsc, Me.grd.Text(iTmpId, 2)))
                        Next
                        m_oEsTree.CodeLen = ""

                    Case CESEnum_TreeStyle.cstTreeStyleCode
                        .CodeFldId = Me.cboCodeFld.ItemData
                        .DispFldId = Me.cboDispFld1.ItemData
                        .CodeFldName = Me.cboCodeFld.Text
                        .DispFldName = Me.cboDispFld1.Text
                        .CodeLen = Trim(txtCodeLen.Text)
                        .OrdBy = Me.cboOrdBy1.SelectedIndex
                        ' When no ordering is chosen, OrdType is left untouched and not read from
                        ' the combo.
                        If .OrdBy = CESEnum_TreeOrderBy.cstTreeOrderByNo Then Exit Select
                        .OrdType = Me.cboOrdType1.ItemData

                    Case CESEnum_TreeStyle.cstTreeStyleParent
                        .KeyFldId = Me.cboKeyFld.ItemData
                        .FKeyFldId = Me.cboFKeyFld.ItemData
                        .DispFldId = Me.cboDispFld2.ItemData
                        .KeyFldName = Me.cboKeyFld.Text
                        .FKeyFldName = Me.cboFKeyFld.Text
                        .DispFldName = Me.cboDispFld2.Text
                        .CodeLen = ""
                        .OrdBy = Me.cboOrdBy2.SelectedIndex
                        If .OrdBy = CESEnum_TreeOrderBy.cstTreeOrderByNo Then Exit Select
                        .OrdType = Me.cboOrdType2.ItemData
                End Select
            End If
        End With

        With m_oRepo
            ' The branch depends on the name passed to ShowAndReturn, not on the name typed now.
            ' An existing standard is therefore updated even if its name was changed in the text
            ' box.
            If Me.m_sStdName = "" Then
                If .Add(m_oEsTree) = False Then Err.Raise(.ErrNumber, , .ErrDescription)
            Else
                If .Update(m_oEsTree) = False Then Err.Raise(.ErrNumber, , .ErrDescription)
            End If
            m_sStdName = m_oEsTree.Name
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End With
        Me.Close()
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub
    ''' <summary>
    ''' Walks the TreeView depth-first and adds each node to ValSet as (text, own key, parent key).
    ''' Mid(...,2) removes the leading "r" that every node key starts with. For example, root "A"
    ''' has key "rA" and is stored as key "A" with an empty parent. Its child "B" has key "rAB" and
    ''' is stored as key "AB" with parent "A". GetInfo restores the keys by putting the "r" back.
    ''' </summary>
    Private Sub SetValSet(ByVal nodes As TreeNodeCollection)
        If nodes Is Nothing Then Exit Sub
        If nodes.Count = 0 Then Exit Sub
        Dim i As Integer
        Dim oTmpNode As TreeNode

        For i = 0 To nodes.Count - 1
            oTmpNode = nodes(i)
            With oTmpNode
                ' Root nodes get an empty parent key; GetInfo uses that empty value to re-add them
                ' at the top level.
                If .Parent Is Nothing Then
                    m_oEsTree.ValSet.Add(.Text, Mid(.Name, 2), "")
                Else
                    m_oEsTree.ValSet.Add(.Text, Mid(.Name, 2), Mid(.Parent.Name, 2))
                End If
            End With

            ' Recursion handles children right after their parent, so each parent is stored before
            ' its descendants. GetInfo relies on this order when it adds nodes under parents that
            ' must already exist.
            SetValSet(oTmpNode.Nodes)
        Next
    End Sub
    ''' <summary>
    ''' Returns True only when all checks pass. Each check calls ErrorControl.RaiseError and depends
    ''' on it raising, which sends control to L0. L0 shows the error and returns False, which is why
    ''' most checks have no Exit Function after them.
    ''' </summary>
    Private Function Valid() As Boolean
        On Error GoTo L0

        Dim iTmpId1 As Integer, iTmpId2 As Integer
        Dim sTmp As String, sTmpErr As String
        Valid = False
        If PubFunc.ClearSpecChar(Me.txtStdName.Text) = "" Then
            Me.txtStdName.Focus()
            ErrorControl.RaiseError(54341, "")
            Exit Function
        End If

        ' A hand-entered tree must contain at least one node.
        If optDs0.Checked Then
            If Me.tvValues.Nodes.Count = 0 Then ErrorControl.RaiseError(54342, "")
        End If

        sTmp = ""
        sTmpErr = ""
        If Me.optDs1.Checked Then
            If Me.cboDatatables.SelectedIndex = -1 Then
                Me.cboDatatables.Focus()
                ErrorControl.RaiseError(54343, "")
            End If

            ' Trailing grid rows with an empty field cell are dropped before checking. For
            ' example, rows "A", "B", "" become two rows, so an unused added row does not fail
            ' validation.
            If Me.cboType.SelectedIndex = CESEnum_TreeStyle.cstTreeStyleLevel Then
                Do While ((Me.grd.RowCount > 0) And Me.grd.Text(Me.grd.RowCount - 1, 1) = "")
                    Me.grd.RowCount = Me.grd.RowCount - 1
                Loop

                If Me.grd.RowCount = 0 Then ErrorControl.RaiseError(54344, "")

                ' Each remaining row must name a field, and no field may appear twice; the
                ' comparison is case-insensitive under Option Compare Text. With one row, only the
                ' empty check above applies.
                If Me.grd.RowCount > 1 Then
                    For iTmpId1 = 0 To Me.grd.RowCount - 1
                        sTmpErr = Me.grd.Text(iTmpId1, 1)
                        If Len(sTmpErr) = 0 Then ErrorControl.RaiseError(54345, "")
                        For iTmpId2 = iTmpId1 + 1 To Me.grd.RowCount - 1
                            If Me.grd.Text(iTmpId1, 1) = Me.grd.Text(iTmpId2, 1) Then ErrorControl.RaiseError(IIf(iTmpId1 = 1, 54346, 54347), "")
                        Next
                        PubFunc.AppItemToList(sTmpErr, sTmp, cstFindString, False)
                    Next
                End If

            ElseIf Me.cboType.SelectedIndex = CESEnum_TreeStyle.cstTreeStyleCode Then
                If Me.txtCodeLen.Text = "" Then ErrorControl.RaiseError(54348, "")
                If IsNumeric(Trim(txtCodeLen.Text)) = False Then ErrorControl.RaiseError(54357, "")
                If CLng(Trim(txtCodeLen.Text)) <> Trim(txtCodeLen.Text) Then ErrorControl.RaiseError(54357, "")
                If CLng(Trim(txtCodeLen.Text)) <= 0 Then ErrorControl.RaiseError(54357, "")

            ElseIf Me.cboType.SelectedIndex = CESEnum_TreeStyle.cstTreeStyleParent Then
                If Me.cboFKeyFld.SelectedIndex = Me.cboDispFld2.SelectedIndex Then ErrorControl.RaiseError(54350, "")
                If Me.cboKeyFld.SelectedIndex = Me.cboFKeyFld.SelectedIndex Then ErrorControl.RaiseError(54349, "")
            End If
        End If
        Valid = True
        Exit Function
L0:
        Valid = False
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Function

    ''' <summary>
    ''' Runs each time the table changes. It clears the filter and every field combo, then refills
    ''' them from that table's fields. Only string, integer and double fields are offered. Any
    ''' unexpected error is silently dropped through Resume L0.
    ''' </summary>
    Private Sub CboDataTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDatatables.SelectedIndexChanged
        On Error GoTo L1
        Dim iTmpId As Integer
        Dim iIndex As Integer
        Dim sTmpName As String
        Dim iBaseType As CESEnum_BaseType
        Dim sFlds(,) As String
        Dim iCount As Integer

        Me.txtFilter.Text = ""
        Me.cboCodeFld.Clear()
        Me.cboDispFld1.Clear()
        Me.cboKeyFld.Clear()
        Me.cboFKeyFld.Clear()
        Me.cboDispFld2.Clear()

        iTmpId = CInt(Me.cboDatatables.ItemData)
        m_oFlds = New ESDBFields
        ' The handler needs the fields the repository returns, so the freshly created instance on
        ' the line above is replaced straight away.
        m_oFlds = SimpleQry.GetSimpleFlds(iTmpId)

        iCount = m_oFlds.Count
        If iCount = 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ESStd.csCuoWuBuCunZaiWu.LoadEsError))
            Exit Sub
        End If

        ' Row 0 holds field ids as text and row 1 holds names; this becomes the drop-down for grid
        ' column 1. Positions for fields of other types stay unset.
        ReDim sFlds(1, iCount - 1)
        For iIndex = 0 To iCount - 1
            iBaseType = m_oFlds.Item(iIndex).BaseType
            If iBaseType = cstDbtString OrElse iBaseType = cstDbtInteger OrElse iBaseType = cstDbtDouble Then

                iTmpId = m_oFlds.Item(iIndex).Id
                sTmpName = m_oFlds.Item(iIndex).Name
                sFlds(0, iIndex) = CStr(iTmpId)
                sFlds(1, iIndex) = sTmpName

                Me.cboCodeFld.AddItem(iTmpId, sTmpName, True)
                Me.cboDispFld1.AddItem(iTmpId, sTmpName, True)
                Me.cboKeyFld.AddItem(iTmpId, sTmpName, True)
                Me.cboFKeyFld.AddItem(iTmpId, sTmpName, True)
                Me.cboDispFld2.AddItem(iTmpId, sTmpName, True)
            End If
        Next

        ' When no field has a usable type, the tabs and OK are disabled so a tree cannot be saved
        ' against this table. Selecting a suitable table turns them back on below.
        If Me.cboCodeFld.Items.Count = 0 Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(ESStd.csZhiShouSuoCunZhiBiaoBiXu.LoadEsError, ESStd.cs1.LoadEsError))
            Me.STab.Enabled = False
            Me.btnOK.Enabled = False
            Exit Sub
        End If

        Me.STab.Enabled = True
        Me.btnOK.Enabled = True
        Me.grd.SetDropDown(1, sFlds)

        Me.cboCodeFld.SelectedIndex = 0
        Me.cboDispFld1.SelectedIndex = 0
        Me.cboKeyFld.SelectedIndex = 0
        Me.cboFKeyFld.SelectedIndex = 0
        Me.cboDispFld2.SelectedIndex = 0
        Me.txtFilter.Text = ""
L0:
        Exit Sub
L1:
        Resume L0
    End Sub

    ''' <summary>
    ''' Shows only the panel for the selected style. Init_Page stacks all three panels at the same
    ''' position, so exactly one is visible at a time.
    ''' </summary>
    Private Sub CboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged

        Select Case Me.cboType.SelectedIndex
            Case CESEnum_TreeStyle.cstTreeStyleLevel
                Me.fr0.Visible = True
                Me.fr1.Visible = False
                Me.fr2.Visible = False
            Case CESEnum_TreeStyle.cstTreeStyleCode
                Me.fr0.Visible = False
                Me.fr1.Visible = True
                Me.fr2.Visible = False
            Case CESEnum_TreeStyle.cstTreeStyleParent
                Me.fr0.Visible = False
                Me.fr1.Visible = False
                Me.fr2.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Adds a root node keyed "r" plus its text. Duplicates are checked only among the root nodes,
    ''' so root texts must be unique.
    ''' </summary>
    Private Sub CmdAddNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddNode.Click
        Dim sPrompt As String
        Dim sTitle As String
        Dim sValue As String
        Dim sListFull As String
        Dim sNewNode As String
        sPrompt = ResourceControl.LoadResString(54308)
        sTitle = ResourceControl.LoadResString(54358)
        sValue = ResourceControl.LoadResString(54359)

        sListFull = AllNodes()
        sNewNode = PubSelectFunc.InputText(sPrompt, sTitle, sValue, sListFull, False, False, False)

        ' An empty result from the input box means the user entered nothing or cancelled, and
        ' nothing is added.
        If Len(sNewNode) > 0 Then
            Dim strKey As String
            strKey = "r" & sNewNode

            If (Me.tvValues.Nodes.Item(strKey) Is Nothing) = False Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ESStd.cs添加节点失败.LoadEsError))
                Exit Sub
            End If

            Me.tvValues.AddNode(strKey, sNewNode, "", "", "", False, False, False, Nothing)
            Me.tvValues.SelectedNode = Me.tvValues.Nodes(strKey)
        End If
        CmdTvState()
    End Sub

    Private Sub CmdAddRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddRow.Click

        ' Adding a row only grows the grid. The new row's field is filled in by the user, and
        ' Valid later drops it if it is still empty.
        Me.grd.RowCount = Me.grd.RowCount + 1
        CmdState(Me.grd.CurrentRowIndex)
    End Sub

    Private Sub CmdAddSon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddSon.Click
        If Me.tvValues.Nodes.Count = 0 Then Exit Sub
        Dim oSelectedNode As TreeNode = Me.tvValues.SelectedNode
        If oSelectedNode Is Nothing Then Exit Sub
        Dim sPrompt As String
        Dim sTitle As String
        Dim sValue As String
        Dim sListFull As String
        Dim sNewNode As String
        Dim sNewNodeKey As String
        Dim sParentKey As String

        sPrompt = ResourceControl.LoadResString(ESStd.cs请输入Name.LoadEsError)
        sTitle = ResourceControl.LoadResString(54358)
        sValue = ResourceControl.LoadResString(54359)

        sListFull = AllNodes()
        sNewNode = PubSelectFunc.InputText(sPrompt, sTitle, sValue, sListFull, False, False, False)

        If sNewNode <> "" Then
            ' A child's key is its parent's key followed by its text, which SetValSet and
            ' UpdChildKey depend on. The whole tree is checked for the same key.
            sNewNodeKey = oSelectedNode.Name & sNewNode
            sParentKey = oSelectedNode.Name

            If (Me.tvValues.GetNode(sNewNodeKey) Is Nothing) = False Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ESStd.cs添加子节点失败.LoadEsError))
                Exit Sub
            End If

            Me.tvValues.AddNode(sNewNodeKey, sNewNode, sParentKey, "", "", False, False, False, Nothing)
            Me.tvValues.SelectedNode.Expand()
        End If
        oSelectedNode = Nothing
    End Sub

    Private Sub CmdDelRow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelRow.Click
        On Error GoTo L1
        Dim iTmpid As Integer
        ' RemoveAt fails when no row is current, for example on an empty grid. That error goes to
        ' L1 and is shown instead of crashing.
        iTmpid = Me.grd.CurrentRowIndex
        Me.grd.Rows.RemoveAt(iTmpid)
        CmdState(Me.grd.CurrentRowIndex)
L0:
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub
    ''' <summary>
    ''' Opens the expression editor for a boolean condition over the selected table. The filter box
    ''' changes only if the returned text differs.
    ''' </summary>
    Private Sub CmdExpression_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExpression.Click
        Dim sExpText As String = Me.txtFilter.Text
        Dim bChanged As Boolean = False
        Dim iExpType As Enum_ExpDataType = cstExpTypeBool
        ModUiExpFunc.InputExp(sExpText, bChanged, iExpType, cstExpUseForCond, cstExpTypeBool, Me.cboDatatables.Text, "", "", False, 0, "", "")

        If sExpText <> Me.txtFilter.Text Then Me.txtFilter.Text = sExpText
    End Sub
    ''' <summary>
    ''' SelectTable can change sTmpId to another table id through ByRef. When bRefGot is True, the
    ''' table list is reloaded at once.
    ''' </summary>
    Private Sub CmdSelect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSelect.Click

        Try
            Dim bRefGot As Boolean
            Dim bAddNew As Boolean
            Dim sTmpId As String
            Dim oTmpTab As ESDBTable

            sTmpId = CStr(Me.cboDatatables.ItemData)
            bRefGot = False
            bAddNew = CMControl.SelectTable(sTmpId, False, False, False, bRefGot, "", False)
            If bRefGot = True Then GetTables()

            ' A table chosen in the picker may not be in the cached list yet. The list is reloaded
            ' once, only when it was not already reloaded, before the combo is pointed at the
            ' returned id.
            If bAddNew = True Then
                oTmpTab = Me.m_oTabs.FindId(CInt(sTmpId))
                If bRefGot = False AndAlso oTmpTab Is Nothing Then GetTables()

                Me.cboDatatables.ItemData = sTmpId
            End If
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    Private Sub CmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click
        Me.grd.UpRow(-1)
        CmdState(Me.grd.CurrentRowIndex)
    End Sub
    Private Sub CmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click
        Me.grd.DownRow(-1)
        CmdState(Me.grd.CurrentRowIndex)
    End Sub
    ''' <summary>
    ''' Renames the selected node and rebuilds its key as its parent's key plus the new text ("r"
    ''' plus the text for a root). Descendant keys are then rewritten so that the
    ''' key-equals-parent-key-plus-text rule still holds.
    ''' </summary>
    Private Sub CmdUpdNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdNode.Click
        Dim oSelectedNode As TreeNode = Me.tvValues.SelectedNode
        If oSelectedNode Is Nothing Then Exit Sub
        Dim sPrompt As String
        Dim sTitle As String
        Dim sValue As String
        Dim sListFull As String
        Dim sNewNode As String
        Dim sNewNodeKey As String

        sPrompt = ResourceControl.LoadResString(54308)
        sTitle = ResourceControl.LoadResString(ESStd.cs修改节点.LoadEsError)
        sValue = oSelectedNode.Text

        sListFull = AllNodes()
        sNewNode = PubSelectFunc.InputText(sPrompt, sTitle, sValue, sListFull, False, False, False)
        If Len(sNewNode) > 0 Then
            ' Keeping the same text would produce the same key, which the duplicate check below
            ' would reject as already present.
            If sNewNode = oSelectedNode.Text Then Exit Sub

            If (oSelectedNode.Parent Is Nothing) Then
                sNewNodeKey = "r" & sNewNode
            Else
                sNewNodeKey = oSelectedNode.Parent.Name & sNewNode
            End If

            ' GetNode searches the whole tree. A sibling with the same new text therefore blocks
            ' the rename, just as a duplicate child blocks CmdAddSon_Click.
            If Me.tvValues.GetNode(sNewNodeKey) Is Nothing = False Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(ESStd.csXinJieDianBuNengYuYuanJieDianXiangTong.LoadEsError))
                Exit Sub
            End If

            oSelectedNode.Name = sNewNodeKey
            oSelectedNode.Text = sNewNode

            If oSelectedNode.Nodes.Count > 0 Then Call UpdChildKey(oSelectedNode, 0)
        End If
        oSelectedNode = Nothing
    End Sub
    ''' <summary>
    ''' Rewrites the key of every descendant of oNode in depth-first order, one node per recursive
    ''' call, using i as the depth below the renamed node. At each node, the old parent prefix (the
    ''' key minus the node's text) is replaced by the parent's new key. Example: rename root "rA" to
    ''' "rX". Child "rAB" becomes "rXB", and grandchild "rABC" becomes "rXBC". The walk then climbs
    ''' back, and stops once i reaches 0, so it never touches nodes outside the renamed subtree.
    ''' </summary>
    Private Sub UpdChildKey(ByVal oNode As TreeNode, Optional ByVal i As Integer = 0)
        Dim sNewFKey As String
        Dim sOldKey As String

        sNewFKey = oNode.Name

        ' A leaf ends the walk when it is the renamed node itself (i = 0). Otherwise the walk
        ' moves to the next sibling, or climbs to the parent to look for the parent's next
        ' sibling.
        If oNode.Nodes.Count <= 0 Then
            If i = 0 Then Exit Sub
            If oNode.NextNode Is Nothing Then GoTo L1

            ' For a sibling step, the new prefix is taken from this leaf's already-updated key,
            ' minus its text, which is the same parent key the next sibling needs.
            sNewFKey = Mid(oNode.Name, 1, Len(oNode.Name) - Len(oNode.Text))
            oNode = oNode.NextNode
            GoTo L2

' Climbing one level: the prefix becomes the parent's parent key, and depth drops by one. Reaching
' depth 0 means the renamed node's whole subtree is done.
L0:
            If oNode.Parent Is Nothing Then Exit Sub
            oNode = oNode.Parent
            sNewFKey = Mid(oNode.Name, 1, Len(oNode.Name) - Len(oNode.Text))
            i = i - 1
            If (i <= 0) Then Exit Sub

L1:
            If oNode.NextNode Is Nothing Then GoTo L0

            oNode = oNode.NextNode
        Else
            ' A node with children always descends into its first child next, which makes the
            ' order depth-first.
            oNode = oNode.Nodes(0)
            i = i + 1
        End If

L2:
        sOldKey = Mid(oNode.Name, 1, Len(oNode.Name) - Len(oNode.Text))
        ' Only the first match from the start is replaced, and without regard to case. The text at
        ' the end of the key is kept as it is.
        oNode.Name = Replace(oNode.Name, sOldKey, sNewFKey, 1, 1, CompareMethod.Text)

        Call UpdChildKey(oNode, i)
    End Sub

    Private Sub CmdDelNode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelNode.Click
        If Me.tvValues.Nodes.Count = 0 Then Exit Sub
        ' Remove also removes the node's descendants, so they are not carried into ValSet on save.
        Me.tvValues.SelectedNode.Remove()
        CmdTvState()
    End Sub

    Private Function AllNodes() As String
        Return ""
    End Function
    ''' <summary>
    ''' Init_Page must run before GetInfo, because GetInfo selects combo items and grid rows that
    ''' Init_Page creates. A new standard starts with null handling on and "," as the split
    ''' character.
    ''' </summary>
    Private Sub frmAdm_StdTree_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo L1
        Init_Page()
        If Me.m_sStdName <> "" Then
            Me.txtStdName.Text = m_sStdName
            GetInfo()
        Else
            Me.chkUseIsNull.Checked = True
            Me.txtSplitChar.Text = ","
        End If

        CmdState(0)
        CmdTvState()
L0:
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub
    Private Sub Init_Page()
        ' Items are added in CESEnum_TreeStyle order. BtnOK_Click, Valid and GetInfo all treat
        ' cboType's SelectedIndex as that enum value.
        Me.cboType.AddItem(ResourceControl.LoadResString(ESStd.cs级型.LoadEsError), "", True)
        Me.cboType.AddItem(ResourceControl.LoadResString(ESStd.cs码推导型.LoadEsError), "", True)
        Me.cboType.AddItem(ResourceControl.LoadResString(ESStd.csParent型.LoadEsError), "", True)
        Me.cboType.SelectedIndex = 0

        ' The second tree panel and the three style panels are moved onto the first ones, so
        ' showing or hiding them replaces one with another in the same place.
        Me.PicTree1.Left = Me.PicTree0.Left
        Me.PicTree1.Top = Me.PicTree0.Top
        Me.fr1.Left = Me.fr0.Left
        Me.fr1.Top = Me.fr0.Top
        Me.fr2.Left = Me.fr0.Left
        Me.fr2.Top = Me.fr0.Top

        InitGrd()

        ' OrdBy is saved as this combo's index and compared with CESEnum_TreeOrderBy, so the item
        ' order here is the enum order.
        With Me.cboOrdBy1
            .AddItem(ResourceControl.LoadResString(ESStd.csCodeZhi.LoadEsError), "", True)
            .AddItem(ResourceControl.LoadResString(ESStd.csDispZhi.LoadEsError), "", True)
            .AddItem(ResourceControl.LoadResString(ESStd.cs返回值.LoadEsError), "", True)
            .SelectedIndex = 0
        End With

        With Me.cboOrdBy2
            .AddItem(ResourceControl.LoadResString(ESStd.csCodeZhi.LoadEsError), "", True)
            .AddItem(ResourceControl.LoadResString(ESStd.csDispZhi.LoadEsError), "", True)
            .AddItem(ResourceControl.LoadResString(ESStd.cs返回值.LoadEsError), "", True)
            .SelectedIndex = 0
        End With

        ' ItemData carries the order constant saved into OrdType. GetInfo maps it back to index 0
        ' for ascending and 1 for anything else.
        Me.cboOrdType1.AddItem(cstOrdTypeAsc, ResourceControl.LoadResString(ESStd.csASCCharCode.LoadEsError), True)
        Me.cboOrdType1.AddItem(cstOrdTypeDesc, ResourceControl.LoadResString(ESStd.csDESCCharCode.LoadEsError), True)
        Me.cboOrdType2.AddItem(cstOrdTypeAsc, ResourceControl.LoadResString(ESStd.csASCCharCode.LoadEsError), True)
        Me.cboOrdType2.AddItem(cstOrdTypeDesc, ResourceControl.LoadResString(ESStd.csDESCCharCode.LoadEsError), True)

        Me.STab.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Sets up the grade grid. The code elsewhere reads the field id from column 1 and the order
    ''' from column 2. Column 2's drop-down offers no order, ascending or descending.
    ''' </summary>
    Private Sub InitGrd()
        Dim aryCbo As ArrayList

        With Me.grd
            .AddCol(ResourceControl.LoadResString(ESStd.csGridRtnFld.LoadEsError), 200, Ocx11.MyGrid.CESEnum_GridColEditStyle.cstgsCbo, CType(0, Ocx11.MyGrid.CESEnum_GridColDataType), DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(ESStd.csShunXu.LoadEsError), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.cstgsCbo, CType(0, Ocx11.MyGrid.CESEnum_GridColDataType), DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .Columns(0).HeaderText = ESStd.csGridName.LoadEsError
            .RowCount = 0
        End With

        aryCbo = New ArrayList
        aryCbo.Add(New Ocx11.CboItem(ESStd.csBuPaiXu.LoadEsError, cstOrdTypeNone))
        aryCbo.Add(New Ocx11.CboItem(ResourceControl.LoadResString(ESStd.csASCCharCode.LoadEsError, ESStd.cs1.LoadEsError), cstOrdTypeAsc))
        aryCbo.Add(New Ocx11.CboItem(ResourceControl.LoadResString(ESStd.csDESCCharCode.LoadEsError, ESStd.cs1.LoadEsError), cstOrdTypeDesc))

        grd.SetDropDown(2, aryCbo)
    End Sub
    Private Sub Grd_RowEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.RowEnter
        CmdState(e.RowIndex)
    End Sub

    ''' <summary>
    ''' Switches between the hand-entered value tree and the table settings, and turns the
    ''' table-only controls on or off to match.
    ''' </summary>
    Private Sub OptDsCheckedChange()
        Me.PicTree0.Visible = Me.optDs0.Checked
        Me.PicTree1.Visible = Me.optDs1.Checked

        Me.cboDatatables.Enabled = Me.optDs1.Checked
        Me.txtFilter.Enabled = Me.optDs1.Checked
        Me.txtFilter.BackColor = IIf(Me.txtFilter.Enabled, SystemColors.Window, SystemColors.Control)
        Me.cmdSelect.Enabled = Me.optDs1.Checked
        Me.cmdExpression.Enabled = Me.optDs1.Checked
        Me.chkUseIsNull.Enabled = Me.optDs1.Checked

        ' The table list is loaded the first time the table source is chosen. During GetInfo,
        ' setting optDs1 triggers this, so the list exists before the stored table id is selected.
        If Me.m_bIsGetTables = False And Me.optDs1.Checked = True Then
            GetTables()
            Me.m_bIsGetTables = True
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds cboDatatables from the tables returned for the logged-in user and selects the first
    ''' one. That selection fills the field combos through CboDataTables_SelectedIndexChanged. With
    ''' no tables, the combo is left empty.
    ''' </summary>
    Private Sub GetTables()
        On Error GoTo L1
        Dim iTmpid As Integer
        Dim iCount As Integer

        Me.cboDatatables.Clear()
        Me.m_oTabs = SimpleQry.GetTablesForDesigner(g_newConnState.loginInfo.userId, True, False, False)

        iCount = Me.m_oTabs.Count
        If iCount = 0 Then Exit Sub

        For iTmpid = 0 To iCount - 1
            Me.cboDatatables.AddItem(Me.m_oTabs.Item(iTmpid).Id, Me.m_oTabs.Item(iTmpid).Name, True)
        Next

        Me.cboDatatables.SelectedIndex = 0
L0:
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub

    ''' <summary>
    ''' Loads the stored standard and copies it into the controls. Any failure, including a missing
    ''' standard, is shown through L1, and the form stays open with whatever was filled so far.
    ''' </summary>
    Private Sub GetInfo()
        Dim iTmpId As Integer
        Dim iOrdType As Integer
        On Error GoTo L1
        Dim iRowId As Integer

        m_oRepo.Connect(g_newConnState, "", "")
        m_oEsTree = m_oRepo.GetOne(Me.m_sStdName)
        If m_oEsTree Is Nothing Then Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)

        With m_oEsTree
            Me.txtSplitChar.Text = .SplitChar
            Me.chkLeafOnly.Checked = .LeafOnly
            Me.chkUseIsNull.Checked = .Ds.UseIsNull
            Me.chkOtherCanUpd.Checked = .OtherCanDesign
            ' Checking the option fires OptDsCheckedChange. This sets panel visibility and, for a
            ' table source, loads the table list before the table id is selected below.
            If .Ds.DsType = 0 Then
                Me.optDs0.Checked = True
            Else
                Me.optDs1.Checked = True
            End If

            Me.txtFilter.Text = .Ds.DtFilter
        End With

        Dim oValSet As New ESStdValSet
        Dim s1 As String = ""

        ' Stored value keys lack the "r" prefix, so it is added back to rebuild the TreeView keys.
        ' Parents must come before children in ValSet for the parent key to be found; SetValSet
        ' saves them in that order.
        If m_oEsTree.Ds.DsType = 0 Then
            oValSet = m_oEsTree.ValSet

            If oValSet.Count > 0 Then
                For iRowId = 0 To oValSet.Count - 1
                    With oValSet.Item(iRowId)
                        If .Fkey = "" Then
                            Me.tvValues.AddNode("r" & .Key, .Val, "", "", "", False, False, False, Nothing)
                        Else
                            Me.tvValues.AddNode("r" & .Key, .Val, "r" & .Fkey, "", "", False, False, False, Nothing)
                        End If
                    End With
                Next
            End If

        Else
            ' The filter is set after the table. If selecting the table fires
            ' CboDataTables_SelectedIndexChanged, that handler clears txtFilter, and the stored
            ' filter would otherwise be lost.
            Me.cboDatatables.ItemData = m_oEsTree.Ds.DtId

            Me.txtFilter.Text = m_oEsTree.Ds.DtFilter
            Me.cboType.SelectedIndex = m_oEsTree.Style

            If Me.cboType.SelectedIndex = CESEnum_TreeStyle.cstTreeStyleLevel Then
                ' Grid rows are sized first, then each grade's field id and order are written into
                ' its row. A grade that cannot be read raises and ends the load through L1.
                Me.grd.RowCount = m_oEsTree.GradeFldsCount()
                For iRowId = 0 To m_oEsTree.GradeFldsCount() - 1
                    If m_oEsTree.GradeFld(iRowId, iTmpId, s1, iOrdType) = False Then _
                            Err.Raise(m_oEsTree.ErrNumber, , m_oEsTree.ErrDescription)
                    Me.grd.SetRow(iRowId, CStr(iTmpId), iOrdType)
                Next

            ElseIf Me.cboType.SelectedIndex = CESEnum_TreeStyle.cstTreeStyleCode Then
                Me.cboCodeFld.ItemData = m_oEsTree.CodeFldId
                Me.cboDispFld1.ItemData = m_oEsTree.DispFldId
                Me.txtCodeLen.Text = m_oEsTree.CodeLen
                Me.cboOrdBy1.SelectedIndex = m_oEsTree.OrdBy
                ' The combo's index is derived from the stored order: ascending becomes 0, and any
                ' other value becomes 1.
                Me.cboOrdType1.SelectedIndex = IIf(m_oEsTree.OrdType = cstOrdTypeAsc, 0, 1)

            ElseIf Me.cboType.SelectedIndex = CESEnum_TreeStyle.cstTreeStyleParent Then
                Me.cboKeyFld.ItemData = m_oEsTree.KeyFldId
                Me.cboFKeyFld.ItemData = m_oEsTree.FKeyFldId
                Me.cboDispFld2.ItemData = m_oEsTree.DispFldId
                Me.cboOrdBy2.SelectedIndex = m_oEsTree.OrdBy
                Me.cboOrdType2.SelectedIndex = IIf(m_oEsTree.OrdType = cstOrdTypeAsc, 0, 1)
            End If
        End If
L0:
        Exit Sub
L1:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume L0
    End Sub

    ''' <summary>
    ''' Up and down are enabled only when a previous or next sibling exists. Movement never leaves
    ''' the node's parent.
    ''' </summary>
    Private Sub TvValues_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvValues.AfterSelect
        Me.cmdAddSon.Enabled = True
        Me.cmdDelNode.Enabled = True
        Me.cmdUpdNode.Enabled = True

        If Me.tvValues.SelectedNode Is Nothing Then
            Me.cmdMoveDown.Enabled = False
            Me.cmdMoveUp.Enabled = False
        Else
            Me.cmdMoveDown.Enabled = (Not Me.tvValues.SelectedNode.NextNode Is Nothing)
            Me.cmdMoveUp.Enabled = (Not Me.tvValues.SelectedNode.PrevNode Is Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Enables grid row buttons for the given row. Delete needs at least one row. Up and down need
    ''' two or more rows, and are off at the first and last row respectively.
    ''' </summary>
    Private Sub CmdState(ByVal RowIndex As Integer)
        Dim nRows As Integer
        nRows = Me.grd.RowCount
        Me.cmdDelRow.Enabled = (nRows > 0)

        If nRows <= 1 Then
            Me.cmdUp.Enabled = False
            Me.cmdDown.Enabled = False
        Else
            Me.cmdUp.Enabled = (RowIndex > 0)
            Me.cmdDown.Enabled = (RowIndex < (nRows - 1))
        End If
    End Sub
    ''' <summary>
    ''' Node editing buttons are enabled only when the tree is not empty, and delete also requires a
    ''' selection.
    ''' </summary>
    Private Sub CmdTvState()
        Dim nNodes As Integer

        nNodes = Me.tvValues.Nodes.Count
        Me.cmdAddSon.Enabled = (nNodes <> 0)
        Me.cmdUpdNode.Enabled = (nNodes <> 0)
        Me.cmdDelNode.Enabled = (nNodes <> 0)

        If Me.tvValues.SelectedNode Is Nothing Then
            Me.cmdMoveDown.Enabled = False
            Me.cmdMoveUp.Enabled = False
            Me.cmdDelNode.Enabled = False
        Else
            Me.cmdMoveDown.Enabled = (Not Me.tvValues.SelectedNode.NextNode Is Nothing)
            Me.cmdMoveUp.Enabled = (Not Me.tvValues.SelectedNode.PrevNode Is Nothing)
            Me.cmdDelNode.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Moves the node above its previous sibling by inserting a clone at that sibling's index and
    ''' then removing the original. The clone brings the subtree and keys with it, and becomes the
    ''' selection.
    ''' </summary>
    Private Sub CmdMoveUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMoveUp.Click
        Try
            Dim newNode As TreeNode
            newNode = Me.tvValues.SelectedNode.Clone()

            If (Me.tvValues.SelectedNode.Parent Is Nothing = False) And (Me.tvValues.SelectedNode.PrevNode Is Nothing = False) Then
                Me.tvValues.SelectedNode.Parent.Nodes.Insert(Me.tvValues.SelectedNode.PrevNode.Index, newNode)
                Me.tvValues.Nodes.Remove(Me.tvValues.SelectedNode)
                Me.tvValues.SelectedNode = newNode
            ElseIf Me.tvValues.SelectedNode.PrevNode Is Nothing = False Then
                Me.tvValues.Nodes.Insert(Me.tvValues.SelectedNode.PrevNode.Index, newNode)
                Me.tvValues.Nodes.Remove(Me.tvValues.SelectedNode)
                Me.tvValues.SelectedNode = newNode
            End If
            CmdTvState()

        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the node below its next sibling. The clone is inserted before the sibling after next,
    ''' or appended when the next sibling is last, and then the original is removed. For example,
    ''' with A, B, C and A selected: B, A, C.
    ''' </summary>
    Private Sub CmdMoveDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMoveDown.Click
        Try
            Dim TheNode As TreeNode
            Dim newNode As TreeNode

            TheNode = Me.tvValues.SelectedNode
            If TheNode Is Nothing = True Or TheNode.NextNode Is Nothing = True Then Exit Sub

            newNode = Me.tvValues.SelectedNode.Clone()
            If (TheNode.NextNode.NextNode Is Nothing = False) Then
                If (TheNode.Parent Is Nothing = False) Then
                    TheNode.Parent.Nodes.Insert(TheNode.NextNode.NextNode.Index, newNode)
                Else
                    Me.tvValues.Nodes.Insert(TheNode.NextNode.NextNode.Index, newNode)
                End If
            Else ' 该节点是兄弟节点最后一个
                If (TheNode.Parent Is Nothing = False) Then
                    TheNode.Parent.Nodes.Add(newNode)
                Else
                    Me.tvValues.Nodes.Add(newNode)
                End If
            End If
            Me.tvValues.Nodes.Remove(TheNode)
            Me.tvValues.SelectedNode = newNode
            CmdTvState()
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Turns off the order-type choice when ordering is "no". The check compares the combo's
    ''' display text with the resource string, without regard to case.
    ''' </summary>
    Private Sub CboOrdBy1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOrdBy1.SelectedIndexChanged
        Me.cboOrdType1.Enabled = (Me.cboOrdBy1.Text <> ResourceControl.LoadResString(ESStd.csNo.LoadEsError))
    End Sub

    Private Sub CboOrdBy2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboOrdBy2.SelectedIndexChanged
        Me.cboOrdType2.Enabled = (Me.cboOrdBy2.Text <> ResourceControl.LoadResString(ESStd.csNo.LoadEsError))
    End Sub

    Private Sub OptDs0_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDs0.CheckedChanged
        OptDsCheckedChange()
    End Sub

    Private Sub OptDs1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDs1.CheckedChanged
        OptDsCheckedChange()
    End Sub

#End Region

    ''' <summary>
    ''' The entry point for this dialog. The name and class must be set before ShowDialog, because
    ''' Load reads them. On return, name holds the saved standard's name, or the name passed in when
    ''' the dialog was cancelled.
    ''' </summary>
    Public Overloads Function ShowAndReturn(ByRef name As String, ByVal classId As Integer, Optional ByRef addNew As Boolean = False) As System.Windows.Forms.DialogResult
        Me.m_sStdName = name
        m_iClassId = classId

        ' A class id of 0 means no class is set, so the class box stays empty.
        If m_iClassId <> 0 Then
            Dim rpo As New ESStdClassRepo
            Dim item As New ESStdClassItem
            rpo.Connect(g_newConnState, "", "")
            item = rpo.GetOne(m_iClassId)
            m_sClassName = item.FullName
        Else
            m_sClassName = ""
        End If
        Me.txtStdClass.Text = m_sClassName
        Me.ShowDialog()

        name = Me.m_sStdName
        ShowAndReturn = Me.DialogResult
        addNew = m_bAddNew
    End Function

    ''' <summary>
    ''' The class id and name change through ByRef only when the picker returns True. A new class
    ''' created in the picker is reported back through m_bAddNew.
    ''' </summary>
    Private Sub BtnSelectClass_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectClass.Click
        Dim iType As CESEnum_StdType = CESEnum_StdType.cstSTTree
        Dim bNew As Boolean = False

        If (CMControl.EditSelectStdClass(iType, Me.m_iClassId, Me.m_sClassName, "", True, bNew) = True) Then Me.txtStdClass.Text = m_sClassName
        If bNew = True Then Me.m_bAddNew = True
    End Sub
End Class
