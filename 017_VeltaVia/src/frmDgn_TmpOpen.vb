' Lets the user pick a design template to open, start a new one, or manage existing ones, and
' hands the choice back to the caller through ShowAndReturn. On load, the grid columns are built
' and every template for the logged-in user is fetched into m_oTmps. A class tree is then built
' from the templates' paths, with fixed "all" and "recent" nodes at the top. Selecting a tree node
' filters m_oTmps into the grid, and ShowOps then enables or hides actions according to whether
' the selected row is marked as opened. Every row action reads the selection through
' GetCurrentRt_, which also records that template as recently used, and errors are reported
' through EchoError rather than propagated. Option Compare Text makes string = and <> comparisons
' ignore case, so tree keys, class names and paths match regardless of letter case.
Option Compare Text
Friend Class frmDgn_TmpOpen
    Inherits BaseDialogForm
    ''' <summary>
    ''' Grid column indices passed to grd.Text; the values 1 to 5 must follow the order in which
    ''' InitGrd adds the columns and SetRow fills them.
    ''' </summary>
    Private Enum CESEnum_GH
        TmpNo = 1
        TmpName
        TmpUpdateTime
        TmpOpened
        TmpId
    End Enum
    ''' <summary>
    ''' Menu item numbers: the handler takes the last character of a menu item's name, so
    ''' "_tbl_Button1_ButtonMenu3" maps to 3, which is IdxRule.
    ''' </summary>
    Private Enum CESEnum_PropMnuIdx
        IdxAuth = 1
        IdxDt
        IdxRule
        IdxWf
        IdxExport
        IdxImport
        IdxNotice
    End Enum
    Private m_sRtId As String
    Private m_sRtName As String
    Private m_bCreateNew As Boolean
    Private m_sPath As String
    ''' <summary>
    ''' Remember which tree node was last shown and which grid row to reselect, so returning to the
    ''' same node keeps the user's row while a different node starts at row 0.
    ''' </summary>
    Private m_iTreeCurIndex As Integer
    Private m_iGridCurIndex As Integer

    ''' <summary>
    ''' Starts as an empty collection so Count works before the first load; GetAllTmps replaces it
    ''' and falls back to an empty one when the repository returns Nothing.
    ''' </summary>
    Private m_oTmps As New cTmps
    Private m_oRepo As New cTmpRepo
    ''' <summary>
    ''' Comma-separated recent template ids taken from the user object; only the part before the
    ''' ActViewClsNoSubClass marker is kept when that marker appears after the first character.
    ''' </summary>
    Private m_sRecRtIds As String

    ''' <summary>
    ''' The ByRef outputs are written only when the dialog closes with OK; on Cancel or close, the
    ''' caller's variables keep the values they were passed.
    ''' </summary>
    Public Function ShowAndReturn(ByRef sRtId As String, ByRef sRtName As String, _
ByRef bCreateNew As Boolean) As DialogResult
        MyBase.ShowAndReturn()
        ShowAndReturn = Me.DialogResult
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            sRtId = m_sRtId
            sRtName = m_sRtName
            bCreateNew = m_bCreateNew
        End If
    End Function

    ''' <summary>
    ''' The flags passed to GetAllForDesigner are fixed. If the call throws, m_oTmps keeps whatever
    ''' it held before, so the tree and grid show the previous list.
    ''' </summary>
    Private Sub GetAllTmps()
        On Error GoTo L0

        m_oRepo.Connect(g_newConnState, "", "")
        m_oTmps = m_oRepo.GetAllForDesigner(g_newConnState.loginInfo.userId, _
            True, False, False, False, False, False)
        If m_oTmps Is Nothing Then
            EchoError(m_oRepo.ErrNumber, m_oRepo.ErrDescription)
            m_oTmps = New cTmps
        End If
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Builds the tree from m_oTmps. Each template's Path has its first and last characters
    ''' stripped, so ".s1.s2." becomes "s1.s2", and is paired with ClassFullName, such as
    ''' "Sales.Orders", for AddClassToTree.
    ''' </summary>
    Private Sub ShowTree()
        Dim i As Integer
        Dim sbNoSubClass As Boolean

        Dim strPath As String
        Dim strName As String
        Dim cTmp As cTmp

        tv.Clear()
        tv.AddNode(ActViewClsNoSubClass, ResourceControl.LoadResString(104064, 104080), "", ActViewClsNoSubClass, "", False, False)

        tv.AddNode(ActViewClsRecent, ResourceControl.LoadResString(104064, 105427), "", ActViewClsRecent, "", False, False)

        ' With no templates, the tree holds only the "all" and "recent" nodes, and the
        ' unclassified node is never added.
        If m_oTmps.Count = 0 Then
            Exit Sub
        End If

        tv.AddNode(gModule.g_sClsIdxCurFile, ResourceControl.LoadResString(104064, 105410), "", gModule.g_sClsIdxCurFile, "", False, False)


        With m_oTmps
            For i = 0 To .Count - 1
                cTmp = .Item(i)
                strPath = cTmp.ClassFullName
                If cTmp.Path = "" Then
                    strName = ""
                Else
                    strName = Mid(cTmp.Path, 2, Len(cTmp.Path) - 2)
                End If
                cTmp = Nothing
                If Len(strPath) = 0 Then
                    sbNoSubClass = True
                Else
                    AddClassToTree(strPath, strName)
                End If
            Next i
        End With

        If sbNoSubClass = False Then
            If tv.Nodes.Count >= 3 Then
                If tv.Nodes(2).Name = gModule.g_sClsIdxCurFile Then
                    tv.Remove(tv.Nodes(2).Name)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the dotted name and path in step, creating one node per level. The key is "." plus
    ''' that level's path segment, and the parent is the previous level's key. For "Sales.Orders"
    ''' with "s1.s2", it adds ".s1" captioned Sales at the root and ".s2" captioned Orders under
    ''' ".s1", skipping nodes that already exist.
    ''' </summary>
    Private Sub AddClassToTree(ByVal classFullName As String, _
        ByVal sPath As String)
        Dim arName() As String
        Dim arPath() As String
        Dim i As Integer

        Dim ubd As Integer
        Dim sCurRPath As String
        Dim sCurRName As String
        Dim gn As TreeNode

        arName = Split(classFullName, ".")
        arPath = Split(sPath, ".")
        ubd = UBound(arName)
        sCurRPath = ""
        sCurRName = ""
        For i = 0 To ubd
            sCurRPath = "." & arPath(i)

            gn = tv.GetNode(sCurRPath)
            If gn Is Nothing Then
                tv.AddNode(sCurRPath, arName(i), sCurRName, gModule.g_sClsIdxNull, "", False, False)
            End If
            sCurRName = sCurRPath
        Next i
    End Sub

    Private Sub CmdAuth_Click()
        Dim rtId As String
        Dim rtName As String

        On Error GoTo L1

        rtId = ""
        rtName = ""
        ' Callers preset the id to "" because GetCurrentRt_ leaves it untouched when the grid is
        ' empty; the length test below relies on that.
        Call GetCurrentRt_(rtId, rtName)

        If Len(rtId) = 0 Then
            Exit Sub
        End If
        TmpAuth(rtId, rtName)
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    ''' <summary>
    ''' The user's UI customisation is refreshed before closing. If that fails, the error is
    ''' reported and the dialog stays open with m_sRtId already cleared.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim oUsrRp As ESUserRepo

        On Error GoTo L0

        m_sRtId = ""

        oUsrRp = New ESUserRepo()
        With oUsrRp
            .Connect(g_newConnState)
            If .RefreshUiCustom(goUser) = False Then
                Err.Raise(.ErrNumber, , .ErrDescription)
            End If
        End With

        Me.DialogResult = DialogResult.Cancel
        Me.Close()
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description)
    End Sub


    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Dim rtId As String

        On Error GoTo L1

        rtId = ""
        Call Me.GetCurrentRt_(rtId)

        If Len(rtId) = 0 Then
            Exit Sub
        End If

        ' Checks the template back in first. Only on success is the row's "opened" cell cleared,
        ' and ShowOps then re-enables Delete and the toolbar for it.
        If m_oRepo.CheckIn(rtId) = False Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If

        grd.Text(grd.CurrentRowIndex, CESEnum_GH.TmpOpened) = ""
        ShowOps()
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description)
        Resume L0
    End Sub

    Private Sub cmdDel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDel.Click
        Dim sRtId As String
        Dim sRtName As String
        Dim oTmpRp As cTmpRepo
        On Error GoTo L0
        sRtId = ""
        sRtName = ""

        Call GetCurrentRt_(sRtId, sRtName)
        If Len(sRtId) = 0 Then
            Exit Sub
        End If
        ' After confirmation, the template's data is deleted through g_oEMnew, then the repository
        ' record. Either failure jumps to L0, leaving the grid, m_oTmps and the recent list
        ' unchanged.
        oTmpRp = New cTmpRepo
        If EchoMsg(ResourceControl.LoadResString(104416, 105285) & _
            ResourceControl.LoadResString(104416, 105281) & sRtName & _
            ResourceControl.LoadResString(104416, 105299), MessageBoxButtons.YesNo, _
            ResourceControl.LoadResString(105293)) = DialogResult.Yes Then
            If g_oEMnew.DelTmpData(sRtId) = False Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
            oTmpRp.Connect(g_newConnState)
            If oTmpRp.Delete(sRtId) = False Then
                Err.Raise(oTmpRp.ErrNumber, , oTmpRp.ErrDescription)
            End If
            ' The grid row is removed first, while CurrentRowIndex still points at the deleted
            ' template. Afterwards it is dropped from the in-memory list and the user's recent
            ' list, the global state is refreshed, and other parts of the program are told a
            ' template was deleted.
            grd.Rows.RemoveAt(grd.CurrentRowIndex)
            m_oTmps.Remove(sRtId)
            goUser.DeleteRecentTmp(sRtId, sRtName)
            Call UpdateGlobalVariable()
            SendESMsg(CESEnum_IMesop.IMsgDelTmp)
        End If
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description, Me.Text)
    End Sub

    ''' <summary>
    ''' Only the create flag is set here; the id and name returned through ShowAndReturn are
    ''' whatever m_sRtId and m_sRtName already hold.
    ''' </summary>
    Private Sub cmdNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNew.Click
        m_bCreateNew = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdOpen_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOpen.Click
        Dim rtId As String
        Dim rtName As String
        Dim oUsrRp As ESUserRepo

        On Error GoTo L0

        rtId = ""
        rtName = ""
        Call Me.GetCurrentRt_(rtId, rtName)
        ' m_sRtId is set before the empty check, so opening with an empty grid leaves it "" and
        ' the dialog stays open.
        m_sRtId = rtId
        If m_sRtId = "" Then
            Exit Sub
        End If
        oUsrRp = New ESUserRepo()
        With oUsrRp
            .Connect(g_newConnState)
            If .RefreshUiCustom(goUser) = False Then
                Err.Raise(.ErrNumber, , .ErrDescription)
            End If
        End With

        m_sRtName = rtName
        Me.DialogResult = DialogResult.OK
        Me.Close()
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description, Me.Text)
    End Sub

    ''' <summary>
    ''' Reads the selected row's hidden ID column and name column. As a side effect, it stores a
    ''' non-empty id in the recent list, so every action that calls this, including Delete and
    ''' Properties, counts as a recent use.
    ''' </summary>
    Private Sub GetCurrentRt_(ByRef rtId As String, _
        Optional ByRef rtName As String = "")
        If grd.RowCount = 0 Then
            Exit Sub
        End If
        rtId = grd.Text(grd.CurrentRowIndex, CESEnum_GH.TmpId)
        rtName = grd.Text(grd.CurrentRowIndex, CESEnum_GH.TmpName)
        If Len(rtId) > 0 Then
            SaveInReccent(rtId, rtName)
        End If
    End Sub
    ''' <summary>
    ''' The recent entry is saved in two places: persisted through g_oEMnew under the logged-in user
    ''' id, and added to the in-memory user object. UpdateGlobalVariable then publishes the change.
    ''' </summary>
    Private Sub SaveInReccent(ByVal rtId As String, _
                              ByVal rtName As String)
        g_oEMnew.SaveURecent(g_newConnState.loginInfo.userId, Enum_URecType.emUdType_dgntmps, rtId)
        goUser.AddRecentTmp(Enum_URecType.emUdType_dgntmps, rtId, rtName)
        Call UpdateGlobalVariable()
    End Sub


    Private Sub CmdProp_Click()
        On Error GoTo L1
        Call PopFrmTmpProp(False)
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub
    ''' <summary>
    ''' Returns True only when the property dialog closes with OK; an error inside it is reported
    ''' and also returns False.
    ''' </summary>
    Private Function PopTmpProp(ByVal rtId As String, _
        ByVal rtName As String, ByVal showAuth As Boolean) As Boolean

        Dim rtFm As frmDgn_TmpProp
        Dim bShSel As Boolean
        bShSel = True
        rtFm = New frmDgn_TmpProp()
        On Error GoTo L1
        If rtFm.ShowAndReturn(0, rtId, rtName) <> Windows.Forms.DialogResult.OK Then
            bShSel = False
        End If
L0:
        rtFm = Nothing
        PopTmpProp = bShSel
        Exit Function
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Function

    Private Sub PopFrmTmpProp(Optional ByVal showAuth As Boolean = False)
        Dim rtId As String
        Dim rtName As String

        On Error GoTo L1

        rtId = ""
        rtName = ""
        Call GetCurrentRt_(rtId, rtName)
        If Len(rtId) = 0 Then
            Exit Sub
        End If
        ' After an OK in the property dialog, everything is reloaded and the same tree node is
        ' reselected so the edited template reappears in its class.
        If PopTmpProp(rtId, rtName, showAuth) Then
            ShowData(tv.CurrentNode.Name, tv.CurrentNode.Text)
        End If
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    Private Sub CmdRule_Click()
        Dim rtId As String
        Dim rtName As String

        On Error GoTo L1

        rtId = ""
        rtName = ""
        Call GetCurrentRt_(rtId, rtName)


        If Len(rtId) = 0 Then
            Exit Sub
        End If
        ShowRules(rtId, rtName)
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        Dim rtId As String
        Dim rtName As String
        Dim sSaveAsId As String

        On Error GoTo L1

        rtName = ""
        rtId = ""
        sSaveAsId = ""
        Call Me.GetCurrentRt_(rtId, rtName)
        If Len(rtId) = 0 Then
            Exit Sub
        End If
        ' On a successful save-as, the new copy's id becomes the dialog's result and the dialog
        ' closes with OK.
        If TmpSaveAs(rtId, sSaveAsId) Then
            m_sRtId = sSaveAsId
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    Private Sub CmdTable_Click()
        Dim rtId As String
        Dim rtName As String

        On Error GoTo L1

        rtId = ""
        rtName = ""
        Call GetCurrentRt_(rtId, rtName)
        If Len(rtId) = 0 Then
            Exit Sub
        End If
        ShowTables(rtId)
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    Private Sub CmdWf_Click()
        Dim rtId As String
        Dim rtName As String

        On Error GoTo L1

        rtId = ""
        rtName = ""
        Call GetCurrentRt_(rtId, rtName)
        If Len(rtId) = 0 Then
            Exit Sub
        End If
        ShowWorkFlow(rtId, rtName)
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    ''' <summary>
    ''' InitGrd must run before ShowData because ShowTmp and ShowRecentTmp write rows by column
    ''' index.
    ''' </summary>
    Private Sub frmDgn_TmpOpen_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo L0
        InitGrd()
        ShowData()
        ShowOps()
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description, Me.Text)
    End Sub

    ''' <summary>
    ''' Reloads templates and rebuilds the tree, then fills the grid. A key that no longer exists in
    ''' the tree is treated as empty.
    ''' </summary>
    Private Sub ShowData(Optional ByVal key As String = "", Optional ByVal name As String = "")
        GetAllTmps()
        ShowTree()

        If key <> "" Then
            If tv.Nodes(key) Is Nothing Then
                key = ""
            End If
        End If

        ' With no usable key, the "all" node is shown first. If that yields no rows, it falls back
        ' to the "recent" node.
        If key = "" Then
            If tv.Nodes.Count >= 2 Then
                tv.SelectedNode = tv.Nodes(0)
                ShowTmpInClass(tv.Nodes(0).Name)
                If grd.RowCount = 0 Then

                    tv.SelectedNode = tv.Nodes(1)
                    ShowTmpInClass(tv.Nodes(1).Name)
                End If
            End If
        Else
            tv.SelectedNode = tv.Nodes(key)
            ShowTmpInClass(key, name)
        End If
    End Sub

    Private Sub GetRecentTmp()
        m_sRecRtIds = goUser.RecentDgnTmps
        If InStr(m_sRecRtIds, VeltaVia.ActViewClsNoSubClass, CompareMethod.Text) > 1 Then
            m_sRecRtIds = Split(m_sRecRtIds, VeltaVia.ActViewClsNoSubClass, , _
                CompareMethod.Text)(0)
        End If
    End Sub

    ''' <summary>
    ''' The grid is sized to the number of recent ids, then rows are written only for ids still
    ''' present in m_oTmps, and the grid is trimmed. For example, with "a,b,c" where b no longer
    ''' exists, the grid goes from 3 rows to 2, holding a then c.
    ''' </summary>
    Private Sub ShowRecentTmp()
        Dim arRecIds() As String
        Dim tm As cTmp
        Dim i As Integer
        On Error GoTo L1
        GetRecentTmp()

        If Len(m_sRecRtIds) = 0 Then
            grd.RowCount = 0
            Exit Sub
        End If

        arRecIds = Split(m_sRecRtIds, ",", , _
            CompareMethod.Text)

        grd.RowCount = 0

        Dim iOK As Integer = 0
        Dim ubd As Integer = UBound(arRecIds)
        grd.RowCount = ubd + 1
        For i = 0 To ubd
            tm = m_oTmps.Item(arRecIds(i))

            If tm Is Nothing = False Then

                iOK = iOK + 1
                With tm
                    grd.SetRow(iOK - 1, .RtNo, .RtName, .UpdTime, _
                        IIf(.CheckOuted, ResourceControl.LoadResString(105286), ""), .RtId)
                End With

            End If
        Next i

        If iOK < grd.RowCount Then
            grd.RowCount = iOK
        End If
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    ''' <summary>
    ''' Sizes the grid to all templates, writes matching ones from the top, then trims to the match
    ''' count. The "all" node matches every template, the unclassified node matches those with an
    ''' empty ClassFullName, and any other node is matched by path through InPath.
    ''' </summary>
    Private Sub ShowTmp(Optional ByVal className As String = "", Optional ByVal classText As String = "")
        Dim tm As cTmp
        Dim bShow As Boolean
        Dim i As Integer
        Dim iCnt As Integer

        On Error GoTo L1

        grd.RowCount = 0

        iCnt = 0

        Dim iUb As Integer = 0
        With m_oTmps
            iUb = .Count
            grd.RowCount = iUb
            For i = 0 To iUb - 1
                bShow = False
                tm = .Item(i)

                If className = VeltaVia.ActViewClsNoSubClass Then
                    bShow = True
                ElseIf className = gModule.g_sClsIdxCurFile Then
                    If Len(tm.ClassFullName) = 0 Then
                        bShow = True
                    End If
                Else

                    ' Tree keys are "." plus one path segment, so Mid drops the leading dot: key
                    ' ".s2" is tested as "s2".
                    If InPath(Mid(className, 2), tm.Path, classText) Then
                        bShow = True
                    End If
                End If

                If bShow Then
                    iCnt = iCnt + 1

                    grd.SetRow(iCnt - 1, tm.RtNo, tm.RtName, tm.UpdTime, _
                        IIf(tm.CheckOuted, ResourceControl.LoadResString(105287), ""), tm.RtId)

                End If
                tm = Nothing
            Next i
        End With

        If iCnt < grd.RowCount Then
            grd.RowCount = iCnt
        End If
        ' Restores the row remembered by tv_AfterSelect: the previous row when the same node is
        ' reselected, otherwise row 0.
        grd.SelectedRow(m_iGridCurIndex)
L0:
        Exit Sub
L1:
        EchoError(Err.Number, Err.Description, Me.Text)
        Resume L0
    End Sub

    ''' <summary>
    ''' A template belongs to a class when its path equals the node text, or when the path contains
    ''' the segment wrapped in dots. For "s2", the path ".s1.s2.s3." matches, but ".s22." does not,
    ''' because the surrounding dots must match too.
    ''' </summary>
    Private Function InPath(ByVal className As String, _
        ByVal path As String, ByVal classText As String) As Boolean
        Dim bResult As Boolean

        bResult = False

        If path = classText Or path = "." & className & "." Then
            bResult = True
        ElseIf InStr(1, path, "." & className & "." _
            , CompareMethod.Text) > 0 Then
            bResult = True
        End If

        InPath = bResult
    End Function

    Private Sub InitGrd()
        With grd
            .RowCount = 0
            .AddCol(ResourceControl.LoadResString(104416, 105300), 80)
            .AddCol(ResourceControl.LoadResString(104416, 105309), 120)
            .AddCol(ResourceControl.LoadResString(104416, 105314), 140, Ocx11.MyGrid.CESEnum_GridColEditStyle.EDIT_LYEDIT, Ocx11.MyGrid.CESEnum_GridColDataType.ColDataTypeTime)
            .AddCol(ResourceControl.LoadResString(104416, 105315), 60)
            ' The id column has zero width; it stays hidden but is still read by grd.Text for the
            ' id of the selected row.
            .AddCol("ID", 0)
        End With
    End Sub

    Private Sub frmDgn_TmpOpen_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        On Error Resume Next
    End Sub

    ''' <summary>
    ''' Double-clicking a row behaves exactly like the Open button.
    ''' </summary>
    Private Sub grd_CellMouseDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles grd.CellMouseDoubleClick
        Call cmdOpen_Click(cmdOpen, New System.EventArgs())
    End Sub

    Private Sub Tbl_ButtonClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        CmdProp_Click()
    End Sub
    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        Call PopFrmTmpProp(True)
    End Sub
    Private Sub tbl_ButtonMenuClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
    _tbl_Button1_ButtonMenu1.Click, _tbl_Button1_ButtonMenu2.Click, _tbl_Button1_ButtonMenu3.Click, _tbl_Button1_ButtonMenu4.Click _
    , _tbl_Button1_ButtonMenu5.Click, _tbl_Button1_ButtonMenu6.Click, _tbl_Button1_ButtonMenu7.Click
        Dim tlbMnu As ToolStripMenuItem
        tlbMnu = CType(sender, ToolStripMenuItem)
        On Error GoTo L0
        ' Dispatches on the item number taken from the name's last character, so this only works
        ' while the seven items end in 1 to 7.
        Select Case CInt(tlbMnu.Name.Substring(tlbMnu.Name.Length - 1))
            Case CESEnum_PropMnuIdx.IdxAuth
                Call CmdAuth_Click()
            Case CESEnum_PropMnuIdx.IdxDt
                Call CmdTable_Click()
            Case CESEnum_PropMnuIdx.IdxRule
                Call CmdRule_Click()
            Case CESEnum_PropMnuIdx.IdxWf
                Call CmdWf_Click()
            Case CESEnum_PropMnuIdx.IdxExport
                ExportTmp_Th()
            Case CESEnum_PropMnuIdx.IdxImport
                ImportTmp()
            Case CESEnum_PropMnuIdx.IdxNotice
                NoticeFilter()
        End Select
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description, Me.Text)

    End Sub
    ''' <summary>
    ''' Opens the notice dialog for the selected row. On Error Resume Next means a failure here is
    ''' neither reported nor stops the form.
    ''' </summary>
    Private Sub NoticeFilter()
        Dim fm As frmDgn_TmpNotice

        On Error Resume Next
        fm = New frmDgn_TmpNotice
        If fm.ShowAndReturn(grd.Text(grd.CurrentRowIndex, CESEnum_GH.TmpId), _
                        grd.Text(grd.CurrentRowIndex, CESEnum_GH.TmpName)) = Windows.Forms.DialogResult.OK Then

        End If

        fm = Nothing
    End Sub

    Private Sub ImportTmp()
        If ImportTmps() Then

            Call ShowData(tv.CurrentNode.Name)
        End If
    End Sub

    ''' <summary>
    ''' Runs the export on a separate single-threaded-apartment thread while this method waits for
    ''' it to finish.
    ''' </summary>
    Private Sub ExportTmp_Th()
        Dim thred As System.Threading.Thread
        thred = New System.Threading.Thread(AddressOf ExportTmp)
        thred.SetApartmentState(System.Threading.ApartmentState.STA)
        thred.Start()
        ' Polls every 100 ms and pumps messages so the dialog keeps repainting. The wait ends
        ' when the thread has finished.
        While thred.IsAlive
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub

    Private Sub ExportTmp()
        Dim sTmpId As String
        Dim sTmpName As String

        sTmpId = ""
        sTmpName = ""
        Call Me.GetCurrentRt_(sTmpId, sTmpName)

        ' Exports the selected template to the folder held in m_sPath.
        ExportTmps(sTmpId, m_sPath)
    End Sub
    Private Sub tv_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        On Error GoTo L0
        If m_oTmps.Count = 0 Then
            Exit Sub
        End If

        ' Comparing node indexes tells whether the user reselected the same node. If so, the
        ' current grid row is kept; otherwise selection restarts at row 0.
        If m_iTreeCurIndex = tv.CurrentNode.Index Then
            m_iGridCurIndex = grd.CurrentRowIndex
        Else
            m_iTreeCurIndex = tv.CurrentNode.Index
            m_iGridCurIndex = 0
        End If

        ShowTmpInClass(e.Node.Name, e.Node.Text)
        Exit Sub
L0:
        EchoError(Err.Number, Err.Description, Me.Text)
    End Sub
    Private Sub ShowTmpInClass(ByVal key As String, _
    Optional ByVal text As String = "")
        If key = ActViewClsRecent Then
            ShowRecentTmp()
        Else
            ShowTmp(key, text)
        End If
        ShowOps()
    End Sub

    Private Sub grd_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grd.SelectionChanged
        ShowOps()
    End Sub

    ''' <summary>
    ''' A row whose "opened" cell is non-empty is treated as locked: Delete is disabled and the
    ''' property toolbar is hidden until it is checked in.
    ''' </summary>
    Private Sub ShowOps()
        Dim unLock As Boolean = (grd.Text(grd.CurrentRowIndex, CESEnum_GH.TmpOpened) = "")
        cmdDel.Enabled = unLock
        tbl.Visible = unLock
    End Sub

    ''' <summary>
    ''' Menu captions are reloaded from resources each time the menu opens. Items 1 to 7 correspond
    ''' to the CESEnum_PropMnuIdx values that the click handler dispatches on.
    ''' </summary>
    Private Sub _tbl_Button1_DropDownOpening(sender As Object, e As EventArgs) Handles _tbl_Button1.DropDownOpening
        _tbl_Button1_ButtonMenu1.Text = ResourceControl.LoadResString(105332)
        _tbl_Button1_ButtonMenu2.Text = ResourceControl.LoadResString(105338)
        _tbl_Button1_ButtonMenu3.Text = ResourceControl.LoadResString(105344)
        _tbl_Button1_ButtonMenu4.Text = ResourceControl.LoadResString(105350)
        _tbl_Button1_ButtonMenu5.Text = ResourceControl.LoadResString(105357)
        _tbl_Button1_ButtonMenu6.Text = ResourceControl.LoadResString(105364)
        _tbl_Button1_ButtonMenu7.Text = ResourceControl.LoadResString(105396)
    End Sub
End Class
