' Part of the table designer dialog that turns the field grid into the current table's field
' objects, checks them, and saves them. It also refills the dialog's controls from a table and
' opens field properties from the tree. SaveTab_Flds reads every grid row into m_oTab.Fields and
' collects each field's merge dependency for CheckDependCycle. It then runs the range and
' virtual-field checks, stores the fields through cESM, and syncs the tree, the order and group
' grids, and the OldName column. Option Compare Text makes every = and <> on strings here
' case-insensitive, so renaming "qty" to "QTY" does not count as a rename.
Option Compare Text

Partial Class frmDgn_Tables
    Inherits BaseDialogForm

#Region "定义变量"
#End Region

    ''' <summary>
    ''' Returns True only after a successful save. A missing table returns the default False.
    ''' Validation failures call Err.Raise, and with no handler here those errors go to the caller,
    ''' after the offending cell has been made current and focused. Rows before a failing row have
    ''' already been written into m_oTab.Fields.
    ''' </summary>
    Private Function SaveTab_Flds() As Boolean
        grdFld.Focus()

        If m_oTab Is Nothing Then
            Call EchoMsg(LoadResString(25609))
            Exit Function
        End If

        Dim bChanged As Boolean
        Dim bChangedNo As Boolean
        Dim bChangedRng As Boolean
        Dim sBaseFldIds As String = ""
        Dim sFldIds As String = ""

        Dim sAliases As String = ""

        Dim isVirtualChged As Boolean
        Dim i As Integer
        Dim rcount As Integer
        Dim sFldName As String
        Dim sFldAlias As String
        Dim sRng As String = ""
        Dim sType As String
        Dim ft As ESRtField
        Dim oFlds As ESRtFields
        Dim bt As String
        Dim sBaseType As String = ""
        Dim bt2 As String
        Dim nRf, nCf, nRt, nCt As Integer
        Dim sChkDependField As String = ""
        Dim oLst As List(Of FieldDependRelation)
        Dim dependTemp As FieldDependRelation
        Dim m As cESM


        '加入表值范围是否改变
        Dim ft_bak As ESRtField

        Dim olds As String
        Dim sNewFldNames As String = ""

        ' The row count is read once, so any rows added during the loop are not visited.
        rcount = grdFld.RowCount
        oFlds = New ESRtFields()

        ' Commits any cell still being edited so its text is read below.
        grdFld.EndEdit()

        'check for invalid name
        oLst = New List(Of FieldDependRelation)
        dependTemp = New FieldDependRelation
        ' Each row is matched to its field object by the key "Fld|" plus the row's FldId. The
        ' properties are then written straight onto that shared object.
        oFlds = m_oTab.Fields
        For i = 0 To rcount - 1
            olds = grdFld.Text(i, CESEnum_Fld.OldName)
            bt = "Fld|" & grdFld.Text(i, CESEnum_Fld.FldId)
            ft = m_oTab.Fields.Item(bt)
            ft_bak = ft

            ' The cleaned name is written back into the grid, so later lookups and the post-save
            ' rename sync see the same text.
            sFldName = modValid.ClearObjName(grdFld.Text(i, CESEnum_Fld.FldName))
            grdFld.Text(i, CESEnum_Fld.FldName) = sFldName
            If sFldName = "" Then
                grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(14524))
                grdFld.Focus()
                Err.Raise(-1, , LoadResString(27834, 14583))
            End If

            ' sNewFldNames holds the names of earlier rows only, because it is appended at the end
            ' of each iteration. The first row with a repeated name is therefore accepted, and the
            ' second one raises.
            If ItemExists(sFldName, sNewFldNames) Then
                grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(29158))
                grdFld.Focus()
                Err.Raise(-1, , ErrMsg(25673, sFldName, m_oTab.Name))
            End If

            ' This catches a duplicate that appears in a later row, which the running list above
            ' cannot see yet.
            nRf = grdFld.FindRow(21, sFldName, 0)
            If nRf >= 0 And nRf <> i Then
                grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(29249))
                grdFld.Focus()

                Err.Raise(-1, , ErrMsg(25673, sFldName, m_oTab.Name))
            End If
            ' Only real renames are validated and checked against existing field names. They also
            ' mark the save as changed and record the field and base-field ids.
            If sFldName <> olds Then
                bt2 = ""
                If Not Valid_ObjName(sFldName, bt2) Then
                    grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(8510))
                    grdFld.Focus()
                    Err.Raise(-1, , bt2)
                End If

                If m_oTab.Fields.Exists(sFldName) Then
                    If m_oTab.Fields.Item(sFldName).Name = sFldName Then
                        grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(39971))
                        grdFld.Focus()
                        Err.Raise(-1, , ErrMsg(25673, sFldName, m_oTab.Name))
                    End If
                End If
                bChanged = True
                bChangedRng = True

                Call AppItemToList(ft.Id, sFldIds, 28315, False)
                Call AppItemToList(ft.BaseFldId, sBaseFldIds, 40001, False)
            End If
            Call AppItemToList(sFldName, sNewFldNames, 11745, False)

            ft.Name = sFldName
            ' Outside a link server the physical name is derived from the field name, for example
            ' Qty gives dtQty_0.
            If Not m_oTab.InLinkServer Then ft.RealName = "dt" & sFldName & "_0"

            ' Flag cells count as checked when their text equals resource string 11360. The same
            ' test is used for every boolean column below.
            ft.IsPk = IIf(grdFld.Text(i, CESEnum_Fld.Pk) = LoadResString(11360), True, False)

            'Check for Rng
            sRng = UCase(grdFld.Text(i, CESEnum_Fld.Rng))
            ' Ranges are compared in upper case. Only a changed range is parsed by RngBound into
            ' the row and column bounds Rf, Cf, Rt and Ct. This overwrites nRf from the duplicate
            ' check, which is no longer needed.
            If UCase(ft.DataRng) <> sRng Then
                If Not RngBound(sRng, nRf, nCf, nRt, nCt, sChkDependField) Then
                    Err.Raise(-1, , GetErrMsg(LoadResString(25310), ft.Name, sRng, sChkDependField))
                End If
                bChangedRng = True
                ft.Rf = nRf
                ft.Cf = nCf
                ft.Rt = nRt
                ft.Ct = nCt
                ft.DataRng = sRng
            End If

            If Not m_oTab.InLinkServer Then
                sType = grdFld.Text(i, CESEnum_Fld.DataType)
                ' A new data type copies base type, inner type, identity, length and the barcode
                ' and signature flags from the m_oDDs entry for that type.
                If ft.DataType <> sType Then
                    ft.DataType = sType

                    ft.BaseType = m_oDDs.Item(sType).BaseType
                    ft.InnerType = m_oDDs.Item(sType).InnerType
                    ft.IsIdentity = m_oDDs.Item(sType).IsIdentity
                    ft.L = m_oDDs.Item(sType).DataLen
                    ft.Is2dBarcode = m_oDDs.Item(sType).Is2dBarcode
                    ft.IsSignature = m_oDDs.Item(sType).IsSignature

                    Call AppItemToList(ft_bak.BaseFldId, sBaseType)
                    sBaseType = ""
                End If
            End If

            'Check for  other properties
            ft.NotNull = IIf(grdFld.Text(i, CESEnum_Fld.NotNull) = LoadResString(11360), True, False)
            ft.Locked = IIf(grdFld.Text(i, CESEnum_Fld.NoEdit) = LoadResString(11360), True, False)
            ft.Hidden = IIf(grdFld.Text(i, CESEnum_Fld.Hidden) = LoadResString(11360), True, False)
            ft.IsFindFld = IIf(grdFld.Text(i, CESEnum_Fld.IsFindFld) = LoadResString(11360), True, False)

            ft.NoClear = IIf(grdFld.Text(i, CESEnum_Fld.NoClear) = LoadResString(11360), True, False)
            ft.IsMerge = IIf(grdFld.Text(i, CESEnum_Fld.IsMerge) = LoadResString(11360), True, False)

            bt = ""
            sFldAlias = modValid.ClearObjName(grdFld.Text(i, CESEnum_Fld.AliasName))
            ' An empty alias is allowed and stored as empty. A changed non-empty alias is
            ' validated and checked against the aliases of earlier rows. Every non-empty alias is
            ' then added to that list.
            If sFldAlias <> "" Then
                If ft.Alias <> sFldAlias Then
                    If Not modValid.Valid_ObjName(sFldAlias, bt) Then
                        grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(42857))
                        grdFld.Focus()
                        Err.Raise(-1, , bt)
                    End If

                    If ItemExists(sFldAlias, sAliases) Then
                        grdFld.CurrentCell = grdFld.Rows(i).Cells(LoadResString(42861))
                        grdFld.Focus()
                        Err.Raise(-1, , ErrMsg(25674, sFldAlias, m_oTab.Name))
                    End If
                    bChanged = True
                    bChangedRng = True
                End If

                Call AppItemToList(sFldAlias, sAliases, 42864, False)
            End If
            ft.Alias = sFldAlias

            ft.Prompt = grdFld.Text(i, CESEnum_Fld.Prompt)
            ' An empty cell, or the resource 27834 entry, stores 0. CheckDependCycle treats 0 as
            ' "depends on nothing".
            If grdFld.Text(i, CESEnum_Fld.MergeDependFld) = "" Or grdFld.Text(i, CESEnum_Fld.MergeDependFld) = LoadResString(27834) Then
                ft.MergeDependFld = 0
            Else
                ft.MergeDependFld = grdFld.Text(i, CESEnum_Fld.MergeDependFld)
            End If

            ft.FldSpecial = IIf(grdFld.Text(i, CESEnum_Fld.Special) = LoadResString(11360), True, False)
            ft.IsVirtual = IIf(grdFld.Text(i, CESEnum_Fld.IsVirtual) = LoadResString(11360), True, False)
            ft.InputFingerPrint = (grdFld.Text(i, CESEnum_Fld.InputFinger) = LoadResString(11360))

            ' Field order follows grid row order. Any move sets bChangedNo, which later rebuilds
            ' the tree.
            If ft.No <> i Then
                ft.No = i
                bChangedNo = True
            End If

            ' The link type is reset only when the Link cell is empty. Otherwise the existing
            ' value is kept.
            If grdFld.Text(i, CESEnum_Fld.Link) = "" Then
                ft.LinkType = Enum_LinkType.none
            End If
            ft.DtName = m_oTab.Name

            ' Each field's id and merge dependency is queued for the cycle check after the loop.
            dependTemp.RtfId = ft.Id
            dependTemp.DependField = ft.MergeDependFld
            oLst.Add(dependTemp)
        Next

        ' Any failing check returns False without saving. The field objects keep the edits already
        ' applied.
        If Not CheckCanMergeDepend() Then GoTo Ending
        If Not CheckDependCycle(oLst) Then GoTo Ending

        If Not ValidFldsRng(m_oTab) Then GoTo Ending

        FldsToLocalDB()

        If Not ValidFldsRngInAllTables(m_oTab) Then GoTo Ending

        '141203
        isVirtualChged = False
        ' For an existing table, a change in any field's IsVirtual flag triggers a later refresh
        ' of the order and group grids. Fields that newly became virtual are listed for the user,
        ' and answering No cancels the save.
        If m_oTab.Created Then
            Dim oFld As ESRtField
            Dim sfieldnames As String = ""
            For Each oFld In m_oTab.Fields
                If (oFld.IsVirtual <> oFld.IsVirtual_0) Then
                    isVirtualChged = True
                End If
                If (oFld.IsVirtual AndAlso Not oFld.IsVirtual_0) Then
                    Call AppItemToList(oFld.Name, sfieldnames, 42878, False)
                End If
            Next
            If Not String.IsNullOrEmpty(sfieldnames) Then
                If EchoMsg(ErrMsg(21323, sfieldnames), QuestionStyle(), LoadResString(14)).Equals(DialogResult.No) Then
                    GoTo Ending
                End If
            End If
        End If

        m = New cESM()
        m.Connect(gModule.g_newConnState, "", "")

        ' A failed save is re-raised with cESM's own error number and description.
        If Not m.SaveTabFlds(m_oTab, m_oTabs) Then
            Err.Raise(m.ErrNumber, Description:=m.ErrDescription)
        Else
            '141203
            If isVirtualChged Then
                SetForm_initTabGrp(m_oTab)
                SetForm_InitTabOrd(m_oTab)
            End If
        End If

        m_bChangedOnTab = False

        If bChangedRng Then
            m_bTabRngChanged = True
        End If

        ' Renamed rows get their tree node text and state text updated, and OldName is set to the
        ' new name. When the order also changed, the tree is rebuilt below instead, so the node
        ' text is set only otherwise.
        If bChanged Then
            '防止改名,再改回来
            For i = 0 To grdFld.RowCount - 1
                If grdFld.Text(i, CESEnum_Fld.FldName) <> grdFld.Text(i, CESEnum_Fld.OldName) Then
                    If Not bChangedNo Then
                        tv.GetNode(NodeKey(CESEnum_tvType.Fld, grdFld.Text(i, CESEnum_Fld.FldId))).Text = grdFld.Text(i, CESEnum_Fld.FldName)
                    End If

                    If m_oState.NodKey = NodeKey(CESEnum_tvType.Fld, grdFld.Text(i, CESEnum_Fld.FldId)) Then
                        m_oState.ItemText = grdFld.Text(i, CESEnum_Fld.FldName)
                    End If
                    grdFld.Text(i, CESEnum_Fld.OldName) = grdFld.Text(i, CESEnum_Fld.FldName)
                End If
            Next
        End If

        If bChangedNo Then
            AddColToTree(m_oTab, True)
            tv.SelectedNode = tv.GetNode(m_oState.NodKey)
        End If

        ' m_bMonitorChange is turned off while the order and group grids are refilled and turned
        ' back on afterwards.
        If bChangedNo Or bChanged Then
            m_bMonitorChange = False
            SetForm_InitTabOrd(m_oTab)
            SetForm_initTabGrp(m_oTab)
            m_bMonitorChange = True
        End If

        ft = Nothing

        oFlds = Nothing
        m = Nothing

        Return True

Ending:
        Return False
    End Function

    ''' <summary>
    ''' Double-clicking a field node opens its properties by the node's item text. Any error is
    ''' reported with EchoError.
    ''' </summary>
    Private Sub tv_DoubleClick(sender As Object, e As EventArgs) Handles tv.DoubleClick
        On Error GoTo Error_Handler

        If m_oState.NodType = CESEnum_tvType.Fld Then
            FldProp(m_oState.ItemText, 0)
        End If

        Exit Sub

Error_Handler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
    End Sub

    '把新的表的信息修改到各个控件中
#Region "SetForm相关过程"

    ''' <summary>
    ''' Loads a table's properties into the header controls. cboStyle's index is Style minus 1, so
    ''' style 1 selects the first entry. When setFldsInfo is True, the field, order and group grids
    ''' are also rebuilt.
    ''' </summary>
    Private Sub SetForm_TableInfo(ByRef t As ESRtTable, Optional ByRef setFldsInfo As Boolean = True)
        txtTableName.Text = t.Name
        txtTableName.Enabled = (Not t.InLinkServer)
        chkCreated.Checked = t.Created
        cboSheetName.ItemData = t.SheetId
        cboStyle.SelectedIndex = t.Style - 1
        ' The extend-down and extend-right boxes can be edited only for styles that extend in that
        ' direction, with ExtendBoth enabling both.
        chkExtDown.Enabled = (t.Style = CESEnum_TabStyle.ExtendDown OrElse t.Style = CESEnum_TabStyle.ExtendBoth)
        chkExtRight.Enabled = (t.Style = CESEnum_TabStyle.ExtendRight OrElse t.Style = CESEnum_TabStyle.ExtendBoth)
        chkExtDown.Checked = t.ExtDownward
        chkExtRight.Checked = t.ExtRightward
        optHidden.Checked = t.Hidden
        optVisible.Checked = Not t.Hidden

        txtAlias.Text = t.Alias

        ' Common tables hide the Required frame and force it unchecked.
        If t.Style = CESEnum_TabStyle.Common Then
            frmRequired.Visible = False
            chkRequired.Checked = False
        Else
            frmRequired.Visible = True
            chkRequired.Checked = t.Required
        End If

        SetRow_GrdTabById(t.Id)

        If setFldsInfo Then
            InitGrdFld(t)
            SetForm_InitTabFlds(t)
            SetForm_InitTabOrd(t)
            SetForm_initTabGrp(t)
        End If
    End Sub

    ''' <summary>
    ''' Refills the field grid from t.Fields in index order and restores the selection. Errors are
    ''' reported with EchoError and end the refresh.
    ''' </summary>
    Private Sub SetForm_InitTabFlds(ByRef t As ESRtTable)

        Dim i As Integer

        Dim sFldId As String
        Dim nCount As Integer
        nCount = t.Fields.Count

        On Error GoTo Error_Handler
        lblTabName.Text = GetCaptionOflblTabName_(t.Name)

        sFldId = ""
        ' The current row's OldName is remembered before RowCount resets the grid, and it is used
        ' to reselect the same field afterwards.
        If grdFld.CurrentRowIndex >= 0 Then
            sFldId = grdFld.Text(grdFld.CurrentRowIndex, CESEnum_Fld.OldName)
        End If

        grdFld.RowCount = nCount
        ' The merge-dependency drop-down is prepared only for non-Common tables, before the rows
        ' that use it are filled.
        If t.Style <> CESEnum_TabStyle.Common Then
            SetMergeDependDropDown()
        End If
        For i = 0 To nCount - 1
            SetForm_TabFld1Row(i, t.Fields.Item(i))
        Next
        grdFld.AutoResizeColumns()

        ' With no previous selection the tree takes focus and the first row is selected.
        If sFldId = "" Then
            tv.Focus()
            grdFld.SelectedRow(0)
        Else
            grdFld.SelectedRow(grdFld.FindRow(19, sFldId, 0))
        End If

Exit_Handler:
        Exit Sub

Error_Handler:
        EchoError(Err.Number, Err.Description, Me.Text, True, 0)
        Resume Exit_Handler
    End Sub

#End Region

    ''' <summary>
    ''' Repeatedly removes a field that depends on nothing and clears other fields' dependency on
    ''' it. The list is emptied in the process. For example, with A(1)→0, B(2)→1 and C(3)→2, A, B
    ''' and C are removed in turn and the function returns True. If B and C depend on each other, no
    ''' free entry remains after A.
    ''' </summary>
    Private Function CheckDependCycle(ByVal listFields As List(Of FieldDependRelation)) As Boolean
        Dim depend As FieldDependRelation
        Dim ltemp As FieldDependRelation
        Dim sb As String
        Dim index As Integer

        While listFields.Count > 0
            depend = listFields.Find(Function(p) p.DependField = 0)
            ' A result with RtfId 0 is taken to mean no entry was free. The remaining fields are
            ' listed in the message and False is returned. A dependency on an id missing from the
            ' list is reported the same way, since it is never cleared.
            If depend.RtfId = 0 Then
                sb = ""
                For Each depend In listFields
                    sb = AppItemToList(m_oTab.Fields.Item("Fld|" & depend.RtfId).Name, sb)
                Next
                EchoMsg(GetErrMsg(LoadResString(20616), sb))
                Return False
            End If
            listFields.Remove(depend)
            For index = 0 To listFields.Count - 1
                If listFields(index).DependField = depend.RtfId Then
                    ' The entry is read, its dependency cleared, and the entry stored back at the
                    ' same index.
                    ltemp = listFields(index)
                    ltemp.DependField = 0
                    listFields(index) = ltemp
                End If
            Next
        End While
        Return True
    End Function
End Class
