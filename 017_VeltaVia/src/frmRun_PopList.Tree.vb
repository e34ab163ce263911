' Builds a pick-list dialog: on load it fetches the list definition through m_oListRepo, sets
' paging, fills or defers the grid, then builds the side tree one of three ways. Lists with
' grouping fields get a tree of distinct group values from a grouped recordset (BuildTree); the
' "Other" display mode copies a standard tree into a local table TREE_<id> and shows it whole or
' level by level; otherwise the tree is hidden. The tree's expand state is kept per user and list
' and changed by a toolbar checkbox. Option Compare Text makes the =, <> and InStr comparisons
' below ignore case, so node keys that differ only in case count as equal.
Option Compare Text

Imports ESClient.ClientMsgWin
Imports ESCore.FrameBase
Imports CLDBCommon
Imports ESCore.AppContext
Imports Ocx11
Imports ESRely.ESDm

Partial Friend Class frmRun_PopList
    Inherits BaseDialogForm



    Private Sub frmRun_PopList_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        ' Any failure, including each Err.Raise below for repository errors, jumps to ErrHandle,
        ' which reports it and leaves the method, so the remaining setup steps are skipped.
        On Error GoTo ErrHandle
        LoadLine()
        '默认是分页显示
        m_bMultiPage = True

        chkMulti.Checked = m_bMultiSelect
        chkMulti.Enabled = m_bMultiSelect
        ' The handler is called directly because setting Checked to the value it already has
        ' raises no CheckedChanged, so the multi-select state would otherwise not be applied.
        chkMulti_CheckedChanged(chkMulti, New System.EventArgs())


        m_iPageNo = 1

        ' The repository must be connected before GetOne; GetOne returning Nothing means failure,
        ' and the repository's own error number and text are raised.
        Me.m_oListRepo.Connect(g_newConnState, "", "")
        If (Me.m_oList Is Nothing) Then
            Me.m_oList = New ESStdList
            Me.m_oList = Me.m_oListRepo.GetOne(Me.m_sListName)
            If (Me.m_oList Is Nothing) Then
                Err.Raise(Me.m_oListRepo.ErrNumber, , Me.m_oListRepo.ErrDescription)
            End If
        End If

        ' Saved form settings are keyed by the list's Id, so they can only be restored after the
        ' list definition is loaded.
        If m_sRtId <> "" Then
            SettingXmlHelper.LoadFormSettingsXml(Me, m_sRtId, Me.m_oList.Id)
        End If

        ' NoPage gives page size 0 with paging unticked; every other list pages 50 rows at a time.
        If Me.m_oList.NoPage Then
            m_iPageSize = 0
            Me.chkSplitPage.Checked = False
        Else
            m_iPageSize = 50
            Me.chkSplitPage.Checked = True
        End If

        ' InitGridSelect copies grd's columns, so it has to follow RefreshGrid; filter-first lists
        ' fill no grid here and only set m_bInitGrdSelect.
        If Me.m_oList.ShowByFilter = False Then
            RefreshGrid(True)
            InitGridSelect()
        Else
            Call ShowPageInfo()
            m_bInitGrdSelect = True
        End If


        ' m_bMultiPage was set to True above, so grouped lists always take the ExecuteGrp branch
        ' here.
        If (Me.m_oList.HasGrp) Then
            tv.Visible = True
            If (Me.m_bMultiPage) Then
                Dim oTmpRs As IESRecordset
                oTmpRs = Me.m_oListRepo.ExecuteGrp(Me.m_oList, 0, 1, Nothing, "", "", Me.m_sKk)
                ' The error is read from m_oList, not from the repository that ran the query.
                If (Me.m_oList.ErrNumber <> 0) Then
                    Err.Raise(Me.m_oList.ErrNumber, , Me.m_oList.ErrDescription)
                End If
                Me.BuildTree(oTmpRs)
            Else
                Me.BuildTree(Me.m_oRs)
            End If
        Else
            '如果有分类(显示方式,其他)
            If Me.m_oList.GrpType = CESEnum_ListGrpType.ESDtl_Ls_VH_Type_Other Then
                Me.m_bOther = True '表示显示方式为"其他"
                tv.Visible = True

                Dim i As Integer
                ' Only the first list field with a non-zero TreeId is used; m_bDisplay is True
                ' when that field's TreeFldId is 0.
                For i = 0 To Me.m_oList.CountListFld - 1
                    Dim oFld As CESType_ListFld
                    oFld = Me.m_oList.ListFld(i)
                    With oFld
                        If .TreeId <> 0 Then
                            Me.m_iTreeId = .TreeId
                            Me.m_bDisplay = IIf(.TreeFldId = 0, True, False)
                            Me.m_iListFldId = .FldId
                            Exit For
                        End If
                    End With

                Next
                Me.BuildStdTreeGrp()

            Else
                ' Without a tree the splitter container is moved 28 pixels left and widened by 30
                ' to take the freed space.
                tv.Visible = False
                SplitContainer1.SplitterDistance = 0
                SplitContainer1.Left = -28
                SplitContainer1.Width += 30
            End If
        End If

        ' Resize is called explicitly so the layout reflects the tree visibility chosen above.
        Call frmRun_PopList_Resize(Me, New System.EventArgs())

        Dim iExpand As Integer
        ' A stored value of 1 expands every node; any other value collapses them.
        iExpand = SettingXmlHelper.GetStdListTreeExpandStatus(g_newConnState.loginInfo.userId, m_oList.Id)
        If iExpand = 1 Then
            tv.ExpandAll()
        Else
            tv.CollapseAll()
        End If

        Me.m_bExpandAll = iExpand = 1

        ' The checkbox only saves the preference through CheckBox_Click; the current tree is not
        ' expanded or collapsed until the next load.
        Dim oCheckBox As New CheckBox
        oCheckBox.Text = ResourceControl.LoadResString(CLS.resStrID.emRoport_expendAll, CLS.resStrID.emRoport_expendAllDesc) & ResourceControl.LoadResString("", "")
        AddHandler oCheckBox.Click, AddressOf CheckBox_Click
        If iExpand = 1 Then
            oCheckBox.Checked = True
        Else
            oCheckBox.Checked = False
        End If
        Dim oControlHost As New System.Windows.Forms.ToolStripControlHost(oCheckBox)
        ToolStrip1.Items.Add(oControlHost)


ErrExit:
        Exit Sub
ErrHandle:

        ' Resume ErrExit clears the error state before leaving.
        Call ErrorControl.EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume ErrExit
    End Sub
    ''' <summary>
    ''' Click fires after the box has toggled, so the new state is what gets stored, as 1 or 0, for
    ''' the next load to read.
    ''' </summary>
    Private Sub CheckBox_Click(ByVal sender As Object, ByVal e As EventArgs)

        Dim oCheckBox As CheckBox
        oCheckBox = sender
        If oCheckBox.Checked Then
            Call SettingXmlHelper.SetStdListTreeExpandStatus(g_newConnState.loginInfo.userId, m_oList.Id, 1)
        Else
            Call SettingXmlHelper.SetStdListTreeExpandStatus(g_newConnState.loginInfo.userId, m_oList.Id, 0)
        End If

    End Sub


    ''' <summary>
    ''' grdSelect gets a frozen 30-wide check column, copies of grd columns 1 to Count-2 with
    ''' header, width and visibility, and a zero-width trailing column; e.g. grd with 6 columns
    ''' yields 1 + 4 + 1 = 6 columns, and grd's first and last are not copied.
    ''' </summary>
    Private Sub InitGridSelect()

        Dim i As Integer
        Call grdSelect.AddCol("", 30, MyGrid.CESEnum_GridColEditStyle.Check, MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        For i = 1 To Me.grd.Columns.Count - 2
            Call grdSelect.AddCol(Me.grd.HeaderText(i), Me.grd.Columns(i).Width, MyGrid.CESEnum_GridColEditStyle.Normal, MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            grdSelect.Columns(i).Visible = Me.grd.Columns(i).Visible
        Next i
        Call grdSelect.AddCol(CLS.resStrID.emServiceRunStatusId, 0, MyGrid.CESEnum_GridColEditStyle.Normal, MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
        grdSelect.Columns(0).Frozen = True

    End Sub

    ''' <summary>
    ''' The tree definition is fetched once and cached in m_oTree; a list-style tree forces
    ''' m_bDisplay to True, and the local connection falls back to g_newConnState.db when none is
    ''' set.
    ''' </summary>
    Private Sub BuildStdTreeGrp()

        If (Me.m_oTree Is Nothing) Then
            Me.m_oTree = SimpleQry.GetTree(Me.m_iTreeId)
        End If
        If m_oTree.Style = CESEnum_TreeStyle.ESDtl_Tree_Type_List Then
            Me.m_bDisplay = True
        End If
        If Len(Me.m_sLocalConn) = 0 Then
            Me.m_sLocalConn = g_newConnState.db
        End If
        Me.m_oLocalConn = DBHelper.CreateDba2Local(Me.m_sLocalConn, "")
        Me.m_oTreeRepo.Connect(g_newConnState, "", "")
        ' CreateLocalData fills TREE_<id> in the local database and its node count decides the
        ' display: 1000 nodes shows the whole tree, 1001 shows only the first level.
        If (Not Me.m_oTreeRepo.CreateLocalData(Me.m_sLocalConn, Me.m_oTree, Me.m_iNodeCount, "", "", Me.m_oLocalConn)) Then
            Err.Raise(Me.m_oTreeRepo.ErrNumber, , Me.m_oTreeRepo.ErrDescription)
        End If
        If (Me.m_iNodeCount <= 1000) Then
            Me.ShowTree_all()
        Else
            Me.ShowTree_firstLevel()
        End If

    End Sub
    ''' <summary>
    ''' Reads only top-level rows (empty or null PARENT_KEY) in ROWID order, keyed "TREE_ROOT_" plus
    ''' inner_key, under the root node; node colours stay at the default empty Color.
    ''' </summary>
    Private Sub ShowTree_firstLevel()
        Dim i As Int16
        Dim oParam As cESParams

        Dim sSQl As String
        Dim skey As String
        Dim sValue As String
        Dim oColor As System.Drawing.Color
        oParam = New cESParams


        sSQl = "select tmp.inner_key,tmp.NODE_TEXT,tmp.PARENT_KEY,tmp.HAS_CHILDREN from TREE_" & Me.m_oTree.Id & " tmp "
        sSQl = sSQl & " left join  (select distinct PARENT_KEY from  TREE_" & Me.m_oTree.Id
        sSQl = sSQl & " where PARENT_KEY<>'') t on tmp.inner_key = t.PARENT_KEY where (tmp.PARENT_KEY='' or tmp.PARENT_KEY is null) order by tmp.ROWID"

        Me.m_oLocalRs = Me.m_oLocalConn.ExecQuery(sSQl, oParam, Nothing)
        If (Me.m_oLocalRs.eof) Then
            Exit Sub
        End If

        'add root
        tv.AddNode(RUN_SELECTTREE_ROOT, ResourceControl.LoadResString(CLS.resStrID.emRoot, ""), "", "", "", False, False, False, oColor)

        For i = 0 To Me.m_oLocalRs.rowCount - 1
            skey = "TREE_ROOT_" & Me.m_oLocalRs.fields("inner_key")
            sValue = Me.m_oLocalRs.fields("NODE_TEXT")
            If tv.GetNode(skey) Is Nothing Then
                tv.AddNode(skey, sValue, RUN_SELECTTREE_ROOT, "", "", False, False, False, oColor)


                ' 添加一个伪节点，以便扩展时加载内容
                If Me.m_oLocalRs.fields("HAS_CHILDREN", 0) > 0 Then
                    ' The placeholder's key is the parent key plus gc_KeySplitChar, so it is found
                    ' from its parent and does not clash with a real node key.
                    tv.AddNode(skey & gc_KeySplitChar, "True", skey, "", "", False, False, False, oColor)
                End If
            End If
            Me.m_oLocalRs.MoveNext()
        Next

    End Sub
    ''' <summary>
    ''' Loads the children of fk, passed as the _fKey parameter of SelectTable; each child is keyed
    ''' "TREE_" plus inner_key and attached under RUN_SELECTTREE_KEYPREFIX plus fk.
    ''' </summary>
    Private Sub ShowTree_part(ByVal fk As String, Optional ByVal expand As Boolean = True)
        Dim oColor As Color
        Dim skey As String
        Dim sValue As String
        Dim sFkey As String
        Dim oParam As New cESParams

        DBHelper.SetCol(oParam, "_fKey", fk, CLDBCommon.ESDataTypes.ESString, False, Nothing, False, -1)
        Me.m_oLocalRs = Me.m_oLocalConn.SelectTable("TREE_" & Me.m_oTree.Id, vbNullString, oParam, Nothing, Nothing, Nothing)

        If (Me.m_oLocalRs.eof) Then
            Exit Sub
        End If


        Do Until Me.m_oLocalRs.eof
            skey = "TREE_" & Me.m_oLocalRs.fields("inner_key")
            sValue = Me.m_oLocalRs.fields("NODE_TEXT")
            sFkey = RUN_SELECTTREE_KEYPREFIX & fk
            tv.AddNode(skey, sValue, sFkey, "", "", False, False, False, oColor)

            ' 添加一个伪节点，以便扩展时加载内容
            If Me.m_oLocalRs.fields("HAS_CHILDREN", 0) > 0 Then
                tv.AddNode(skey & gc_KeySplitChar, "True", skey, "", "", False, False, False, oColor)
            End If
            Me.m_oLocalRs.MoveNext()
        Loop

        If expand Then
            tv.GetNode("Tree_part" & fk).Expand()
        End If
    End Sub

    ''' <summary>
    ''' Leaves the full TREE_&lt;id&gt; rowset in m_oLocalRs, which BuildTree_1 reads from its
    ''' current position, so the query must run first.
    ''' </summary>
    Private Sub ShowTree_all()
        Dim oParam As cESParams

        oParam = New cESParams

        Me.m_oLocalRs = Me.m_oLocalConn.SelectTable("tree_" & Me.m_oTree.Id, vbNullString, oParam, Nothing, Nothing, Nothing)
        If Me.m_oLocalRs.eof Then
            Exit Sub
        End If
        Call BuildTree_1()
    End Sub


    Private Sub BuildTree_1()
        Dim i As Int16

        ' ReDim gives rowCount + 1 slots; rows fill 0 to rowCount-1 and the build loop stops at
        ' UBound-1, so the spare last slot is never built, and its empty key never matches a
        ' non-empty Fkey in BuildTreeNode.
        ReDim m_arrTreeNode(Me.m_oLocalRs.rowCount)
        '记录的节点的主要信息
        Dim oColor As System.Drawing.Color
        tv.AddNode(RUN_SELECTTREE_ROOT, ResourceControl.LoadResString(CLS.resStrID.emRoot, ""), "", "", "", False, False, False, oColor)
        For i = 0 To Me.m_oLocalRs.rowCount - 1
            m_arrTreeNode(i).key = Me.m_oLocalRs.fields("inner_key")
            m_arrTreeNode(i).Fkey = Me.m_oLocalRs.fields("parent_key")
            m_arrTreeNode(i).value = Me.m_oLocalRs.fields("NODE_TEXT")
            Me.m_oLocalRs.MoveNext()
        Next
        For i = 0 To UBound(Me.m_arrTreeNode) - 1
            Me.BuildTreeNode(Me.m_arrTreeNode(i))
        Next
        tv.GetNode(RUN_SELECTTREE_ROOT).Expand()
    End Sub

    ''' <summary>
    ''' Adds a node after recursively adding its parent, so children always find their parent
    ''' present. E.g. A (no parent), B (parent A), C (parent B): building C recurses to B, then to
    ''' A; A is added at the top, then B under A, then C under B, and later calls for A and B are
    ''' skipped by the GetNode checks.
    ''' </summary>
    Private Sub BuildTreeNode(ByRef oTreeNode As PubSelectFunc.CESType_TreeNode)
        Dim oTmpNode As PubSelectFunc.CESType_TreeNode
        Dim bFind As Boolean
        Dim j As Integer


        oTmpNode = New PubSelectFunc.CESType_TreeNode
        bFind = False
        Dim oColor As System.Drawing.Color
        ' Nodes with an empty Fkey are added at the top level, not under RUN_SELECTTREE_ROOT.
        If oTreeNode.Fkey = "" Then
            If tv.GetNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.key) Is Nothing Then

                tv.AddNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.key, oTreeNode.value, "", "", "", False, False, False, oColor)
            End If
        Else

            For j = 0 To UBound(Me.m_arrTreeNode)
                ' The parent match also requires a different key and a different text, so a row is
                ' never taken as its own parent.
                If oTreeNode.Fkey = Me.m_arrTreeNode(j).key And oTreeNode.key <> Me.m_arrTreeNode(j).key And oTreeNode.value <> Me.m_arrTreeNode(j).value Then
                    oTmpNode = Me.m_arrTreeNode(j)
                    bFind = True

                    Exit For
                End If
            Next
            If (bFind = True) Then
                Call BuildTreeNode(oTmpNode)
            End If
            ' A parent key missing from the array still gets a node, showing the key itself as its
            ' text, so the child has somewhere to attach.
            If oTreeNode.Fkey <> oTreeNode.key And tv.GetNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.Fkey) Is Nothing Then
                tv.AddNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.Fkey, oTreeNode.Fkey, "", "", "", False, False, False, oColor)
            End If
            If tv.GetNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.key) Is Nothing Then
                ' A row whose Fkey equals its own key is added at the top level.
                If oTreeNode.Fkey <> oTreeNode.key Then
                    tv.AddNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.key, oTreeNode.value, RUN_SELECTTREE_KEYPREFIX & oTreeNode.Fkey, "", "", False, False, False, oColor)
                Else

                    tv.AddNode(RUN_SELECTTREE_KEYPREFIX & oTreeNode.key, oTreeNode.value, "", "", "", False, False, False, oColor)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one tree level per grouping field; each node's key is the path of values above it, so
    ''' the same value under different parents gives separate nodes.
    ''' </summary>
    Private Sub BuildTree(ByVal oRs As CLDBCommon.IESRecordset)
        Dim oColor As System.Drawing.Color
        Dim i As Int32
        Dim j As Int32
        Dim sNodeText As String
        Dim sDataText As String
        Dim sParentKey As String
        Dim sGrpFld As String

        tv.AddNode(RUN_SELECTTREE_ROOT, ResourceControl.LoadResString(CLS.resStrID.emRoot, ""), "", "", "", False, False, False, oColor)

        sParentKey = RUN_SELECTTREE_ROOT
        ' With no list fields or no rows only the root node is left.
        If (Me.m_oList.CountListFld = 0 Or oRs.rowCount = 0) Then
            Exit Sub
        End If
        sGrpFld = ""

        For i = 0 To Me.m_oList.CountListFld - 1
            If (Me.m_oList.ListFld(i).IsGrp) Then
                ' m_sFld collects grouping field indexes and sGrpFld their display names, each
                ' joined by its own separator.
                Me.m_sFld = Me.m_sFld & IIf(Me.m_sFld = "", i, RUN_SELECTTREE_SPLITERINDEX & i)
                sGrpFld = sGrpFld & IIf(sGrpFld = "", Me.m_oList.ListFld(i).DispName, RUN_SELECTTREE_SPLITERSTR & Me.m_oList.ListFld(i).DispName)
            End If
        Next i
        If sGrpFld = "" Then
            Exit Sub
        End If


        sDataText = ""
        oRs.MoveFirst()
        Do Until oRs.eof
            sNodeText = RUN_SELECTTREE_KEYPREFIX
            sParentKey = RUN_SELECTTREE_ROOT
            For j = 0 To oRs.fieldCount - 1
                ' A field counts as grouping when its name, wrapped in RUN_SELECTTREE_ENDSTR on
                ' both sides, occurs in the joined names wrapped in the start and end strings;
                ' under Option Compare Text this ignores case.
                If InStr(RUN_SELECTTREE_STARTSTR & sGrpFld & RUN_SELECTTREE_ENDSTR, RUN_SELECTTREE_ENDSTR & oRs.FieldName(j) & RUN_SELECTTREE_ENDSTR) > 0 Then

                    If Not oRs.fields(j) Is Nothing Then
                        If oRs.fields(j).GetType().FullName = "System.DateTime" Then
                            '对于显示类型为date、time的分组字段不显示日期
                            If Convert.ToDateTime(oRs.fields(j)).Hour = 0 And Convert.ToDateTime(oRs.fields(j)).Minute = 0 And Convert.ToDateTime(oRs.fields(j)).Second = 0 Then
                                sDataText = Convert.ToDateTime(oRs.fields(j)).ToShortDateString()
                            ElseIf Convert.ToDateTime(oRs.fields(j)).Date < #1/1/1900# Then
                                sDataText = Convert.ToDateTime(Convert.ToDateTime(oRs.fields(j)).ToShortTimeString()) 'time
                            Else
                                sDataText = oRs.fields(j).ToString
                            End If
                        Else
                            sDataText = oRs.fields(j).ToString
                        End If
                    End If
                    If sDataText = "" Then
                        ' An empty value puts the field index into the key so the level still gets
                        ' a distinct key; the node text stays empty.
                        sNodeText = sNodeText & j
                    Else
                        ' E.g. grouping by Region then City, a row (East, Paris) adds prefix &
                        ' "East" under the root and prefix & "EastParis" under it; the values are
                        ' joined with no separator.
                        sNodeText = sNodeText & sDataText
                    End If
                    If tv.GetNode(sNodeText) Is Nothing Then
                        tv.AddNode(sNodeText, sDataText, sParentKey, "", "", False, False, False, oColor)
                    End If
                    sParentKey = sNodeText
                End If
            Next j

            oRs.MoveNext()
        Loop
        tv.GetNode(RUN_SELECTTREE_ROOT).Expand()
    End Sub

End Class
