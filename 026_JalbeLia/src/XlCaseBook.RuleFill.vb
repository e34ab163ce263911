' Applies a query rule's result to its destination table in the workbook after the query data has
' changed. Rule_doAfterQry_ reads the rule through GetRuleInfo and branches on the fill operation
' and the table style. It either clears fields, deletes leftover rows, or hands off to
' Rule_FillMatch_ (rules with a match operation) or Rule_fillNoMatch_ (rules without one), then
' gathers follow-on trigger objects through Rule_TriggerRule. hFldCleared is shared across rules
' in one pass so each field list is cleared once, and startR is passed by reference so the caller
' sees where filling stopped. Rule_insBatch inserts template rows and raises the table's MaxRn,
' and ExpandRng grows the match range by the same count.
Option Strict Off
Option Explicit On

Imports ESSpire
Imports EsBarcode
Imports System.Collections.Generic
Imports ESFpCore
Imports System.Xml
Imports System.Linq
Imports ESCore.DataBase
Imports ESCore

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "属性"

#End Region


#Region "应用更新规则时触发其他规则"

#End Region



#Region "显示数据(查询成功后)"
'触发规则回调中用，要准备好触发明细表的qry(可能、不一定改了qry小表、qry大表、qry主表)
'should be called after qry ds changed!
'fldClearedRecordTab:记录哪些字段已经清空过了，不需要再清空
Private Sub Rule_doAfterQry_(ByRef rule As cRuleQry, ByVal needFill As Boolean, ByVal fillNotMatched As Boolean, ByVal insBatch As String,
                             ByRef hFldCleared As Dictionary(Of String, Integer), ByVal hasMatchRng As Boolean, ByRef matchRng As XlRng, ByRef startR As Integer,
                             Optional ByRef hTabs As Dictionary(Of String, String) = Nothing, Optional ByRef tabs As String = "", Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing, Optional ByRef barcodeTabs As String = "", Optional ByVal appendUpdStack As Boolean = False)
    Dim i As Integer
    Dim lpEnumFld As String = ""
    Dim dsFieldsEnum As String = ""
    Dim stFldIn2 As String = ""
    Dim stDestTabName As String = ""
    Dim byIdColName As Boolean
    Dim op As Enum_RuleFillOp
    Dim bHasCurSSParam As Boolean
    Dim dy As String = ""
    Dim isBySame As Boolean
    Dim pkColN As String = ""
    Dim t As XlTable


    ' s1 is 1 when appendUpdStack is set, or when the document is shared and the rule has a
    ' current-user parameter; otherwise it is 0.
    Dim s1 As Integer

    If Not appendUpdStack Then
        If Not Me.EnableShareDoc OrElse Not rule.HasCurUserParam Then
            s1 = 0
        Else
            s1 = 1
        End If
    Else
        s1 = 1
    End If
    ' With Option Strict Off the Integer converts implicitly, so 0 gives False and 1 gives True.
    bHasCurSSParam = s1
    GetRuleInfo(rule, lpEnumFld, op, dsFieldsEnum, stDestTabName, byIdColName, isBySame, dy, pkColN)
    ' This overwrites the isBySame returned by GetRuleInfo with a plain string comparison, so
    ' "a,b" matches "a,b" but not "b,a".
    isBySame = lpEnumFld = dsFieldsEnum
    t = m_oXlTabs.Item(rule.DestTabLocalName)
    If Not needFill Then '过滤匹配数据后，不再用其他数据表缓存展示
        If op = Enum_RuleFillOp.SaveCvrt Or op = Enum_RuleFillOp.CvrtSame Then '还是要清空的（因为只是过滤，实际会不会有清空还不知道）
            ' The hFldCleared check keeps a field list that an earlier rule in this pass already
            ' cleared from being cleared again.
            If Not hFldCleared.ContainsKey(lpEnumFld) AndAlso rule.FillManner.IfClearDataFld Then
                '清空时 0和N行都有
                Rule_clearFlds(hFldCleared, t, lpEnumFld, op, hasMatchRng, matchRng, 1, CESEnum_TabStyle.Ts_0和N行, True, pkColN)
                Rule_clearDD(t, lpEnumFld, hasMatchRng, matchRng)
            End If
        Else '没数据直接删除所以不清空
            ' Rows are deleted only for N-row styles, only when the rule has no match operation,
            ' and only when IfDelRow is set.
            If (t.Style = CESEnum_TabStyle.Ts_0和N行 Or t.Style = CESEnum_TabStyle.Ts_N行) And Not rule.FillManner.HasMatchOp And rule.FillManner.IfDelRow Then
                Dim rFinish As Integer
                rFinish = t.RecNum
                Dim sRFrom As Integer

                If startR <= rFinish Then
                    ' The offset comes from the first field's r1 for row-style tables and from c1
                    ' otherwise. For example, startR=3 with r1=10 gives sRFrom=14; with RecNum=5,
                    ' three rows (5-3+1) are deleted.
                    sRFrom = startR + IIf(t.Style = CESEnum_TabStyle.Ts_0和N行, t(1).Rng.r1, t(1).Rng.c1) + 1
                    ' On failure, the number and description held in m_err are re-raised to the
                    ' caller.
                    If Not DeleteRC(t.Style, sRFrom, rFinish - startR + 1, t, , False) Then Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                End If
            Else
                ' Only the fields in lpEnumFld that are left after PubFunc.SetMinus removes
                ' dsFieldsEnum are cleared, starting from startR.
                If rule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, PubFunc.SetMinus(lpEnumFld, dsFieldsEnum, ","), op, hasMatchRng, matchRng, startR, CESEnum_TabStyle.Ts_0和N行, False, pkColN)
                Rule_TriggerRule(PubFunc.SetMinus(lpEnumFld, dsFieldsEnum, ","), t, hTabs, tabs, hBarcodeTabs, barcodeTabs)
            End If
        End If
    Else '需要填充数据（1显示匹配值，n显示所有值）
        If op = Enum_RuleFillOp.SaveCvrt Or op = Enum_RuleFillOp.CvrtSame Then '没有数据也需要清空（与最底下那一段逻辑相同）
            If Not hFldCleared.ContainsKey(lpEnumFld) AndAlso rule.FillManner.IfClearDataFld Then
                Rule_clearFlds(hFldCleared, t, PubFunc.SetMinus(lpEnumFld, dsFieldsEnum, ","), op, hasMatchRng, matchRng, 1, CESEnum_TabStyle.Ts_0和N行, False, pkColN)
            End If
            ShowData_dd_(False)
        Else '有数据的
            ' A single horizontal row is filled directly by ShowData_1_. Other styles choose the
            ' match or no-match fill according to HasMatchOp.
            If t.Style = CESEnum_TabStyle.Ts_横一行 Then
                ShowData_1_(t, False, lpEnumFld, dsFieldsEnum, pkColN, isBySame, rule.IsNullLock, rule.IsUnLock, bHasCurSSParam) '显示匹配数据
            Else
                If rule.FillManner.HasMatchOp Then
                    Rule_FillMatch_(rule, hFldCleared, hasMatchRng, matchRng, startR, insBatch, fillNotMatched, bHasCurSSParam)
                Else
                    Rule_fillNoMatch_(rule, hFldCleared, startR, bHasCurSSParam)
                End If
            End If
            If bHasPic Then Show_Pic_(False, False, False, False, False) '显示图片（规则触发）
            Show_Link_(False, False) '显示链接（表格内、规则触发）只展示展开的链接

            ' Triggers run for the same SetMinus field list that the clearing steps use.
            Rule_TriggerRule(PubFunc.SetMinus(lpEnumFld, dsFieldsEnum, ","), t, hTabs, tabs, hBarcodeTabs, barcodeTabs)
        End If
    End If
    ' Whichever branch ran, every field of lpEnumFld is recorded in hFldCleared with value 0, so
    ' later rules in this pass will not clear them. ContainsKey skips duplicates.
    If Len(lpEnumFld) > 0 Then '在这个规则中不能清空的字段
        Dim fldnames() As String
        fldnames = Split(lpEnumFld, ",")
        For i = LBound(fldnames) To UBound(fldnames)
            If Not hFldCleared.ContainsKey(fldnames(i)) Then hFldCleared.Add(fldnames(i), 0)
        Next
    End If
    SetFormControlValue()
End Sub

''' <summary>
''' Calls GetTriggerObjs once for each comma-separated field of t. An empty list returns at once,
''' because Split would otherwise yield one empty name.
''' </summary>
Private Sub Rule_TriggerRule(ByVal sFlds As String, ByRef t As XlTable, Optional ByRef hTabs As Dictionary(Of String, String) = Nothing, Optional ByRef tabs As String = "", Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing, Optional ByRef barcodeTabs As String = "")
    If Len(sFlds) = 0 Then Exit Sub
    Dim sfn() As String = Split(sFlds, ",")
    For i As Integer = LBound(sfn) To UBound(sfn)
        GetTriggerObjs(t.LocalName, t(sfn(i)), hTabs, tabs, hBarcodeTabs, barcodeTabs)
    Next
End Sub

'根据条件过滤数据 或根据修改的关联列更新数据（oTabEq）
'1、首先清空指定字段
'2、然后过滤数据，更新指定字段 
'@oTabEq 如果用该参数，那么该表格应该是匹配的表格
Private Sub Rule_FillMatch_(ByRef oRule As cRuleQry, ByRef hFldCleared As Dictionary(Of String, Integer),
                            ByVal bHasMatchRng As Boolean, ByRef manualFillRng As XlRng, ByRef lStartR As Integer, ByVal sInsBatch As String, ByVal bFillNotMatched As Boolean, Optional appendUpdStack As Boolean = False)
    Dim op As Enum_RuleFillOp
    Dim t As XlTable
    Dim lpEnumFld As String, dsFieldsEnum As String = "", destTabName As String = ""
    Dim byIdColName As Boolean, isBySame As Boolean
    Dim pkColN As String = "", dy As String = ""


    Dim r As Integer

    t = Me.m_oXlTabs.Item(oRule.DestTabLocalName)
    lpEnumFld = ""

    GetRuleInfo(oRule, lpEnumFld, op, dsFieldsEnum, destTabName, byIdColName, isBySame, dy, pkColN)
    ' Clearing starts at row 1 here, not at lStartR, so the whole matched area is reset before the
    ' matched values are shown.
    If oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, PubFunc.SetMinus(lpEnumFld, dsFieldsEnum, ","), op, bHasMatchRng, manualFillRng, 1, CESEnum_TabStyle.Ts_0和N行, False, destTabName)

    ' r receives the total number of inserted rows. The manual range is widened only when such a
    ' range exists and at least one row was added.
    If Len(sInsBatch) > 0 Then
        r = 0
        Rule_insBatch(t, sInsBatch, r)
        If bHasMatchRng And r > 0 Then
            ExpandRng(manualFillRng, t.Style, r)
        End If
    End If

    ShowData_match(t, False, lpEnumFld, True, dsFieldsEnum, destTabName, oRule.FillManner.IfClearDataFld, oRule.IsNullLock, oRule.IsUnLock, appendUpdStack)

    ' The unmatched fill runs only without a manual range. It first removes marked local records,
    ' then appends the remaining data below the current rows.
    If Not bHasMatchRng And bFillNotMatched Then '执行未匹配填充
        Rule_delMarkedInLocalDB(t)
        lStartR = t.MaxRn + 1 '有vf时最大行指针不是RecNum
        ShowData_n_(t, False, lpEnumFld & "," & pkColN, dsFieldsEnum, lStartR, destTabName, 0, "", False, False, oRule.IsNullLock, oRule.IsUnLock, False, False, False)
    End If

End Sub

''' <summary>
''' Rows are added to r2 for Ts_0和N行 and columns are added to c2 for Ts_N行; other styles leave rng
''' unchanged. For example, r2=20 with recordNum=3 gives 23.
''' </summary>
Private Sub ExpandRng(ByRef rng As XlRng, ByVal style As CESEnum_TabStyle, ByVal recordNum As Integer)
    With rng

        If style = CESEnum_TabStyle.Ts_0和N行 Then
            .r2 = .r2 + recordNum
        ElseIf style = CESEnum_TabStyle.Ts_N行 Then
            .c2 = .c2 + recordNum
        End If
    End With
End Sub

'insBatch:在每条记录下插入的行数，“,”分隔，冒号为行数、默认为1的行数 例如： 1:1,4:1,6:2
'insNum:插入的总行数（>0才有用）
Private Sub Rule_insBatch(ByRef t As XlTable, ByVal insBatch As String, Optional ByRef insNum As Integer = 0)
    Dim ss() As String
    Dim stRN() As String
    Dim i As Integer
    Dim _insNum As Integer
    Dim tplNum As Integer
    Dim sRId As Integer
    Dim bMerge As Boolean
    Dim bEnabledCalculation As Boolean
    Dim f As Integer

    ' Each entry must have the form template:count, because stRN(1) is read without a check. For
    ' example, "1:1,4:1,6:2" inserts 4 rows in total.
    ss = Split(insBatch, ",")

    bMerge = False
    bEnabledCalculation = False
    Try
        ' Cells are unmerged and calculation is switched off before inserting. The Finally block
        ' restores both, ignores errors from re-merging, and always calls AfterInsertRow.
        bMerge = UnMerge(t) '恢复单元格
        bEnabledCalculation = m_oOperator.EnableCalculation(False)
        _insNum = 0
        For i = 0 To UBound(ss)
            stRN = Split(ss(i), ":")
            tplNum = CInt(stRN(0))
            sRId = CInt(stRN(1))
            ' tplNum is a 1-based offset from the table's first row or column. For example, r1=10
            ' with tplNum=4 gives f=13.
            f = IIf(t.Style = CESEnum_TabStyle.Ts_0和N行, t.Rng.r1, t.Rng.c1) + tplNum - 1

            '复制表格格式行（表格模板为一行或是多行）
            If Not InsertRow(t.Style, t.SheetId, f, sRId, t, f, False, True, False, False) Then
                If m_err.ErrNumber <> 0 Then
                    Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                Else
                    Err.Raise(-1, , "insert row error.")
                End If
            End If
            _insNum = _insNum + sRId
        Next
        insNum = _insNum
        ' Links and form controls are shifted only when insBatch has more than one entry.
        If UBound(ss) > 0 Then
            '添加超链接
            AddLink_InsertRow(t.Style, t.SheetId, IIf(t.Style = CESEnum_TabStyle.Ts_0和N行, t.Rng.r1, t.Rng.c1), _insNum)

            'formcontrol有变更
            AddFormControl_InsertRow(t.Style, t.SheetId, IIf(t.Style = CESEnum_TabStyle.Ts_0和N行, t.Rng.r1, t.Rng.c1), _insNum)
        End If
    Catch ex As Exception
        Throw ex
    Finally
        If bEnabledCalculation Then m_oOperator.EnableCalculation(True)
        Try
            If bMerge Then SetMerge(t) '设置合并
        Catch
        End Try
        m_oOperator.AfterInsertRow()
    End Try

    If _insNum = 0 Then Exit Sub

    ' MaxRn grows by the inserted count so that later appends start after the new rows.
    t.MaxRn = t.MaxRn + _insNum
End Sub

''' <summary>
''' Deletes the local table's rows whose kk equals m_sKk and whose mark is 1. The table name is
''' taken from t.LocalName.
''' </summary>
Private Sub Rule_delMarkedInLocalDB(ByRef t As XlTable)

    Dim ps2 As CLDBCommon.cESParams
    ps2 = New CLDBCommon.cESParams
    ps2.SetText(0, "kk", m_sKk, False, False, Nothing)
    Dim sSql As String
    '删除标记的记录
    sSql = "delete from " & t.LocalName & " where kk=? and mark=1 "
    m_oDbaLocal.ExecSql(sSql, ps2, Nothing, False, Nothing)

End Sub

''' <summary>
''' Fills a rule without a match operation from lStartR onward, clears the data fields first when
''' IfClearDataFld is set, and clears old leftover rows afterwards.
''' </summary>
Private Sub Rule_fillNoMatch_(ByRef oRule As cRuleQry, ByRef hFldCleared As Dictionary(Of String, Integer), ByRef lStartR As Integer, Optional appendUpdStack As Boolean = False)
    Dim op As Enum_RuleFillOp
    Dim synched As Boolean

    Dim nTabN As Integer
    Dim t2 As XlTable 'n行表
    Dim t As XlTable

    Dim lpEnumFld As String = "", dsFieldsEnum As String = "", pkColN As String = "", srcTabName As String = "", destTabName As String = ""
    Dim isBySame As Boolean, byIdColName As Boolean


    GetRuleInfo(oRule, lpEnumFld, op, dsFieldsEnum, destTabName, byIdColName, isBySame, srcTabName, pkColN)

    t = Me.m_oXlTabs.Item(oRule.DestTabLocalName)
    If t.IsCross And oRule.FillManner.IfClearDataFld Then
        ' A cross table's first row is a separate table named "T<TabId>_0", and all of its fields
        ' are cleared.
        t2 = Me.m_oXlTabs.Item("T" & t.TabId & "_0") '第一行
        Rule_clearFlds(hFldCleared, t2, t2.FldsList, op, False, Nothing, lStartR, t.Style, False, destTabName) '清空字段（除目的表格中所有不同的不能删除的字段）
    End If
    '交叉表第一行已清空，需要清空其他字段（不在主表中，但在目的表格中，可以被清空的字段）
    If Len(srcTabName) > 0 And oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, srcTabName, op, False, Nothing, lStartR, CESEnum_TabStyle.Ts_0和N行, False, destTabName)

    ' synched is never assigned, so False is passed.
    ShowData_n_(t, synched, lpEnumFld, dsFieldsEnum, lStartR, destTabName, 0, "", oRule.FillManner.IfDelRow, False, oRule.IsNullLock, oRule.IsUnLock, False, False, appendUpdStack) '填充数据

    nTabN = t.RecNum

    ' If lStartR is still at or below RecNum after the fill, the lower rows hold old data. They
    ' are cleared only when rows are not being deleted.
    If lStartR <= nTabN Then '有旧数据需要展示
        If Not oRule.FillManner.IfDelRow And oRule.FillManner.IfClearDataFld Then Rule_clearFlds(hFldCleared, t, PubFunc.SetMinus(lpEnumFld, dsFieldsEnum, ","), op, False, Nothing, lStartR, CESEnum_TabStyle.Ts_0和N行, False, destTabName) '清空剩余行中的数据
    End If


End Sub
#End Region

End Class
