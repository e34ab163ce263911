' Lets a user pick a target table, and optionally a condition expression, for a rule, and hands
' the choice back to the caller. The caller sets the starting choice with SetPubVar, opens the
' form with ShowAndReturn, and reads the result with GetPubVar after OK. On load, the form builds
' a folder tree from the designer menu and loads every table from ESRtTableRepo into m_oTabs.
' tv_AfterSelect then fills the grid with the tables under the selected node. Selecting a grid row
' copies that row into the m_s*Dest fields. Because of Option Compare Text, every "=" and InStr
' string comparison here ignores case, including the RtId and name matching.
Option Compare Text
Option Explicit On

Friend Class frmDgn_Rule_TableOnTmp
    Inherits BaseDialogForm

    Private m_sRtId As String
    Private m_iRuleType As Enum_RuleType

    '以下为共用变量
    Private Enum CESEnum_GH
        DtName = 1
        RtName
        DtId
        RtId
    End Enum
    Private Enum CESEnum_TreeNode
        ''' <summary>
        ''' The root node has the key "1". Table nodes use "1-" followed by the RtId, and folder
        ''' nodes are keyed from the same "1" prefix.
        ''' </summary>
        NodAll = 1
    End Enum
    ''' <summary>
    ''' All tables visible to the user, loaded once in Load. Every later grid fill and the
    ''' expression table list are filtered from this collection.
    ''' </summary>
    Private m_oTabs As New ESRtTables

    Private oRttRepo As New ESRtTableRepo

    ''' <summary>
    ''' Holds the current selection. It is seeded by SetPubVar, overwritten by grd_RowEnter and read
    ''' back by GetPubVar.
    ''' </summary>
    Private m_sRtIdDest As String
    Private m_sRtNameDest As String
    Private m_iDtIdDest As Integer
    Private m_sDtNameDest As String
    Private m_bNeedCond As Boolean
    Private m_sCond As String

    Private m_oMenu As New cMenus

    ''' <summary>
    ''' SetPubVar must be called first, because Load reads the m_s*Dest fields and m_bNeedCond.
    ''' </summary>
    Public Function ShowAndReturn(ByVal sRtId As String, ByVal iRuleType As Enum_RuleType) As System.Windows.Forms.DialogResult
        m_sRtId = sRtId
        m_iRuleType = iRuleType
        ShowAndReturn = Me.ShowDialog()
    End Function

    Public Sub SetPubVar(ByVal dtIdDest As Integer, ByVal dtNameDest As String, Optional ByVal rtIdDest As String = "", Optional ByVal rtNameDest As String = "", Optional ByVal needCon As Boolean = False, Optional ByVal cond As String = "")
        m_iDtIdDest = dtIdDest
        m_sDtNameDest = dtNameDest
        m_sRtIdDest = rtIdDest
        m_sRtNameDest = rtNameDest
        m_bNeedCond = needCon
        m_sCond = cond
    End Sub

    ''' <summary>
    ''' DtId is returned as text. cond is only written when a condition is required, so otherwise
    ''' the caller's variable keeps its value.
    ''' </summary>
    Public Sub GetPubVar(ByRef dtIdDest As String, ByRef dtNameDest As String, Optional ByRef rtIdDest As String = "", Optional ByRef rtNameDest As String = "", Optional ByRef cond As String = "")
        dtIdDest = CStr(m_iDtIdDest)
        dtNameDest = m_sDtNameDest
        rtIdDest = m_sRtIdDest
        rtNameDest = m_sRtNameDest
        If m_bNeedCond Then cond = m_sCond
    End Sub


    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub cmdExpr_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExpr.Click
        '点击“表达式”按钮，显示frmDgn_Exp窗体

        On Error GoTo ErrHandle

        Dim sTabs As String = ""
        Dim sTmp As String = ""
        Dim j As Integer

        ' Only chart-style tables of the chosen relation are offered to the expression editor.
        ' These are exactly the tables that tv_AfterSelect leaves out of the grid.
        For j = 0 To m_oTabs.Count - 1
            With m_oTabs.Item(j)
                If .RtId = m_sRtIdDest And .Style = CESEnum_TabStyle.ESTab_Chart Then
                    ' Strips a trailing "[RtName]" suffix. For example, with Name "Orders[Sales]"
                    ' and RtName "Sales", the last 7 characters match, so Mid keeps the first 13 -
                    ' 7 = 6 characters, giving "Orders".
                    If Strings.Right(.Name, Len(.RtName) + 2) = "[" & .RtName & "]" Then
                        sTmp = Mid(.Name, 1, Len(.Name) - (Len(.RtName) + 2))
                    Else
                        sTmp = .Name
                    End If
                    AppItemToList(sTmp, sTabs)
                End If
            End With
        Next

        Dim fDtSet As New frmDgn_Exp
        ' Only an OK result from the editor copies m_sCond into the condition box.
        If fDtSet.ShowAndReturn(m_sCond, False, Enum_ExpDataType.ACNT是否, Enum_esExpUseFor.审核规则, Enum_ExpDataType.ACNT是否, sTabs, m_sRtId, "", False, 0, "", "", "", "") = Windows.Forms.DialogResult.OK Then
            If m_sCond <> txtcondition.Text Then
                txtcondition.Text = m_sCond
            End If
        End If

        Exit Sub

ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click
        On Error GoTo ErrHandle

        ' Err.Raise jumps to ErrHandle, so a failed check shows the message and leaves the dialog
        ' open. The table is checked before the condition, so only one message appears.
        If Len(txtDtName.Text) = 0 Then
            Err.Raise(37508, , LoadResString(18149))
        ElseIf m_bNeedCond And Len(txtcondition.Text) = 0 Then
            Err.Raise(37508, , LoadResString(18150))
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

        Exit Sub

ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub frmDgn_Rule_TableOnTmp_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error GoTo ErrHandle

        ' Builds the tree and the empty grid before the table list is loaded from the repository.
        InitForm()

        oRttRepo.Connect(g_newConnState, "", "")
        m_oTabs = oRttRepo.GetAllForDesigner(g_newConnState.loginInfo.userId, False, True)
        If m_oTabs Is Nothing Then
            Err.Raise(oRttRepo.ErrNumber, , oRttRepo.ErrDescription)
        End If

        ' Selecting the saved relation's node fires tv_AfterSelect, which narrows the grid to that
        ' relation. With no saved relation, the root handler is called directly so that every
        ' table is listed.
        If m_sRtIdDest <> "" Then
            tv.SelectedNode = tv.GetNode(CStr(CESEnum_TreeNode.NodAll) & "-" & m_sRtIdDest)
        Else
            tv_AfterSelect(tv, New System.Windows.Forms.TreeViewEventArgs(tv.Nodes(0)))
        End If

        ' Only the conditional rule type offers a condition. The radio buttons and the enabled
        ' state are set directly from m_bNeedCond here. Any other type forces m_bNeedCond to
        ' False.
        If (m_iRuleType = Enum_RuleType.RT_UpD_TabOnTmp_Cond) Then
            If m_bNeedCond Then
                _optType_1.Checked = True
            Else
                _optType_0.Checked = True
            End If
            txtcondition.Text = m_sCond
            If Not m_bNeedCond Then
                cmdExpr.Enabled = False
                txtcondition.Enabled = False
            End If
            Call SetFraCondCaption()
        Else
            _optType_0.Checked = True
            m_bNeedCond = False
        End If

        '更新txtDtName.text
        If Not String.IsNullOrEmpty(m_sDtNameDest) Then
            txtDtName.Text = m_sDtNameDest
            Dim ndx As Integer = grd.FindRow(CESEnum_GH.DtName, m_sDtNameDest, 0)
            If ndx >= 0 Then grd.SelectedRow(ndx)
            cmdOk.Enabled = True
        End If

        uo_Search.Grid = grd
        uo_Search.HideResult()

        Exit Sub
ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub


    Private Sub InitForm()
        InitForm_Layout()
        InitForm_tv()
        InitForm_grd()
    End Sub

    Private Sub InitForm_Layout()
        If m_iRuleType = Enum_RuleType.RT_UpD_TabOnTmp_Cond Then
            lblNote.Visible = False
        ElseIf m_iRuleType = Enum_RuleType.RT_CalcCol_Exp Then
            lblNote.Visible = True
            fraCond.Visible = False
            Dim topY As Integer = fraCond.Height
            fraTable.Height = fraTable.Height + topY
            tv.Height = tv.Height + topY
            grd.Height = grd.Height + topY
        End If
    End Sub

    Private Sub InitForm_tv()
        Dim i As Integer
        Dim aryTemp() As String
        Dim sFtd As String
        Dim sFp As String
        Dim bold As System.Drawing.Color

        tv.AddNode(CStr(CESEnum_TreeNode.NodAll), LoadResString(2029), "", "pic_Core2_Enterprise", "", False, False, False, bold)
        tv.Nodes(0).Expand()

        ' Each menu item becomes a table node unless a node with that key already exists.
        m_oMenu = SimpleQry.GetMenuOfDesigner(g_newConnState.loginInfo.userId, False, True, False)
        For i = 0 To m_oMenu.Count - 1
            With m_oMenu.Item(i)
                If tv.Nodes.Item(CStr(CESEnum_TreeNode.NodAll) & .Id) Is Nothing Then
                    '不存在就Add
                    If .Path = "" Then
                        sFp = ""
                    Else
                        ' Drops the first and last character of Path. The last "\"-separated
                        ' segment of what remains becomes the parent folder key.
                        sFp = Mid(.Path, 2, Len(.Path) - 2)
                    End If
                    If sFp = "" Then
                        sFtd = ""
                    Else
                        aryTemp = Split(sFp, "\")
                        sFtd = CStr(aryTemp(UBound(aryTemp)))
                    End If
                    Call AddTvNode(.Id, .Name, sFtd, .Menu, sFp, .MenuPath)
                End If
            End With
        Next
        Call tv_AfterSelect(tv, New System.Windows.Forms.TreeViewEventArgs(tv.Nodes(CStr(CESEnum_TreeNode.NodAll))))
    End Sub

    Private Sub AddTvNode(ByVal key As String, ByVal text As String, ByVal fKey As String, ByVal menu As String, ByVal menuPath As String, ByVal fullPath As String)
        Dim i As Short
        Dim aryMenuPath() As String
        Dim aryMenu() As String
        Dim sFKey As String
        Dim menuNodeKey As String
        Dim bold As System.Drawing.Color

        ' With no folder key, the table node is created with no folder chain.
        If fKey = "" Then
            tv.AddNode((CStr(CESEnum_TreeNode.NodAll) & "-" & key), text, "pic_Core_Tab3", "pic_Core_Tab", "", False, False, False, bold)
        Else
            sFKey = CStr(CESEnum_TreeNode.NodAll) & fKey
            If tv.GetNode(sFKey) Is Nothing Then
                If menuPath = "" Then
                    tv.AddNode(sFKey, menu, "pic_Core2_ModuleGroup", "pic_Core2_ModuleGroup_Active", "", False, False, False, bold)
                    tv.AddNode((CStr(CESEnum_TreeNode.NodAll) & "-" & key), text, sFKey, "pic_Core2_Module", "", False, False, False, bold)
                Else
                    ' Walks the "-"-separated menuPath segments from the root, creating each
                    ' missing "1-segment" node under the previous one. Each node's text is the
                    ' segment at the same index of fullPath, so fullPath needs at least as many
                    ' segments as menuPath.
                    aryMenuPath = Split(menuPath, "-")
                    aryMenu = Split(fullPath, "-")
                    menuNodeKey = CStr(CESEnum_TreeNode.NodAll)
                    For i = 0 To CType(UBound(aryMenuPath), Short)
                        If tv.GetNode(CStr(CESEnum_TreeNode.NodAll) & "-" & aryMenuPath(i)) Is Nothing Then
                            tv.AddNode((CStr(CESEnum_TreeNode.NodAll) & "-" & aryMenuPath(i)), aryMenu(i), menuNodeKey, "pic_Core2_ModuleGroup", "", False, False, False, bold)
                        End If
                        menuNodeKey = (CStr(CESEnum_TreeNode.NodAll) & "-" & aryMenuPath(i))
                    Next i
                    tv.AddNode((CStr(CESEnum_TreeNode.NodAll) & "-" & key), text, sFKey, "pic_Core2_Module", "", False, False, False, bold)
                End If
            Else
                ' The folder already exists, so the table is attached to it directly.
                tv.AddNode((CStr(CESEnum_TreeNode.NodAll) & "-" & key), text, sFKey, "pic_Core2_Module", "", False, False, False, bold)
            End If
        End If
    End Sub

    Private Sub InitForm_grd()
        With grd
            .Columns.Clear()
            .ClearCols()
            ' The first two columns show the table name and the relation name. The two width-0
            ' columns keep DtId and RtId for grd_RowEnter.
            .AddCol(ResourceControl.LoadResString(2197, "审核关系名"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Disable, Ocx11.MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol(ResourceControl.LoadResString(3079, "模块名"), 100, Ocx11.MyGrid.CESEnum_GridColEditStyle.Disable, Ocx11.MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Disable, Ocx11.MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .AddCol("", 0, Ocx11.MyGrid.CESEnum_GridColEditStyle.Disable, Ocx11.MyGrid.CESEnum_GridColDataType.Text, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, False, True, False, "", DataGridViewImageCellLayout.Normal)
            .RowCount = 0
        End With
    End Sub

    Private Sub grd_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.CellDoubleClick
        ' Updates the selection first, so that OK validates the clicked row. A double click on a
        ' header only updates the selection and does not confirm.
        grd_RowEnter(sender, e)

        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then
            Exit Sub
        Else
            Call cmdOk_Click(cmdOk, New System.EventArgs())
        End If
    End Sub

    Private Sub SetFraCondCaption()
        fraCond.Text = GetErrMsg(LoadResString(2277), m_sRtNameDest, m_sDtNameDest)
    End Sub

    Private Sub optType_click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optType_0.Click, _optType_1.Click
        ' Reacts only when the clicked button becomes checked. The button whose Cast is "TV" turns
        ' the condition off and clears it; the other button turns it on.
        If CBool(eventSender.checked) Then
            On Error GoTo ErrHandle
            If eventSender.Cast = "TV" Then
                m_bNeedCond = False
                cmdExpr.Enabled = False
                txtcondition.Text = ""
                txtcondition.Enabled = False
            Else
                m_bNeedCond = True
                cmdExpr.Enabled = True
                txtcondition.Enabled = True
            End If
            Exit Sub
ErrHandle:
            EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        End If
    End Sub

    Private Sub tv_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tv.AfterSelect
        Dim i As Integer
        Dim sDtName As String
        Dim iTtl As Integer
        Dim iRow As Integer
        Dim sRtIds As String

        On Error GoTo ErrHandle

        ' The grid is rebuilt from scratch on every selection, so rows from the previous node
        ' never remain.
        Call InitForm_grd()

        iTtl = m_oTabs.Count
        If iTtl = 0 Then
            GoTo Exit_Sub
        End If

        ' Root node: every table that is not chart-style is listed.
        If e.Node.Name = CStr(CESEnum_TreeNode.NodAll) Then
            '1。选中树节点是“所有文件夹”节点，则将所有展示在grd中（树控件点根节点，什么都不展开）
            For i = 0 To iTtl - 1
                With m_oTabs.Item(i)
                    If .Style <> CESEnum_TabStyle.ESTab_Chart Then
                        grd.RowCount = grd.RowCount + 1
                        If Strings.Right(.Name, Len(.RtName) + 2) = "[" & .RtName & "]" Then
                            sDtName = Mid(.Name, 1, Len(.Name) - (Len(.RtName) + 2))
                        Else
                            sDtName = .Name
                        End If
                        grd.SetRow(grd.RowCount - 1, sDtName, .RtName, .DtId, .RtId)
                    End If
                End With
            Next
        ElseIf e.Node.Nodes.Count > 0 Then
            '2。不是根节点，是TV中展开的模块组节点（记住，选到的非叶子节点），读取目录下RtId，在Grid中只显示这个RtId。
            sRtIds = GetRtIdsFromMenu()
            For i = 0 To iTtl - 1
                With m_oTabs.Item(i)
                    ' Commas are wrapped around both sides so that only whole ids match. For
                    ' example, with the list "3,12", the id "1" becomes ",1,", which is not found
                    ' in ",3,12,".
                    If InStr("," & sRtIds & ",", "," & .RtId & ",", CompareMethod.Text) > 0 And .Style <> CESEnum_TabStyle.ESTab_Chart Then
                        grd.RowCount = grd.RowCount + 1
                        If Strings.Right(.Name, Len(.RtName) + 2) = "[" & .RtName & "]" Then
                            sDtName = Mid(.Name, 1, Len(.Name) - (Len(.RtName) + 2))
                        Else
                            sDtName = .Name
                        End If
                        grd.SetRow(grd.RowCount - 1, sDtName, .RtName, .DtId, .RtId)
                    End If
                End With
            Next
        Else
            '3。非节点，树上选定了某个子节点（表节点），则Grid中只有这个表节点所指向的DT

            For iRow = 0 To iTtl - 1
                With m_oTabs.Item(iRow)
                    ' For a leaf node the RtId follows the "1-" prefix, so a node named "1-R7"
                    ' gives "R7" from the third character on.
                    If .RtId = Mid(e.Node.Name, Len(CStr(CESEnum_TreeNode.NodAll) & "-") + 1) And .Style <> CESEnum_TabStyle.ESTab_Chart Then
                        grd.RowCount = grd.RowCount + 1
                        If Strings.Right(.Name, Len(.RtName) + 2) = "[" & .RtName & "]" Then
                            sDtName = Mid(.Name, 1, Len(.Name) - (Len(.RtName) + 2))
                        Else
                            sDtName = .Name
                        End If
                        grd.SetRow(grd.RowCount - 1, sDtName, .RtName, .DtId, .RtId)
                    End If
                End With
            Next
        End If

Exit_Sub:
        Exit Sub

ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub


    Private Function GetRtIdsFromMenu() As String
        '输出当前选中目录下所有RtId的拼串(以逗号分隔）
        Dim i As Integer
        Dim sRet As String = ""
        With m_oMenu
            For i = 0 To .Count - 1
                With m_oMenu.Item(i)
                    ' Mid drops the leading "1" of the node key. A menu item belongs to the node
                    ' if its Path equals the rest of the key or contains it between dashes.
                    If Mid(tv.CurrentNode.Name, 2) = .Path Or InStr(1, .Path, "-" & Mid(tv.CurrentNode.Name, 2) & "-", CompareMethod.Text) > 0 Then
                        ' Builds a comma-separated id list. The result is empty when no item
                        ' matches, and then the grid stays empty.
                        sRet = CStr(IIf(sRet = "", .Id, sRet & "," & .Id))
                    End If
                End With
            Next
        End With
        GetRtIdsFromMenu = sRet
    End Function

    Private Sub txtcondition_DblClick()
        '双击文本框打开公式编辑器
        On Error GoTo ErrHandle
        ' Reuses the expression button's handler, so the editor opens with the same table list.
        Call cmdExpr_Click(cmdExpr, New System.EventArgs())
        Exit Sub
ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    Private Sub grd_RowEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grd.RowEnter
        '选择具体的table后更新caption
        On Error GoTo ErrHandle

        If (e.RowIndex < 0 And e.ColumnIndex < 0) Then Exit Sub

        ' Header rows (negative RowIndex) never change the selection.
        If e.RowIndex < 0 Then Exit Sub

        txtDtName.Text = grd.Text(e.RowIndex, CESEnum_GH.DtName)

        If String.IsNullOrEmpty(txtDtName.Text) Then Exit Sub

        '变量记录当前选择的审核关系信息，用于道具另外一个Tab页的时候判断要不要清空条件，弹出窗口恢复的时候判断要不要选中对应的审核关系和条件
        Dim sOldRtId As String = m_sRtIdDest

        m_sRtIdDest = grd.Text(e.RowIndex, CESEnum_GH.RtId)
        m_sRtNameDest = grd.Text(e.RowIndex, CESEnum_GH.RtName)
        ' The DtId column is only parsed when it is filled; an empty cell keeps the previous
        ' m_iDtIdDest.
        If grd.Text(e.RowIndex, CESEnum_GH.DtId) <> "" Then m_iDtIdDest = CInt(grd.Text(e.RowIndex, CESEnum_GH.DtId))
        m_sDtNameDest = grd.Text(e.RowIndex, CESEnum_GH.DtName)

        '选到的RtId和之前不一样就要将条件清空
        If m_sRtIdDest <> sOldRtId Then
            txtcondition.Text = ""
        End If

        Call SetFraCondCaption()
        cmdOk.Enabled = True

        Exit Sub

ErrHandle:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

End Class
