' Keeps a case workbook's drop-down lists, picture entries, link entries and row or column
' deletions in line with the tables and fields on its sheets. It works through the local case
' database (case_pic, case_link, case_dd, case_dd_v, case_dd_rf), with rows keyed by m_sKk.
' ShowData_dd_ sets up drop-downs in two passes. First DD_create_ builds each pending list and
' stores where it lives in case_dd. Then DD_bindToFld_ attaches that stored list to each bound
' field's cell range through m_oOperator. Rule_refreshPicOrLink moves a stored picture or link
' entry onto a field's cell, while CanDeleteRC and RcInfo inspect the table ranges in m_oXlTabs
' before rows or columns are removed.
Imports ADODB
Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESEnum
Partial Friend Class XlCaseBook
    Inherits XlBook
#Region "const"
#End Region
#Region "member-public"
#End Region
#Region "member-internal"
#End Region
#Region "member-private"
#End Region
#Region "Enum"
#End Region
#Region "Rule"
    ''' <summary>
    ''' Finds the target cell from the field range's start plus the 1-based position rn/cn. It then
    ''' moves the first unplaced case_pic entry (for ES_CONTROL fields) or case_link entry named v
    ''' onto that cell and returns its stored path through path. If no entry matches, a control
    ''' field gets v cleared, and any other field with a non-empty v gets a new 'url' link row.
    ''' </summary>
    Private Sub Rule_refreshPicOrLink(ByRef t As XlTable, ByRef f As XlField, ByRef v As String, _
       Optional ByVal rn As Integer = 0, Optional ByVal cn As Integer = 0, Optional ByRef path As String = "")
        Dim rtf_rowIdx As Integer
        Dim rtf_colIdx As Integer
        Dim strSql As String
        Dim params As CLDBCommon.cESParams
        Dim kkParams As CLDBCommon.cESParams
        Dim insParams As CLDBCommon.cESParams

        rtf_rowIdx = f.Rng.r1
        rtf_colIdx = f.Rng.c1

        If t.Style = ESEnum.CESEnum_TabStyle.ES_TAB_FIX Then
            'do nothing
        ElseIf t.Style = ESEnum.CESEnum_TabStyle.ES_TAB_ROW Then
            ' Example: a field range starting at row 5 with rn = 2 gives row 6, and the column
            ' stays as it is.
            rtf_rowIdx = rtf_rowIdx + rn - 1
        ElseIf t.Style = ESEnum.CESEnum_TabStyle.ES_TAB_COL Then
            ' Column-style tables repeat sideways, so rn moves the column rather than the row.
            rtf_colIdx = rtf_colIdx + rn - 1
        Else
            ' Any other style offsets both ways, e.g. r1=5, c1=3, rn=2, cn=4 gives row 6, column
            ' 6.
            rtf_rowIdx = rtf_rowIdx + rn - 1
            rtf_colIdx = rtf_colIdx + cn - 1
        End If

        Dim tn As String
        tn = IIf(f.BaseType = ESEnum.CESEnum_BaseType.ES_CONTROL, "case_pic", "case_link")

        params = New CLDBCommon.cESParams()
        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        params.SetText(1, "name", v, False, False, Nothing)
        kkParams = New CLDBCommon.cESParams()
        kkParams.SetText(0, "kk", m_sKk, False, False, Nothing)

        ' Only entries with r = 0 are candidates. Once moved below, they carry the target row, so
        ' for a non-zero target row a repeat call with the same name no longer finds them.
        strSql = "select  _ROWID_ as rowId,path from  " & tn & " where kk = ? and rtfId = " _
            & f.fldId & " and r = 0"
        strSql = strSql + " and name = ? and state = 1"
        Using rs As CLDBCommon.IESRecordset = m_oDbaLocal.ExecQuery(strSql, params, Nothing)
            ' For pictures and attachments with an entry to move, whatever already sits at the
            ' target cell is deleted first, so the cell keeps only the entry moved below.
            If Not rs.eof And (f.BaseType = ESEnum.CESEnum_BaseType.ES_CONTROL Or f.BaseType = ESEnum.CESEnum_BaseType.ES_Attachment) Then
                strSql = "delete from " + tn + " where kk = ? and rtfId = " + CStr(f.fldId) + " and r = @r and c = @c"
                strSql = Replace(strSql, "@r", rtf_rowIdx)
                strSql = Replace(strSql, "@c", rtf_colIdx)
                m_oDbaLocal.ExecSql(strSql, kkParams, Nothing, False, Nothing)
            End If
            ' Only the first matching row is used; any further rows with the same name stay where
            ' they are.
            If Not rs.eof Then
                path = rs.fieldsText("path", Nothing)
                '如果该表格多行高，一张图片将被挂接到每一群行上
                strSql = "update " & tn & " set r=@r,c=@c" _
                    & " where kk=? and rtfId=" & f.fldId & " and rowId = " & rs(0)
                strSql = strSql & " and name = ? and state = 1"
                strSql = Replace(strSql, "@r", rtf_rowIdx)
                strSql = Replace(strSql, "@c", rtf_colIdx)
                ' The update picks the row by the _ROWID_ read as column 0 of the query and
                ' rechecks name and state through params.
                m_oDbaLocal.ExecSql(strSql, params, Nothing, False, Nothing)
            Else
                If f.BaseType = ESEnum.CESEnum_BaseType.ES_CONTROL Then
                    ' v is ByRef, so the caller sees an empty value when no picture is stored
                    ' under that name.
                    v = ""
                ElseIf v <> "" Then
                    ' The new link uses v as its name, display and fileName, with an empty path
                    ' and an empty no.
                    strSql = "insert into " & tn & "(kk,no,state,name,type,path,RtfId,sh,r,c,display,fileName)"
                    strSql = strSql & " values (?,'',1,?,'url',''," & f.fldId & "," & f.sheetId _
                        & "," & rtf_rowIdx & "," & rtf_colIdx & ",?,?)"
                    insParams = New CLDBCommon.cESParams()
                    insParams.SetText(0, "kk", m_sKk, False, False, Nothing)
                    insParams.SetText(1, "name", v, False, False, Nothing)
                    insParams.SetText(2, "display", v, False, False, Nothing)
                    insParams.SetText(3, "fileName", v, False, False, Nothing)
                    m_oDbaLocal.ExecSql(strSql, insParams, Nothing, False, Nothing)
                End If
            End If
        End Using
    End Sub



#End Region
#Region "ShowData_dd_"
    '下拉列表
    Private Sub ShowData_dd_(Optional ByVal callOnOpenCase As Boolean = True)
        ' Pending lists are those with waiting=1. All of them are created before any binding,
        ' because DD_create_ writes the nameOnSheet that the binding query reads. The flags are
        ' then cleared so a later call does not rebuild them.
        Dim cboName As String, baseType As CESEnum_BaseType, sSql As String, params As CLDBCommon.cESParams

        '首先判断本案件是否有下拉列表,没有则Exit Sub
        params = New CLDBCommon.cESParams()
        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        sSql = "select cboName,baseType,SpecialBaseType from case_dd where kk=? and waiting=1"
        Using rsCboNameGrp As CLDBCommon.IESRecordset = m_oDbaLocal.ExecQuery(sSql, params, Nothing)
            ' With no pending list there is nothing to bind either, so the method ends before
            ' touching case_dd.
            If rsCboNameGrp.eof Then Exit Sub

            '先建立所有下拉列表
            While Not rsCboNameGrp.eof
                cboName = rsCboNameGrp.Fields(0)
                baseType = rsCboNameGrp.Fields(1)
                DD_create_(cboName, baseType)
                rsCboNameGrp.MoveNext()
            End While
        End Using
        '再建立各列表绑定关系
        sSql = "select ddf.*,dd.nameOnSheet,dd.canEdit,ddf.Locked"
        sSql = sSql & " from case_dd_rf ddf, case_dd dd "
        sSql = sSql & " where ddf.kk=? and ddf.kk=dd.kk and ddf.cboName=dd.cboName and dd.waiting=1 "
        Using rsDD As CLDBCommon.IESRecordset = m_oDbaLocal.ExecQuery(sSql, params, Nothing)
            ' When lists exist but no binding rows do, the method also returns here, so the
            ' waiting reset at the end runs only when at least one binding row exists.
            If rsDD.eof Then Exit Sub
            While Not rsDD.eof
                ' An empty nameOnSheet is what DD_create_ stores when the operator placed no list,
                ' so such lists are skipped, as are Locked bindings.
                If rsDD("nameOnSheet", "").ToString.Length > 0 And CInt(rsDD("Locked", 0)) = 0 Then
                    ' rn and cn default to 0, which DD_bindToFld_ treats as the field's whole
                    ' span.
                    DD_bindToFld_(rsDD("rttId"), rsDD("rtfId"), rsDD("rn", 0), rsDD("cn", 0), rsDD("nameOnSheet"), rsDD("canEdit") <> 0, callOnOpenCase)
                End If
                rsDD.MoveNext()
            End While
        End Using

        sSql = "update case_dd set waiting=0 where kk=? and waiting=1"
        m_oDbaLocal.ExecSql(sSql, params, Nothing, False, Nothing)
    End Sub

    ''' <summary>
    ''' Chooses how list cboName is stored. Values are joined inline as a comma list when they fit;
    ''' otherwise they are written to a sheet column by m_oOperator.dd_create. The outcome and its
    ''' column are written back to case_dd.
    ''' </summary>
    Private Sub DD_create_(ByVal cboName As String, ByVal baseType As CESEnum_BaseType)
        Dim i As Integer, v As String
        Dim params As CLDBCommon.cESParams, valParams As CLDBCommon.cESParams
        Dim rsV As CLDBCommon.IESRecordset
        Dim nameOnSheet As String
        Dim hasTxt As Boolean, nameOnSheetLegal As Boolean
        Dim maxRN As Integer
        Dim colOnSheet As Integer
        Dim dd_v_ As Array
        Dim errMsg As String, changed As Boolean

        ' colOnSheet stays 0 for an inline list, since only dd_create sets it.
        colOnSheet = 0
        hasTxt = False
        nameOnSheetLegal = True '一开始默认为true。如果nameOnSheet超长则设为False

        params = New CLDBCommon.cESParams()
        params.SetText(0, "kk", m_sKk, False, False, Nothing)
        params.SetText(1, "cboName", cboName, False, False, Nothing)
        ' params carries kk and cboName, and the same object later goes to UpdateTable for
        ' case_dd.
        rsV = m_oDbaLocal.SelectTable("case_dd_v", "v", params, Nothing, Nothing, Nothing, Nothing)
        Using rsV
            With rsV
                '先加一个转译符
                nameOnSheet = ChrW(160)
                '不含非法字符短于255的全加起来都不是数字的文字，用文本格式建立
                '另外，日期格式或数值以0开头的也用文本建
                Do While Not .eof And nameOnSheetLegal
                    ' Example for a text field with values A, 007, B: nameOnSheet grows to
                    ' ChrW(160) & ",A,007,B". 007 is numeric, above 0 and starts with 0, so hasTxt
                    ' is set and an apostrophe is added in front after the loop.
                    v = .Fields(0, "")
                    If Len(v) > 0 Then
                        ' A comma inside a value would split it in the joined list, so the inline
                        ' form is abandoned.
                        If InStr(v, ",") > 0 Then
                            '含非法字符，跳出
                            nameOnSheetLegal = False
                        Else
                            nameOnSheet = nameOnSheet & "," & v

                            ' The joined string must stay within 255 as measured by LenReal, else
                            ' the sheet-based form is used.
                            If LenReal(nameOnSheet) > 255 Then
                                nameOnSheetLegal = False
                            End If
                        End If
                        If nameOnSheetLegal And (Not hasTxt) Then        '有一个文字则令hasTxt=True
                            If baseType = ESEnum.CESEnum_BaseType.ES_TXT Or baseType = ESEnum.CESEnum_BaseType.ES_ALTER Then
                                If IsDate(v) = True Then
                                    hasTxt = True
                                ElseIf IsNumeric(v) = True Then
                                    ' v > 0 compares the string as a number, so 0 gives False
                                    ' while 012 gives True.
                                    If v > 0 And Left(v, 1) = "0" Then
                                        '只有这种数字才" 文本保存，0开关的整数
                                        hasTxt = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                    .MoveNext()
                Loop

                If nameOnSheetLegal Then
                    If hasTxt Then
                        ' A single apostrophe in front of the whole inline list marks it as text.
                        nameOnSheet = "'" & nameOnSheet
                    End If
                Else
                    '判断数据中每一数据是否是数字
                    dd_v_ = Nothing
                    ' Slot 1 holds an apostrophe and values fill from slot 2 on. Empty values are
                    ' skipped, so maxRN ends at one more than the number of non-empty values.
                    dd_v_ = ArrayInstance.ArrDeclareWithLow(1, rsV.rowCount + 1, 1, 1)
                    dd_v_(1, 1) = "'"
                    ' The first loop may have stopped midway, so the recordset is rewound before
                    ' every row is read again.
                    .MoveFirst()
                    maxRN = 1
                    For i = 1 To rsV.rowCount
                        v = .Fields(0, "")

                        If Len(v) > 0 Then
                            maxRN = maxRN + 1
                            If baseType = ESEnum.CESEnum_BaseType.ES_TXT Or baseType = ESEnum.CESEnum_BaseType.ES_ALTER Then
                                If IsNumeric(v) = True Or IsDate(v) = True Then '若文本型域是数字, 但Like非数字与空的用户数据集, ""将与数字比较而导致出错.
                                    ' For text fields each numeric or date value is prefixed on
                                    ' its own, e.g. 12 becomes '12 while x stays x.
                                    v = "'" & v
                                End If
                            End If
                            dd_v_(maxRN, 1) = v
                        End If
                        .MoveNext()
                    Next

                    nameOnSheet = ""
                    errMsg = String.Empty
                    ' dd_create hands back where it placed the list through nameOnSheet and
                    ' colOnSheet, and changed tells whether it placed one.
                    changed = m_oOperator.dd_create(m_iDDSheetIndex, m_iDDSheetMaxCol, m_hNames, cboName, dd_v_, nameOnSheet, colOnSheet, errMsg)
                    If changed Then
                        ' The = prefix sets a sheet-held list apart from the inline form, which
                        ' starts with ChrW(160) or an apostrophe.
                        nameOnSheet = "=" & nameOnSheet
                    ElseIf errMsg.Length > 0 Then
                        ' If changed is False and there is no error, nameOnSheet stays empty, and
                        ' ShowData_dd_ then skips the list when binding.
                        Err.Raise(-1, , errMsg)
                    End If

                End If
            End With
        End Using

        valParams = New CLDBCommon.cESParams()
        valParams.SetText(0, "nameOnSheet", nameOnSheet, False, False, Nothing)
        valParams.SetInt(1, "colOnSheet", colOnSheet, False, Nothing)
        ' The result is stored even when empty, so the binding pass sees an outcome for every
        ' list.
        m_oDbaLocal.UpdateTable("case_dd", valParams, params, Nothing, Nothing, Nothing)
    End Sub

    '补充：与nameOnSheet,colOnSheet所标识的Range的关系就是：
    '所在列的此行到nameOnSheet所代表的最后一行。
    '下拉列表
    Private Sub DD_bindToFld_(ByVal rttId As Integer _
        , ByVal rtfId As Integer _
        , ByVal rn As Integer _
        , ByVal cn As Integer _
        , ByVal nameOnSheet As String _
        , ByVal canEdit As Boolean _
        , Optional ByVal callOnOpenCase As Boolean = True)
        Dim isOpenByOtherUser As Boolean '表示本案件是否被另一用户打开,值为False表示本案件正被本用户打开,否则为第一个发现的打开本案件的用户名
        Dim r1 As Integer, c1 As Integer
        Dim r2 As Integer, c2 As Integer
        Dim f As XlField, t As XlTable

        Dim rng As XlRng
        ' The table is looked up by key T plus rttId. If it is absent, the field is found by rtfId
        ' across all tables and its parent is used, and an unknown field ends the call silently.
        t = m_oXlTabs.Item("T" & rttId)
        If t Is Nothing Then
            f = m_oXlTabs.GetFld(rtfId)
            If f Is Nothing Then
                Exit Sub
            Else
                t = f.Parent
            End If
        Else
            f = t.Item("F" & rtfId)
        End If
        If f.StdType = ESEnum.CESEnum_StdType.ES_FillDate Then
            ' For fill-date fields, whether the date is shown follows canEdit.
            f.ShowFillDate = canEdit
        End If
        f.HasDD = True
        rng = f.Rng

        ' Column-style tables swap roles: rn selects a column and cn a row.
        If t.Style = ESEnum.CESEnum_TabStyle.ES_TAB_COL Then
            r1 = IIf(cn > 0, rng.r1 + cn - 1, rng.r1)
            r2 = IIf(cn > 0, rng.r1 + cn - 1, rng.r2)
            c1 = IIf(rn > 0, rng.c1 + rn - 1, rng.c1)
            c2 = IIf(rn > 0, rng.c1 + rn - 1, rng.c2)
        Else
            ' A positive rn or cn narrows the range to one row or column, while 0 keeps the
            ' field's full span. Example: in a row table, a field on rows 10 to 20 of column 4
            ' with rn = 3 and cn = 0 gives row 12 only, column 4.
            r1 = IIf(rn > 0, rng.r1 + rn - 1, rng.r1)
            r2 = IIf(rn > 0, rng.r1 + rn - 1, rng.r2)
            c1 = IIf(cn > 0, rng.c1 + cn - 1, rng.c1)
            c2 = IIf(cn > 0, rng.c1 + cn - 1, rng.c2)
        End If
        ' The call below passes True as the flag after canEdit for fixed tables, or whenever rn or
        ' cn picked a single row or column.
        rng = Nothing

        'add param for user-defined dropdown
        m_oOperator.dd_bind(f.sheetId, r1, r2, c1, c2, nameOnSheet, canEdit, _
            (t.Style = ESEnum.CESEnum_TabStyle.ES_TAB_FIX) Or (rn > 0) Or (cn > 0), callOnOpenCase, isOpenByOtherUser, (f.LinkType <> ESEnum.Enum_LinkType.Enum_LinkType_Nothing), TmpProp.CheckValid)

        ' isOpenByOtherUser starts False here, so trigger rules are appended only if dd_bind set
        ' it.
        If isOpenByOtherUser And Len(f.triggerRule) > 0 Then
            AppendTriggerRules(f.fldId, f.triggerRule)
        End If

        '''nameOnSheet 为sheet名在excel中的全名，colOnSheet为所处列。必须全部确定该sheetName
    End Sub

#End Region
#Region "Show_FormControl"
#End Region
#Region "AddFormControl_InsertRow"
#End Region

    ''' <summary>
    ''' Refuses to delete num rows (rcFlag ES_TAB_ROW) or columns starting at base when a table on
    ''' the same sheet laid out the other way has a field touching the deleted span. It raises 28620
    ''' for rows or 28621 for columns, passing the table's name.
    ''' </summary>
    Private Sub CanDeleteRC(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer _
    , ByVal base As Integer, ByVal num As Integer)
        Dim inRng As XlRng, errMsg As String
        Dim sR1 As Integer
        Dim sR2 As Integer
        '修复当列的两端是相同的表时整体删除该列却没有提示的问题
        errMsg = ""
        ' Example: base 5 and num 3 give the span 5 to 7.
        sR1 = base
        sR2 = base + num - 1
        Dim ntbs As Integer = m_oXlTabs.Count
        For tc As Integer = 1 To ntbs
            With m_oXlTabs.Item(tc)
                ' Tables on other sheets are skipped by jumping to nt, the end of this table's
                ' pass.
                If .SheetId <> sheetId Then GoTo nt
                '当删除·行（列）时，另一列（行）清单表无论在被操作的行（列）的一侧还是两侧，都应该不允许删除
                If .Style <> IIf(rcFlag = CESEnum_TabStyle.ES_TAB_ROW, CESEnum_TabStyle.ES_TAB_COL, CESEnum_TabStyle.ES_TAB_ROW) Then GoTo nt
                If .FieldNum <= 0 Then GoTo nt
                Dim nFld As Integer = .FieldNum
                For fc As Integer = 1 To nFld
                    inRng = .Item(fc).Rng
                    ' A field is hit when its range covers the first or the last deleted index;
                    ' e.g. for rows 5 to 7, a field on rows 6 to 9 covers 7 and raises 28620.
                    If rcFlag = ESEnum.CESEnum_TabStyle.ES_TAB_ROW Then
                        If inRng.r1 <= sR1 And inRng.r2 >= sR1 Then

                        ElseIf inRng.r1 <= sR2 And inRng.r2 >= sR2 Then

                        Else
                            Continue For
                        End If
                        ErrorControl.RaiseError(28620, "", New Object() {.TabName})
                    Else
                        If inRng.c1 <= sR1 And inRng.c2 >= sR1 Then

                        ElseIf inRng.c1 <= sR2 And inRng.c2 >= sR2 Then

                        Else
                            Continue For
                        End If
                        ErrorControl.RaiseError(28621, "", New Object() {.TabName})
                    End If
                Next fc
                If errMsg <> "" Then
                    Err.Raise(-1, , errMsg)
                    Exit Sub
                End If
nt:
            End With
        Next tc
    End Sub

    '得到删除时最大或最小行（取决于sign）
    Private Sub RcInfo(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer _
        , ByRef rc1 As Integer, ByRef rc2 As Integer)
        ' Narrows rc1..rc2 to the overlap of the spans of the tables on the sheet that cover index
        ' base and have style rcFlag or list style. A 0 in rc1 or rc2 means not yet set, so the
        ' first covering table's span is taken as it is.
        Dim need As Boolean
        Dim sR1 As Integer
        Dim sR2 As Integer
        Dim sC1 As Integer
        Dim sC2 As Integer
        Dim ntbs As Integer = m_oXlTabs.Count
        For tc As Integer = 1 To ntbs
            ' sR1, sR2, sC1 and sC2 are not reset per table, so a table that does not cover base
            ' reapplies the last covering span, which leaves rc1 and rc2 unchanged.
            need = False
            With m_oXlTabs.Item(tc)
                If .SheetId = sheetId And (.Style = rcFlag Or .Style = ESEnum.CESEnum_TabStyle.ES_TAB_LIST) Then '清单表
                    If rcFlag = CESEnum_TabStyle.ES_TAB_ROW Then
                        If .Rng.r1 <= base And .Rng.r2 >= base Then
                            need = True
                        End If
                    Else
                        If .Rng.c1 <= base And .Rng.c2 >= base Then
                            need = True
                        End If
                    End If
                End If
                If need Then
                    If .Style = CESEnum_TabStyle.ES_TAB_ROW Then
                        sR1 = .Rng.r1
                        sR2 = .Rng.r2
                    ElseIf .Style = CESEnum_TabStyle.ES_TAB_COL Then
                        sC1 = .Rng.c1
                        sC2 = .Rng.c2
                    Else '清单表
                        ' A list table contributes its rows or its columns depending on which of
                        ' the two is being deleted.
                        If rcFlag = CESEnum_TabStyle.ES_TAB_ROW Then
                            sR1 = .Rng.r1
                            sR2 = .Rng.r2
                        Else
                            sC1 = .Rng.c1
                            sC2 = .Rng.c2
                        End If
                    End If
                End If

                '行删除，记最小 行，列删除记最大
                If rcFlag = CESEnum_TabStyle.ES_TAB_ROW Then
                    ' Example: tables on rows 3 to 12 and 5 to 15 both cover base 8. The first
                    ' sets rc1=3 and rc2=12, and the second raises rc1 to 5 while rc2 stays 12.
                    If rc1 = 0 Or rc1 < sR1 Then rc1 = sR1
                    If rc2 = 0 Or rc2 > sR2 Then rc2 = sR2
                Else
                    If rc1 = 0 Or rc1 < sC1 Then rc1 = sC1
                    If rc2 = 0 Or rc2 > sC2 Then rc2 = sC2
                End If
            End With
        Next tc

    End Sub


End Class
