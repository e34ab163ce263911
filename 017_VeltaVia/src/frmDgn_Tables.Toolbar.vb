' Routes the dialog's grid events, tree popup-menu items and toolbar buttons to actions on the
' current table or field: moving rows, deleting, showing properties or reference info, creating or
' un-creating the physical table, and setting a field's standard, link or data format. Dirty
' tracking is shared state: ChangeOn marks the tab changed and enables the "save" button only
' while m_bMonitorChange is True, and ChangeOff clears both. Actions that write grid cells or the
' created checkbox themselves switch m_bMonitorChange off first and back on afterwards, so those
' writes do not count as user edits. Each successful change also sets m_bSaveOccured. With Option
' Compare Text, the Select Case matches on menu captions and button names ignore case.
Option Compare Text

Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports CDBNet
Imports ADODB
Imports ClFun
Imports System.IO
Imports ESCommonCtrlNS
Imports ESCore2NS
Imports ESMbCore14NS
Imports ClESRuleNS
Imports ESDmNS
Imports CDBNetCL
Imports ESCore3NS
Imports ESFpCoreNS
Imports ESCore3
Imports ESMbCore12

Partial Class frmDgn_Tables
    Inherits BaseDialogForm

    ''' <summary>
    ''' Edits in the tables grid only mark the tab as changed. ChangeOn ignores them while
    ''' monitoring is switched off.
    ''' </summary>
    Private Sub grdTable_CellValueChanged(eventSender As Object, e As DataGridViewCellEventArgs) Handles grdTable.CellValueChanged
        If grdTable.RowCount = 0 Then Exit Sub
        ChangeOn()
    End Sub

    ''' <summary>
    ''' Errors here are reported under a fixed location string rather than the form caption.
    ''' </summary>
    Private Sub grdTable_SelectedIndexChanged(rowIndex As Integer, columnIndex As Integer, itemData As Object, text As String) Handles grdTable.SelectedIndexChanged
        On Error GoTo er
        If grdTable.RowCount = 0 Then Exit Sub
        ChangeOn()
        Exit Sub
er:
        Call EchoError(Err.Number, Err.Description, ES_FILE & "ES_CESDBFun.BUTTON_CLICK", True, 0)
    End Sub

    ''' <summary>
    ''' Jumps the tree to the Flds node built by NodeKey from the key of the double-clicked table
    ''' row.
    ''' </summary>
    Private Sub grdTable_DoubleClick(eventSender As Object, e As EventArgs) Handles grdTable.DoubleClick
        On Error GoTo er
        If grdTable.RowCount = 0 Then Exit Sub
        '找到对应树节点Click并选择
        ClickTvByKey(NodeKey(CESEnum_tvType.Flds, GrdTable_GetKey()))

        Exit Sub
er:
        Call EchoError(Err.Number, Err.Description, ES_FILE & "ES_CESDBFun.BUTTON_CLICK", True, 0)
    End Sub

    ''' <summary>
    ''' Re-evaluates which of the up/down toolbar buttons are usable for the newly selected row.
    ''' </summary>
    Private Sub grdTable_SelectionChanged(eventSender As Object, e As EventArgs) Handles grdTable.SelectionChanged
        If grdTable.RowCount = 0 Then Exit Sub
        '选择行改变时检查工具栏按钮上移下移状态
        CheckTbrUpDown()
    End Sub

    ''' <summary>
    ''' Moves the tree selection to the node whose key matches.
    ''' </summary>
    Private Sub ClickTvByKey(key As String)
        tv.SelectedNode = tv.GetNode(key)
    End Sub

    ''' <summary>
    ''' Chooses the action by comparing the clicked item's caption with resource strings. A caption
    ''' that matches none of them only shows a "not finished" message. Field property and delete act
    ''' on the tree state held in m_oState. A field delete passes the node's ItemKey, converted to
    ''' Integer, as a one-element array.
    ''' </summary>
    Sub mnuTreePop_Click(eventSender As Object, eventArgs As EventArgs) Handles _mnuTreePop_1.Click,
            mnuTreePop6.Click, mnuTreePop3.Click, mnuTreePop2.Click, mnuTreePop0.Click, mnuTreePop7.Click, _mnuTreePop_0.Click, _mnuTreePop_9.Click, _mnuTreePop_8.Click, _mnuTreePop_7.Click, _mnuTreePop_6.Click, _mnuTreePop_5.Click, _mnuTreePop_4.Click, _mnuTreePop_3.Click, _mnuTreePop_2.Click, mnuTreePop9.Click,
            mnuTreePop8.Click, mnuTreePop5.Click, mnuTreePop4.Click, mnuTreePop1.Click
        On Error GoTo er
        Select Case eventSender.text
            Case ResourceControl.LoadResString(ES_FLDPROPERTY, SRid(25921))
                If m_oState.NodType = CESEnum_tvType.Fld Then
                    Call FldProp(m_oState.ItemText, 0)
                End If
            Case ResourceControl.LoadResString(ES_DELETE, SRid(26286))
                If m_oState.NodType = CESEnum_tvType.Table Then
                    Call DeleteTable(m_oState.ItemText)
                ElseIf m_oState.NodType = CESEnum_tvType.Fld Then
                    Call DeleteFlds(m_oState.ItemText, {CInt(m_oState.ItemKey)})
                End If
            Case ResourceControl.LoadResString(ES_TBRSETSTD, SRid(26700))
                Call SetFldStd()
            Case ResourceControl.LoadResString(ES_TBRSETLINK, SRid(26721))
                Call SetFldLink()
            Case ResourceControl.LoadResString(ES_CREATEFORD, SRid(26396))
                Call CreateTable()
            Case ResourceControl.LoadResString(ES_REFINFO, SRid(26734))
                Call ShowRefInfo()
            Case ResourceControl.LoadResString(ES_UNCREATEFORD, SRid(26433))
                Call UnCreateTable()
            Case Else
                Call EchoMsg(eventSender.text & ResourceControl.LoadResString(ES_NOTFINISH))
        End Select
        Exit Sub
er:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Marks the current tab dirty and enables saving, but only while change monitoring is on.
    ''' </summary>
    Private Sub ChangeOn()
        If m_bMonitorChange Then
            m_bChangedOnTab = True
            Me.tb.Items("save").Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs regardless of monitoring, so a save always leaves the button disabled.
    ''' </summary>
    Private Sub ChangeOff()
        m_bChangedOnTab = False
        Me.tb.Items("save").Enabled = False
    End Sub

    ''' <summary>
    ''' Marks the tab dirty only when this choice differs from the table's stored Hidden value. A
    ''' hidden table cannot have its alias edited.
    ''' </summary>
    Private Sub optHidden_CheckedChanged(eventSender As Object, eventArgs As EventArgs) Handles optHidden.CheckedChanged
        If eventSender.Checked Then
            If Not m_oTab.Hidden Then ChangeOn()
            Me.txtAlias.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The reverse of optHidden: dirty only if the table is currently stored as hidden.
    ''' </summary>
    Private Sub optVisible_CheckedChanged(eventSender As Object, eventArgs As EventArgs) Handles optVisible.CheckedChanged
        If eventSender.Checked Then
            If m_oTab.Hidden Then ChangeOn()
            Me.txtAlias.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Dispatches on the ToolStripItem's Name.
    ''' </summary>
    Private Sub tb_ButtonClick(eventSender As Object, eventArgs As EventArgs) Handles unCreate.Click,
            create.Click, save.Click, delete.Click, up.Click, down.Click, flds.Click,
            prop.Click, refInfo.Click, link.Click, back.Click
        Dim Button As System.Windows.Forms.ToolStripItem = eventSender

        On Error GoTo ErrorHandler
        Select Case Button.Name
            ' On the All tab the tables grid row moves. On the Flds tab field rows move, as a
            ' group when multi-select is on. On any other tab nothing moves, yet the button state
            ' is rechecked and the tab is still marked changed.
            Case "up"
                If Me.tabs.SelectedIndex = CESEnum_TabName.All Then
                    Me.grdTable.UpRow(-1)
                ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Flds Then
                    If Me.grdFld.ChkMultiSelect Then
                        '多选上移
                        Call MultiUpDown(True)
                    Else
                        Me.grdFld.UpRow(-1)
                    End If
                End If
                CheckTbrUpDown()
                ChangeOn()
            Case "down"
                If Me.tabs.SelectedIndex = CESEnum_TabName.All Then
                    Me.grdTable.DownRow(-1)
                ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Flds Then
                    If Me.grdFld.ChkMultiSelect Then
                        '多选下移
                        Call MultiUpDown(False)
                    Else
                        Me.grdFld.DownRow(-1)
                    End If
                End If
                CheckTbrUpDown()
                ChangeOn()
            ' After deleting, the delete button, the multi-select menu and the index spec are all
            ' refreshed so they match the shorter list.
            Case "delete"
                DeleteItem()
                Call CheckTbrDelete()
                Call MultiMenuStatus()
                Call RefreshIndexSpec()
            Case "prop"
                Call ShowItemProp()
            Case "flds"
                ClickTvByKey(NodeKey(CESEnum_tvType.Flds, CStr(GetNowTab().Id)))
            Case "save"
                SaveChgOnTabs()
                Call RefreshIndexSpec()
            Case "create"
                Call CreateTable()
            Case "unCreate"
                Call UnCreateTable()
                Call RefreshIndexSpec()
            ' Goes up the tree. A field node returns to its grandparent, a table node returns to
            ' the first root node, and any other node returns to its parent.
            Case "back"
                If m_oState.NodType = CESEnum_tvType.Fld Then
                    ClickTvByKey(tv.SelectedNode.Parent.Parent.Name)
                ElseIf m_oState.NodType = CESEnum_tvType.Table Then
                    ClickTvByKey(tv.Nodes.Item(0).Name)
                Else
                    ClickTvByKey(tv.SelectedNode.Parent.Name)
                End If
            Case "refInfo"
                Call ShowRefInfo()
            Case "link"
                Call SetFldLink()
        End Select
        Exit Sub
ErrorHandler:
        Call EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    ''' <summary>
    ''' Removes the physical table for the current selection after the user confirms. A table that
    ''' was never created is skipped silently. A repository failure is thrown with the repository's
    ''' description and reported by the Catch.
    ''' </summary>
    Private Sub UnCreateTable()
        Dim oRg As ESRtTable

        Try
            oRg = GetNowTab()
            If oRg Is Nothing Then Throw New Exception(ResourceControl.LoadResString(35957))

            If Not oRg.Created Then Exit Sub

            If EchoMsg(ErrMsg(35764, oRg.Name), QuestionStyle(), ResourceControl.LoadResString(14)).Equals(DialogResult.No) Then Exit Sub

            If Not m_oRepo.UnCreateTable(oRg) Then Throw New Exception(m_oRepo.ErrDescription)

            RefreshSpec(oRg)

            ' The Created cell and checkbox are written with monitoring off, so the update does
            ' not enable saving.
            m_bMonitorChange = False

            RefreshForm_Created(0)
            CheckTbrCreate(oRg)

            m_bMonitorChange = True

            m_bSaveOccured = True
        Catch ex As Exception
            EchoError(-1, ex.Message, ES_FILE & ES_FORM & ES_METHOD, True, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a field's standard through SetStd, then copies the chosen standard's name and id into
    ''' the current row.
    ''' </summary>
    Private Sub SetFldStd()
        Dim [oF] As ESRtField = New ESRtField

        Dim sKey As String
        ' The field key is MyGrid_FldKey followed by the text in column 17 of the current row. The
        ' instance made by New above is replaced by this lookup.
        sKey = MyGrid_FldKey & grdFld.Text((grdFld.CurrentRowIndex), 17)

        [oF] = m_oTab.Fields.Item(sKey)

        If ModMain_new.SetStd(m_oTab, m_oTabs, [oF]) Then
            RefreshSpec(m_oTab)

            m_bMonitorChange = False

            grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.StdName) = [oF].StdName
            grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.StdId) = CStr([oF].StdId)

            m_bMonitorChange = True

            m_bSaveOccured = True
        End If

        [oF] = Nothing
    End Sub

    ''' <summary>
    ''' Sets a field's link through SetLink, then rewrites the Link cell with a text summary of the
    ''' new link. The field is looked up by column 19 of the current row, with no prefix.
    ''' </summary>
    Private Sub SetFldLink()
        Dim i As Integer
        Dim sKey As String
        Dim [oF] As ESRtField
        Dim s As String

        sKey = grdFld.Text((grdFld.CurrentRowIndex), 19)
        [oF] = m_oTab.Fields.Item(sKey)
        s = ""
        If ModMain_new.SetLink(m_oTab, [oF]) Then
            '重读标准
            RefreshSpec(m_oTab)

            m_bMonitorChange = False

            ' URL links show the first link's URL. Network image links show a resource text when
            ' that URL is empty. RT image links show the first link's name. RT links join every
            ' link name with a resource separator, so names A, B and C become A, separator, B,
            ' separator, C. Any other link type leaves s empty and clears the cell.
            Select Case [oF].LinkType
                Case Enum_LinkType.TRANS_LINKTYPE_URL
                    s = [oF].FldLinks.Item(0).LinkToUrl
                Case Enum_LinkType.TRANS_LINKTYPE_IMGNET
                    s = IIf(String.IsNullOrEmpty([oF].FldLinks.Item(0).LinkToUrl), ResourceControl.LoadResString(26806, SRid(26806)), [oF].FldLinks.Item(0).LinkToUrl)
                Case Enum_LinkType.TRANS_LINKTYPE_IMGRT
                    s = [oF].FldLinks.Item(0).LinkRtName
                Case Enum_LinkType.TRANS_LINKTYPE_RT
                    For i = 0 To [oF].FldLinks.Count - 1
                        s = s & IIf(s = "", [oF].FldLinks.Item(i).LinkRtName, ResourceControl.LoadResString(26822, SRid(26822)) & [oF].FldLinks.Item(i).LinkRtName)
                    Next
            End Select

            grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.Link) = s

            m_bMonitorChange = True

            m_bSaveOccured = True
        End If

        [oF] = Nothing
    End Sub

    ''' <summary>
    ''' Opens the data-format dialog for the current field, then shows the chosen font class name in
    ''' the DataFormat cell.
    ''' </summary>
    Private Sub SetFldDataFormat()
        Dim [oF] As ESRtField
        Dim clsT As modFldFormat.CESEnum_FontClass
        Dim sKey As String

        sKey = grdFld.Text((grdFld.CurrentRowIndex), 19)

        [oF] = m_oTab.Fields.Item(sKey)

        If SetDataFormat([oF], clsT) Then
            RefreshSpec(m_oTab)

            m_bMonitorChange = False

            ' MultiCellChanged for column 24 is called only when the cell already holds the chosen
            ' class name. Otherwise the cell is simply overwritten.
            If grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.DataFormat) = GetFontClassName(clsT) Then MultiCellChanged(grdFld.CurrentRowIndex, 24)
            grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.DataFormat) = GetFontClassName(clsT)

            m_bMonitorChange = True

            m_bSaveOccured = True
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the dialog closes with OK. Both arguments are ByRef, so the dialog
    ''' can update the field and report the chosen class through classType.
    ''' </summary>
    Private Function SetDataFormat(ByRef rf As ESRtField, ByRef classType As modFldFormat.CESEnum_FontClass) As Boolean
        Dim frmN As frmDgn_FldDataFormat
        frmN = New frmDgn_FldDataFormat

        SetDataFormat = frmN.ShowAndReturn(rf, classType) = DialogResult.OK

        frmN = Nothing
    End Function

    ''' <summary>
    ''' Builds an id and a name for the reference-info window.
    ''' </summary>
    Private Sub ShowRefInfo()
        Dim bIsTab As Boolean
        Dim oRg As ESRtTable

        Dim CurId As String = ""
        Dim CurName As String = ""

        Dim Row As Integer = 0

        ' On the Flds tab the id is the field id, ES_TAB, then the field's BaseFldId, found by the
        ' row's OldName. On other tabs it is the table id, ES_TAB, then DtId, and bIsTab becomes
        ' True. When no table is found, RefInfoFrm still runs with empty strings and bIsTab False.
        If tabs.SelectedIndex = CESEnum_TabName.Flds Then
            If grdFld.RowCount = 0 Then Exit Sub
            Row = grdFld.CurrentRowIndex

            If m_oTab Is Nothing Then
                Call EchoMsg(ResourceControl.LoadResString(ES_NOTFOUND, SRid(26838)))
                Exit Sub
            End If

            CurName = grdFld.Text(Row, CESEnum_Fld.OldName)
            CurId = grdFld.Text(Row, CESEnum_Fld.FldId) & ES_TAB & CStr(m_oTab.Fields.Item(CurName).BaseFldId)
        Else
            oRg = GetNowTab()

            If oRg IsNot Nothing Then
                CurName = oRg.Name
                CurId = CStr(oRg.Id) & ES_TAB & CStr(oRg.DtId)
                bIsTab = True
            End If
        End If

        Call ModMain_new.RefInfoFrm(CurId, bIsTab, CurName)

        oRg = Nothing
    End Sub

    Private Sub ShowItemProp()
        If tabs.SelectedIndex = CESEnum_TabName.Flds Then
            FldProp(grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.OldName), 0)
        Else
            ClickTvByKey(NodeKey(CESEnum_tvType.Table, CStr(GetNowTab.Id)))
        End If
    End Sub

    ''' <summary>
    ''' Resolves the table the toolbar acts on. Returns Nothing when no tables are loaded.
    ''' </summary>
    Private Function GetNowTab() As ESRtTable
        If m_oTabs.Count = 0 Then Return Nothing

        Dim sTmp As String
        Dim row As Integer

        ' On the All tab the current grid row is used, with -1 treated as row 0. That row's
        ' OldTabName must be a key of m_oTabs, otherwise Nothing is returned. Every other tab uses
        ' m_oTab.
        If Me.tabs.SelectedIndex = CESEnum_TabName.All Then
            row = Me.grdTable.CurrentRowIndex
            If row < 0 Then row = 0
            sTmp = grdTable.Text(row, CESEnum_Table.OldTabName)
            If m_oTabs.ContainsKey(sTmp) Then Return m_oTabs.Item(sTmp)
        Else
            Return m_oTab
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the physical table for the current selection. One that is already created is left
    ''' alone.
    ''' </summary>
    Private Sub CreateTable()
        On Error GoTo er
        Dim oRg As ESRtTable = GetNowTab()

        If oRg Is Nothing Then
            Call EchoMsg(ResourceControl.LoadResString(ES_NOTFOUND, SRid(26849)))
            Exit Sub
        End If

        If oRg.Created Then Exit Sub
        ' Raising the repository's own error number and description sends the failure to the
        ' handler, which reports it under the create-table caption.
        If Not m_oRepo.Create(oRg) Then
            Err.Raise(m_oRepo.ErrNumber, , m_oRepo.ErrDescription)
        End If

        m_bMonitorChange = False
        Call RefreshSpec(oRg)

        RefreshForm_Created(1)
        CheckTbrCreate(oRg)

        m_bMonitorChange = True

        m_bSaveOccured = True
        Exit Sub
er:
        Call EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(ES_CREATETABLE, SRid(26865)), True, 0)
    End Sub

    ''' <summary>
    ''' Writes the created state as "True" or "False", where any nonzero value means created.
    ''' </summary>
    Private Sub RefreshForm_Created(Optional created As Integer = 1)
        Dim n As Integer

        If tabs.SelectedIndex = CESEnum_TabName.All Then
            n = grdTable.CurrentRowIndex
            If n < 0 Then n = 0
            grdTable.Text(n, CESEnum_Table.Created) = CStr(created <> 0)
        ElseIf tabs.SelectedIndex = CESEnum_TabName.Table Then
            Me.chkCreated.Checked = created <> 0
            If m_oTab IsNot Nothing Then
                n = grdTable.FindRow(10, m_oTab.Id, 0)
                If n >= 0 Then grdTable.Text(n, CESEnum_Table.Created) = CStr(created <> 0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the caption of the current tab's category. All and Table share the basic-info
    ''' caption. Any other tab gives an empty string.
    ''' </summary>
    Private Function GetChgedTypeName() As String
        On Error GoTo er
        Dim s As String

        s = ""
        If (Me.tabs.SelectedIndex = CESEnum_TabName.All) Or (Me.tabs.SelectedIndex = CESEnum_TabName.Table) Then '基本信息
            s = ResourceControl.LoadResString(ES_TABBTNINFO, SRid(26899))
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Flds Then   '字段
            s = ResourceControl.LoadResString(ES_TABBTNFLDS, SRid(26911))
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Ord Then   '排序
            s = ResourceControl.LoadResString(ES_TABBTNORDER, SRid(26927))
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Grp Then   '分组
            s = ResourceControl.LoadResString(ES_TABBTNGROUP, SRid(26943))
        End If
        Return s
er:
        Call EchoError(Err.Number, Err.Description, "", True, 0)
    End Function

    ''' <summary>
    ''' Saves whatever the current tab edits and returns True on success.
    ''' </summary>
    Private Function SaveChgOnTabs() As Boolean
        On Error GoTo er

        If Me.tabs.SelectedIndex = CESEnum_TabName.All Then   '表集合
            Call SaveTabsInfo()
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Table Then   '基本信息
            Call SaveTab_Info()
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Flds Then   '字段
            ' A failed field save returns False at once. The tab stays dirty and no recent entry
            ' is recorded.
            If Not SaveTab_Flds() Then Exit Function
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Ord Then   '排序
            Call SaveTab_Ord()
        ElseIf Me.tabs.SelectedIndex = CESEnum_TabName.Grp Then   '分组
            Call SaveTab_Grp()
        End If
        'save recent
        g_oEMnew.SaveURecent(g_newConnState.loginInfo.userId, Enum_URecType.URT_DTREAL, m_sRtId)
        ' Records the item as recently used for the logged-in user. A new repository fetches the
        ' template by m_sRtId to supply its RtName.
        Dim oTmp As cTmp
        Dim oTmpRepo As cTmpRepo = New cTmpRepo
        oTmpRepo.Connect(g_newConnState, "", "")
        oTmp = oTmpRepo.GetOne(m_sRtId, Global.CESEnum_KeyName.Id, False)
        goUser.AddRecentTmp(Enum_URecType.URT_DTREAL, m_sRtId, oTmp.RtName)

        Call ChangeOff()
        m_bSaveOccured = True
        Return True
' After reporting an error the function returns its default value, False.
er:
        Call EchoError(Err.Number, Err.Description, "", True, 0)
    End Function

End Class
