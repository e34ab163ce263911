' Manages drop-down data-collection lists, worksheet form controls and row or column deletion
' inside the mapped tables of the current case, with every database query keyed by _caseKey.
' Drop-downs run in two passes: ProcessWaitingDropDowns first builds each waiting list source with
' BuildDropDownList, which stores it in case_dd.nameOnSheet, then reads that column back to bind
' fields through BindDropDownField. CreateFormControls draws controls from case_formcontrol and
' records each field's split character in _formControlValues, which ApplyFormControlValues reads
' later. DeleteRange validates a deletion with CheckRangeConflicts and GetSpanBounds, deletes
' through CalcEngine, then shifts tables, refreshes borders and form controls and may queue a
' deferred refresh through InvokeOnUi.
Imports CLDBCommon

Partial Class AttachmentManager
    Inherits BookBase
    ''' <summary>
    ''' 将单元格标记为可填充
    ''' </summary>
    Private Sub SaveFieldPosition(ByRef tb As XlTable, ByRef fd As XlField, Optional rStep As Integer = 0, Optional cStep As Integer = 0)
        ' Starts from the field's top-left cell and shifts it by the step along the table's merge
        ' direction; Default tables keep the cell as is. Example: HorizontalMerge with r1 = 5 and
        ' rStep = 3 gives r = 7.
        Dim r As Integer, c As Integer
        r = fd.Rng.r1 : c = fd.Rng.c1
        If tb.Style = CESEnum_TabStyle.TableStyle_Default Then
        ElseIf tb.Style = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
            r = r + rStep - 1
        ElseIf tb.Style = CESEnum_TabStyle.TableStyle_VerticalMerge Then
            ' VerticalMerge moves the column by rStep; cStep is read only in the last branch,
            ' where both coordinates move.
            c = c + rStep - 1
        Else
            r = r + rStep - 1 : c = c + cStep - 1
        End If
        Dim rst As IESRecordset
        Dim p As cESParams = New cESParams
        p.SetText(0, "kk", _caseKey)
        ' Looks for this field's case_format row whose r is still 0; when there is none, nothing
        ' is updated.
        Dim s As String = "select  _ROWID_ as rowId from case_format where kk = ? and rtfId = " & fd.fldId & " and r = 0"
        rst = CaseDatabase.ExecQuery(s, p)
        Using rst
            If Not rst.eof Then
                ' Updates that row by its rowId. r and c are spliced into the SQL text by Replace,
                ' while the kk placeholder is still bound from p.
                s = "update case_format set r=@r,c=@c where kk=? and rtfId=" & fd.fldId & " and rowId = " & rst.get_fields(0)
                s = Replace(s, "@r", r)
                s = Replace(s, "@c", c)
                CaseDatabase.ExecSql(s, p)
            End If
        End Using
    End Sub

#Region "数据收集控件"
    ''' <summary>
    ''' 为字段建立数据收集控件
    ''' </summary>
    Private Sub ProcessWaitingDropDowns(Optional bwrite As Boolean = True, Optional ByVal bMoveJson As Boolean = False)
        Dim rst As IESRecordset, p As cESParams
        p = New cESParams
        p.SetText(0, "kk", _caseKey)

        Dim s As String
        ' First pass: every drop-down still flagged waiting gets its list source built. An empty
        ' result ends the call and leaves the waiting flags untouched.
        s = "select cboName,baseType,SpecialBaseType from case_dd where kk=? and waiting=1"
        rst = CaseDatabase.ExecQuery(s, p)
        Using rst
            If rst.eof Then
                Return
            End If
            Do While Not rst.eof
                ' BuildDropDownList writes case_dd.nameOnSheet, which the join below reads, so
                ' this pass must finish before binding starts.
                BuildDropDownList(rst.get_fields(0), rst.get_fields(1))
                rst.MoveNext()
            Loop
        End Using
        ' Second pass joins the field bindings in case_dd_rf to their waiting drop-downs to get
        ' the list source, edit flag and lock state.
        s = "select ddf.*,dd.nameOnSheet,dd.canEdit,ddf.Locked"

        s = s & " from case_dd_rf ddf, case_dd dd "
        s = s & " where ddf.kk=? and ddf.kk=dd.kk and ddf.cboName=dd.cboName and dd.waiting=1 "

        Dim rstT As IESRecordset
        rstT = CaseDatabase.ExecQuery(s, p)
        Using rstT
            If rstT.eof Then
                ' With no bindings, the waiting flags are still cleared, so these lists are not
                ' rebuilt on the next call.
                CaseDatabase.ExecSql("update case_dd set waiting=0 where kk=? and waiting=1", p)
                Return
            End If
            Do While Not rstT.eof
                ' Only unlocked bindings with a non-empty list source are bound, so a drop-down
                ' whose build left nameOnSheet empty is skipped. Both tests are always evaluated
                ' because And does not short-circuit.
                If rstT.get_fields("nameOnSheet", "").ToString.Length > 0 And CInt(rstT.get_fields("Locked", 0)) = 0 Then
                    ' Arguments map by position: canEdit fills bWrite, the caller's bwrite fills
                    ' bCallInsertOrUpdate, and bMoveJson fills bCallFromMoveJson. rn and cn
                    ' default to 0, which means the whole field span.
                    BindDropDownField(rstT.get_fields("rttId"), rstT.get_fields("rtfId"), rstT.get_fields("rn", 0), rstT.get_fields("cn", 0), rstT.get_fields("nameOnSheet"), rstT.get_fields("canEdit") <> 0, bwrite, bMoveJson)
                End If
                rstT.MoveNext()
            Loop
        End Using
        ' The flags are cleared only after all bindings have run. An exception raised earlier
        ' leaves them set, so the same drop-downs are processed again on a later call.
        s = "update case_dd set waiting=0 where kk=? and waiting=1"
        CaseDatabase.ExecSql(s, p)
    End Sub

    ''' <summary>
    ''' 为名小栏目的值建立数据收集的数据关系表。
    ''' </summary>
    Private Sub BuildDropDownList(ByVal cboName As String, ByVal bt As CESEnum_BaseType)
        ' Builds either an inline comma list or, when that form is ruled out, a list created by
        ' CalcEngine.dd_create. The result is stored in case_dd.nameOnSheet and colOnSheet for
        ' this cboName.
        Dim p As cESParams, pv As cESParams
        Dim rst As IESRecordset
        Dim s As String, bl As String, bl2Date As Boolean
        Dim rstLines As Array, i As Integer, n As Integer
        Dim bOk As Boolean = True
        Dim bn2str As Integer = 0
        p = New cESParams
        p.SetText(0, "kk", _caseKey)
        p.SetText(1, "cboName", cboName)
        rst = CaseDatabase.SelectTable("case_dd_v", "v", p)
        Using rst
            ' The inline list always begins with a non-breaking space entry, and each value is
            ' appended as ",value". Example: values A and B give NBSP followed by ",A,B".
            bl = ChrW(160)
            ' Reading stops at the first value that rules out the inline form. Empty values are
            ' skipped.
            Do While Not rst.eof And bOk
                s = rst.get_fields(0, "")
                If Len(s) > 0 Then
                    ' A comma inside a value, or a list longer than 255 as measured by
                    ' TextUtil.fnStrUtf8Len, forces the dd_create path.
                    If InStr(s, ",") > 0 Then
                        bOk = False
                    Else
                        bl = bl & "," & s
                        If TextUtil.fnStrUtf8Len(bl) > 255 Then
                            bOk = False
                        End If
                    End If
                    If bOk Then
                        If Not bl2Date Then
                            ' For Date and Decimal lists, a value that parses as a date, or a
                            ' positive number with a leading zero such as "007", marks the whole
                            ' inline list for an apostrophe prefix.
                            If bt = CESEnum_BaseType.Base_Date OrElse bt = CESEnum_BaseType.Base_Decimal Then
                                If IsDate(s) Then
                                    bl2Date = True
                                ElseIf IsNumeric(s) Then
                                    If CDbl(s) > 0 And Left(s, 1) = "0" Then
                                        bl2Date = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                rst.MoveNext()
            Loop
            If bOk Then
                If bl2Date Then
                    bl = "'" & bl
                End If
            Else
                ' Fallback: a one-column array whose first row holds an apostrophe and whose later
                ' rows hold the non-empty values in recordset order. Rows left for skipped empty
                ' values stay unset at the end.
                rstLines = Nothing
                rstLines = ArrayInstance.CreateArray(1, rst.rowCount + 1, 1, 1)
                rstLines(1, 1) = "'"
                ' MoveFirst rewinds because the first loop may have stopped partway through or at
                ' the end.
                rst.MoveFirst() : n = 1
                For i = 1 To rst.rowCount
                    s = rst.get_fields(0, "")
                    If Len(s) > 0 Then
                        n = n + 1
                        ' Here each numeric or date value of a Date or Decimal list gets its own
                        ' apostrophe, instead of one prefix for the whole list.
                        If bt = CESEnum_BaseType.Base_Date OrElse bt = CESEnum_BaseType.Base_Decimal Then
                            If IsNumeric(s) Or IsDate(s) Then
                                s = "'" & s
                            End If
                        End If
                        rstLines(n, 1) = s
                    End If
                    rst.MoveNext()
                Next
                bl = "" : Dim s2 As String = String.Empty
                ' On success, dd_create returns the source text in bl and fills bn2str, which is
                ' stored as colOnSheet, and the "=" prefix makes bl a reference. On failure, a
                ' non-empty s2 is raised as an error; with no message, bl stays empty and is
                ' stored that way.
                If CalcEngine.dd_create(_pendingCount, _colSeed, _fieldIndexByName, cboName, rstLines, bl, bn2str, s2) Then
                    bl = "=" & bl
                Else
                    If s2.Length > 0 Then
                        Err.Raise(-1, , s2)
                    End If
                End If
            End If
        End Using
        ' pv holds the new values and p, the same kk and cboName filter used for the read, keys
        ' the update.
        pv = New cESParams
        pv.SetText(0, "nameOnSheet", bl)
        pv.SetInt(1, "colOnSheet", bn2str)
        CaseDatabase.UpdateTable("case_dd", pv, p)
    End Sub

    ''' <summary>
    ''' 建立某个字段的数据收集触发数据器
    ''' </summary>
    Private Sub BindDropDownField(ruleId As Integer, fldId As Integer, r As Integer, c As Integer, nameOnSht As String, bWrite As Boolean, Optional ByVal bCallInsertOrUpdate As Boolean = True, Optional bCallFromMoveJson As Boolean = False)
        ' bTrigAdd is filled by CalcEngine.dd_bind; when it is set and the field has a trigger
        ' rule, that rule is appended at the end.
        Dim bTrigAdd As Boolean
        Dim rowOff As Integer, colOff As Integer, rowNum As Integer, colNum As Integer, oFld As XlField
        Dim xlTb As XlTable
        ' Prefers the table named by the rule id and takes the field from it by name. Otherwise
        ' the field is found by id anywhere and its parent table is used; an unknown field ends
        ' the call silently.
        xlTb = _tables.Item("T" & ruleId)
        If xlTb Is Nothing Then
            oFld = _tables.GetFld(fldId)
            If oFld Is Nothing Then
                Exit Sub
            End If
            xlTb = oFld.Parent
        Else
            oFld = xlTb("F" & fldId)
        End If
        ' Only content fields show a fill date, and only when binding in write mode.
        If oFld.StdType = CESEnum_StdType.StdType_Content Then
            oFld.ShowFillDate = bWrite
        End If
        oFld.HasDD = True
        Dim xR As CellRange
        xR = oFld.Rng
        ' r and c pick one row or column inside the field span, counted from 1, and 0 keeps the
        ' whole span. VerticalMerge swaps their roles, so c picks the row and r the column.
        ' Example: r1 = 10, r2 = 20 and r = 3 give rows 12 to 12; r = 0 gives rows 10 to 20.
        If xlTb.Style = CESEnum_TabStyle.TableStyle_VerticalMerge Then
            rowOff = IIf(c > 0, xR.r1 + c - 1, xR.r1) : rowNum = IIf(c > 0, xR.r1 + c - 1, xR.r2)
            colOff = IIf(r > 0, xR.c1 + r - 1, xR.c1) : colNum = IIf(r > 0, xR.c1 + r - 1, xR.c2)
        Else
            rowOff = IIf(r > 0, xR.r1 + r - 1, xR.r1) : rowNum = IIf(r > 0, xR.r1 + r - 1, xR.r2)
            colOff = IIf(c > 0, xR.c1 + c - 1, xR.c1) : colNum = IIf(c > 0, xR.c1 + c - 1, xR.c2)
        End If
        xR = Nothing
        ' The single-cell argument is true for Default tables or when a row or column was picked.
        ' The link argument is true when the field has any link type.
        CalcEngine.dd_bind(oFld.sheetId, rowOff, rowNum, colOff, colNum, nameOnSht,
                    bWrite, xlTb.Style = CESEnum_TabStyle.TableStyle_Default Or r > 0 Or c > 0,
                    bCallInsertOrUpdate, bTrigAdd, oFld.LinkType <> Enum_LinkType.LinkType_无链接, TempProps.CheckValid, bCallFromMoveJson)
        If bTrigAdd And Len(oFld.triggerRule) > 0 Then
            AppendRulesById(oFld.fldId, oFld.triggerRule)
        End If
    End Sub

    Private Sub CreateFormControls()
        ' Each of the three form-control methods in this file returns at once when the login
        ' feature level is below 7.
        If AppState.ConnState.loginInfo.feature < 7 Then Exit Sub

        Dim isP As Boolean
        ' isP is true only when neither ViewOnly nor PreviewMode is set, and it is passed to every
        ' MakeFormControl call.
        isP = Not (ViewOnly OrElse PreviewMode)

        Dim rst As IESRecordset, fld As XlField, ct As CESEnum_StdFormControlType, rtfId As Integer
        rst = QueryFormControls()
        Using rst
            ' With no rows, the event method below is not registered either.
            If rst.eof = True Then Exit Sub
            Dim tabStyle As CESEnum_TabStyle
            Do While Not rst.eof
                rtfId = rst.get_fields("rtfId")
                ct = rst.get_fieldsInt("ct", 0)
                Dim maxOfRow As Integer = rst.get_fieldsInt("maxOfRow", 0)
                Dim sSplitChar As String = rst.get_fieldsText("splitChar", Nothing)
                Dim sData As String = rst.get_fields("data")

                fld = _tables.GetFld(rtfId)
                ' Each rtfId is expected to resolve to a field. The control covers the whole field
                ' range and uses the parent table's style.
                tabStyle = (CType(fld.Parent, XlTable)).Style

                CalcEngine.MakeFormControl(fld.Rng.sheetIdx, fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2, ct, tabStyle, sData, maxOfRow, sSplitChar, isP)
                ' Keeps the first split character seen for each field; ApplyFormControlValues
                ' later writes these entries into the cells.
                If Not _formControlValues.ContainsKey(rtfId) Then
                    _formControlValues.Add(rtfId, sSplitChar)
                End If
                rst.MoveNext()
            Loop
        End Using
        ' Registers FormControlEvent once, after all controls exist.
        CalcEngine.MakeFormControlEventMethod("FormControlEvent", "")
    End Sub

    ''' <summary>
    ''' Rebuilds the controls affected by a row or column change, where chgd is the first changed
    ''' index and chgdNum is the count.
    ''' </summary>
    Private Sub RefreshFormControls(tw As CESEnum_TabStyle, sheetId As Integer, chgd As Integer, chgdNum As Integer)
        If AppState.ConnState.loginInfo.feature < 7 Then Exit Sub
        Dim isP As Boolean
        isP = Not (ViewOnly OrElse PreviewMode)

        Dim rst As IESRecordset, fld As XlField, ct As CESEnum_StdFormControlType, rtfId As Integer
        rst = QueryFormControls()
        Using rst
            If rst.eof = True Then Exit Sub
            Dim tabStyle As CESEnum_TabStyle
            Do While Not rst.eof
                rtfId = rst.get_fields("rtfId")
                ct = rst.get_fieldsInt("ct", 0)
                Dim maxOfRow As Integer = rst.get_fieldsInt("maxOfRow", 0)
                Dim sSplitChar As String = rst.get_fieldsText("splitChar", Nothing)
                Dim sData As String = rst.get_fields("data")

                fld = _tables.GetFld(rtfId)
                tabStyle = (CType(fld.Parent, XlTable)).Style

                ' Only fields in tables with the same merge style on the same sheet are
                ' considered.
                If tabStyle <> tw OrElse fld.sheetId <> sheetId Then
                    rst.MoveNext()
                    Continue Do
                End If

                Dim t1 As Integer, t2 As Integer
                Dim c1 As Integer, c2 As Integer
                Dim bIn As Boolean
                If tw = CESEnum_TabStyle.TableStyle_VerticalMerge Then
                    ' For VerticalMerge, both the first and last changed columns, chgd and
                    ' chgd+chgdNum-1, must lie inside the field's column span; HorizontalMerge
                    ' tests rows the same way. Example: chgd = 5 and chgdNum = 2 test 5 and 6, so
                    ' a field on 3 to 8 is rebuilt and one on 6 to 8 is not.
                    c1 = chgd : c2 = chgd + chgdNum - 1
                    bIn = (fld.Rng.c1 <= c1 And fld.Rng.c2 >= c1) And (fld.Rng.c1 <= c2 And fld.Rng.c2 >= c2)
                    If Not bIn Then
                        rst.MoveNext() : Continue Do
                    End If
                    t1 = fld.Rng.r1 : t2 = fld.Rng.r2
                ElseIf tw = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                    t1 = chgd : t2 = chgd + chgdNum - 1
                    bIn = (fld.Rng.r1 <= t1 And fld.Rng.r2 >= t1) And (fld.Rng.r1 <= t2 And fld.Rng.r2 >= t2)
                    If Not bIn Then
                        rst.MoveNext() : Continue Do
                    End If
                    c1 = fld.Rng.c1 : c2 = fld.Rng.c2
                End If

                ' The control is rebuilt over the whole field range. Other table styles reach this
                ' line with no range test.
                CalcEngine.MakeFormControl(sheetId, fld.Rng.r1, fld.Rng.c1, fld.Rng.r2, fld.Rng.c2, ct, tabStyle, sData, maxOfRow, sSplitChar, isP)
                rst.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Returns the open recordset of every form control of the current case; callers dispose of it
    ''' with Using.
    ''' </summary>
    Private Function QueryFormControls() As IESRecordset
        Dim p = New cESParams
        p.SetText(0, "kk", _caseKey)
        Dim rst As IESRecordset
        Dim s = "select stdId,ct,maxOfRow,splitChar,rtfId,data from case_formcontrol where kk=?"
        rst = CaseDatabase.ExecQuery(s, p)
        Dim rRst = rst
        Return rRst
    End Function

    ''' <summary>
    ''' Writes each control field's recorded value into its cells: one cell for Default tables,
    ''' every row of the span for HorizontalMerge and every column for VerticalMerge. Other styles
    ''' get nothing.
    ''' </summary>
    Friend Sub ApplyFormControlValues()
        If AppState.ConnState.loginInfo.feature < 7 Then Exit Sub
        Dim tabCnt As Integer, i As Integer, j As Integer, oFld As XlField, s As String
        tabCnt = _tables.Count
        For i = 1 To tabCnt
            Dim tb As XlTable = _tables.Item(i)
            For j = 1 To tb.FieldNum
                oFld = tb(j)
                If oFld.StdType = CESEnum_StdType.StdType_Control Then
                    ' Expects CreateFormControls to have recorded an entry for every control
                    ' field.
                    s = _formControlValues.Item(oFld.fldId)
                    If tb.Style = CESEnum_TabStyle.TableStyle_Default Then
                        CalcEngine.SetFormControlValue(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, s)
                    ElseIf tb.Style = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                        Dim k As Integer
                        For k = oFld.Rng.r1 To oFld.Rng.r2
                            CalcEngine.SetFormControlValue(oFld.sheetId, k, oFld.Rng.c1, s)
                        Next
                    ElseIf tb.Style = CESEnum_TabStyle.TableStyle_VerticalMerge Then
                        Dim k As Integer
                        For k = oFld.Rng.c1 To oFld.Rng.c2
                            CalcEngine.SetFormControlValue(oFld.sheetId, oFld.Rng.r1, k, s)
                        Next
                    End If
                End If
            Next
            tb = Nothing
        Next
    End Sub

#End Region

    ''' <summary>
    ''' 亦用于表格、行列删除操作时造成的最顶单元格变动影响。
    ''' </summary>
    ''' <param name="tw">操作方向：横向/纵向</param>
    ''' <param name="sheetId">触发操作的工作表ID</param>
    ''' <param name="chgd">触发操作的具体行列序号</param>
    Private Sub CheckRangeConflicts(tw As CESEnum_TabStyle, sheetId As Integer, chgd As Integer, opCnt As Integer)
        Dim i As Integer, tb As XlTable, m As String
        m = ""
        Dim chgd2 As Integer, chgd2Num As Integer
        ' chgd2 is the first deleted index and chgd2Num is the last. Example: chgd = 5 and opCnt =
        ' 3 give 5 and 7.
        chgd2 = chgd : chgd2Num = chgd + opCnt - 1

        Dim tabCnt As Integer
        tabCnt = _tables.Count
        For i = 1 To tabCnt
            tb = _tables.Item(i)
            If tb.SheetId = sheetId Then
                ' Only tables that run across the deletion are checked: deleting rows
                ' (HorizontalMerge) tests VerticalMerge tables on the same sheet, and deleting
                ' columns tests HorizontalMerge tables.
                If tb.Style = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, CESEnum_TabStyle.TableStyle_VerticalMerge, CESEnum_TabStyle.TableStyle_HorizontalMerge) Then
                    If tb.FieldNum > 0 Then
                        Dim k As Integer, d As CellRange
                        For k = 1 To tb.FieldNum
                            d = tb(k).Rng
                            If tw = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                                ' A field whose span contains the first or the last deleted index
                                ' raises 28620. A field that lies between them or outside both is
                                ' skipped. Example: when deleting rows 5 to 7, a field on rows 4
                                ' to 5 raises and one on row 6 alone does not.
                                If d.r1 <= chgd2 AndAlso d.r2 >= chgd2 Then
                                ElseIf d.r1 > chgd2Num OrElse d.r2 < chgd2Num Then
                                    Continue For
                                End If
                                ErrorControl.RaiseError(28620, "", tb.TabName)
                            Else
                                ' Same test on columns, raising 28621 with the table name.
                                If d.c1 <= chgd2 AndAlso d.c2 >= chgd2 Then
                                ElseIf d.c1 > chgd2Num OrElse d.c2 < chgd2Num Then
                                    Continue For
                                End If
                                ErrorControl.RaiseError(28621, "", tb.TabName)
                            End If
                        Next

                        If m <> "" Then
                            Err.Raise(-1, , m)
                        End If
                    End If
                End If
            End If
            tb = Nothing
        Next
    End Sub

    Private Sub GetSpanBounds(tw As CESEnum_TabStyle, sheetId As Integer, chgd As Integer, ByRef firstR As Integer, ByRef lastR As Integer)
        ' Narrows firstR and lastR to the span of the innermost table that contains chgd: each
        ' matching table raises firstR to its start and lowers lastR to its end. Callers pass both
        ' as 0. Example: tables on rows 3 to 20 and 5 to 10 that both contain 7 give 5 and 10.
        Dim i As Integer, bIn As Boolean, tb As XlTable, r1 As Integer = 0, r2 As Integer = 0
        Dim tabCnt As Integer
        tabCnt = _tables.Count
        For i = 1 To tabCnt
            bIn = False
            tb = _tables.Item(i)
            ' Candidates are tables on the sheet that have the operation's style or CrossMerge
            ' style.
            If tb.SheetId = sheetId And (tb.Style = tw Or tb.Style = CESEnum_TabStyle.TableStyle_CrossMerge) Then
                If tw = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                    If tb.Rng.r1 <= chgd And tb.Rng.r2 >= chgd Then
                        bIn = True
                    End If
                Else
                    If tb.Rng.c1 <= chgd And tb.Rng.c2 >= chgd Then
                        bIn = True
                    End If
                End If
            End If
            If bIn = True Then
                ' The span taken is columns for VerticalMerge, rows for HorizontalMerge, and, for
                ' CrossMerge, whichever axis tw names.
                If tb.Style = CESEnum_TabStyle.TableStyle_VerticalMerge Then
                    r1 = tb.Rng.c1 : r2 = tb.Rng.c2
                ElseIf tb.Style = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                    r1 = tb.Rng.r1 : r2 = tb.Rng.r2
                ElseIf tw = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                    r1 = tb.Rng.r1 : r2 = tb.Rng.r2
                Else
                    r1 = tb.Rng.c1 : r2 = tb.Rng.c2
                End If
            End If
            ' These lines run for every table. r1 and r2 keep the last matched span, so a table
            ' that does not match reapplies it without change. If no table contains chgd, both
            ' outputs stay 0 and the caller's range test fails for any positive index.
            If firstR = 0 Or firstR < r1 Then firstR = r1
            If lastR = 0 Or lastR > r2 Then lastR = r2
            tb = Nothing
        Next i
    End Sub

    ''' <summary>
    ''' Deletes rows (HorizontalMerge) or columns of table Tb and returns True when CalcEngine
    ''' reports a change. With RCIndex 0 it deletes the current selection inside the table;
    ''' otherwise it deletes RCCount items from RCIndex, finding the table with nByRngOfTabId when
    ''' Tb is not given.
    ''' </summary>
    Friend Function DeleteRange(Optional tw As CESEnum_TabStyle = CESEnum_TabStyle.TableStyle_HorizontalMerge,
                         Optional RCIndex As Integer = 0, Optional RCCount As Integer = 0, Optional Tb As XlTable = Nothing,
                             Optional nByRngOfTabId As Integer = 0,
                             Optional bDeferRefresh As Boolean = False, Optional bFromDeleteExpUnStart As Boolean = False) As Boolean
        Dim bAnyDRC As Boolean, bAnyDRCN As Boolean
        Dim i1 As Integer, chgedRC As Integer, i2 As Integer, i3 As Integer, cColAt As Integer, nTrig As Integer
        ErrorReporter.Reset()
        Dim bEvtOff As Boolean, bProtOff As Boolean, bScrOff As Boolean, bDRC As Boolean, bDRCN As Boolean, bCh As Boolean, bMerge As Boolean
        Dim i As Integer, B2 As Integer, c As Integer, r As Integer, t1 As Integer, t2 As Integer, nTemp As Integer, b1 As Integer, cnt As Integer
        Dim colSplit As Collection = New Collection
        bMerge = False
        ' Any error jumps to L1, which reports it and resumes at L0, so the event, screen and
        ' protection states changed below are restored on both paths.
        On Error GoTo L1
        bEvtOff = DisableEvents()
        bScrOff = DisableScreenRefresh()
        bProtOff = UnprotectWorkbook(False)
        nTemp = 0
        If RCIndex = 0 Then
            'EXcel直接进行的删除
            If Tb Is Nothing Then Tb = _activeTable
            If Tb Is Nothing Then ErrorControl.RaiseError(28613, "")
            ' For cross tables, nTemp passes the table's first row (VerticalMerge) or first column
            ' (HorizontalMerge) to DeleteRC; otherwise it stays 0.
            If Tb.IsCross Then
                If Tb.Style = CESEnum_TabStyle.TableStyle_VerticalMerge Then
                    nTemp = Tb.Rng.r1
                ElseIf Tb.Style = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                    nTemp = Tb.Rng.c1
                End If
            End If
            ' DeleteRCSelection fills colSplit with "start:count" pieces, which both loops below
            ' split apart.
            bCh = CalcEngine.DeleteRCSelection(tw, Tb.Rng.r1, Tb.Rng.r2, Tb.Rng.c1, Tb.Rng.c2, colSplit)

            CalcEngine.SuspendAutoFilter(Tb.SheetId)
            cnt = colSplit.Count
            ' Every piece is validated before any is deleted, so a conflict raises with nothing
            ' removed yet.
            For i = cnt To 1 Step -1
                r = Split(colSplit.Item(i), ":")(0)
                c = Split(colSplit.Item(i), ":")(1)
                '检查是否存在最顶单元格受损问题，
                '如表单左上角有“序号”列被删除，而右边有“工程量”列，按照excel的机制，“工程量”列被删的列数加一，序号列会被删掉。
                CheckRangeConflicts(tw, Tb.SheetId, r, c)
                t1 = 0 : t2 = 0
                ' The piece start must lie inside the innermost table span found by GetSpanBounds;
                ' otherwise 28622 is raised.
                GetSpanBounds(tw, Tb.SheetId, r, t1, t2)
                If Not (r >= t1 And r <= t2) Then
                    ErrorControl.RaiseError(28622, "")
                End If
            Next
            ' b1 and B2 are the table's first and last index along the deletion axis.
            b1 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.r1, Tb.Rng.c1)
            B2 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.r2, Tb.Rng.c2)
            ' Merged field cells are split before deleting, and they are merged back in the
            ' cleanup at L0 only if this call reports it did so.
            bMerge = UnmergeTableFields(Tb)

            ' Walking from the last piece back keeps the starts of earlier pieces valid, as long
            ' as colSplit lists them in ascending order.
            For i = cnt To 1 Step -1
                r = Split(colSplit.Item(i), ":")(0)
                c = Split(colSplit.Item(i), ":")(1)
                '按顺序从大往小删除的
                bDRC = False : bDRCN = False
                i1 = r
                ' i1 is the piece start clamped to the table's first index, and i3 is the piece's
                ' last index clamped to B2; ShiftPictureLinks uses i2 to i3.
                i1 = ArrayHelper.MaxOf(i1, b1)
                i2 = r
                i3 = ArrayHelper.MinOf(r + c - 1, B2)
                bCh = CalcEngine.DeleteRC(tw, Tb.SheetId, i1, c, b1, B2, nTemp, bDRC, bDRCN, cColAt, nTrig)
                ShiftPictureLinks(tw, Tb.SheetId, i2, i3, c, B2)
                If bDRC And i1 = b1 Then i1 = i1 + 1 'b1是开始的行号，如果从第一行删除，则发生向后移动一行的改变。
                If bDRCN And i1 = B2 Then i1 = i1 - 1
                If Not bAnyDRC Then bAnyDRC = bDRC
                If Not bAnyDRCN Then bAnyDRCN = bDRCN
                ' After each piece, B2 shrinks by its count and chgedRC totals the deleted count.
                ' i1, left at the last processed piece, becomes the start passed to
                ' ShiftTablesOnSheet.
                If c > 0 Then
                    chgedRC = chgedRC + c
                    B2 = B2 - c
                End If
                If i1 > B2 Then i1 = B2
            Next
        Else
            ' Explicit mode runs the same checks and one DeleteRC for RCCount items from RCIndex,
            ' clamped to the table start. Example: a table on rows 10 to 30 with RCIndex = 5 and
            ' RCCount = 3 gives i1 = 10 and i3 = 12.
            chgedRC = RCCount
            If Tb Is Nothing And nByRngOfTabId > 0 Then
                Tb = FindTableAt(nByRngOfTabId, tw, RCIndex)
            End If
            If Tb Is Nothing Then ErrorControl.RaiseError(28614, "")

            CalcEngine.SuspendAutoFilter(Tb.SheetId)
            If Tb.IsCross Then
                If Tb.Style = CESEnum_TabStyle.TableStyle_VerticalMerge Then
                    nTemp = Tb.Rng.r1
                ElseIf Tb.Style = CESEnum_TabStyle.TableStyle_HorizontalMerge Then
                    nTemp = Tb.Rng.c1
                End If
            End If
            b1 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.r1, Tb.Rng.c1)
            B2 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.r2, Tb.Rng.c2)
            i1 = ArrayHelper.MaxOf(RCIndex, b1)
            CheckRangeConflicts(tw, Tb.SheetId, i1, chgedRC)
            t1 = 0 : t2 = 0
            GetSpanBounds(tw, Tb.SheetId, i1, t1, t2)
            If Not (i1 >= t1 And i1 <= t2) Then
                ErrorControl.RaiseError(28622, "")
            End If
            bMerge = UnmergeTableFields(Tb)
            i2 = i1
            i3 = ArrayHelper.MinOf(i1 + chgedRC - 1, B2)
            bCh = CalcEngine.DeleteRC(tw, Tb.SheetId, i1, chgedRC, b1, B2, nTemp, bAnyDRC, bAnyDRCN, cColAt, nTrig)
            ShiftPictureLinks(tw, Tb.SheetId, i2, i3, chgedRC, B2)
            If bAnyDRC And i1 = b1 Then i1 = i1 + 1
            If bAnyDRCN And i1 = B2 Then i1 = i1 - 1
        End If

        If chgedRC > 0 Then
            ' Moves the tables on the sheet back by the total deleted count, starting at i1.
            ShiftTablesOnSheet(tw, Tb.SheetId, i1, chgedRC * -1, False)
            ' In barcode mode, unless bFromDeleteExpUnStart is set, a DeleteRC update holding the
            ' anchor cell and the count is queued in _pendingUpdates. The anchor moves one index
            ' further when bAnyDRCN was set.
            If _barcodeMode AndAlso Not bFromDeleteExpUnStart Then
                Dim chgOp As CellUpdate
                Dim fld As CellRange = New CellRange
                fld.sheetIdx = Tb.SheetId
                fld.r1 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, IIf(bAnyDRCN, i1 + 1, i1), Tb.Rng.r1)
                fld.c1 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.c1, IIf(bAnyDRCN, i1 + 1, i1))
                chgOp = New CellUpdate
                chgOp.Operation = UpdateOperation.DeleteRC
                chgOp.Range = fld
                chgOp.TableStyle = tw
                chgOp.NofInsOrDel = chgedRC : Me._pendingUpdates.Add(chgOp)
            End If
        End If

        ' When DeleteRC touched the first or last index, borders are flagged over the table's
        ' whole current span. Form controls are then rebuilt at the first index (bAnyDRC) or the
        ' last, over one index, or two when both flags are set.
        If bAnyDRC Or bAnyDRCN Then
            b1 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.r1, Tb.Rng.c1)
            B2 = IIf(tw = CESEnum_TabStyle.TableStyle_HorizontalMerge, Tb.Rng.r2, Tb.Rng.c2)
            SetNeedBorder(tw, Tb.SheetId, b1, B2 - b1 + 1)
            RefreshFormControls(tw, Tb.SheetId, IIf(bAnyDRC, b1, B2), IIf(bAnyDRC, 1, 0) + IIf(bAnyDRCN, 1, 0))
        End If
        ' The return value follows bCh, which in selection mode is the result of the last DeleteRC
        ' call, or of DeleteRCSelection when there were no pieces.
        If bCh Then
            If bDeferRefresh Then
                ' Passes the first and last deleted indexes, i2 and i3, to the deferred refresh.
                InvokeOnUi(Tb, tw, i2, i3)
            End If
            DeleteRange = True
        End If
L0:
        ' Resume Next lets each restore step run even if an earlier one fails.
        On Error Resume Next
        If bMerge Then RestoreMergedFields(Tb)
        If bScrOff Then EnableScreenRefresh()
        If bEvtOff Then EnableEvents()
        If bProtOff Then ProtectWorkbook(0)
        colSplit = Nothing
        If TempProps.RestoreAutoFilter Then CalcEngine.ReapplyAutoFilter(Tb.SheetId)
        Exit Function
L1:
        ' Reports the error against the Excel window and resumes at L0 so cleanup still runs;
        ' DeleteRange then returns False unless it was already set.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "Delete rows", True, False)
        Resume L0
    End Function

    Private Sub InvokeOnUi(tb As XlTable, tw As CESEnum_TabStyle, chgedRC As Integer, chgedCol As Integer)
        ' Packs the table, direction and deleted index range into a DeferredRefresh and hands its
        ' RunWriteJob to AppState.XlMain.Invoke as a SendOrPostCallback. chgedRC goes into Row and
        ' chgedCol into Column, and DeleteRange fills them with the first and last deleted index.
        Dim refresh As DeferredRefresh = New DeferredRefresh
        refresh.Style = tw
        refresh.Table = tb
        refresh.Column = chgedCol
        refresh.Owner = Me
        refresh.Row = chgedRC
        Dim upd As Threading.SendOrPostCallback = New Threading.SendOrPostCallback(AddressOf refresh.RunWriteJob)
        AppState.XlMain.Invoke(upd, Nothing, True)
    End Sub
End Class
