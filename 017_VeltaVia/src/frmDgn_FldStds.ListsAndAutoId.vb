' Drives the tree, list and auto-number parts of the field-standard dialog. grdDynamic keeps one
' row per standard, and its settings sit in hidden columns. A click on a row runs RowColChanged.
' That method first calls GetValue to write the panel back into the row named by m_iRow, then
' loads the clicked row into the tree or list panel, and only then updates m_iRow. The list
' panel's grdList is filled by SetListProp from lists cached by GetList, and GetListFill turns it
' back into the text stored in column 12. The auto-number grid gets a combo-box editor through
' ShowDropDown and ShowDropDownEnd, which share m_oFld and take their items from GetList2. Option
' Compare Text makes every = and <> string comparison in this class case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESSys
Partial Friend Class frmDgn_FldStds
    Inherits BaseDialogForm

    ''' <summary>
    ''' Opens the expression dialog for column 3 or column 4 of a grdDynamic row and stores the
    ''' result only if it changed.
    ''' </summary>
    Private Sub grdDynamic_popup(ByVal sender As System.Object, ByVal e As Ocx11.BtnPopupEventArgs) Handles grdDynamic.popup
        Dim strTmp As String
        Dim strOld As String
        Dim sFilterFld As String = ""
        Dim sDialogCap As String = ""

        ' Grid columns are mapped through RealColumnIndex, so the visible column index in the
        ' event arguments is never used directly.
        strTmp = grdDynamic.Text(e.RowIndex, grdDynamic.RealColumnIndex(e.ColumnIndex))
        strOld = strTmp

        ' For the column 3 expression, column 7 of the same row is passed as the filter field;
        ' column 4 passes only a different caption.
        If Me.grdDynamic.RealColumnIndex(e.ColumnIndex) = 3 Then
            sDialogCap = LoadResString(630) '表达式
            sFilterFld = Me.grdDynamic.Text(e.RowIndex, 7)
        ElseIf Me.grdDynamic.RealColumnIndex(e.ColumnIndex) = 4 Then
            sDialogCap = LoadResString(644, 645)
        End If

        Dim bSpan As Boolean = False

        ' strTmp goes in holding the current cell text and is compared with strOld afterwards, so
        ' it is expected to come back holding the edited expression.
        InputExp(strTmp, bSpan, Enum_ExpDataType.enumBoolean, Enum_esExpUseFor.enumBackFill, Enum_ExpDataType.enumBoolean, sFilterFld,
                 m_oRt.RtId, sDialogCap, False, 0, "", "")

        '''发生改变
        If strOld <> strTmp Then
            ' The comparison is case-insensitive, so an edit that only changes case (for example
            ' "a=1" to "A=1") is not written back.
            Me.grdDynamic.Text(e.RowIndex, Me.grdDynamic.RealColumnIndex(e.ColumnIndex)) = strTmp
            If grdDynamic.RealColumnIndex(e.ColumnIndex) = 3 Then
                ' A new column 3 expression clears columns 8 and 9, so values derived from the old
                ' expression are not kept.
                grdDynamic.Text(e.RowIndex, 8) = ""
                grdDynamic.Text(e.RowIndex, 9) = ""

                '兼容拓展格式
                If strTmp = "" Then
                    ' With no expression the no-match option is unchecked and locked in whichever
                    ' panel is visible; with an expression it is unlocked but left unchecked.
                    If frmTree.Visible = True Then
                        chkNoMatchTree.Checked = False
                        chkNoMatchTree.Enabled = False
                    End If
                    If frmList.Visible = True Then
                        chkNoMatchList.Checked = False
                        chkNoMatchList.Enabled = False
                    End If
                Else
                    If frmTree.Visible = True Then
                        chkNoMatchTree.Enabled = True
                    End If
                    If frmList.Visible = True Then
                        chkNoMatchList.Enabled = True
                    End If
                End If
            ElseIf Me.grdDynamic.RealColumnIndex(e.ColumnIndex) = 4 Then
                ' A new column 4 expression clears column 13 in the same way.
                grdDynamic.Text(e.RowIndex, 13) = ""

            End If
        End If
    End Sub

    Private Sub grdDynamic_CellMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdDynamic.CellMouseClick
        ' Uses the grid's current row rather than the row in the event arguments.
        RowColChanged(grdDynamic.CurrentRowIndex)
    End Sub
    ''' <summary>
    ''' Loads one grdDynamic row into the panel: column 6 picks the tree or list panel, column 5
    ''' holds the tree or list id, and the remaining columns hold the options.
    ''' </summary>
    Private Sub RowColChanged(ByVal row As Integer)
        ' The previous row must be saved before any control is overwritten, because GetValue reads
        ' the panel against m_iRow, which is only moved to row at the end.
        GetValue()

        ' With Option Strict Off the cell text is converted to the enum without a check, so a
        ' non-numeric cell raises a conversion error.
        Dim typeStd As CESEnum_StdType = grdDynamic.Text(row, 6)
        ShowFillOp(typeStd)
        If typeStd = CESEnum_StdType.enumTree Then
            ' For a TR-style table the first fill option is always selected and the stored flag
            ' and no-match state are ignored.
            If (m_oRt.Style = CESEnum_TabStyle.enumTRTab) Then
                Me._optTreeFill_0.Checked = True
            Else
                ' Column 10 holds the 0 or 1 written by GetValue, which converts to False or True
                ' here.
                If grdDynamic.Text(row, 10) Then
                    Me._optTreeFill_1.Checked = True
                Else
                    _optTreeFill_0.Checked = True
                End If

                '兼容拓展格式
                If grdDynamic.Text(row, 15) = LoadResString(1062) Then
                    chkNoMatchTree.Checked = True
                    chkNoMatchTree.Enabled = True
                Else
                    chkNoMatchTree.Checked = False
                    If grdDynamic.Text(row, 3) = "" Then
                        chkNoMatchTree.Enabled = False
                    Else
                        chkNoMatchTree.Enabled = True
                    End If
                End If
            End If

            Dim iTmp As Integer
            ' The tree's style decides whether the return choice is shown and which caption the
            ' key option gets.
            iTmp = GetTreeStyle(grdDynamic.Text(Me.grdDynamic.CurrentRowIndex, 5))

            Select Case iTmp
                Case CESEnum_TreeStyle.enumTableTree
                    grpRtn.Visible = False
                Case CESEnum_TreeStyle.enumLeafSel
                    grpRtn.Visible = True
                    Radio_key.Text = LoadResString(1077, 1001)      ''回填该表关联字段(源字段)值
                    ' Column 16 holds "KEY" or "NAME", as written by Radio_text_CheckedChanged.
                    Radio_key.Checked = (Me.grdDynamic.Text(row, 16) = "KEY")
                    Radio_text.Checked = Not (Me.grdDynamic.Text(row, 16) = "NAME")
                Case CESEnum_TreeStyle.enumPathSel
                    grpRtn.Visible = True
                    Radio_key.Text = LoadResString(1079, 1001)
                    Radio_key.Checked = Me.grdDynamic.Text(row, 16) = "KEY"
                    Radio_text.Checked = Not (Me.grdDynamic.Text(row, 16) = "NAME")
            End Select

            ' Columns 11 and 19 hold Booleans written back by GetValue and the check-box handlers.
            chkTreeMultiSel.Checked = Me.grdDynamic.Text(row, 11)
            chkTreeMia.Checked = Me.grdDynamic.Text(row, 19)
            If chkTreeMultiSel.Checked = True Then
                chkCheckDescendant.Enabled = True
                ' The descendant option applies only to multiple selection; any column 18 value
                ' other than "0" counts as ticked.
                chkCheckDescendant.Checked = Not (Me.grdDynamic.Text(row, 18) = "0")
            Else
                chkCheckDescendant.Checked = False
                chkCheckDescendant.Enabled = False
            End If

        Else
            '兼容拓展格式
            If CStr(grdDynamic.Text(row, 15)) = LoadResString(1063) Then
                chkNoMatchList.Checked = True
                chkNoMatchList.Enabled = True
            Else
                ' With no stored no-match flag, the option can be ticked only once column 3 has an
                ' expression.
                chkNoMatchList.Checked = False
                If grdDynamic.Text(row, 3) = "" Then
                    chkNoMatchList.Enabled = False
                Else
                    chkNoMatchList.Enabled = True
                End If
            End If
            chkListMulti.Checked = Me.grdDynamic.Text(row, 11)
            ' Column 17 is compared as a number, so a 1 written by
            ' chkDistinctFromSelf_CheckedChanged ticks the box.
            chkDistinctFromSelf.Checked = Not (Me.grdDynamic.Text(row, 17) = 0)
            chkListMia.Checked = Me.grdDynamic.Text(row, 19)
            ' SetListProp runs after chkListMia is set because it reads that box when locking the
            ' current field's row.
            SetListProp(row)
        End If
        ' Set last, so the control changes above and the next call to GetValue still refer to the
        ' row that was left.
        m_iRow = row
    End Sub
    ''' <summary>
    ''' Each call reads the tree through SimpleQry; nothing is cached here, unlike GetList.
    ''' </summary>
    Private Function GetTreeStyle(ByVal treeId As Integer) As CESEnum_TreeStyle
        Dim stdTree As New ESStdTree
        stdTree = SimpleQry.GetTree(treeId)
        GetTreeStyle = stdTree.Style
    End Function
    ' ''' 把窗体界面上的alter定义值，写入记录定义
    Private Sub GetValue()
        ' Only standard types from enumTree upward edit grdDynamic rows, apart from the
        ' auto-number and date-time-collect types.
        If m_iStdType < CESEnum_StdType.enumTree Then
            Exit Sub
        End If
        If m_iStdType = CESEnum_StdType.enumAutoIdGen Then
            Exit Sub
        End If

        If m_iStdType = CESEnum_StdType.enumStdDateTimeCollect Then
            Exit Sub
        End If

        ' m_iRow is below zero until RowColChanged has loaded a row, so nothing is saved on the
        ' first click.
        If m_iRow < 0 Then
            Exit Sub
        End If

        Dim type As CESEnum_StdType
        ' The row's own type in column 6 decides which panel's controls are read back.
        type = grdDynamic.Text(m_iRow, 6)
        If type = CESEnum_StdType.enumTree Then
            Dim iTmp As Integer
            iTmp = 0
            If Me._optTreeFill_1.Checked Then
                iTmp = 1
            End If
            ' The tree fill choice is stored as 0 for the first option and 1 for the second.
            grdDynamic.Text(m_iRow, 10) = iTmp

            '兼容拓展格式
            chkNoMatchTree.Checked = IIf(grdDynamic.Text(m_iRow, 15) = "1", True, False)

            grdDynamic.Text(m_iRow, 11) = chkTreeMultiSel.Checked
            grdDynamic.Text(m_iRow, 19) = chkTreeMia.Checked
        Else
            grdDynamic.Text(m_iRow, 11) = chkListMulti.Checked
            Dim result As String = GetListFill()
            ' When the built fill text equals the default key that SetListProp left in column 14,
            ' column 12 is stored empty, and SetListProp then falls back to pre-selecting the
            ' default field.
            If grdDynamic.Text(m_iRow, 14) = result Then
                result = ""
            End If
            grdDynamic.Text(m_iRow, 12) = result
            grdDynamic.Text(m_iRow, 19) = chkListMia.Checked
            '兼容拓展格式
            chkNoMatchList.Checked = IIf(grdDynamic.Text(m_iRow, 15) = "1", True, False)
        End If
    End Sub
    ''''取“枚举列表”的回填表达式
    Private Function GetListFill() As String
        ' Builds the fill text for the current list from grdList. Each mapped row adds its list
        ' field (column 1), then, where needed, a resource marker, then the target field id
        ' (column 4), with commas between entries.
        Dim sAllFld As String = ""

        Dim row As Integer
        row = Me.grdList.RowCount
        Dim objList As ESStdList
        ' An empty grdList yields an empty string without loading the list.
        If row = 0 Then
            GetListFill = ""
            Exit Function
        Else
            objList = GetList(grdDynamic.Text(Me.m_iRow, 5))
            For _rc = 0 To row - 1
                '兼容拓展格式
                If grdList.Text(_rc, 1) <> LoadResString(1064) _
                    AndAlso grdList.Text(_rc, 1) <> "" _
                    AndAlso IsNothing(objList.ListFld(grdList.Text(_rc, 1))) = False Then
                    ' Row _rc is paired with field _rc of m_oRt, so grdList rows must be in the
                    ' same order as that table's fields.
                    If m_oRt.Fields.Item(_rc).BaseType <> CESEnum_BaseType.enumDateTime _
                    AndAlso objList.ListFld(grdList.Text(_rc, 1)).BaseType = CESEnum_BaseType.enumDateTime Then
                        ' A date-time list field mapped to a field that is not date-time is
                        ' reported. It still adds a separate marker and the target id, and it is
                        ' not preceded by a comma.
                        ErrorControl.EchoMsg(ErrorControl.ErrMsg(25690, grdList.Text(_rc, 3)), Me.Text)
                        sAllFld = sAllFld + LoadResString(1084) + grdList.Text(_rc, 4)
                    Else
                        If (Len(sAllFld) > 0) Then sAllFld = sAllFld + ","

                        sAllFld = sAllFld + grdList.Text(_rc, 1)
                        ' The column 5 flag is written only for rows that target another field,
                        ' matching the rows SetListProp leaves editable.
                        If (CStr(grdList.Text(_rc, 4)) <> Me.m_oRf.Id) AndAlso (grdList.Text(_rc, 5)) Then
                            sAllFld = sAllFld + LoadResString(8244)
                        End If

                        sAllFld = sAllFld + LoadResString(8224) + grdList.Text(_rc, 4)
                    End If
                End If
            Next
            GetListFill = sAllFld
        End If

    End Function

    ''' <summary>
    ''' Fills grdList for one grdDynamic row: the list's fields become the column 1 drop-down, and
    ''' the stored mapping in column 12 is parsed back into column 1 values and column 5 flags.
    ''' </summary>
    Private Sub SetListProp(ByVal row As Integer)
        Dim obj As ESStdList
        Dim vCaption As String
        Dim vKey As String
        Dim objFld As CESType_ListFld
        Dim rc As Integer
        Dim sfldid As Integer = 0
        Dim iRowfld As Integer
        obj = GetList(grdDynamic.Text(row, 5))
        iRowfld = obj.CountListFld

        Dim relFld As String

        relFld = Me.grdDynamic.Text(row, 12)
        vKey = ""
        vCaption = LoadResString(1080)
        ' The caption is built as a comma list of "id", a resource separator and the display name.
        ' If several fields return text, the last one sets sfldid and the default key; if none
        ' does, they stay 0 and "".
        For rc = 0 To iRowfld - 1
            objFld = obj.ListFld(rc)
            vCaption = vCaption + "," + CStr(obj.ListFld(rc).FldId) + LoadResString(1022) + obj.ListFld(rc).DispName
            If objFld.IsReturnText Then
                sfldid = objFld.FldId
                vKey = CStr(objFld.FldId) + "|" + CStr(Me.m_oRf.Id)
            End If
            objFld = Nothing
        Next
        grdList.SetDropDown(1, SplitStrForCbo(vCaption))
        ' Column 14 keeps "listFieldId|currentFieldId" as the default key that GetValue compares
        ' against.
        grdDynamic.Text(row, 14) = vKey

        Dim objhash As Dictionary(Of String, String) = New Dictionary(Of String, String)()

        Dim Array As String()
        If Len(relFld) > 0 Then
            Array = Split(relFld, "|", , CompareMethod.Text)
            For j As Integer = 0 To UBound(Array)
                ' The stored text is cut at "|". In each piece the key is the text after the first
                ' ":" and the value is the text before the first ",". For example, "7$1,x:305"
                ' gives key "305" and value "7$1". A piece with no ":" raises an index error, and
                ' a repeated key makes Dictionary.Add throw.
                objhash.Add(Split(Array(j), ":", , CompareMethod.Text)(1), Split(Array(j), ",", , CompareMethod.Text)(0))
            Next
        End If

        ' Every row is reset first, so mappings from a previously shown list do not remain.
        For i As Integer = 0 To grdList.RowCount - 1
            grdList.Value(i, 1) = 0

            If (CStr(grdList.Text(i, 4)) <> Me.m_oRf.Id) Then
                grdList.Text(i, 5) = False
            Else
                '此处的迁出因子操作仅适合子表中的源字段为主表时。
                grdList.Text(i, 5) = Not chkListMia.Checked
                ' Only the current field's row is locked, and its flag always mirrors the inverse
                ' of chkListMia.
                grdList.CellReadonly(i, 5) = True
            End If
        Next i

        ' With nothing stored, only the current field's row is pre-set to the text-returning
        ' field; the early exit skips the column resize at the end.
        If (Len(relFld) = 0) Then
            For i As Integer = 0 To grdList.RowCount - 1
                If (CStr(grdList.Text(i, 4)) = Me.m_oRf.Id) Then
                    grdList.Value(i, 1) = CLng(sfldid)
                    Exit Sub
                End If
            Next i
        Else
            Dim cnt As Integer = 0
            ' Rows are matched on column 4, the target field id, against the keys parsed above.
            For i As Integer = 0 To grdList.RowCount - 1
                If objhash.ContainsKey(grdList.Text(i, 4)) = True Then
                    Array = Split(objhash.Item(grdList.Text(i, 4)), "$", , CompareMethod.Text)
                    If Not IsNothing(obj.ListFld(Array(0))) Then
                        grdList.Value(i, 1) = CLng(Array(0))
                        '兼容迁入因子设置
                        If (CStr(grdList.Text(i, 4)) <> Me.m_oRf.Id) Then
                            ' "$1" sets the flag to True and any other number to False, while no
                            ' "$" at all also gives False. A non-numeric part after "$" makes CDbl
                            ' throw.
                            If UBound(Array) = 1 Then
                                grdList.Text(i, 5) = CDbl(Array(1)) = 1
                            Else
                                grdList.Text(i, 5) = False
                            End If
                        End If
                    End If
                    cnt = cnt + 1
                    ' The loop stops once as many rows have matched as there are stored keys,
                    ' whether or not their list field still exists.
                    If cnt = objhash.Count Then
                        Exit Sub
                    End If
                End If
            Next i
        End If
        '重新调整宽度
        grdList.AutoResizeColumns()
    End Sub


    ''' <summary>
    ''' Returns a list definition by id, caching it in m_hLists under the id as a string, so each
    ''' list is read from the database at most once per dialog.
    ''' </summary>
    Private Function GetList(ByVal stdId As Integer) As ESStdList
        Dim objTmp As ESStdList
        Dim objDao As New ESStdListRepo()

        If m_hLists.ContainsKey(CStr(stdId)) Then
            objTmp = m_hLists.Item(CStr(stdId))
        Else
            objTmp = New ESStdList
            objDao.Connect(g_newConnState, "", "")

            objTmp = objDao.GetOne(stdId)
            If objTmp Is Nothing Then
                ' A failed read raises the repository's own error number and text instead of
                ' caching Nothing.
                Err.Raise(objDao.ErrNumber, , objDao.ErrDescription)
            End If
            m_hLists.Add(CStr(stdId), objTmp)
        End If
        GetList = objTmp
    End Function
    Private Sub OptAutoIdGen_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _optAutoIdGen_1.CheckedChanged, _optAutoIdGen_2.CheckedChanged, _optAutoIdGen_0.CheckedChanged
        ShowBindChg()
    End Sub
    Private Sub ShowBindChg()
        ' The bind-change option can be changed only for the second or third auto-number choice,
        ' and only when the current field has a bound field.
        chkNewIdBindChg.Enabled = (_optAutoIdGen_2.Checked Or _optAutoIdGen_1.Checked) _
        AndAlso Not m_oRf Is Nothing AndAlso m_oRf.HasBindFld
        ' Its tick follows HasBindFld alone, whichever choice is selected.
        chkNewIdBindChg.Checked = Not m_oRf Is Nothing AndAlso m_oRf.HasBindFld
    End Sub
    Private Sub grdAutoId_CellEndEdit(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdAutoId.CellEndEdit
        ' Only rows whose column 4 holds 5 use the combo-box editor, and they are the only rows
        ' whose edit is ended through ShowDropDownEnd.
        If grdAutoId.Text(grdAutoId.CurrentRowIndex, 4) = 5 Then
            ShowDropDownEnd(sender, e)
        End If
    End Sub
    Private Sub grdAutoId_EditingControlShowing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles grdAutoId.EditingControlShowing
        If grdAutoId.Text(grdAutoId.CurrentRowIndex, 4) = 5 Then
            ShowDropDown(sender, e)
        End If
    End Sub

    Private Sub ShowDropDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        Dim objPanel As Panel
        Dim objText As TextBox
        ' Read-only cells, and a field list with no candidates, leave the normal text editor in
        ' place.
        If grdAutoId.CurrentCell.ReadOnly Then Exit Sub

        Dim lst As ArrayList
        lst = GetList2(CESEnum_StdType.enumIDBindFld)
        If lst.Count = 0 Then Exit Sub

        ' The editing control is assumed to be a TextBox hosted in a Panel; any other control type
        ' fails the late-bound conversion.
        objText = e.Control
        objPanel = objText.Parent
        objPanel.Controls.Clear()
        objPanel.Dock = DockStyle.Fill
        m_oFld = New DataGridViewComboBoxEditingControl()
        ' The combo is kept in m_oFld so ShowDropDownEnd can read its choice and remove it when
        ' the edit ends.
        objPanel.Controls.Add(m_oFld)
        m_oFld.DropDownStyle = ComboBoxStyle.DropDownList
        m_oFld.EditingControlDataGridView = sender
        m_oFld.DataSource = lst
        m_oFld.DisplayMember = "Caption"
        m_oFld.ValueMember = "Value"

        m_oFld.Text = objText.Text
        m_oFld.Dock = DockStyle.Fill
        ' The text box is added back behind the combo, so the combo is the one that receives
        ' input.
        m_oFld.BringToFront()

        objPanel.Controls.Add(objText)
        objText.BorderStyle = BorderStyle.Fixed3D
        objText.Dock = DockStyle.Fill
    End Sub
    Private Sub ShowDropDownEnd(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)
        If Not m_oFld Is Nothing Then
            Dim col As Integer
            col = grdAutoId.RealColumnIndex(grdAutoId.CurrentCell.ColumnIndex)
            grdAutoId.Text(grdAutoId.CurrentRowIndex, col) = m_oFld.Text
            ' The caption goes into the edited cell and the field id into column 6; SelectedItem
            ' is read late-bound as a CboItem.
            grdAutoId.Text(grdAutoId.CurrentRowIndex, 6) = m_oFld.SelectedItem.Value
            Dim panel As Panel
            panel = m_oFld.Parent
            panel.Controls.Remove(m_oFld)
            ' Clearing m_oFld stops a later end of edit from reading a combo that has already been
            ' removed.
            m_oFld = Nothing

        End If
    End Sub

    ''' <summary>
    ''' 绑定单据日期字段
    ''' </summary>
    Private Function GetList2(ByVal type As CESEnum_StdType) As ArrayList
        ' Collects the fields that can be picked for the given standard type as CboItem entries
        ' whose caption is "table->field" and whose value is the field id.
        Dim list As ArrayList
        list = New ArrayList()
        ' Date-time collection looks only at m_oRt, while other types scan every TR-style table
        ' and then m_oRt.
        If type = CESEnum_StdType.enumStdDateTimeCollect Then
            GetBindFlds2(m_oRt, type, list)
        Else
            For iTab = 0 To m_oTabs.Count - 1
                If m_oTabs.Item(iTab).Style = CESEnum_TabStyle.enumTRTab Then
                    GetBindFlds2(m_oTabs.Item(iTab), type, list)
                End If
            Next
            ' m_oRt is added separately only when it is not TR-style, since TR-style tables are
            ' already covered by the loop.
            If m_oRt.Style <> CESEnum_TabStyle.enumTRTab Then
                GetBindFlds2(m_oRt, type, list)
            End If
        End If

        Return list
    End Function
    ''' <summary>
    ''' 绑定单据日期字段
    ''' </summary>
    Private Sub GetBindFlds2(ByVal rt As ESRtTable, ByVal type As CESEnum_StdType, ByRef arrList As ArrayList)
        ' Adds the fields of one table that suit the type. Bound-id fields must be string or long;
        ' auto-number fields may also be double; date-time collection accepts string, double or
        ' date-time and, unlike the other two, does not skip the current field.
        Dim iFld As Integer
        Dim objfld As ESRtField
        For iFld = 0 To rt.Fields.Count - 1
            objfld = rt.Fields.Item(iFld)
            Select Case type
                Case CESEnum_StdType.enumIDBindFld
                    If objfld.Id <> m_oRf.Id Then
                        If objfld.BaseType = CESEnum_BaseType.enumString OrElse objfld.BaseType = CESEnum_BaseType.enumLong Then
                            arrList.Add(New Ocx11.CboItem(rt.Name + "->" + objfld.Name, objfld.Id))
                        End If
                    End If
                Case CESEnum_StdType.enumAutoIdGen
                    If objfld.Id <> m_oRf.Id Then
                        If objfld.BaseType = CESEnum_BaseType.enumString OrElse objfld.BaseType = CESEnum_BaseType.enumDouble OrElse objfld.BaseType = CESEnum_BaseType.enumLong Then
                            arrList.Add(New Ocx11.CboItem(rt.Name + "->" + objfld.Name, objfld.Id))
                        End If
                    End If
                Case CESEnum_StdType.enumStdDateTimeCollect
                    If objfld.BaseType = CESEnum_BaseType.enumString OrElse objfld.BaseType = CESEnum_BaseType.enumDouble OrElse objfld.BaseType = CESEnum_BaseType.enumDateTime Then
                        arrList.Add(New Ocx11.CboItem(rt.Name + "->" + objfld.Name, objfld.Id))
                    End If
            End Select
            objfld = Nothing
        Next
        ' A blank entry with value 0 is added on every call except for bound-id fields, so
        ' GetList2 receives one blank entry per table it scans.
        If type <> CESEnum_StdType.enumIDBindFld Then
            arrList.Add(New Ocx11.CboItem("", 0))
        End If
    End Sub
    ''' <summary>
    ''' Fields not found in m_oTabs are treated as strings.
    ''' </summary>
    Private Function FldBaseType(ByVal rtfId As Integer) As CESEnum_BaseType
        Dim fld As ESRtField
        fld = m_oTabs.FindFld(rtfId)
        If Not fld Is Nothing Then
            FldBaseType = fld.BaseType
        Else
            FldBaseType = CESEnum_BaseType.enumString
        End If
    End Function

    ''' <summary>
    ''' Both panels are put at the same spot; only the top offset is scaled by the screen DPI
    ''' factor.
    ''' </summary>
    Private Sub SetLocation()
        Me.frmList.Left = 6
        Me.frmList.Top = 155 * ResourceControl.m_fDpi

        Me.frmTree.Top = 155 * ResourceControl.m_fDpi
        Me.frmTree.Left = 6
    End Sub

    ''' <summary>
    ''' The no-match box of a visible panel is cleared and locked, while a hidden panel's box is
    ''' left enabled.
    ''' </summary>
    Private Sub SetChkNoMatch()
        If frmTree.Visible = True Then
            chkNoMatchTree.Checked = False
            chkNoMatchTree.Enabled = False
        Else
            chkNoMatchTree.Enabled = True
        End If

        If Me.frmList.Visible = True Then
            chkNoMatchList.Checked = False
            chkNoMatchList.Enabled = False
        Else
            chkNoMatchList.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Also runs when GetValue or RowColChanged sets the box in code, and it writes 1 or 0 to
    ''' column 15 of the current row.
    ''' </summary>
    Private Sub ChkNoMatchList_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoMatchList.CheckedChanged
        If Me.grdDynamic.CurrentRow Is Nothing Then Exit Sub

        If chkNoMatchList.Checked Then
            grdDynamic.Text(grdDynamic.CurrentRowIndex, 15) = 1
        Else
            grdDynamic.Text(grdDynamic.CurrentRowIndex, 15) = 0
        End If
    End Sub

    ' The tree and list options of the current standard's row, written into its hidden columns as RowColChanged reads
    ' them: 11 multiple choice, 15 values outside the tree allowed, 16 what a tree returns, 17 distinct from the case's
    ' own value, 18 ticking a node ticks those below it, 19 a list's values outside it allowed.
    Private Sub chkNoMatchTree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoMatchTree.CheckedChanged
        If Me.grdDynamic.CurrentRow Is Nothing Then Exit Sub
        grdDynamic.Text(grdDynamic.CurrentRowIndex, 15) = IIf(chkNoMatchTree.Checked, 1, 0)
    End Sub

    Private Sub chkTreeMultiSel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTreeMultiSel.CheckedChanged
        ' Descendants are ticked with a node only where several nodes can be ticked.
        chkCheckDescendant.Enabled = chkTreeMultiSel.Checked
        If Not chkTreeMultiSel.Checked Then chkCheckDescendant.Checked = False
        ' Column 11 receives a Boolean, which RowColChanged converts back when it reloads the row.
        If m_iRow >= 0 Then grdDynamic.Text(m_iRow, 11) = chkTreeMultiSel.Checked
    End Sub

    Private Sub chkCheckDescendant_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCheckDescendant.CheckedChanged
        If m_iRow >= 0 Then grdDynamic.Text(m_iRow, 18) = IIf(chkCheckDescendant.Checked, "1", "0")
    End Sub

    Private Sub Radio_text_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Radio_text.CheckedChanged
        ' Only the text option is handled; the key option is taken as the opposite state.
        If m_iRow >= 0 Then grdDynamic.Text(m_iRow, 16) = IIf(Radio_text.Checked, "NAME", "KEY")
    End Sub

    Private Sub chkDistinctFromSelf_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDistinctFromSelf.CheckedChanged
        If m_iRow >= 0 Then grdDynamic.Text(m_iRow, 17) = IIf(chkDistinctFromSelf.Checked, 1, 0)
    End Sub

    Private Sub chkListMia_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkListMia.CheckedChanged
        If m_iRow < 0 Then Exit Sub
        grdDynamic.Text(m_iRow, 19) = chkListMia.Checked
        ' The current field's own row follows the option (SetListProp).
        For i As Integer = 0 To grdList.RowCount - 1
            If CStr(grdList.Text(i, 4)) = CStr(Me.m_oRf.Id) Then grdList.Text(i, 5) = Not chkListMia.Checked
        Next i
    End Sub

    ''' <summary>Smart match: each table field not yet filled from the list takes the list's field of the same name.</summary>
    Private Sub btnMatch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMatch.Click
        ' Uses the list cached by GetList for the row being edited.
        If m_iRow < 0 Then Exit Sub
        Dim obj As ESStdList = GetList(grdDynamic.Text(m_iRow, 5))
        For i As Integer = 0 To grdList.RowCount - 1
            ' Blank or non-numeric values give 0 through Val, so such rows count as unmapped; rows
            ' that are already mapped are never overwritten.
            If CLng(Val(grdList.Value(i, 1))) <> 0 Then Continue For
            For rc As Integer = 0 To obj.CountListFld - 1
                ' The first list field whose display name matches column 3 wins, and the match
                ' ignores case.
                If obj.ListFld(rc).DispName = grdList.Text(i, 3) Then
                    grdList.Value(i, 1) = CLng(obj.ListFld(rc).FldId)
                    Exit For
                End If
            Next rc
        Next i
    End Sub

    ''' <summary>The auto-number's current maximums, shown and, on OK, stored as its starting point.</summary>
    Private Sub btnInitAutoId_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInitAutoId.Click
        Dim oStdAutoId As ESStdAutoId = Nothing
        Try
            ' Returning without an object, or cancelling the dialog, ends the click without
            ' touching the database.
            If Not CMControl.ShowInitAutoId(m_sStdIds, CStr(m_oRf.Id), oStdAutoId) OrElse oStdAutoId Is Nothing Then Exit Sub
            Dim oRepo As New ESStdAutoIdRepo
            oRepo.Connect(g_newConnState, "", "")
            ' A failed InitMax is raised as an error, and the handler below only displays it, so
            ' the dialog stays open.
            If Not oRepo.InitMax(oStdAutoId) Then Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
        Catch ex As Exception
            ErrorControl.EchoError(-1, ex.Message, Me.Text, True, 0)
        End Try
    End Sub

    ''' <summary>A content's bound field picked in the barcode's or the card reader's list: its id goes to column 4,
    ''' which OK saves.</summary>
    Private Sub grd2dBarcodeBind_SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grd2dBarcodeBind.SelectedIndexChanged
        ' Only a choice made in column 2 stores the picked item's data.
        If columnIndex = 2 Then grd2dBarcodeBind.Text(rowIndex, 4) = itemData
    End Sub

    Private Sub grdInfoCollection_SelectedIndexChanged(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal itemData As Object, ByVal text As String) Handles grdInfoCollection.SelectedIndexChanged
        If columnIndex = 2 Then grdInfoCollection.Text(rowIndex, 4) = itemData
    End Sub

    ''' <summary>A signature is taken on the pad or by handwriting on screen, one of the two.</summary>
    Private Sub chkSignPad_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSignPad.CheckedChanged
        ' Unticking the pad leaves the handwriting option as it is.
        If chkSignPad.Checked Then chkHW.Checked = False
    End Sub

    ''' <summary>The barcode's use: with an auto-numbered sample flow (1) the barcode's contents are bound to fields;
    ''' in the receiving flow (2) they are not.</summary>
    Private Sub optUseType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optUseType1.CheckedChanged, optUseType2.CheckedChanged
        ' Both options share this handler, so the grid simply follows whether the first one is
        ' selected.
        grd2dBarcodeBind.Enabled = optUseType1.Checked
    End Sub
End Class
