' Clears case-record rows tied to table fields and cells, and checks that required tables and
' not-null fields are filled before a case moves on. DeleteCaseRecords and ClearRuleFillValues
' remove rule-fill rows from case_dd_rf, which can cascade to case_dd and case_dd_v, and picture
' rows from case_pic. Every query is scoped to the current case by passing _caseKey as the "kk"
' parameter. ValidateRequiredFields walks every table in _tables. It uses HasRecords for required
' tables and CheckNotNullField or CollectFieldValues for not-null fields, then reports custom
' prompts or a list of missing fields and focuses the first visible, unlocked failing field.
' CollectMissingPictures builds a comma-separated path list in the same form that
' ClearPicturePaths splits.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports CLDBCommon
Imports ObtaTor

Partial Friend Class AttachmentManager
    Inherits BookBase

    ''' <summary>
    ''' Deletes the rule-fill rows of one field for the current case, either all of them or, when
    ''' forDelTabRow is set on a non-VerticalSpread table, only those inside rngDel. In that case
    ''' rngDel must be supplied. Row and column bounds are turned into 1-based positions relative to
    ''' the field's own range.
    ''' </summary>
    Private Sub DeleteCaseRecords(ByRef tab As XlTable, ByVal fldName As String, Optional ByVal forDelTabRow As Boolean = False, Optional ByRef rngDel As CellRange = Nothing)
        Dim sql As String
        Dim params As cESParams
        Dim fld As XlField = tab(CStr(fldName))
        Dim r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer
        ' When this block is skipped, r1 and c1 stay 0, so the later filters are not added and
        ' every row of the field is deleted.
        If tab.Style <> CESEnum_TabStyle.VerticalSpread And forDelTabRow Then
            If tab.Style = CESEnum_TabStyle.HorzRepeatRow Then
                ' Worked example: field rows 10..20 and deleted rows 15..25 give r1 = 15-10+1 = 6
                ' and r2 = 20-10+1 = 11. If the ranges do not overlap, r2 ends below r1 and the
                ' filter matches nothing.
                r1 = ArrayHelper.Max(fld.Rng.r1, rngDel.r1) - fld.Rng.r1 + 1
                r2 = ArrayHelper.Min(fld.Rng.r2, rngDel.r2) - fld.Rng.r1 + 1
            ElseIf tab.Style = CESEnum_TabStyle.HorzMergeCell Then
                ' Merge-cell tables repeat across columns, so only the column span is narrowed
                ' here, using the same relative arithmetic as the row case.
                c1 = ArrayHelper.Max(fld.Rng.c1, rngDel.c1) - fld.Rng.c1 + 1
                c2 = ArrayHelper.Min(fld.Rng.c2, rngDel.c2) - fld.Rng.c1 + 1
            ElseIf tab.Style = CESEnum_TabStyle.Free Then
                ' Free tables can be cut in both directions, so rows and columns are both
                ' narrowed.
                r1 = ArrayHelper.Max(fld.Rng.r1, rngDel.r1) - fld.Rng.r1 + 1
                r2 = ArrayHelper.Min(fld.Rng.r2, rngDel.r2) - fld.Rng.r1 + 1
                c1 = ArrayHelper.Max(fld.Rng.c1, rngDel.c1) - fld.Rng.c1 + 1
                c2 = ArrayHelper.Min(fld.Rng.c2, rngDel.c2) - fld.Rng.c1 + 1
            End If
        End If
        params = New cESParams()
        params.SetText(0, "kk", _caseKey, False, False, Nothing)
        ' Only the case key is bound as a parameter; the field id is a number joined into the
        ' text.
        sql = "delete from case_dd_rf where kk=? and rtfId=" & fld.fldId
        If r1 > 0 Then
            sql += " and (rn>=" & r1 & " and rn<=" & r2 & ")"
        End If
        If c1 > 0 Then
            sql += " and (cn>=" & c1 & " and cn<=" & c2 & ")"
        End If
        CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
        ' The cascade runs only if some rule-fill row was removed. case_dd rows whose cboName no
        ' longer has any case_dd_rf row for the case are dropped first.
        If CaseDatabase.affectedRows > 0 Then
            sql = "delete from case_dd where kk=? and not exists (select * from case_dd_rf f where case_dd.kk=f.kk and case_dd.cboName=f.cboName) "
            CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
            If CaseDatabase.affectedRows > 0 Then
                ' Dropdown values are purged only after their parent case_dd rows are gone, so
                ' this step depends on the previous delete having run first.
                sql = "delete from case_dd_v where kk=? and not exists (select * from case_dd d where d.kk=case_dd_v.kk and d.cboName=case_dd_v.cboName) "
                CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears values, and optionally rule content, hyperlinks and pictures, in a cell range, then
    ''' tidies the related case records depending on the operation.
    ''' </summary>
    Private Sub ClearRuleFillValues(ByRef oper As Enum_RuleFillOp, ByRef rng As CellRange, ByVal clearRuleCnt As Boolean, ByVal clearRuleHLink As Boolean, ByVal clearRulePic As Boolean, Optional ByVal clearNoVisibleCell As Boolean = False, Optional ByVal deletedPicMc As Boolean = False, Optional ByRef filterEmptyPic As Boolean = False)
        Dim oldPic As String = ""
        ' Rule styles are cleared for a ClearRule operation, and also for ClearVal when
        ' deletedPicMc is set.
        Dim bClearRuleStyle As Boolean = oper = Enum_RuleFillOp.ClearRule

        If Not bClearRuleStyle Then
            '清除数值走这里
            bClearRuleStyle = ((oper = Enum_RuleFillOp.ClearVal) And deletedPicMc)
        End If
        '清除数值及规则走
        CalcEngine.ClearRngVal(rng.sheetIdx, rng.r1, rng.r2, rng.c1, rng.c2, clearRuleCnt, clearRuleHLink, clearRulePic, oldPic, clearNoVisibleCell, filterEmptyPic, bClearRuleStyle)
        ' oldPic starts empty, so the picture rows below are deleted only when ClearRngVal has
        ' reported cleared pictures through it.
        If oper = Enum_RuleFillOp.ClearRule Then
            If clearRulePic And Len(oldPic) > 0 Then
                '清除图片规则走这
                Dim items() As String = Split(oldPic, ",")
                Dim item() As String
                Dim ub As Integer = UBound(items)
                Dim i As Integer
                Dim params As cESParams
                For i = 0 To ub
                    item = Split(items(i), ":")
                    params = New cESParams()
                    params.SetText(0, "kk", _caseKey, False, False, Nothing)
                    params.SetText(1, "name", item(0), False, False, Nothing)
                    ' Val turns the row and column text into numbers before they are joined into
                    ' the SQL; text that is not numeric becomes 0.
                    CaseDatabase.ExecSql("delete from case_pic where kk=? and name = ? and r = " & Val(item(1)) & " and c = " & Val(item(2)), params, Nothing, False, Nothing)
                Next
            End If
        ElseIf oper = Enum_RuleFillOp.ClearVal Or oper = Enum_RuleFillOp.DelRngRow Then
            '清除数值走这里 & 删除行走这
            '下拉选择时，强制删除cboName的内容
            CalcEngine.ClearRngDropDown(rng.sheetIdx, rng.r1, rng.r2, rng.c1, rng.c2)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a rule is found at the top-left cell of rng and its field id maps to
    ''' a field of this table. VerticalSpread tables and a missing range always return False.
    ''' </summary>
    Friend Function HasFormulaAtCell(ByRef rng As CellRange, ByRef tab As XlTable) As Boolean
        If tab.Style = CESEnum_TabStyle.VerticalSpread Then Return False
        If rng Is Nothing Then Return False
        Dim r1 As Integer, c1 As Integer
        r1 = rng.r1
        c1 = rng.c1
        Dim fldId As Integer = 0
        Dim venderFml As String = ""
        If Not Me.rulesFunc(rng.sheetIdx, r1, c1, r1, c1, fldId, venderFml) Then Return False
        ' Fields are keyed as "F" & id, so a rule belonging to a field of another table gives
        ' Nothing here and the method returns False.
        Dim fld As XlField = tab("F" & fldId)
        If Not fld Is Nothing Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Re-saves, inside a transaction, every table holding fields returned by GetFldIdNextWftActor
    ''' for the process instance. It opens a transaction only if none is active, and commits or
    ''' rolls back only that one. Errors are raised again through Err.Raise, and COM errors keep
    ''' their error code.
    ''' </summary>
    Public Function ClearFilledTables(ByVal procInstId As Integer, ByVal fromActor As String, ByVal toActor As String) As Boolean
        Dim oldInTrans As Boolean = False
        Dim ids() As String
        Dim fldId As Integer
        Dim tab As XlTable
        Dim fldIds As String, fldList As String
        Dim i As Integer, j As Integer
        Try
            ErrorReporter.Reset()
            oldInTrans = CaseDatabase.inTrans
            fldIds = ""
            If Not AppState.SessionManager.GetFldIdNextWftActor(procInstId, fldIds) Then
                Throw New Exception(AppState.SessionManager.ErrDescription)
            End If
            ' An empty id list returns before any transaction starts, so nothing is saved.
            If fldIds = "" Then Return True
            If Not oldInTrans Then CaseDatabase.BeginTrans()
            ids = Split(fldIds, ",")
            fldList = ""
            ' _tables is indexed from 1. fldList is reset for each table so it holds only that
            ' table's ids, such as "F12,F15".
            For i = 1 To _tables.Count()
                tab = _tables.Item(i)
                fldList = ""
                For j = 0 To UBound(ids)
                    fldId = CInt(ids(j))
                    If tab("F" & fldId) IsNot Nothing Then
                        PubFunc.AppItemToList("F" & fldId, fldList, ",", False)
                    End If
                Next
                If fldList <> "" Then
                    ' VerticalSpread tables are saved whole with an empty field list; other styles
                    ' save only the listed fields.
                    If tab.Style = CESEnum_TabStyle.VerticalSpread Then
                        SaveTableRows(tab, "", False)
                    Else
                        SaveTableRows(tab, fldList, False, Nothing, False, False)
                    End If
                End If
            Next
            ' After a commit inTrans is false, so the Finally block rolls back only when the
            ' commit was not reached.
            If Not oldInTrans AndAlso CaseDatabase.inTrans Then
                CaseDatabase.CommitTrans()
            End If
            Return True
        Catch ex As COMException
            Err.Raise(ex.ErrorCode, , ex.Message)
        Catch ex As Exception
            Err.Raise(-1, , ex.Message)
        Finally
            If Not oldInTrans AndAlso CaseDatabase.inTrans Then
                CaseDatabase.RollbackTrans()
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Appends to missingPaths every non-empty case_pic path of the case whose file no longer
    ''' exists; text already in missingPaths is kept. When PendingRefresh is False it returns True
    ''' without querying. Any error is recorded in ErrorReporter and gives False.
    ''' </summary>
    Private Function CollectMissingPictures(ByRef missingPaths As String) As Boolean
        If Not PendingRefresh Then Return True
        Dim params As cESParams
        Dim rs As IESRecordset
        Dim path As String, sql As String
        Try
            params = New cESParams()
            params.SetText(0, "kk", _caseKey, False, False, Nothing)
            sql = "select path from case_pic where kk=?"
            rs = CaseDatabase.ExecQuery(sql, params, Nothing)
            Using rs
                While Not rs.eof
                    path = CStr(rs.fields(0, ""))
                    If Not String.IsNullOrEmpty(path) AndAlso Not File.Exists(path) Then
                        PubFunc.AppItemToList(path, missingPaths, ",", False)
                    End If
                    rs.MoveNext()
                End While
            End Using
            Return True
        Catch ex As Exception
            ErrorReporter.SetError(ex, -1)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Blanks the stored path of each case_pic row matching one of the comma-separated paths. An
    ''' empty list returns True at once. The same parameter object is reused, and both slots are set
    ''' again on each pass. No transaction is opened here, so updates done before a failure stay in
    ''' place.
    ''' </summary>
    Private Function ClearPicturePaths(ByVal paths As String) As Boolean
        Dim items() As String
        Dim params As cESParams
        Dim sql As String
        Dim i As Integer
        If String.IsNullOrEmpty(paths) Then Return True
        Try
            params = New cESParams()
            sql = "update case_pic set path='' where kk=? and path=?"
            items = paths.Split(","c)
            For i = 0 To items.Length - 1
                params.SetText(0, "kk", _caseKey, False, False, Nothing)
                params.SetText(1, "path", items(i), False, False, Nothing)
                CaseDatabase.ExecSql(sql, params, Nothing, False, Nothing)
            Next
            Return True
        Catch ex As Exception
            ErrorReporter.SetError(ex, -1)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True as soon as one id maps to a field whose table is not VerticalSpread. Ids with
    ''' no field are skipped, and an empty list gives False. CInt throws on an id that is not
    ''' numeric.
    ''' </summary>
    Private Function ContainsNonSheetField(ByVal fldIds As String) As Boolean
        Dim ids() As String
        Dim i As Integer
        Dim fld As XlField
        Dim tab As XlTable
        If String.IsNullOrEmpty(fldIds) Then Return False
        ids = Split(fldIds, ",")
        For i = 0 To UBound(ids)
            fld = _tables.GetFld(CInt(ids(i)))
            If fld IsNot Nothing Then
                tab = fld.Parent
                If tab.Style <> CESEnum_TabStyle.VerticalSpread Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Counts rows for a table. Horizontal tables that are not small are counted in the
    ''' session-prefixed table "S&lt;sesId&gt;_&lt;LocalName&gt;" through a separate accessor and
    ''' without the kk parameter. All other tables are counted through CaseDatabase with kk.
    ''' </summary>
    Private Function HasRecords(ByVal tab As XlTable) As Boolean
        Dim rs As IESRecordset = Nothing
        Try
            Dim params As New cESParams()
            params.SetText(0, "kk", _caseKey, False, False, Nothing)
            Dim isLocal As Boolean = True
            Dim tabName As String = tab.LocalName
            If tab.Style = CESEnum_TabStyle.HorzRepeatRow OrElse tab.Style = CESEnum_TabStyle.HorzMergeCell Then
                If Not IsSmallTable(tab) Then
                    isLocal = False
                    tabName = "S" & AppState.ConnState.loginInfo.sesId & "_" & tab.LocalName
                End If
            End If
            If Not isLocal Then
                Dim dba As IDBAccessor = DBHelper.CreateDba(AppState.ConnState, "")
                rs = dba.SelectTable(tabName, "count(*)", Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                rs = CaseDatabase.SelectTable(tab.LocalName, "count(*)", params, Nothing, Nothing, Nothing, Nothing)
            End If
            Return rs.fields(0) > 0
        Catch ex As Exception
            ' Any failure, such as a missing table, is reported as having no records, which makes
            ' a required table fail validation.
            Return False
        Finally
            ' The recordset is disposed in every case; Using accepts a Nothing value when the
            ' query never ran.
            Using rs
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Returns False and reports the problem, through ErrorReporter when silent or a message box
    ''' otherwise, when a required table is empty or a not-null field is unfilled. It also focuses
    ''' the first visible, unlocked failing field and updates the fill menu states for that field.
    ''' </summary>
    Private Function ValidateRequiredFields(Optional ByVal silent As Boolean = False) As Boolean
        Dim valid As Boolean
        Dim i As Integer, sheetId As Integer, fldCount As Integer
        Dim focusFld As XlField
        Dim rs As IESRecordset
        Dim tab As XlTable
        Dim addr As String, msg As String, tabMsg As String
        Dim prompts As String = ""
        msg = ""
        tabMsg = ""
        focusFld = Nothing
        Dim fldNames As String, condValues As String, rowNos As String
        Dim canFillPic As Boolean
        Try
            valid = True
            For Each tab In _tables
                fldNames = ""
                sheetId = tab.SheetId
                ' An empty required table only adds its sheet, name and address to tabMsg; its
                ' fields are not checked.
                If tab.Required AndAlso Not HasRecords(tab) Then
                    valid = False
                    addr = RangeParser.ToAddress(tab.Rng.r1, tab.Rng.c1, tab.Rng.r2, tab.Rng.c2)
                    addr = CalcEngine.sheetName(sheetId) & ": " & tab.TabName & "(" & addr & ")"
                    If tabMsg = "" Then
                        tabMsg = addr
                    Else
                        tabMsg = tabMsg & vbCrLf & addr
                    End If
                Else
                    fldCount = tab.FieldNum
                    For i = 1 To fldCount
                        With tab(i)
                            If .notNull Then
                                rowNos = "*"
                                condValues = "*"
                                If Not String.IsNullOrEmpty(.notNullCondSpec) Then
                                    ' A not-null condition narrows the check. A result whose first
                                    ' column is not "rn" is read as a count, and zero means the
                                    ' condition does not apply. Otherwise the rows list the row
                                    ' numbers and condition values to check.
                                    rs = _ruleAgent.ApplySimple(.notNullCondSpec, 0, 1, "", "", FormId, _caseKey, Nothing, .notNullCondDistinct)
                                    Using rs
                                        If rs.fieldName(0) <> "rn" Then
                                            If rs.fieldsInt(0, 0) = 0 Then
                                                ' Continue For leaves the Using block, so the
                                                ' recordset is still disposed when the field is
                                                ' skipped.
                                                Continue For
                                            End If
                                        Else
                                            If rs.eof Then
                                                Continue For
                                            End If
                                            rowNos = DBHelper.LinkFldValue(rs, 0, ",")
                                            ' The recordset is rewound so the condition values in
                                            ' column 1 are read from the first row, aligned with
                                            ' the row numbers.
                                            rs.MoveFirst()
                                            condValues = DBHelper.LinkFldValue(rs, 1, ",")
                                        End If
                                    End Using
                                End If
                                If tab.Style = CESEnum_TabStyle.VerticalSpread Then
                                    ' "*" in rowNos and condValues means all rows, which is the
                                    ' value kept when there is no condition.
                                    If Not Me.CheckNotNullField(tab, tab(i), prompts, fldNames) Then
                                        valid = False
                                        If focusFld Is Nothing And Not CalcEngine.IsRngHidden(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2) And Not .isLock Then
                                            focusFld = tab(i)
                                        End If
                                    End If
                                Else
                                    If Not Me.CollectFieldValues(tab, tab(i), prompts, fldNames, rowNos, condValues) Then
                                        valid = False
                                        If focusFld Is Nothing And Not CalcEngine.IsRngHidden(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2) And Not .isLock Then
                                            focusFld = tab(i)
                                        End If
                                    End If
                                End If
                                ' A failure with a custom prompt stops all further checking,
                                ' including the remaining tables, so only the prompts collected so
                                ' far are shown.
                                If Not valid And Len(prompts) > 0 Then
                                    GoTo CheckDone
                                End If
                            End If
                        End With
                    Next
                    ' Field names are grouped per table under that table's sheet name, one line
                    ' per table.
                    If Not valid And Len(fldNames) > 0 Then
                        If Len(msg) > 0 Then
                            msg += vbCrLf
                        End If
                        msg = msg & ErrorControl.GetErrMsg(ResourceText.GetText("R28638", "@ 上以下字段必填: @ 。"), CalcEngine.sheetName(sheetId), fldNames)
                    End If
                End If
            Next
CheckDone:
            If Not valid Then
                ' Custom prompts replace the field-name message entirely. Otherwise the
                ' empty-table list is added after a blank line together with resource text 28626.
                If Len(prompts) > 0 Then
                    msg = prompts
                ElseIf Not String.IsNullOrEmpty(tabMsg) Then
                    msg = msg & vbCrLf & vbCrLf & tabMsg & vbCrLf & ResourceText.GetText(CStr(28626))
                End If
                If silent Then
                    ErrorReporter.SetError(msg)
                Else
                    ShowMessage(msg, MessageBoxIcon.Exclamation)
                End If
                If focusFld IsNot Nothing Then
                    CalcEngine.SetRangeFocus(focusFld.sheetId, focusFld.Rng.r1, focusFld.Rng.c1, focusFld.Rng.r2, focusFld.Rng.c2)
                    With CalcEngine
                        .CustomUIMenuState(CESEnum_MenuPara.FillDate, focusFld.CtlType = CESxlEnum_ctlType.DatePicker AndAlso focusFld.ShowFillDate)
                        ' Picture filling is offered only for picture controls and only when the
                        ' host check passes. For a 2D barcode the first standard entry must use
                        ' the Picture type, and signatures never allow it.
                        canFillPic = focusFld.CtlType = CESxlEnum_ctlType.Picture AndAlso AppInstance.Host <> 2
                        If canFillPic AndAlso focusFld.is2dBarcode Then
                            canFillPic = focusFld.m_oFldStdList.Count > 0
                            If canFillPic Then
                                canFillPic = focusFld.m_oFldStdList.Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.Picture
                            End If
                        ElseIf canFillPic AndAlso focusFld.isSignature Then
                            canFillPic = False
                        End If
                        .CustomUIMenuState(CESEnum_MenuPara.FillPicture, canFillPic)
                        .CustomUIMenuState(CESEnum_MenuPara.FillLink, focusFld.CtlType = CESxlEnum_ctlType.HyperLink)
                        .CustomUIMenuState(CESEnum_MenuPara.FillDropDown, focusFld.CtlType = CESxlEnum_ctlType.ComboBox OrElse focusFld.CtlType = CESxlEnum_ctlType.RadioButton OrElse focusFld.CtlType = CESxlEnum_ctlType.CheckBox)
                        .invalidateToolBar()
                    End With
                End If
                Return False
            End If
            Return True
        Catch ex As Exception
            ErrorReporter.SetError(ex, -1)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Treats a field as filled when no row of the case holds null, an empty string or a
    ''' non-breaking space (ChrW(160)) in its column. Picture and link fields also need a case_pic
    ''' or case_link row with a non-empty path, fromNo or no. A query error counts as not filled.
    ''' </summary>
    Private Function CheckNotNullField(ByRef tab As XlTable, ByRef fld As XlField, ByRef prompts As String, ByRef fldNames As String) As Boolean
        Dim rs As IESRecordset = Nothing
        Dim filled As Boolean
        Dim sql As String, picTab As String
        Dim params As cESParams
        Try
            params = New cESParams()
            params.SetText(0, "kk", _caseKey, False, False, Nothing)
            sql = "select count(*) from " & tab.LocalName & " where kk=? and "
            sql += " (@fld is null or @fld='' or @fld='" & ChrW(160) & "') "
            ' The @fld placeholder appears three times and is replaced by the field's column name
            ' in every place.
            sql = Replace(sql, "@fld", fld.LocalName)
            rs = CaseDatabase.ExecQuery(sql, params, Nothing)
            filled = rs.fields(0, 0) = 0
            If filled Then
                If fld.BaseType = CESEnum_BaseType.Picture OrElse fld.BaseType = CESEnum_BaseType.Link Then
                    ' The first recordset is disposed before rs is reused for the picture or link
                    ' query.
                    Using rs
                    End Using
                    picTab = CStr(IIf(fld.BaseType = CESEnum_BaseType.Picture, "case_pic", "case_link"))
                    sql = "select count(*) from " & picTab & " where kk=? and rtfId=" & fld.fldId
                    sql += " and (path<>'' or fromNo<>'' or no<>'') "
                    rs = CaseDatabase.ExecQuery(sql, params, Nothing)
                    filled = rs.fields(0, 0) > 0
                End If
            End If
        Catch ex As Exception
            filled = False
        Finally
            Using rs
            End Using
        End Try
        If Not filled Then
            ' A field with its own prompt adds that prompt on a new line; otherwise its name and
            ' range address are added to the comma-separated fldNames list.
            If Len(fld.notNullPrompt) > 0 Then
                If Len(prompts) > 0 Then
                    prompts = prompts & vbCrLf
                End If
                prompts = prompts & fld.notNullPrompt
            Else
                If Len(fldNames) > 0 Then
                    fldNames = fldNames & ","
                End If
                fldNames = fldNames & fld.FldName & "(" & RangeParser.ToAddress(fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2) & ")"
            End If
        End If
        Return filled
    End Function

End Class
