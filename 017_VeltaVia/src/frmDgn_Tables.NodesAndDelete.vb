' Manages the table-design dialog's toolbar state, tab switching, tree node keys and the deletion
' of tables and fields. AdjustToolBar disables every toolbar item and re-enables those listed in a
' key string. It then calls the up/down, create and delete checks, which refine the state by the
' selected tab, the grid selection and m_oTabs/m_oTab. Tree nodes use keys built by NodeKey, and
' DeleteTable and DeleteFlds rebuild those keys to remove nodes. Those two methods delete through
' m_oRepo first, then update the in-memory collection, tree and grid. Edit handlers call ChangeOn,
' and the group grid's buttons are kept consistent by AdjustBtnState.
Option Compare Text
Option Strict Off
Option Explicit On
Imports ESCore

Partial Friend Class frmDgn_Tables
	Inherits BaseDialogForm

#Region "其它过程"
    Public Sub AdjustToolBar(ByVal keys As String, ByRef tb As ToolStrip)
        With tb
            Dim i As Integer
            ' Every item starts disabled, so anything not named in keys stays off.
            For i = 0 To .Items.Count - 1
                .Items(i).Enabled = False
            Next i
        End With

        ' With no tables loaded the method stops here, leaving the whole toolbar disabled and
        ' skipping the follow-up checks.
        If m_oTabs.Count = 0 Then
            Exit Sub
        End If

        Dim arrCmds() As String
        ' Each entry names one toolbar item key; the split compares textually, so a separator
        ' matches regardless of case.
        arrCmds = Split(keys, ESKey.SPLIT_KEY_STRING, , CompareMethod.Text)

        Dim key As String
        Dim lowBound As Integer
        Dim upBound As Integer
        Dim EnableFlag As Boolean
        lowBound = 0
        upBound = UBound(arrCmds)
        Dim I1 As Integer

        For I1 = lowBound To upBound
            key = arrCmds(I1)
            EnableFlag = True
            ' An entry with a backslash carries options. The item key is the text before the
            ' backslash, and the item is disabled when the second comma-separated part equals
            ' "Mul". Under Option Compare Text, "mul" also matches.
            If InStr(key, ESKey.SPLIT_KEY_BACKSLASH, CompareMethod.Text) > 0 Then
                key = Split(arrCmds(I1), ESKey.SPLIT_KEY_BACKSLASH, , CompareMethod.Text)(0)
                EnableFlag = (Split(arrCmds(I1), ESKey.SPLIT_KEY_COMMA, , CompareMethod.Text)(1) <> "Mul")
            End If

            tb.Items.Item(key).Enabled = EnableFlag
        Next I1
        ' The follow-up checks run after the key list, so they can override the enable state the
        ' list just set.
        Call CheckTbrUpDown()
        Call Me.CheckTbrCreate()
        Call CheckTbrDelete()
        Call Me.MultiMenuStatus()
    End Sub

    ''' <summary>
    ''' Delete commands depend on the active tab. On the All tab the table deletes need at least one
    ''' table. On the Flds tab single-field deletes need more than one field, while delete-all needs
    ''' at least one. Example: with 1 field, delete-field is off but delete-all-fields is on.
    ''' </summary>
    Private Sub CheckTbrDelete()
        If tabs.SelectedIndex = CESEnum_TabName.All Then
            tb.Items(TB_DELTABLE).Enabled = m_oTabs.Count > 0
            tb.Items(TB_DELSTRUCTURE).Enabled = m_oTabs.Count > 0
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Flds Then
            tb.Items(TB_DELFIELD).Enabled = m_oTab.Fields.Count > 1
            tb.Items(CMD_DELFLD).Enabled = m_oTab.Fields.Count > 1

            tb.Items(CMD_DELALLFLDS).Enabled = m_oTab.Fields.Count > 0
            tb.Items(TB_DELALLFIELDS).Enabled = m_oTab.Fields.Count > 0
        End If
    End Sub

    Private Sub ShowTab(ByVal index As Integer, ByVal focusTabChanged As Boolean, ByVal tableName As String)
        '如果要切换tab，检查未保存
        Call Me.CheckChanged(focusTabChanged, True)
        Call ChangeOff()

        '重新设置活动Tab
        tabs.TabPages(index).Visible = True
        tabs.SelectedIndex = index

        Dim I As Integer
        For I = 0 To 4
            If I <> index Then
                tabs.TabPages(I).Visible = False
            End If
        Next I

        ' A new table is loaded only when the tab focus changed and a table name was given;
        ' otherwise m_oTab keeps the current table.
        If focusTabChanged And (tableName <> "") Then
            m_oTab = m_oTabs.Item(tableName)
            Call SetForm_TableInfo(m_oTab, True)
        End If
    End Sub

    ''' <summary>
    ''' Repopulates whichever tab is selected from the current state. A selected index outside the
    ''' five known tabs only shows a message.
    ''' </summary>
    Private Sub ResetTab()
        If tabs.SelectedIndex = CESEnum_TabName.All Then
            Call InitGrdTable()
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Table Then
            Call SetForm_TableInfo(m_oTab, False)
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Flds Then
            Call SetForm_InitTabFlds(m_oTab)
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Ord Then
            Call SetForm_TabOrdBy()
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Grp Then
            Call SetForm_TabGrp(m_oTab)
        Else
            MsgBox(ResourceControl.LoadResString(SID_NO_FOCUS_TAB))
        End If
    End Sub

    Private Sub CheckTbrUpDown()
        ' On the All tab the table grid drives up/down, and the create/recreate buttons are
        ' refreshed too. On the Flds tab the field grid drives up/down.
        If tabs.SelectedIndex = CESEnum_TabName.All Then
            Call CheckCmd(grdTable)
            Call CheckTbrCreate()
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Flds Then
            Call CheckCmd(grdFld)
        End If
    End Sub

    Private Sub CheckTbrCreate(Optional ByRef oTab As ESRtTable = Nothing)
        With Me
            ' Applies only when the tree focus is on the tables node or a table node. When no
            ' table is passed in, the current one is fetched.
            If m_oState.NodType = CESEnum_tvType.Tables Or m_oState.NodType = CESEnum_tvType.Table Then
                If oTab Is Nothing Then
                    oTab = GetNowTab()
                End If

                If oTab Is Nothing Then Exit Sub

                '只有未创建的表才可以修改
                tb.Items(TB_CREATERSTER).Enabled = Not (oTab.Created)
                tb.Items(TB_RECREATERSTER).Enabled = oTab.Created
            End If
        End With
    End Sub

    Private Sub CheckCmd(ByRef grd As Ocx11.MyGrid)
        ' In multi-select mode the up/down buttons are left as they were.
        If grd.ChkMultiSelect Then Exit Sub

        With grd
            ' Up needs a selection not starting at row 0, and down needs one not ending at the
            ' last row. Example: RowCount 5 with rows 0–1 selected gives up off and down on; rows
            ' 3–4 selected gives up on and down off.
            If .RowCount <= 1 Then
                tb.Items(CMD_UP).Enabled = False
                tb.Items(CMD_DOWN).Enabled = False

            Else
                tb.Items(CMD_UP).Enabled = (.FristSelectedRowIndex > 0)
                tb.Items(CMD_DOWN).Enabled = (.LastSelectedRowIndex < (.RowCount - 1))

            End If
        End With
    End Sub

    ''' <summary>
    ''' Maps a tree node type to its icon key. Any type not listed, including the tables root, gets
    ''' ICON_TABLES.
    ''' </summary>
    Private Function NodeIcon(ByRef tp As CESEnum_tvType) As String
        Select Case tp
            Case CESEnum_tvType.Table
                NodeIcon = ICON_TABLE
            Case CESEnum_tvType.Flds
                NodeIcon = ICON_FLDS
            Case CESEnum_tvType.Fld
                NodeIcon = ICON_FLD
            Case CESEnum_tvType.Grp
                NodeIcon = ICON_GRP
            Case CESEnum_tvType.Ord
                NodeIcon = ICON_ORD
            Case Else
                NodeIcon = ICON_TABLES
        End Select
    End Function

    ''' <summary>
    ''' An explicit icon overrides the type's default. The node key is built by NodeKey, so later
    ''' lookups with the same type and key find this node.
    ''' </summary>
    Private Sub AddNode(ByVal tp As CESEnum_tvType, Optional ByVal key As String = "", Optional ByVal txt As String = "", _
                                     Optional ByVal fnodeKey As String = "", Optional ByVal icon As String = "", Optional ByVal expand As Boolean = False)
        Dim nIcon As String
        If icon <> "" Then
            nIcon = icon
        Else
            nIcon = Me.NodeIcon(tp)
        End If

        Call Me.tv.AddNode(Me.NodeKey(tp, key), txt, fnodeKey, nIcon, expand, False, False, False, Nothing)
    End Sub

    ''' <summary>
    ''' The key is TVKEY_TP_HEAD followed by the numeric enum value of tp. A non-empty realKey is
    ''' appended after TVKEY_TP_REAL. An Integer passed here under Option Strict Off becomes its
    ''' text, so 0 becomes "0" and is appended.
    ''' </summary>
    Private Function NodeKey(ByVal tp As CESEnum_tvType, Optional ByVal realKey As String = "") As String
        NodeKey = TVKEY_TP_HEAD & (tp)

        If realKey <> "" Then
            NodeKey = NodeKey & TVKEY_TP_REAL & realKey
        End If
    End Function

    ''' <summary>
    ''' Reverses NodeKey by splitting at the first TVKEY_TP_REAL. Mid(pos + 1) and Mid(typeKey, 2)
    ''' each skip exactly one character, so this only round-trips when both markers are one
    ''' character long. A non-numeric type part makes CInt fail.
    ''' </summary>
    Private Sub SplitNodeKey_(ByVal tvKey As String, ByRef tp As CESEnum_tvType, ByRef realKey As String)
        Dim pos As Integer
        Dim typeKey As String
        pos = InStr(1, tvKey, TVKEY_TP_REAL)
        If pos > 0 Then
            typeKey = Mid(tvKey, 1, pos - 1)
            realKey = Mid(tvKey, pos + 1)
        Else
            typeKey = tvKey
            realKey = ""
        End If
        tp = CInt(Mid(typeKey, 2))
    End Sub


    Private Sub InitPopMenu_Tree()
        ' Popup captions fill indexes 1 to 5 of m_arrTreePopup; index 0 is not set here.
        m_arrTreePopup(1) = ResourceControl.LoadResString(SID_POP_LOAD_STRC)
        m_arrTreePopup(2) = ResourceControl.LoadResString(SID_POP_LOAD_TABLES)
        m_arrTreePopup(3) = ResourceControl.LoadResString(SID_POP_DELETE_TBL)
        m_arrTreePopup(4) = ResourceControl.LoadResString(SID_POP_LOAD_FIDDS)
        m_arrTreePopup(5) = ResourceControl.LoadResString(SID_POP_DELETE_FLD)

        ' Each toolbar definition is a "~"-joined list of entries shaped
        ' "itemKey,caption|resourceKey,tooltip". Some entries add a third "|Mul" part. Index 0
        ' holds the table-list commands and index 1 the field commands.
        m_arrToolbar(0) = TB_CREATERSTER & "," & ResourceControl.LoadResString(SID_NAME_CREATERSTER) & "|" & _
                                RES_CREATERSTER & "," & ResourceControl.LoadResString(SID_TOOLTIP_CREATERSTER) & "~" & _
                            TB_RECREATERSTER & "," & ResourceControl.LoadResString(SID_NAME_RECREATERSTER) & "|" & _
                                RES_RECREATERSTER & "," & ResourceControl.LoadResString(SID_TOOLTIP_RECREATERSTER) & "~" & _
                            CMD_ADD_TBL & "," & ResourceControl.LoadResString(SID_NAME_ADDTABLE) & "|" & _
                                RES_ADDTABLE & "," & ResourceControl.LoadResString(SID_TOOLTIP_ADDTABLE) & "~" & _
                            TB_LOADTABLE & "," & ResourceControl.LoadResString(SID_NAME_ADDTABLEBYTEMPLATE) & "|" & _
                                RES_ADDRSTER & "," & ResourceControl.LoadResString(SID_TOOLTIP_ADDTABLEBYTEMPLATE) & "~" & _
                            TB_DELTABLE & "," & ResourceControl.LoadResString(SID_NAME_DELTABLE) & "|" & _
                                RES_DELTABLE & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELTABLE) & "~" & _
                            TB_SAVE_STRC & "," & ResourceControl.LoadResString(SID_NAME_SAVESTRC) & "|" & _
                                RES_SAVE & "," & ResourceControl.LoadResString(SID_TOOLTIP_SAVESTRC) & "~" & _
                            TB_DELSTRUCTURE & "," & ResourceControl.LoadResString(SID_NAME_DELSTRC) & "|" & _
                                RES_DELSTRC & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELSTRC) & "~" & _
                            CMD_UP & "," & ResourceControl.LoadResString(SID_NAME_UP) & "|" & _
                                RES_UP & "," & ResourceControl.LoadResString(SID_TOOLTIP_UP) & "~" & _
                            CMD_DOWN & "," & ResourceControl.LoadResString(SID_NAME_DOWN) & "|" & _
                                RES_DOWN & "," & ResourceControl.LoadResString(SID_TOOLTIP_DOWN)

        m_arrToolbar(1) = TB_ADDFIELD & "," & ResourceControl.LoadResString(SID_NAME_ADDFIELD) & "|" & _
                                RES_ADDFIELD & "," & ResourceControl.LoadResString(SID_TOOLTIP_ADDFIELD) & "|" & _
                                 "Mul" & "~" & _
                            CMD_ADDFRMFLD & "," & ResourceControl.LoadResString(SID_NAME_ADDFIELD_CAL) & "|" & _
                                RES_ADDFIELD_CAL & "," & ResourceControl.LoadResString(SID_TOOLTIP_ADDFIELD_CAL) & "~" & _
                            CMD_DELFLD & "," & ResourceControl.LoadResString(SID_NAME_DELFIELD) & "|" & _
                                RES_DELFIELD & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELFIELD) & "|" & _
                                 "Mul" & "~" & _
                            TB_DELFIELD & "," & ResourceControl.LoadResString(SID_NAME_DELFIELD) & "|" & _
                                RES_DELFIELD & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELFIELD) & "~" & _
                            CMD_DELALLFLDS & "," & ResourceControl.LoadResString(SID_NAME_DELALLFLDS) & "|" & _
                                RES_DELFIELDS & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELALLFLDS) & "~" & _
                            TB_DELALLFIELDS & "," & ResourceControl.LoadResString(SID_NAME_DELALLFLDS) & "|" & _
                                RES_DELFIELDS & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELALLFLDS) & "~" & _
                        CMD_UP & "," & ResourceControl.LoadResString(SID_NAME_UP) & "|" & _
                                RES_UP & "," & ResourceControl.LoadResString(SID_TOOLTIP_UP) & "~" & _
                            CMD_DOWN & "," & ResourceControl.LoadResString(SID_NAME_DOWN) & "|" & _
                                RES_DOWN & "," & ResourceControl.LoadResString(SID_TOOLTIP_DOWN)

        ' Indexes 2 to 4 hold shorter command sets. Up/down appear in every set except index 2.
        m_arrToolbar(2) = CMD_ADD_TBL & "," & ResourceControl.LoadResString(SID_NAME_ADDTABLE) & "|" & _
                                RES_ADDTABLE & "," & ResourceControl.LoadResString(SID_TOOLTIP_ADDTABLE) & "~" & _
                          CMD_RECALL & "," & ResourceControl.LoadResString(SID_NAME_RECALL) & "|" & _
                                RES_RECALL & "," & ResourceControl.LoadResString(SID_TOOLTIP_RECALL) & "~" & _
                        CMD_DEFINE & "," & ResourceControl.LoadResString(SID_NAME_CREATE) & "|" & _
                                RES_CREATE & "," & ResourceControl.LoadResString(SID_TOOLTIP_CREATE)

        m_arrToolbar(3) = CMD_SELECTFLD & "," & ResourceControl.LoadResString(SID_NAME_SELECTFLD) & "|" & _
                                RES_SELECTFLD & "," & ResourceControl.LoadResString(SID_TOOLTIP_SELECTFLD) & "~" & _
                            CMD_ADDFLD & "," & ResourceControl.LoadResString(SID_NAME_ADDGRPFLD) & "|" & _
                                RES_GRPFLDADD & "," & ResourceControl.LoadResString(SID_TOOLTIP_ADDGRPFLD) & "~" & _
                            CMD_DELGSTARTFLD & "," & ResourceControl.LoadResString(SID_NAME_DELGSTARTFLD) & "|" & _
                                RES_GRPFLDDEL & "," & ResourceControl.LoadResString(SID_TOOLTIP_DELGSTARTFLD) & "~" & _
                            CMD_UP & "," & ResourceControl.LoadResString(SID_NAME_UP) & "|" & _
                                RES_UP & "," & ResourceControl.LoadResString(SID_TOOLTIP_UP) & "~" & _
                            CMD_DOWN & "," & ResourceControl.LoadResString(SID_NAME_DOWN) & "|" & _
                                RES_DOWN & "," & ResourceControl.LoadResString(SID_TOOLTIP_DOWN)

        m_arrToolbar(4) = CMD_SELECTFLD & "," & ResourceControl.LoadResString(SID_NAME_SELECTFLD) & "|" & _
                                RES_SELECTFLD & "," & ResourceControl.LoadResString(SID_TOOLTIP_SELECTFLD) & "~" & _
                            CMD_UP & "," & ResourceControl.LoadResString(SID_NAME_UP) & "|" & _
                                RES_UP & "," & ResourceControl.LoadResString(SID_TOOLTIP_UP) & "~" & _
                            CMD_DOWN & "," & ResourceControl.LoadResString(SID_NAME_DOWN) & "|" & _
                                RES_DOWN & "," & ResourceControl.LoadResString(SID_TOOLTIP_DOWN)

        ' Index 5 defines no commands.
        m_arrToolbar(5) = ""
    End Sub

#End Region

    Private Sub DeleteItem()
        Dim i As Integer
        Dim tableId As Integer
        Dim oTab As ESRtTable

        With Me
            ' On the Flds tab fields are deleted; on any other tab the current table is deleted.
            If tabs.SelectedIndex = CESEnum_TabName.Flds Then
                ' In multi-select mode every checked row contributes its id and old name. The
                ' names are comma-joined so one confirmation covers them all.
                If grdFld.ChkMultiSelect Then
                    Dim fldIds As New List(Of Integer)
                    Dim fldNames As New List(Of String)

                    For i = 0 To grdFld.RowCount - 1 Step 1
                        If grdFld.Checked(i) Then
                            fldIds.Add(CInt(grdFld.Text(i, CESEnum_Fld.FldId)))
                            fldNames.Add(grdFld.Text(i, CESEnum_Fld.OldName))
                        End If
                    Next

                    Me.DeleteFlds(String.Join(ESKey.SEPARATOR_COMMA, fldNames.ToArray()), fldIds.ToArray)

                Else
                    ' With no current row (index -1) the first row is used.
                    i = grdFld.CurrentRowIndex
                    If i < 0 Then
                        i = 0
                    End If

                    Call Me.DeleteFlds(grdFld.Text(i, CESEnum_Fld.OldName), CInt(grdFld.Text(i, CESEnum_Fld.FldId)))
                End If
            Else
                oTab = GetNowTab()
                ' The id is read before DeleteTable removes the table from the collection. It is
                ' recorded in m_sDeleteTabIds only when DeleteTable returns True, meaning the user
                ' confirmed and the repository delete succeeded.
                tableId = oTab.Id

                If DeleteTable(oTab.Name) Then
                    Call PubFunc.AppItemToList(tableId, m_sDeleteTabIds, , False)
                End If
            End If

            ' Set on every path, including a declined confirmation.
            m_bSaveOccured = True
        End With
    End Sub

    Private Function DeleteTable(ByVal name As String) As Boolean
        On Error GoTo ErrHand
        Dim tableId As Integer

        ' A name that yields no table shows a message and returns False.
        Dim oTab As ESRtTable = m_oTabs.Item(name)
        If oTab Is Nothing Then
            ErrorControl.EchoMsg(ResourceControl.LoadResString(SID_MSG_NOSUCH_TABLE))
            Exit Function

        End If

        ' Declining the confirmation returns False without touching anything.
        If ErrorControl.EchoMsg(ErrorControl.ErrMsg(35978, name), ErrorControl.QuestionStyle, ResourceControl.LoadResString(14)).Equals(Windows.Forms.DialogResult.No) Then Exit Function

        tableId = oTab.Id
        ' The repository delete runs before any in-memory or UI change. If it fails, the error
        ' goes to ErrHand, which shows it and returns False, leaving the collection, tree and grid
        ' unchanged.
        If Not m_oRepo.Delete(oTab) Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)

        End If

        m_bTabRngChanged = True
        ' The result is set before the cleanup below, so an error in these later steps still
        ' returns True.
        DeleteTable = True

        ' m_oTab is cleared because it may have referenced the removed table. The tree node is
        ' found through the same NodeKey form used when it was added.
        m_oTabs.Remove(name)
        m_oTab = Nothing
        tv.Remove(NodeKey(CESEnum_tvType.Table, tableId))

        ' With no tables left the grid is emptied outright. Otherwise the first row whose TableId
        ' text equals the id is removed, and scanning stops there.
        If m_oTabs.Count = 0 Then
            grdTable.RowCount = 0
        Else
            Dim I As Integer
            For I = 0 To grdTable.RowCount - 1
                If grdTable.Text(I, CESEnum_Table.TableId) = tableId Then
                    grdTable.Rows.RemoveAt(I)
                    Exit For
                End If
            Next I
        End If

        ' Clicking the tables root node refreshes the view after the removal; the 0 becomes the
        ' real key "0".
        Call ClickTvByKey(NodeKey(CESEnum_tvType.Tables, 0))

        Exit Function

ErrHand:
        Call ErrorControl.EchoError(Err.Number, Err.Description, ErrorControl.CallStack(Reflection.MethodBase.GetCurrentMethod), True, 0)

    End Function

    ''' <summary>
    ''' Ids arrive as Integers but are iterated through the String variable sFldId. That text form
    ''' is passed to the repository, built into the node key and compared with the grid's FldId
    ''' text.
    ''' </summary>
    Private Sub DeleteFlds(ByVal fldNames As String, ByVal ParamArray fldIds() As Integer)
        Dim i As Integer
        Dim sFldId As String

        On Error GoTo ErrHand

        With Me
            If m_oTab Is Nothing Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(SID_MSG_NOSELFLD))
                Exit Sub
            End If

            ' Refuses when every grid row is checked, so a table cannot lose all its fields
            ' through this path.
            If grdFld.RowCount = grdFld.CheckedRowsCount Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(SID_MSG_CANNOTDELALLDLD, SID_MSG_CANNOTDELALLDLD_38692))
                Exit Sub
            End If

            ' One confirmation covers all the ids, and the names are shown together.
            If ErrorControl.EchoMsg(ErrorControl.ErrMsg(35979, fldNames), ErrorControl.QuestionStyle, ResourceControl.LoadResString(14)).Equals(Windows.Forms.DialogResult.No) Then Exit Sub

            '删除数据库中的字段及相关的所有信息
            For Each sFldId In fldIds
                ' Each id is deleted separately. A failure raises into ErrHand, which stops the
                ' loop, so ids processed earlier stay deleted. An error description containing
                ' SID_TABLECREATED at a position after the first character is replaced with a
                ' dedicated message.
                If Not m_oRepo.DeleteFlds(m_oTab, sFldId) Then
                    If m_oRepo.ErrDescription.IndexOf(SID_TABLECREATED) > 0 Then
                        Err.Raise(m_oRepo.ErrNumber, , ResourceControl.LoadResString(SID_CANNOTDELFLD_CREATED_NOTPUBLISH, SID_CANNOTDELFLD_CREATED_NOTPUBLISH_38711))
                    Else
                        Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
                    End If
                End If

                m_bTabRngChanged = True

                '删除相关的树干
                Call tv.Remove(NodeKey(CESEnum_tvType.Fld, sFldId))

                ' With no fields left the grid is emptied. Otherwise only the first row with a
                ' matching FldId is removed.
                If m_oTab.Fields.Count = 0 Then
                    grdFld.RowCount = 0
                Else
                    For i = 0 To grdFld.RowCount - 1
                        If grdFld.Text(i, CESEnum_Fld.FldId) = sFldId Then
                            grdFld.Rows.RemoveAt(i)
                            Exit For
                        End If
                    Next i
                End If

                ' After each field the table's fields node is clicked. The order and group tabs
                ' are then rebuilt with m_bMonitorChange held False around the two calls. An error
                ' in either call jumps to ErrHand with the flag still False.
                Call ClickTvByKey(NodeKey(CESEnum_tvType.Flds, m_oTab.Id))
                m_bMonitorChange = False
                Call SetForm_InitTabOrd(m_oTab)
                Call SetForm_initTabGrp(m_oTab)
                m_bMonitorChange = True
            Next

        End With

        Exit Sub

ErrHand:
        Call ErrorControl.EchoError(Err.Number, Err.Description, ErrorControl.CallStack(Reflection.MethodBase.GetCurrentMethod), True, 0)

    End Sub

    ''' <summary>
    ''' Selects and expands the node with the given key, or the current node when no key is passed;
    ''' nothing happens when no node is found.
    ''' </summary>
    Private Sub RefreshNode_(Optional ByVal key As String = "")
        Dim node As TreeNode
        If key = "" Then
            node = Me.tv.CurrentNode
        Else
            node = Me.tv.Nodes.Item(key)
        End If

        If Not (node Is Nothing) Then
            Me.tv.SelectedNode = node
            node.Expand()
        End If
    End Sub

    ''' <summary>
    ''' Editing the table alias, name, sheet or required flag marks the form as changed.
    ''' </summary>
    Private Sub txtAlias_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAlias.TextChanged
        ChangeOn()
    End Sub
    Private Sub txtTableName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTableName.TextChanged
        ChangeOn()
    End Sub
    Private Sub grdFld_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles grdFld.EditingControlShowing
        With grdFld
            ' Read-only cells return immediately.
            If (.CurrentCell).ReadOnly Then Exit Sub

        End With
    End Sub

    Private Sub grdFld_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdFld.CellEndEdit
    End Sub

    Private Sub cboSheetName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSheetName.SelectedIndexChanged
        ChangeOn()
    End Sub
    Private Sub chkRequired_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRequired.CheckedChanged
        ChangeOn()
    End Sub

    ''' <summary>
    ''' Changing the field selection recalculates the up/down buttons.
    ''' </summary>
    Private Sub grdFld_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdFld.SelectionChanged
        Call CheckTbrUpDown()
    End Sub

    ''' <summary>
    ''' Appends a group row and initialises it, then updates the buttons and marks the form changed.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        grdGrp.RowCount = grdGrp.RowCount + 1
        Call grdGrp.SetRow(grdGrp.RowCount - 1, 0, 1)
        Call AdjustBtnState()
        Call ChangeOn()
    End Sub
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        ' The group grid always keeps at least one row. Removing the last row resets it in place
        ' and disables Remove, and the form is not marked changed on this path.
        If grdGrp.RowCount = 1 Then
            Call grdGrp.SetRow(0, 0, 1)
            btnRemove.Enabled = False
            Exit Sub

        End If
        Call grdGrp.Rows.Remove(grdGrp.CurrentRow)
        Call AdjustBtnState()
        Call ChangeOn()
    End Sub
    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click
        ' After a move, the button state is recalculated for the row's new position.
        Call grdGrp.UpRow(-1)


        Me.AdjustBtnState()
        Call ChangeOn()

    End Sub

    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click
        Call grdGrp.DownRow(-1)

        Call AdjustBtnState()

        Call ChangeOn()
    End Sub

    ''' <summary>
    ''' Ending a cell edit in the group grid marks the form changed and can change whether Remove is
    ''' allowed.
    ''' </summary>
    Private Sub grdGrp_CellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdGrp.CellEndEdit
        Call ChangeOn()
        Call AdjustBtnState()
    End Sub
    Private Sub AdjustBtnState()
        With grdGrp
            ' Remove is off only when the grid has a single row whose columns 1 and 2 both equal
            ' GRDGRP_NOTDEFINE. Up is off on a single row or when row 0 is current. Down is off
            ' with zero or one row or when the last row is current. Example: RowCount 3, current
            ' row 1 enables both; current row 2 disables down.
            If .RowCount = 1 And .Text(0, 1) = GRDGRP_NOTDEFINE And .Text(0, 2) = GRDGRP_NOTDEFINE Then
                btnRemove.Enabled = False
            Else
                btnRemove.Enabled = True
            End If

            If .RowCount = 1 Or .CurrentRowIndex = 0 Then
                btnUp.Enabled = False
            Else
                btnUp.Enabled = True
            End If

            If .RowCount = 1 Or .RowCount = 0 Or .CurrentRowIndex = .RowCount - 1 Then
                btnDown.Enabled = False
            Else
                btnDown.Enabled = True
            End If
        End With
    End Sub
#Region "选择了记录"
    Private Sub grdGrp_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdGrp.SelectionChanged
        Call AdjustBtnState()
    End Sub

#End Region

#Region "排序设置"
    ''' <summary>
    ''' A drag-drop reorder of fields marks the form changed.
    ''' </summary>
    Private Sub grdFld_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles grdFld.DragDrop
        Call ChangeOn()
    End Sub
    Private Sub grdFld_SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grdFld.SelectedIndexChanged
        ' Column 4 is the data-type choice. For integer, decimal, money, date or string base types
        ' the IsMerge and Special cells become editable. Any other base type locks both cells and
        ' resets them to False.
        If columnIndex = 4 Then
            Call Me.SetDataType_(rowIndex, text)
            If m_oDDs.Item(text).BaseType = CESEnum_BaseType.dtInteger OrElse m_oDDs.Item(text).BaseType = CESEnum_BaseType.dtDecimal OrElse m_oDDs.Item(text).BaseType = CESEnum_BaseType.dtMoney OrElse m_oDDs.Item(text).BaseType = CESEnum_BaseType.dtDate OrElse m_oDDs.Item(text).BaseType = CESEnum_BaseType.dtString Then
                grdFld.CellReadonly(rowIndex, CESEnum_Fld.IsMerge) = False
                grdFld.CellReadonly(rowIndex, CESEnum_Fld.Special) = False
            Else
                grdFld.CellReadonly(rowIndex, CESEnum_Fld.IsMerge) = True
                grdFld.Text(rowIndex, CESEnum_Fld.IsMerge) = False
                grdFld.CellReadonly(rowIndex, CESEnum_Fld.Special) = True
                grdFld.Text(rowIndex, CESEnum_Fld.Special) = False
            End If
        End If
        ' A choice in column 13 is copied as text into the MergeDependFld cell of the same row.
        If columnIndex = 13 Then
            grdFld.Text(rowIndex, CESEnum_Fld.MergeDependFld) = text
        End If
    End Sub

#End Region

End Class
