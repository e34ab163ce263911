' Builds dropdown lists, binds field cells, checks row and column edits, and draws form controls
' for a case workbook, all keyed by m_sKk in the local database through m_oDbaLocal. DD_create_
' reads a dictionary's options and writes the compiled list string back to the dict table.
' DD_bindToFld_ and the form-control routines turn a field's range in m_oXlTabs into sheet cells
' and pass them to m_oOperator, which does the sheet work. CanDeleteRC and RcInfo scan every table
' on one sheet for a row or column operation. Option Compare Text makes InStr and string equality
' case-insensitive here.
Option Compare Text

Imports CLDBCommon

Partial Friend Class XlCaseBook
    Inherits XlBook

    ''' <summary>
    ''' Compiles the options of dictionary cboName into one list string and stores it in
    ''' dict.opt_val and list_num. Short lists stay inline; longer lists go to a dictionary sheet
    ''' through CreateDictSheetBook.
    ''' </summary>
    Private Sub DD_create_(ByVal cboName As String, ByVal baseType As CESEnum_BaseType)
        Dim params As cESParams
        Dim updParams As cESParams
        ' Stays True while the options still fit inline. It turns False when an option contains
        ' m_sMoreTxtOpt or the text grows past 255, and that ends the loop.
        Dim moreThanOneRecord As Boolean = True
        Dim iIndex As Integer
        Dim iCount As Integer = 0
        Dim hasDateValue As Boolean = False
        Dim rs As IESRecordset = Nothing
        Dim iRow As Integer
        Dim str As String
        Dim sCboStr As String
        Dim arrCboStr As Array
        Dim sEdtFmlStr As String

        params = New cESParams
        params.SetText(0, "@kk", m_sKk)
        params.SetText(1, "@dict_name", cboName)
        rs = m_oDbaLocal.SelectTable("dict", "opt_val", params)
        Using rs
            With rs
                ' Inline form: "1:" followed by each non-empty option, each one preceded by
                ' TBSys_CBO_SPLIT. For example, options A and B give "1:" & sep & "A" & sep & "B".
                sCboStr = "1:"
                Do While Not .eof And moreThanOneRecord
                    str = .fields(0)
                    If Len(str) > 0 Then
                        If InStr(str, TbSys_QxDict.m_sMoreTxtOpt) > 0 Then
                            moreThanOneRecord = False
                        Else
                            sCboStr = sCboStr & TBSys_CBO_SPLIT & str
                            If ModUIFunc.LenReal(sCboStr) > 255 Then
                                moreThanOneRecord = False
                            End If
                        End If
                        If moreThanOneRecord Then
                            If Not hasDateValue Then
                                ' This check runs only for integer base types, and only on an
                                ' option that was appended. A date string sets the flag, and so
                                ' does a positive number with a leading zero: "01" sets it, but
                                ' "0" does not, because CDbl("0") is not above 0.
                                If baseType = CESEnum_BaseType.Int16Fld Or baseType = CESEnum_BaseType.Int32Fld Then
                                    If IsDate(str) Then
                                        hasDateValue = True
                                    ElseIf IsNumeric(str) Then
                                        If CDbl(str) > 0 And Left(str, 1) = "0" Then
                                            hasDateValue = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    .MoveNext()
                Loop
                If moreThanOneRecord Then
                    If hasDateValue Then
                        ' When the flag is set, the inline list gets cBlank in front.
                        sCboStr = ESBasic.Constants.cBlank & sCboStr
                    End If
                Else
                    arrCboStr = Nothing
                    ' Rows run from 1 to rowCount+1 in one column. Row 1 holds CONST_BLANK, and
                    ' the non-empty options fill rows from 2 on, so empty options leave unused
                    ' rows at the end.
                    arrCboStr = ArrayInstance.ArrDeclareWithLow(1, .rowCount + 1, 1, 1)
                    arrCboStr(1, 1) = ModEnv.CONST_BLANK
                    ' The first loop may have stopped partway through, so the cursor is rewound
                    ' before every row is copied.
                    .MoveFirst()
                    iRow = 1
                    For iIndex = 1 To .rowCount
                        str = .fields(0)
                        If Len(str) > 0 Then
                            iRow = iRow + 1
                            If baseType = CESEnum_BaseType.Int16Fld Or baseType = CESEnum_BaseType.Int32Fld Then
                                ' For integer fields, numeric or date-like options get
                                ' DeClareStrFirstChr1 in front before they go to the sheet.
                                If IsNumeric(str) Or IsDate(str) Then str = DeClareStrFirstChr1 & str
                            End If
                            arrCboStr(iRow, 1) = str
                        End If
                        .MoveNext()
                    Next
                    sCboStr = ""
                    sEdtFmlStr = String.Empty
                    ' A True result marks the returned list text with a leading "*". A False
                    ' result with error text in sEdtFmlStr is raised as an error, so the dict row
                    ' is not updated.
                    If m_oOperator.CreateDictSheetBook(m_iDDSheetIndex, m_iDDSheetMaxCol, m_hNames,
                                cboName, arrCboStr, sCboStr, iCount, sEdtFmlStr) Then
                        sCboStr = "*" & sCboStr
                    ElseIf sEdtFmlStr.Length > 0 Then
                        Err.Raise(-1, , sEdtFmlStr)
                    End If
                End If
            End With
        End Using
        ' The select params are reused as the WHERE values. For inline lists, iCount stays 0.
        updParams = New cESParams
        updParams.SetText(0, "@opt_val", sCboStr)
        updParams.SetInt(1, "@iCount", iCount)
        m_oDbaLocal.UpdateTable("Update dict set opt_val=@opt_val,list_num=@iCount" &
                " where kk=@kk and dict_name=@dict_name", updParams, params)
    End Sub

    ''' <summary>
    ''' Binds the cells of field rtfId to nameOnSheet through m_oOperator, and queues the field's
    ''' trigger rule when the bind reports one. If rn or cn is 0, the field's whole span along that
    ''' axis is used.
    ''' </summary>
    Private Sub DD_bindToFld_(ByVal rttId As Integer, ByVal rtfId As Integer, ByVal rn As Integer,
                              ByVal cn As Integer, ByVal nameOnSheet As String, ByVal canEdit As Boolean,
                              Optional ByVal callOnOpenCase As Boolean = True)
        Dim tabObj As XlTable
        Dim fldObj As XlField
        Dim r1 As Integer, r2 As Integer
        Dim c1 As Integer, c2 As Integer
        Dim rng As XlRng
        Dim hasTriggerRule As Boolean

        ' Table keys are "S" & rttId and field keys are "F" & rtfId. If the table is not found,
        ' the field is looked up directly and its parent table is used. If the field is also
        ' missing, nothing is bound.
        tabObj = m_oXlTabs.Item("S" & CStr(rttId))
        If tabObj Is Nothing Then
            fldObj = m_oXlTabs.GetFld(rtfId)
            If fldObj Is Nothing Then Exit Sub
            tabObj = CType(fldObj.Parent, XlTable)
        Else
            fldObj = tabObj("F" & CStr(rtfId))
        End If
        If fldObj.StdType = CESEnum_StdType.DateType Then fldObj.ShowFillDate = canEdit
        rng = fldObj.Rng
        ' In byCol tables, cn moves along rows and rn along columns; other styles use the reverse.
        ' Example: a byRow field at rows 5..20 with rn=3 gives r1=r2=7, and with rn=0 it keeps
        ' 5..20.
        If tabObj.Style = CESEnum_TabStyle.byCol Then
            r1 = IIf(cn > 0, rng.r1 + cn - 1, rng.r1)
            r2 = IIf(cn > 0, rng.r1 + cn - 1, rng.r2)
            c1 = IIf(rn > 0, rng.c1 + rn - 1, rng.c1)
            c2 = IIf(rn > 0, rng.c1 + rn - 1, rng.c2)
        Else
            r1 = IIf(rn > 0, rng.r1 + rn - 1, rng.r1)
            r2 = IIf(rn > 0, rng.r1 + rn - 1, rng.r2)
            c1 = IIf(cn > 0, rng.c1 + cn - 1, rng.c1)
            c2 = IIf(cn > 0, rng.c1 + cn - 1, rng.c2)
        End If
        rng = Nothing
        ' A single-cell binding is flagged for simple tables or when an offset is given.
        m_oOperator.FldClientBindCellsOnCase(fldObj.sheetId, r1, r2, c1, c2, nameOnSheet, canEdit,
                    (tabObj.Style = CESEnum_TabStyle.simple Or rn > 0 Or cn > 0),
                    callOnOpenCase,
                    hasTriggerRule,
                    fldObj.LinkType <> Enum_LinkType.LinkToSys,
                    TmpProp.CheckValid)
        ' hasTriggerRule is not assigned in this method, so its value at this point comes only
        ' through the bind call's argument.
        If hasTriggerRule And Len(fldObj.triggerRule) > 0 Then
            m_oRuleAgent.AppendRules(fldObj.triggerRule)
        End If
    End Sub

    ''' <summary>
    ''' Raises an error when deleting num rows or columns from index base on sheetId would cut a
    ''' field of a table on that sheet.
    ''' </summary>
    Private Sub CanDeleteRC(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer,
                    ByVal base As Integer, ByVal num As Integer)
        Dim tabObj As XlTable
        Dim sRtn As String
        Dim iTab As Integer
        Dim base2 As Integer
        Dim iFld As Integer
        Dim rng As XlRng

        sRtn = ""
        base2 = base
        ' num becomes the last deleted index: base=4 and num=3 give the range 4..6, so a field at
        ' rows 6..10 overlaps it.
        num = base2 + num - 1
        For iTab = 1 To m_oXlTabs.Count
            tabObj = m_oXlTabs.Item(iTab)
            If tabObj.SheetId = sheetId Then
                ' Only tables of the other orientation are checked: a row delete tests byCol
                ' tables, and a column delete tests byRow tables.
                If tabObj.Style = IIf(rcFlag = CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol, CESEnum_TabStyle.byRow) Then
                    If tabObj.FieldNum > 0 Then
                        For iFld = 1 To tabObj.FieldNum
                            rng = tabObj(iFld).Rng
                            If rcFlag = CESEnum_TabStyle.byRow Then
                                ' Raises 28620 when a field's span overlaps any deleted row.
                                If rng.r1 <= num And rng.r2 >= base2 Then
                                    ErrorControl.RaiseError(28620, "", tabObj.TabName)
                                End If
                            Else
                                If rng.c1 <= num And rng.c2 >= base2 Then
                                    ErrorControl.RaiseError(28621, "", tabObj.TabName)
                                End If
                            End If
                        Next
                        If sRtn <> "" Then
                            Err.Raise(-1, , sRtn)
                        End If
                    End If
                End If
            End If
            tabObj = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Narrows rc1..rc2 to the span, along the chosen axis, of the matching tables on sheetId that
    ''' contain index base. A 0 in rc1 or rc2 means not yet set, so callers seed both with 0.
    ''' </summary>
    Private Sub RcInfo(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer,
                               ByRef rc1 As Integer, ByRef rc2 As Integer)
        Dim tabObj As XlTable
        Dim bHasChecked As Boolean
        Dim iTab As Integer
        Dim tmp1 As Integer, tmp2 As Integer

        For iTab = 1 To m_oXlTabs.Count
            bHasChecked = False
            tabObj = m_oXlTabs.Item(iTab)
            ' Tables of style rcFlag or cross are considered. A cross table uses rows or columns
            ' depending on rcFlag.
            If tabObj.SheetId = sheetId And (tabObj.Style = rcFlag Or tabObj.Style = CESEnum_TabStyle.cross) Then
                If rcFlag = CESEnum_TabStyle.byRow Then
                    If tabObj.Rng.r1 <= base And tabObj.Rng.r2 >= base Then bHasChecked = True
                Else
                    If tabObj.Rng.c1 <= base And tabObj.Rng.c2 >= base Then bHasChecked = True
                End If
            End If
            If bHasChecked Then
                If tabObj.Style = CESEnum_TabStyle.byRow Then
                    tmp1 = tabObj.Rng.r1
                    tmp2 = tabObj.Rng.r2
                ElseIf tabObj.Style = CESEnum_TabStyle.byCol Then
                    tmp1 = tabObj.Rng.c1
                    tmp2 = tabObj.Rng.c2
                Else
                    If rcFlag = CESEnum_TabStyle.byRow Then
                        tmp1 = tabObj.Rng.r1
                        tmp2 = tabObj.Rng.r2
                    Else
                        tmp1 = tabObj.Rng.c1
                        tmp2 = tabObj.Rng.c2
                    End If
                End If
            End If
            ' This keeps the intersection. From 0,0, a table at rows 3..10 gives 3..10, and a
            ' second table at rows 5..8 narrows it to 5..8.
            If rc1 = 0 Or rc1 < tmp1 Then rc1 = tmp1
            If rc2 = 0 Or rc2 > tmp2 Then rc2 = tmp2
            tabObj = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Writes the sheet cell of field f for record rn (and cn) into the first case_format row of
    ''' this field whose r is still 0.
    ''' </summary>
    Private Sub Rule_refreshFldSpecial(ByRef t As XlTable, ByRef f As XlField, Optional ByVal rn As Integer = 0, Optional ByVal cn As Integer = 0)
        Dim rtf_rowIdx As Integer
        Dim rtf_colIdx As Integer
        Dim strSql As String
        Dim params As CLDBCommon.cESParams

        rtf_rowIdx = f.Rng.r1
        rtf_colIdx = f.Rng.c1

        ' Fixed tables use the field's top-left cell. Row tables shift the row by rn-1, column
        ' tables shift the column by rn, and other styles shift both. Example: r1=10 with rn=3
        ' gives row 12.
        If t.Style = CESEnum_TabStyle.ES_TAB_FIX Then
            'do nothing
        ElseIf t.Style = CESEnum_TabStyle.ES_TAB_ROW Then
            rtf_rowIdx = rtf_rowIdx + rn - 1
        ElseIf t.Style = CESEnum_TabStyle.ES_TAB_COL Then
            rtf_colIdx = rtf_colIdx + rn - 1
        Else
            rtf_rowIdx = rtf_rowIdx + rn - 1
            rtf_colIdx = rtf_colIdx + cn - 1
        End If

        params = New CLDBCommon.cESParams()
        params.SetText(0, "kk", m_sKk, False, False, Nothing)

        ' _ROWID_ is SQLite's row id. It picks out exactly one row, so only the first unplaced
        ' record for this field is updated.
        strSql = "select  _ROWID_ as rowId from case_format where kk = ? and rtfId = " _
            & f.fldId & " and r = 0"
        Using rs As CLDBCommon.IESRecordset = m_oDbaLocal.ExecQuery(strSql, params, Nothing)
            If Not rs.eof Then
                strSql = "update case_format set r=@r,c=@c" _
                    & " where kk=? and rtfId=" & f.fldId & " and rowId = " & rs(0)
                ' The row and column numbers are pasted into the SQL text, while kk stays a
                ' positional parameter.
                strSql = Replace(strSql, "@r", rtf_rowIdx)
                strSql = Replace(strSql, "@c", rtf_colIdx)
                m_oDbaLocal.ExecSql(strSql, params, Nothing, False, Nothing)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws every form control stored for this case over its field's full range, then registers
    ''' the workbook event handler "FormControlEvent".
    ''' </summary>
    Private Sub Show_FormControl()
        ' Form controls are skipped entirely when the login's feature level is below
        ' featureControl.
        If g_newConnState.loginInfo.feature < Enum_Feature.featureControl Then
            Exit Sub
        End If
        ' The If yields 0 or 1, which becomes False or True, so controls are editable only when
        ' neither read-only flag is set.
        Dim formControlCanEdit As Boolean = If(m_bReadOnly Or m_bWiIsReadOnly, 0, 1)
        Dim rs As CLDBCommon.IESRecordset
        rs = GetFormControl()
        Using rs
            ' With no stored controls, the method returns here, before the event method is
            ' registered.
            If rs.eof Then Exit Sub

            Dim f As XlField
            Dim ct As CESEnum_StdFormControlType
            Dim rtfId As Integer, maxOfRow As Integer, t As CESEnum_TabStyle
            Dim data As String


            While Not rs.eof
                rtfId = rs("rtfId")
                ct = rs.fieldsInt("ct", 0)
                maxOfRow = rs.fieldsInt("maxOfRow", 0)
                data = rs("data")
                ' Each stored rtfId is expected to resolve to a field in m_oXlTabs. The parent
                ' table's style is passed on to MakeFormControl.
                f = m_oXlTabs.GetFld(rtfId)
                t = CType(f.Parent, XlTable).Style
                m_oOperator.MakeFormControl(f.Rng.sheetIdx, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2, ct, t, data, maxOfRow, formControlCanEdit) 'free formcontrol check button to easy edit(2)
                rs.MoveNext()
            End While
        End Using
        'add for document level event
        '遇到"控件变化事件"及“单元格变化事件”时，对事件文本中的runinfo控件进行判断，
        '提取其linkfield参数值，若该op(不巧，判断的几个条件）与当前路径op相同，
        '则调节linkfield所代表的fldid控件的值，实现相互联动
        m_oOperator.MakeFormControlEventMethod("FormControlEvent", "")
    End Sub

    ''' <summary>
    ''' Redraws the stored form controls that an insert of num rows or columns at base on sheetId
    ''' falls inside. Only fields whose table style equals rcFlag are considered.
    ''' </summary>
    Private Sub AddFormControl_InsertRow(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)
        If g_newConnState.loginInfo.feature < Enum_Feature.featureControl Then
            Exit Sub
        End If
        Dim formControlCanEdit As Boolean = If(m_bReadOnly Or m_bWiIsReadOnly, 0, 1)
        Dim rs As CLDBCommon.IESRecordset
        rs = GetFormControl()
        Using rs
            If rs.eof Then Exit Sub

            Dim bRange As Boolean, f As XlField
            Dim sC1 As Integer, sC2 As Integer
            Dim sR1 As Integer, sR2 As Integer
            Dim ct As CESEnum_StdFormControlType
            Dim rtfId As Integer, maxOfRow As Integer, t As CESEnum_TabStyle
            Dim data As String

            While Not rs.eof
                rtfId = rs("rtfId")
                ct = rs.fieldsInt("ct", 0)
                maxOfRow = rs.fieldsInt("maxOfRow", 0)
                data = rs("data")
                f = m_oXlTabs.GetFld(rtfId)
                t = CType(f.Parent, XlTable).Style
                ' Controls on other sheets or in tables of another orientation are left as they
                ' are.
                If t <> rcFlag OrElse f.sheetId <> sheetId Then
                    rs.MoveNext()
                    Continue While
                End If
                If rcFlag = CESEnum_TabStyle.ES_TAB_ROW Then
                    sR1 = base
                    sR2 = base + num - 1
                    ' The whole inserted block must lie inside the field's span. For a field at
                    ' rows 5..20, inserting base=8 and num=3 (rows 8..10) qualifies, but base=19
                    ' and num=3 (rows 19..21) does not.
                    bRange = f.Rng.r1 <= sR1 And f.Rng.r2 >= sR1 And f.Rng.r1 <= sR2 And f.Rng.r2 >= sR2
                    If Not bRange Then
                        rs.MoveNext()
                        Continue While
                    End If
                    sC1 = f.Rng.c1
                    sC2 = f.Rng.c2
                ElseIf rcFlag = CESEnum_TabStyle.ES_TAB_COL Then
                    sC1 = base
                    sC2 = base + num - 1
                    bRange = f.Rng.c1 <= sC1 And f.Rng.c2 >= sC1 And f.Rng.c1 <= sC2 And f.Rng.c2 >= sC2
                    If Not bRange Then
                        rs.MoveNext()
                        Continue While
                    End If
                    sR1 = f.Rng.r1
                    sR2 = f.Rng.r2
                End If
                'free formcontrol check button to easy edit(2)
                m_oOperator.MakeFormControl(sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2, ct, t, data, maxOfRow, formControlCanEdit)
                rs.MoveNext()
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Returns an open recordset of this case's form controls. Both callers dispose of it with
    ''' Using.
    ''' </summary>
    Private Function GetFormControl() As CLDBCommon.IESRecordset
        Dim sSql As String
        Dim params As CLDBCommon.cESParams

        params = New CLDBCommon.cESParams()
        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        sSql = "select stdId,ct,maxOfRow,rtfId,data from case_formcontrol where kk=?"
        Return m_oDbaLocal.ExecQuery(sSql, params, Nothing)
    End Function
    ' add for 公式控件的运用
    Friend Sub SetFormControlValue()
        ' Asks m_oOperator to set the value of every ES_FormControl field, cell by cell, across
        ' all tables.
        Dim nTab As Integer = m_oXlTabs.Count
        For tc As Integer = 1 To nTab
            With m_oXlTabs.Item(tc)
                Dim iFld As Integer = .FieldNum
                For fc As Integer = 1 To iFld
                    Dim f As XlField = .Item(fc)
                    If f.StdType = CESEnum_StdType.ES_FormControl Then
                        ' Fixed tables get one call at the top-left cell, row tables one call per
                        ' row in column c1, and column tables one call per column in row r1.
                        ' Fields in tables of other styles get no call.
                        If .Style() = CESEnum_TabStyle.ES_TAB_FIX Then
                            m_oOperator.SetFormControlValue(f.sheetId, f.Rng.r1, f.Rng.c1)
                        ElseIf .Style() = CESEnum_TabStyle.ES_TAB_ROW Then
                            For rc As Integer = f.Rng.r1 To f.Rng.r2
                                m_oOperator.SetFormControlValue(f.sheetId, rc, f.Rng.c1)
                            Next
                        ElseIf .Style() = CESEnum_TabStyle.ES_TAB_COL Then
                            For cc As Integer = f.Rng.c1 To f.Rng.c2
                                m_oOperator.SetFormControlValue(f.sheetId, f.Rng.r1, cc)
                            Next
                        End If
                    End If
                Next
            End With
        Next
    End Sub
End Class
