' Maintains two grids on the table design dialog: a table grid built from m_oTabs and a field grid
' for the fields of the current table m_oTab. InitGrdTable defines the table grid's columns, and
' SetForm_GrdTable fills the rows and restores the selection. Field grid events lock dependent
' cells, call ChangeOn to mark edits, and send popups to the standard, link and data format
' setters. The flags m_bChangedOnTab, m_bMonitorChange and m_bSaveOccured tie the steps together:
' pending edits are offered for saving before a popup or close, clears pause change monitoring,
' and any save bumps the version on close. Option Compare Text makes string = and <>
' case-insensitive throughout.
Option Compare Text

Imports Ocx11
Imports Ocx11.MyGrid

#Region ""
Partial Friend Class frmDgn_Tables
    Inherits BaseDialogForm

    ''' <summary>
    ''' Columns are added in a fixed order, and SetRow in SetForm_GrdTable fills them by position,
    ''' so the trailing index comments must stay in line with CESEnum_Table and with the SetRow
    ''' argument order; the two zero-width columns 9 and 10 carry the id and name that
    ''' SetForm_GrdTable uses for reselection.
    ''' </summary>
    Private Sub InitGrdTable()
        With grdTable
            .ClearCols()
            .AddCol(ResourceControl.LoadResString(STR_GrdFld_COL_BelongTo), 120, CESEnum_GridColEditStyle.cCEdropdownlist) '0
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_IsSheet), 100, CESEnum_GridColEditStyle.cCEnormal) '1
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_Style), 80, CESEnum_GridColEditStyle.cCEchkbox, , , , , , False) '2
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_Alias), 100, CESEnum_GridColEditStyle.cCEnormal) '3
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_Extenable_txt), 100, CESEnum_GridColEditStyle.cCEchkbox) '4
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_Extendable_bat), 100, CESEnum_GridColEditStyle.cCEchkbox) '5
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_Hide), 80, CESEnum_GridColEditStyle.cCEchkbox) '6
            .AddCol(ResourceControl.LoadResString(STR_GrdFld_COL_Dependency), 120, CESEnum_GridColEditStyle.cCEdropdownlist) '7
            .AddCol(ResourceControl.LoadResString(STR_GrdTab_COL_Required), 80, CESEnum_GridColEditStyle.cCEchkbox) '8
            .AddCol("", 0, CESEnum_GridColEditStyle.cCEnormal) 'hidden id   '9
            .AddCol("", 0, CESEnum_GridColEditStyle.cCEnormal) 'hidden key  '10
            ' Dropping every row here means SetForm_GrdTable always rebuilds from an empty grid.
            DirectCast(grdTable, DataGridView).RowCount = 0
            ' ColumnIndex maps the logical column 3 to its DataGridView column before it is
            ' locked.
            DirectCast(grdTable, DataGridView).Columns(.ColumnIndex(3)).ReadOnly = True
        End With
        SetForm_GrdTable()
    End Sub
    ''' <summary>
    ''' Rebuilds every row from m_oTabs, so it can be called again after tables are added, removed
    ''' or saved.
    ''' </summary>
    Private Sub SetForm_GrdTable()
        Dim key As String = ""
        Dim iNewCount As Integer = -1
        iNewCount = m_oTabs.Count

        With grdTable
            ' The current row's key is read before RowCount changes, because resizing can move or
            ' clear the current row.
            If .CurrentRowIndex >= 0 Then
                key = .Text(.CurrentRowIndex, CESEnum_Table.TableId)
            End If
            .RowCount = iNewCount
            For i As Integer = 0 To iNewCount - 1
                Dim t As ESRtTable = m_oTabs.Item(i)
                ' The style text is a resource looked up from STR_RtTable_Style_Prefix followed by
                ' STR_TabStyle_Normal + Style - 1, so a style value of 1 uses STR_TabStyle_Normal
                ' and a value of 3 uses the entry two past it.
                .SetRow(i, t.Name, t.SheetName, t.Created, ResourceControl.LoadResString(STR_RtTable_Style_Prefix & (STR_TabStyle_Normal + CInt(t.Style) - 1)), t.ExtDownward, t.ExtRightward, t.Hidden, t.Alias, t.Required, t.Id, t.Name)
                ' cCEMulLineDyn locks both extension cells, cCESingleSheetDyn locks only ExtDown,
                ' and cCESingleSheetStatic locks only ExtRight; cCEMulLineDyn also has Required
                ' forced to False and locked below.
                .CellReadonly(i, CESEnum_Table.ExtDown) = (t.Style = CESEnum_TabStyle.cCEMulLineDyn) Or (t.Style = CESEnum_TabStyle.cCESingleSheetDyn)
                .CellReadonly(i, CESEnum_Table.ExtRight) = (t.Style = CESEnum_TabStyle.cCEMulLineDyn) Or (t.Style = CESEnum_TabStyle.cCESingleSheetStatic)
                'alias readonly,unique
                If t.Style = CESEnum_TabStyle.cCEMulLineDyn Then .Text(i, CESEnum_Table.Required) = False : .CellReadonly(i, CESEnum_Table.Required) = True
            Next
            ' When a key was saved, the row whose column 10 matches it is reselected; otherwise
            ' the first row is selected only when no table is current yet.
            .AutoResizeColumns()
            If key <> "" Then
                .SelectedRow(.FindRow(10, key))
            ElseIf m_oTab Is Nothing And m_oTabs.Count > 0 Then
                .SelectedRow(0)
            End If

            ' CurrentRow can be Nothing even when rows exist, so both checks guard the move to
            ' column 2.
            If .RowCount > 0 AndAlso .CurrentRow IsNot Nothing Then .CurrentCell = .CurrentRow.Cells(2)
        End With
    End Sub
    ''' <summary>
    ''' Returns "" when no row is current, so callers can test the result against "" and need no
    ''' separate check of CurrentRowIndex.
    ''' </summary>
    Private Function GrdTable_GetKey() As String
        Dim iCurRow As Integer
        Dim key As String
        iCurRow = grdTable.CurrentRowIndex
        If iCurRow = -1 Then Return ""
        key = grdTable.Text(iCurRow, CESEnum_Table.TableId)
        Return (key)
    End Function
    ''' <summary>
    ''' With no tables loaded, the form closes without a save prompt and without saving its
    ''' settings.
    ''' </summary>
    Private Sub frmDgn_Tables_FormClosing(Sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            If m_oTabs Is Nothing OrElse m_oTabs.Count = 0 Then Exit Sub
            ' bResetTab is False here, so answering No only discards the prompt and does not reset
            ' the tab before closing.
            CheckChanged(False, False)
            Dim oTmpRepo As cTmpRepo
            oTmpRepo = New cTmpRepo
            ' The version of m_sRtId is incremented once per session, and only if some save
            ' happened; if that fails the close is cancelled so the user stays on the form.
            If m_bSaveOccured Then
                oTmpRepo.Connect(gModule.g_newConnState, "", "")
                If Not oTmpRepo.IncrementVer(m_sRtId) Then
                    ErrorControl.EchoError(oTmpRepo.ErrNumber, oTmpRepo.ErrDescription, Me.Text, True, 0)
                    e.Cancel = True
                    Exit Sub
                End If
            End If
            Call SettingXmlHelper.SaveFormSettingsXml(Me, m_sRtId, 0)
        Catch ex As Exception
            ' An exception is only reported; e.Cancel is not set, so the form still closes.
            ErrorControl.EchoError(ex, -1, "", 0)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only when m_bChangedOnTab is set. Yes saves through SaveChgOnTabs. No calls ResetTab
    ''' only when bResetTab is True and either the focus tab did not change or the All tab is
    ''' selected.
    ''' </summary>
    Private Sub CheckChanged(ByVal focusTabChanged As Boolean, ByRef bResetTab As Boolean)
        If m_bChangedOnTab Then
            If MsgBox(ErrorControl.GetErrMsg(ResourceControl.LoadResString(STR_SaveTabChanged), GetChgedTypeName()), MsgBoxStyle.YesNo, ResourceControl.LoadResString(STR_Msg_MsgTitle)) = MsgBoxResult.Yes Then
                SaveChgOnTabs()
            Else
                If bResetTab AndAlso (focusTabChanged = False Or tabs.SelectedIndex = CESEnum_TabName.All) Then
                    ResetTab()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' EditedFormattedValue is read because on a content click the checkbox's new state is not yet
    ''' committed to the cell value.
    ''' </summary>
    Private Sub grdFld_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdFld.CellContentClick
        If grdFld.RowCount = 0 Then Exit Sub
        ' Checking Pk forces NotNull to True and locks it. Unchecking Pk unlocks NotNull but
        ' leaves its value as it was.
        If e.ColumnIndex = grdFld.ColumnIndex(CESEnum_Fld.Pk) Then
            If DirectCast(grdFld.EditedFormattedValue(e.RowIndex, CESEnum_Fld.Pk), Boolean) Then
                grdFld.Text(e.RowIndex, CESEnum_Fld.NotNull) = True
            End If
            grdFld.CellReadonly(e.RowIndex, CESEnum_Fld.NotNull) = (DirectCast(grdFld.EditedFormattedValue(e.RowIndex, CESEnum_Fld.Pk), Boolean))
        End If
        'If Not multiselect,CellValue changed fires the next code,so pls try to avoid double action
        If e.ColumnIndex = grdFld.ColumnIndex(CESEnum_Fld.IsMerge) Then
            ' Unchecking IsMerge clears MergeDependFld and locks it, so a non-merged field keeps
            ' no dependency.
            If Not DirectCast(grdFld.EditedFormattedValue(e.RowIndex, CESEnum_Fld.IsMerge), Boolean) Then grdFld.Text(e.RowIndex, CESEnum_Fld.MergeDependFld) = ""
            grdFld.CellReadonly(e.RowIndex, CESEnum_Fld.MergeDependFld) = (Not DirectCast(grdFld.EditedFormattedValue(e.RowIndex, CESEnum_Fld.IsMerge), Boolean))
        End If
        With DirectCast(grdFld, DataGridView)
            ' RealColumnIndex turns the display index into the logical index that CellReadonly
            ' expects; only editable checkbox columns mark a change here.
            If (Not grdFld.CellReadonly(e.RowIndex, grdFld.RealColumnIndex(e.ColumnIndex))) Then
                If TypeOf .Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
                    ' Column 0 in multi-select mode is the row selection checkbox, so toggling it
                    ' is not an edit.
                    If Not (grdFld.ChkMultiSelect AndAlso e.ColumnIndex = 0) Then ChangeOn()
                End If
            End If
        End With
    End Sub

    Private Sub SetMergeDependDropDown()
        'to refresh m_arrMergeDependFld to the lasted fields.
        m_arrMergeDependFld.Clear()
        ' The blank first entry lets the user choose no dependency; every other item maps a field
        ' name to its Id as text.
        m_arrMergeDependFld.Add(New CboItem("", ""))
        For i As Integer = 0 To m_oTab.Fields.Count - 1
            Dim f As ESRtField
            f = m_oTab.Fields.Item(i)
            m_arrMergeDependFld.Add(New CboItem(f.Name, CStr(f.Id)))
            f = Nothing
        Next
        ' Column 13 gets the refreshed list only when the table is not InLinkServer.
        If Not m_oTab.InLinkServer Then grdFld.SetDropDown(13, m_arrMergeDependFld)
    End Sub
    ''' <summary>
    ''' Stops at the first merged field that breaks a rule, shows a message and returns False;
    ''' returns True when every field passes or the table has no fields.
    ''' </summary>
    Private Function CheckCanMergeDepend() As Boolean
        For iFld As Integer = 1 To m_oTab.Fields.Count
            Dim f As ESRtField
            Dim fDepend As ESRtField
            f = m_oTab.Fields.Item(iFld - 1)
            If f.IsMerge Then
                ' MergeDependFld is used directly as the condition, so only a value that converts
                ' to True is checked further.
                If f.MergeDependFld Then
                    ' For example, a field with Id 5 and MergeDependFld 5 depends on itself and is
                    ' rejected with STR_CannotSetOneself.
                    If f.Id = f.MergeDependFld Then
                        ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(STR_CannotSetOneself), f.Name)) : Return False
                    Else
                        If m_oTab.Style = CESEnum_TabStyle.cCEGroup Then
                            ' In group tables fields are keyed by CHR_TabGroupFldPrefix plus the
                            ' id, and the dependent field must have the same HeadMark.
                            fDepend = m_oTab.Fields.Item(CHR_TabGroupFldPrefix & f.MergeDependFld)
                            If f.HeadMark <> fDepend.HeadMark Then
                                ErrorControl.EchoMsg(ErrorControl.GetErrMsg(ResourceControl.LoadResString(STR_TabGroupFldHeaderMarkSame2Merge), f.Name))
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
            f = Nothing
        Next
        Return True
    End Function

    ''' <summary>
    ''' Any error in here is reported through errHand and does not reach the grid.
    ''' </summary>
    Private Sub grdFld_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdFld.CellValueChanged
        On Error GoTo errHand
        If grdFld.RowCount = 0 Then Exit Sub
        If grdFld.ChkMultiSelect Then
            'When multiple selected, the event source is checked at the sender grid,
            'Because we will only fire those cheched cell,so check it at cell grid is ok
            'but the column index need to be translated.
            MultiCellChanged(e.RowIndex, e.ColumnIndex)
            ' In multi-select mode MultiCellChanged handles the change, and a change in the
            ' selection column 0 does not mark the form as changed.
            If e.ColumnIndex = 0 Then Exit Sub
        End If
        ChangeOn()
        Exit Sub
errHand:
        ErrorControl.EchoError(Err.Number, Err.Description, Me.Text & ":" & ResourceControl.LoadResString(STR_GrdCell_LostFocus))
    End Sub

    ''' <summary>
    ''' Clears a field's standard, link or data format after an OK/Cancel check whenever the cell is
    ''' not empty; Cancel leaves everything as it was.
    ''' </summary>
    Private Sub grdFld_popClear(ByVal rowIndex As Integer, ByVal columnIndex As Integer) Handles grdFld.popClear
        On Error GoTo errHand
        If grdFld.RowCount = 0 Then Exit Sub
        If grdFld.Text(rowIndex, columnIndex) <> "" Then
            If columnIndex = COL_INDEX_PopClearType_LinkFld Then
                If MessageBox.Show(ResourceControl.LoadResString(STR_FldLinkClear_Warned), ResourceControl.LoadResString(STR_Msg_MsgTitle), MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then Exit Sub
            ElseIf columnIndex = COL_INDEX_PopClearType_Std Then
                If MessageBox.Show(ResourceControl.LoadResString(STR_FldStdCode_Warned), ResourceControl.LoadResString(STR_Msg_MsgTitle), MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then Exit Sub
            ElseIf columnIndex = COL_INDEX_PopClearType_DataFormat AndAlso MessageBox.Show(ResourceControl.LoadResString(GRD_HEADER_DataFrmt_Warned), ResourceControl.LoadResString(STR_Msg_MsgTitle), MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
        End If
        ' Monitoring is switched off so the grid writes below are not taken as user edits; every
        ' exit path below, including errHand, switches it back on.
        m_bMonitorChange = False
        Dim f As ESRtField
        ' The field is found through the text of the OldName column of the row.
        Dim key As String = grdFld.Text(rowIndex, CESEnum_Fld.OldName)
        f = m_oTab.Fields.Item(key)
        If columnIndex = COL_INDEX_PopClearType_Std Then
            'to be consist with runform,also clear the linkfld
            grdFld.Text(rowIndex, COL_INDEX_LinkFld) = ""
            ' When the property is already unset, the method returns before the repository call,
            ' and the popup cell itself is left unchanged.
            If f.StdType = CESEnum_StdType.cCEUnknown Then m_bMonitorChange = True : Exit Sub
            ' A failed repository call raises an error that ends in errHand, so the cell is not
            ' cleared.
            If Not m_oFldRepo.RemoveStds(f) Then Err.Raise(m_oFldRepo.ErrNumber, , m_oFldRepo.ErrDescription)
        ElseIf columnIndex = COL_INDEX_PopClearType_LinkFld Then
            If f.LinkType = cCEUnkownLinkFld Then m_bMonitorChange = True : Exit Sub
            If Not m_oFldRepo.RemoveLink(f) Then Err.Raise(m_oFldRepo.ErrNumber, , m_oFldRepo.ErrDescription)
        ElseIf columnIndex = COL_INDEX_PopClearType_DataFormat Then
            If f.DataFormat = "" Then m_bMonitorChange = True : Exit Sub
            If Not m_oFldRepo.RemoveDataFormat(f) Then Err.Raise(m_oFldRepo.ErrNumber, , m_oFldRepo.ErrDescription)
        End If
        grdFld.Text(rowIndex, columnIndex) = ""
        ' m_bSaveOccured makes the form increment the version when it closes.
        m_bMonitorChange = True : m_bSaveOccured = True
        Exit Sub
errHand:
        m_bMonitorChange = True
        ErrorControl.EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(STR_ClearFldProptyError), True)
    End Sub

    Private Sub grdFld_popup(ByVal sender As Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grdFld.popup
        On Error GoTo errHand
        If grdFld.RowCount = 0 Then Exit Sub
        ' Pending edits are saved or reset first so the dialog opened below works on the current
        ' state.
        If tb.Items(tb_btn_Save).Enabled Then
            CheckChanged(False, True) 'test changed,exit sub will be bad.
        End If
        Dim ctlIndex As Integer
        Dim popTypeIndex As Integer
        ' Button columns 10, 16 and 24 select the standard, link and data format dialogs; column 0
        ' is the row selection button.
        If e.ColumnIndex = 10 Then
            popTypeIndex = 1
        ElseIf e.ColumnIndex = 16 Then
            popTypeIndex = 2
        ElseIf e.ColumnIndex = 24 Then
            popTypeIndex = 3
        ElseIf e.ColumnIndex = 0 Then
            Exit Sub ' Support Datagrid View button select a row.
        Else
            MsgBox(ResourceControl.LoadResString(STR_UnknowPopupCol))
            Exit Sub
        End If
        ' The current column is recorded so that it can be restored if the dialog moves the
        ' current cell.
        ctlIndex = DirectCast(grdFld, DataGridView).CurrentCell.ColumnIndex
        If popTypeIndex = 2 Then
            'link to another tabificaiton
            SetFldLink()
        ElseIf popTypeIndex = 3 Then
            SetFldDataFormat()
        Else
            ' Fields with InputFinger set may not have standard codes.
            If CBool(grdFld.Text(e.RowIndex, CESEnum_Fld.InputFinger)) Then
                ErrorControl.EchoMsg(ResourceControl.LoadResString(STR_ForbitSetFldStds))
                Exit Sub
            End If
            ' A numeric BaseType is allowed for a barcode domain that is neither 2D nor a
            ' signature, for a picture, or for a domain with an unspecific LocType; the empty
            ' branches fall through to SetFldStd, and the Else refuses.
            If IsNumeric(grdFld.Text(e.RowIndex, CESEnum_Fld.BaseType)) Then
                If CLng(grdFld.Text(e.RowIndex, CESEnum_Fld.BaseType)) = CESEnum_BaseType.cCEBarCode AndAlso Not m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)).Is2dBarcode AndAlso Not m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)).IsSignature Then
                ElseIf CLng(grdFld.Text(e.RowIndex, CESEnum_Fld.BaseType)) = CESEnum_BaseType.cCEPIC Then
                ElseIf m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)).LocType = CESEnum_LocType.cCEunspecific Then
                Else
                    ErrorControl.EchoMsg(ResourceControl.LoadResString(STR_BaseTypeWithoutStdCode, STR_BaseTypeFileForStdCode))
                    Exit Sub
                End If
            ElseIf (grdFld.Text(e.RowIndex, CESEnum_Fld.BaseType) = STR_BaseTypeFileForStdCode) AndAlso Not m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)).Is2dBarcode AndAlso Not m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)).IsSignature Then
            ElseIf grdFld.Text(e.RowIndex, CESEnum_Fld.BaseType) = STR_BaseTypeUIOrFile Then
            ElseIf m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)) Is Nothing OrElse m_oDDs.Item(grdFld.Text(e.RowIndex, CESEnum_Fld.DataType)).LocType = CESEnum_LocType.cCEunspecific Then
            Else
                ErrorControl.EchoMsg(ResourceControl.LoadResString(STR_BaseTypeUserInput, STR_BaseTypeWithoutStdCode))
                Exit Sub
            End If
            'link to standard file.
            SetFldStd()
        End If
        If DirectCast(grdFld, DataGridView).CurrentCell.ColumnIndex <> ctlIndex Then
            DirectCast(grdFld, DataGridView).CurrentCell = DirectCast(grdFld, DataGridView).Rows(e.RowIndex).Cells(ctlIndex)
        End If
        Exit Sub
errHand:
        ErrorControl.EchoError(Err.Number, Err.Description, ResourceControl.LoadResString(STR_FldClickPopup_Error))
    End Sub
    ''' <summary>
    ''' Copies BaseType and InnerType from the data domain found under t; an unknown t gives
    ''' cCEunknowType and an empty InnerType.
    ''' </summary>
    Private Sub SetDataType_(ByVal r As Integer, ByVal t As String)
        Dim di As ESDataDomain
        Dim key As String = t
        di = m_oDDs.Item(key)
        If di Is Nothing Then
            grdFld.Text(r, CESEnum_Fld.BaseType) = cCEunknowType
            grdFld.Text(r, CESEnum_Fld.InnerType) = ""
        Else
            grdFld.Text(r, CESEnum_Fld.BaseType) = di.BaseType
            grdFld.Text(r, CESEnum_Fld.InnerType) = di.InnerType
        End If
        ' A file base type forces Hidden on and NoEdit, NoClear and Special off, and locks all
        ' four. Any other type unlocks them and resets Hidden, but keeps the values of NoEdit,
        ' NoClear and Special. Both branches set InputFinger to False.
        If di IsNot Nothing AndAlso di.BaseType = cCEFile Then
            grdFld.Value(r, CESEnum_Fld.Hidden) = True
            grdFld.CellReadonly(r, CESEnum_Fld.Hidden) = True
            grdFld.Value(r, CESEnum_Fld.NoEdit) = False
            grdFld.CellReadonly(r, CESEnum_Fld.NoEdit) = True
            grdFld.Value(r, CESEnum_Fld.NoClear) = False
            grdFld.CellReadonly(r, CESEnum_Fld.NoClear) = True
            grdFld.Value(r, CESEnum_Fld.Special) = False
            grdFld.CellReadonly(r, CESEnum_Fld.Special) = True
            grdFld.Value(r, CESEnum_Fld.InputFinger) = False
        Else
            grdFld.Value(r, CESEnum_Fld.Hidden) = False
            grdFld.CellReadonly(r, CESEnum_Fld.Hidden) = False
            grdFld.CellReadonly(r, CESEnum_Fld.NoEdit) = False
            grdFld.CellReadonly(r, CESEnum_Fld.NoClear) = False
            grdFld.CellReadonly(r, CESEnum_Fld.Special) = False
            grdFld.Value(r, CESEnum_Fld.InputFinger) = False
        End If
    End Sub
    ''' <summary>
    ''' Unlike the field grid, every editable checkbox column marks a change here, because this grid
    ''' has no selection column to skip.
    ''' </summary>
    Private Sub grdTable_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdTable.CellContentClick
        If grdTable.RowCount = 0 Then Exit Sub
        With DirectCast(grdTable, DataGridView)
            If (Not grdTable.CellReadonly(e.RowIndex, grdTable.RealColumnIndex(e.ColumnIndex))) Then
                If TypeOf .Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
                    ChangeOn()
                End If
            End If
        End With
    End Sub
End Class
#End Region
