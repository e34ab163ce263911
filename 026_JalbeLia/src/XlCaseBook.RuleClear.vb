' Moves worksheet values into the local database and clears ranges, drop-down records and pictures
' when rules fire on a case workbook. Rule_GetRepVar reads an XML list of tables and fields,
' checks that each field exists in m_oXlTabs and is active, and passes the result to
' Xl_2_localDb_1 or Xl_2_localDb_nx. Rule_clearFlds narrows each field's range and hands it to
' Rule_clearRng, which clears cells through m_oOperator and then removes picture rows or
' drop-downs. Rule_clearDD and FldNextWftActorToLocalDB work on m_oDbaLocal, and every SQL
' statement is scoped to the case key m_sKk.
Imports ADODB
Imports System.Runtime.InteropServices
Imports ESSQL
Imports CLDBCommon.cESFunc
Imports ESCommonCacheInterface
Imports ESFormCtl
Imports CLDBCommon
Imports ESBusEnvInterface
Imports ClESNfs
Imports ESBasicClass
Imports ClOpenDb
Imports ClESBarCode
Imports System.Xml
Imports ESFpCore
Imports CLDefComn
Imports SpireHelper
Imports ESDm
Partial Friend Class XlCaseBook
    Inherits XlBook
#Region "规则 传递表规则 基础变量 getvars"
    ''' <summary>
    ''' Node without children: "id" holds comma-separated table indexes and "fid" holds
    ''' "tableIdx|fieldId" pairs. Node with children: one table, with each child naming a field.
    ''' Only fields that exist and have Status set are written. When hasMatchRng is set, the range
    ''' limit applies only to the table whose TabId equals tId.
    ''' </summary>
    Friend Sub Rule_GetRepVar(ByVal repVarXml As String, Optional ByVal tId As Integer = 0, Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing, Optional ruleExecCon As Boolean = False)
        '输入：任务包调整定义 RepVarXml
        '根据poTabs中的当前值，在 tabs 中加入相应表的原始数据（未经调整的数据）
        If Len(repVarXml) = 0 Then Exit Sub
        ' Prompt-cell styling is removed for the whole load, and the Finally block restores it
        ' even when a table is missing and an error is raised.
        m_oOperator.ClearStyleOfFillPromptCell_All()
        Try
        m_oXml.LoadXml( repVarXml )
        For Each oRpNode As XmlElement In m_oXml.DocumentElement.ChildNodes
            If Not oRpNode.HasChildNodes Then
                '针对分表外键的情况，一个node表示  多个表 但是同一个子表
                Dim sTabIdxs() As String = Split(oRpNode.GetAttribute("id"), ",")
                Dim sFldPoss() As String =  Split(oRpNode.GetAttribute("fid"), ",")
                ' One entry per table index, starting as an empty field list. A repeated index in
                ' "id" makes Add throw.
                Dim hFldIds As Hashtable = New Hashtable()
                For Each sTabIdx_ As String In sTabIdxs
                    hFldIds.Add(sTabIdx_ , "")
                Next

                ' Example: id="3,4" and fid="3|a,4|b" give T3 the list "a" and T4 the list "b",
                ' provided both fields exist and are active.
                For Each sFldPos As String In sFldPoss
                    Dim sAStr() As String = Split(sFldPos, "|")
                    Dim sTabIdx As String = sAStr(0)
                    Dim sFldId As String = sAStr(1)
                    Dim fldTabIdx As String = "T" & sTabIdx
                    Dim oTab As XlTable = m_oXlTabs.Item(fldTabIdx)
                    If oTab Is Nothing Then Continue For
                    Dim oFld As XlField = oTab.Item(sFldId)
                    If oFld Is Nothing Then Continue For
                    If Not oFld.Status Then Continue For
                    hFldIds(sTabIdx) = PubFunc.AppItemToList(sFldId, hFldIds(sTabIdx))
                Next
                For I As Integer = 0 To UBound(sTabIdxs) '针对每个分表开发， sFldPoss对应同样的记录
                    Dim fldTabIdx As String = "T" & sTabIdxs(I)
                    If m_oXlTabs.Exists(fldTabIdx) = False Then
                        ' The error message takes the I-th word of the space-separated "name"
                        ' attribute, so names are expected to line up with the ids.
                        Err.Raise(-1, , ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28606"), Split(oRpNode.GetAttribute("name"), " ")(I)))
                    End If
                    Dim oTab As XlTable = m_oXlTabs.Item(fldTabIdx)
                    Dim fldIds As String = hFldIds( sTabIdxs(I))
                    ' A table whose pairs were all skipped still gets passed on, with an empty
                    ' field list.
                    Xl_2_localDb_1(oTab,  fldIds)
                Next I
            Else
                Dim tSeqId As Integer = oRpNode.GetAttribute("id")
                Dim fldTabSeqIdx As String = "T" & tSeqId
                Dim fldIds = ""
                ' A headMark attribute selects a head/line variant of the table, keyed as
                ' "T<id>_<headMark>".
                If Not oRpNode.Attributes.GetNamedItem("headMark") Is Nothing Then
                    fldTabSeqIdx = fldTabSeqIdx & "_" & oRpNode.GetAttribute("headMark")
                End If
                Dim oTab As XlTable
                If m_oXlTabs.Exists(fldTabSeqIdx) Then
                    oTab = m_oXlTabs.Item(fldTabSeqIdx)
                    For Each fldNode As XmlElement In oRpNode.ChildNodes '针对每个字段
                        ' Ids of zero or less are skipped. A non-numeric or empty id makes the
                        ' Double conversion throw.
                        If CType(fldNode.GetAttribute("id"), Double) <= 0 Then Continue For
                        Dim fldIdx As String = "F" & fldNode.GetAttribute("id")
                        Dim oFld As XlField = oTab.Item(fldIdx)
                        Dim blnCon As Boolean = (oFld Is Nothing) = False
                        If blnCon Then blnCon = oFld.Status
                        If blnCon Then fldIds = PubFunc.AppItemToList( fldIdx, fldIds)

                    Next
                    ' A False result is turned into a raised error that carries m_err's number and
                    ' text.
                    If Xl_2_localDb_nx(oTab, fldIds, hasMatchRng And oTab.TabId = tId, rngLimit, ruleExecCon, False)=False Then _
                        Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                Else
                    For Each fldNode As XmlElement In oRpNode.ChildNodes '针对每个字段
                        If CType(fldNode.GetAttribute("id"), Double) <= 0 Then Continue For
                        fldIds = PubFunc.AppItemToList("F" & fldNode.GetAttribute("id"), fldIds)
                    Next
                    ' 可能是分多个表，分主子表，分头行 列多个表 
                    For i As Integer = 0 To 2 '根据结果表的情况看是不是do

                        fldTabSeqIdx = "T" & tSeqId & "_" & i
                        If m_oXlTabs.Exists(fldTabSeqIdx) = False Then
                            Err.Raise("-1", , ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28607"), oRpNode.GetAttribute("name")))
                        End If
                        oTab = m_oXlTabs.Item(fldTabSeqIdx)
                        Dim fldIds2 As String = ""
                           If Len(fldIds) > 0 Then
                            Dim aFldIds() As String = Split(fldIds, ",")
                            For J As Integer = 0 To UBound(aFldIds)
                                Dim oFld As XlField = oTab.Item(aFldIds(J))
                                If (oFld Is Nothing) = False Then
                                    If (oFld.Status) Then
                                        fldIds2 = PubFunc.AppItemToList(aFldIds(J), fldIds2)
                                    End If
                                End If
                            Next
                        End If
                        If Len(fldIds2) > 0 Then
                            ' Fields already taken by this split table are removed from the shared
                            ' list, so a later split table cannot claim the same field. Example:
                            ' "F1,F2,F3" minus "F1" leaves "F2,F3" for T<id>_1.
                            fldIds = PubFunc.SetMinus(fldIds, fldIds2, ",")
                        End If
                        If  Xl_2_localDb_nx(oTab, fldIds2, hasMatchRng And oTab.TabId = tId, rngLimit, ruleExecCon, False)=False Then _
                            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                    Next
                End If
            End If
        Next
        Finally
            m_oOperator.SetStyleOfFillPromptCell_All () 
        End Try
    End Sub  

    ''' <summary>
    ''' Clears each listed field. A field already present in hFldCleared is skipped. startRn and
    ''' rcFlag shift the starting row or column, and when the field's value changes its trigger rule
    ''' is queued.
    ''' </summary>
    Private Sub Rule_clearFlds(ByRef hFldCleared As  Dictionary(Of String, Integer), ByRef t As XlTable, clearFlds As String, Optional fillOp As Enum_RuleFillOp = Enum_RuleFillOp.RuleClear, Optional ByVal hasMatchRng As Boolean = False, _
    Optional ByRef rngLimit As XlRng = Nothing, Optional ByVal startRn As Integer = 1, Optional rcFlag As CESEnum_TabStyle =  2, Optional ByVal withDD As Boolean = False, Optional ByVal lockFlds As String="")
        Dim blnFldLock As Boolean
             If Len(clearFlds) = 0 Then Exit Sub
            Dim sAFldToClear() As String = Split(clearFlds, ",")
            For I As Integer = 0 To UBound(sAFldToClear)
                Dim fldIdx As String = sAFldToClear(I)
                If (hFldCleared.ContainsKey(fldIdx)) Then Continue For
                Dim oFld As XlField = t.Item(fldIdx)
                ' The range is cloned so the trimming below never changes the field's own Rng.
                Dim sngRng As XlRng = oFld.Rng.Clone()
                If t.Style <> 1 Then

                     ' Style 2 tables are trimmed by rows, style 3 by columns and style 4 by both,
                     ' intersecting with rngLimit. rngLimit must be set whenever hasMatchRng is
                     ' True.
                     If hasMatchRng Then 
                        If t.Style = 2 Then
                            sngRng.r1 = Max(sngRng.r1, rngLimit.r1)
                            sngRng.r2 = Min(sngRng.r2, rngLimit.r2)
                        ElseIf t.Style = 3 Then
                            sngRng.c1 = Max(sngRng.c1, rngLimit.c1)
                            sngRng.c2 = Min(sngRng.c2, rngLimit.c2)
                        ElseIf t.Style = 4 Then
                            sngRng.r1 = Max(sngRng.r1, rngLimit.r1)
                            sngRng.r2 = Min(sngRng.r2, rngLimit.r2)
                            sngRng.c1 = Max(sngRng.c1, rngLimit.c1)
                            sngRng.c2 = Min(sngRng.c2, rngLimit.c2)
                        End If
                    ElseIf startRn > 1 AndAlso (fillOp <> Enum_RuleFillOp.RuleAppend And fillOp <> Enum_RuleFillOp.RuleAppendClear) Then
                        If t.Style = 2 Or (t.Style = 4 And rcFlag = 2) Then
                            sngRng.r1 += startRn - 1
                        ElseIf t.Style = 3 Or (t.Style = 4 And rcFlag = 3) Then
                            sngRng.c1 += startRn - 1
                        ElseIf t.Style = 4 Then
                        End If
                    End If
                End If
                 ' Because Not binds before And, and And before Or, the cells are unlocked when
                 ' the field is neither locked nor hidden, or when it is linked. BaseType 6 asks
                 ' for pictures to be cleared, and blnFldLock receives the changed-value flag.
                 Rule_clearRng(fillOp, sngRng, Not oFld.isLock And Not oFld.isHidden Or oFld.LinkType <> 0, t.Style = 1, oFld.BaseType = 6,  oFld.LinkType <> 0,  withDD, blnFldLock)
                ' Trigger rules are queued only under the same conditions that make Rule_clearRng
                ' clear with cache: RuleClear, or RuleAppend with withDD.
                If blnFldLock And Len(oFld.triggerRule)>0 _
                   And (fillOp = Enum_RuleFillOp.RuleClear Or (fillOp = Enum_RuleFillOp.RuleAppend And withDD)) Then
                   AppendTriggerRules( oFld.fldId, oFld.triggerRule)
                End If
             Next
    End Sub
    ''' <summary>
    ''' clearFlds names a single field here. Deletes that field's drop-down reference rows for the
    ''' case, then removes drop-down definitions and values that no reference still uses.
    ''' </summary>
    Private Sub Rule_clearDD(ByRef t As XlTable, clearFlds As String, Optional hasMatchRng As Boolean = False,  Optional ByRef rngLimit As XlRng = Nothing)
        Dim r1 As Integer
        Dim c1 As Integer
        Dim r2 As Integer
        Dim c2 As Integer
        Dim fld As XlField = t.Item(clearFlds)
        ' The bounds are converted to 1-based offsets inside the field. Example: field rows 10 to
        ' 30 with a limit of rows 15 to 20 gives r1=6 and r2=11.
        If t.Style <> 1 Then
            If hasMatchRng Then 
                If t.Style = 2 Then
                    r1 = Max(fld.Rng.r1, rngLimit.r1) - fld.Rng.r1 + 1
                    r2 = Min(fld.Rng.r2, rngLimit.r2) - fld.Rng.r1 + 1
                ElseIf t.Style = 3 Then
                    c1 = Max(fld.Rng.c1, rngLimit.c1) - fld.Rng.c1 + 1
                    c2 = Min(fld.Rng.c2, rngLimit.c2) - fld.Rng.c1 + 1

                ElseIf t.Style = 4 Then
                    r1 = Max(fld.Rng.r1, rngLimit.r1) - fld.Rng.r1 + 1
                    r2 = Min(fld.Rng.r2, rngLimit.r2) - fld.Rng.r1 + 1
                    c1 = Max(fld.Rng.c1, rngLimit.c1) - fld.Rng.c1 + 1
                    c2 = Min(fld.Rng.c2, rngLimit.c2) - fld.Rng.c1 + 1
                End If
            End If
        End If
        Dim sSql As String = "delete from case_dd_rf where kk='" & m_sKk & "' and rtfId=" & fld.fldId
        ' The bounds stay 0 when there is no match range or the table is style 1, and then every
        ' row and column of the field is deleted.
        If r1 > 0 Then
            sSql = sSql & " and (rn>=" & r1 & " and rn<=" & r2 & ")"
        End If
        If c1 > 0 Then
            sSql = sSql & " and (cn>=" & c1 & " and cn<=" & c2 & ")"
        End If
        m_oDbaLocal.ExecSql(sSql)
        ' Each orphan cleanup runs only when the step before it actually deleted rows. case_dd
        ' goes first, then case_dd_v, which depends on case_dd.
        If m_oDbaLocal.affectedRows > 0 Then
            sSql = "delete from case_dd where kk='" & m_sKk & "' and not exists (select * from case_dd_rf f where case_dd.kk=f.kk " & _
            "and case_dd.cboName=f.cboName) "
            m_oDbaLocal.ExecSql(sSql)
            If m_oDbaLocal.affectedRows > 0 Then
                sSql = "delete from case_dd_v where kk='" & m_sKk & "' and not exists (select * from case_dd d where d.kk=case_dd_v.kk " & _
                "and d.cboName=case_dd_v.cboName) "
                m_oDbaLocal.ExecSql(sSql)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the cells through m_oOperator. For RuleClear it also deletes case_pic rows for the
    ''' pictures removed, and for the append operations it clears drop-downs. valChanged reports
    ''' back whether a value changed.
    ''' </summary>
    Private Sub Rule_clearRng(ByRef fillOp As Enum_RuleFillOp, ByRef xlRng As XlRng, ByVal unlockRng As Boolean, _
                              ByVal isSingleCell As Boolean, clearPic As Boolean,   Optional withLink As Boolean= False,  Optional withDD      As Boolean = False, Optional ByRef valChanged As Boolean = False)
        ' Cache handling is used for RuleClear, or for RuleAppend when drop-down data is included.
        Dim blnWithCache As Boolean =   fillOp = Enum_RuleFillOp.RuleClear   
        If Not blnWithCache Then blnWithCache = fillOp = Enum_RuleFillOp.RuleAppend And withDD 
        Dim clearedFlds As String = ""
        m_oOperator.ClearRngVal(xlRng.sheetIdx, xlRng.r1, xlRng.r2, xlRng.c1, xlRng.c2, unlockRng, isSingleCell, clearPic, clearedFlds, withLink, valChanged,  blnWithCache)

        If fillOp = Enum_RuleFillOp.RuleClear Then
            If clearPic = True And Len(clearedFlds) > 0 Then
                Dim sAPic() As String
                Dim sAInf() As String
                sAPic = Split(clearedFlds, ",")
                For I As Integer = 0 To uBound(sAPic)
                    ' Each entry in clearedFlds is read as "name:row:column" and deletes the
                    ' case_pic row that matches it.
                    sAInf = Split(sAPic(I), ":")
                    m_oDbaLocal.ExecSql("delete from case_pic where kk='" & m_sKk & "' and name = '" & sAInf(0) & "' and r = " & sAInf(1) & " and c = " & sAInf(2))
                Next
            End If
        ElseIf fillOp = Enum_RuleFillOp.RuleAppend Or fillOp = Enum_RuleFillOp.RuleAppendClear Then
            m_oOperator.ClearRngDropDown(xlRng.sheetIdx, xlRng.r1, xlRng.r2, xlRng.c1, xlRng.c2)
        End If
    End Sub

#End Region

#Region "公共函数————" 
    ''' <summary>
    ''' Returns True only when the table is not single-cell, rng is set, and the top-left cell of
    ''' rng falls inside a field whose "F&lt;id&gt;" belongs to t.
    ''' </summary>
    Friend Function Rule_rngInDestTab_(ByRef rng As XlRng, ByRef t As XlTable) As Boolean
        Rule_rngInDestTab_ = False
        If t.Style = 1 Then Exit Function
        If Not rng Is Nothing Then
            Dim fldId As Integer
            Dim c1 As Integer, r1 As Integer
            r1 = rng.r1 : c1 = rng.c1
            Dim oFld As Object
            ' The top-left cell is passed as both corners, so only that one cell is checked.
            If CheckCellInFld(rng.sheetIdx, r1, c1, r1, c1, fldId, "") Then
                oFld = t("F" & fldId)
                If Not oFld Is Nothing Then
                    Rule_rngInDestTab_ = True
                    Exit Function
                End If
            End If
        End If
    End Function
    Private Sub Rule_getThisRC_(ByVal xlTab As XlTable, ByRef thisSheet As Integer, ByRef thisR1 As Integer, ByRef thisC1 As Integer, ByRef thisR2 As Integer, ByRef thisC2 As Integer)
        Dim c2 As Integer, r2 As Integer

        If xlTab.Style = 1 Then Exit Sub
        If Not ActiveRng Is Nothing Then
            Dim fldId As Integer
            Dim c1 As Integer, r1 As Integer
            r1 = ActiveRng.r1 : c1 = ActiveRng.c1
            Dim oFld As Object
            If CheckCellInFld(ActiveSheetId, r1, c1, r2, c2, fldId, "") Then
                oFld = xlTab("F" & fldId)
                If Not oFld Is Nothing Then
                 End If
            End If
        End If
    End Sub

#End Region

#Region "案件表处理 "

    ''' <summary>
    ''' Writes the fields that the next workflow actor needs from every table into the local
    ''' database, inside a transaction. A transaction is opened only if none was already active.
    ''' </summary>
    Public Function FldNextWftActorToLocalDB(wftId As Integer, rcId As String, kk As String) As Boolean
        Dim hadTran As Boolean  = False
        Try
            m_err.Reset()
            ' Records whether the caller already holds a transaction, so this method commits or
            ' rolls back only a transaction it opened itself.
            hadTran = m_oDbaLocal.inTrans
            '首先找到下个actor 的 fldAcl  competency core
            Dim fldIdNeedGet as string = ""
            If g_oEMnew.GetFldIdNextWftActor(wftId, fldIdNeedGet) = False Then
                '出错
                Throw New Exception( g_oEMnew.ErrDescription )
            End If
            ' No fields are needed, so the method returns True without writing anything.
            If fldIdNeedGet = "" Then
                FldNextWftActorToLocalDB = True 
                Exit Function
            End If
            Dim fldIds() As String = Split(fldIdNeedGet ,",")
            If  hadTran = False Then m_oDbaLocal.BeginTrans ()
            '获取案件记录
            Dim tid as integer
            Dim sFldIds as string = ""

            Dim oXlTab As XlTable
            ' Tables are indexed from 1. A field id can match in several tables, and each table
            ' gets its own list of "F<id>" keys.
            For I As Integer = 1 To m_oXlTabs.Count
                oXlTab = m_oXlTabs.Item( I)
                sFldIds = ""
                For J As Integer = 0 To UBound(fldIds)
                    tid = CType(fldIds(J), Integer)
                    If oXlTab.Item("F" & tid) Is Nothing = False Then
                       sFldIds = PubFunc.AppItemToList( "F" & tid, sFldIds)
                    End If 
                Next
                If sFldIds <> "" Then
                    If oXlTab.Style = 1 Then
                        ' Single-cell tables are written in full, because the field list is not
                        ' passed.
                        Xl_2_localDb_1( oXlTab, "")
                    Else
                        If Xl_2_localDb_nx ( oXlTab,  sFldIds, False, Nothing ) = False Then _
                            Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                    End If
                End If
             Next 
            ' Committing ends the transaction, so the rollback in Finally only runs when an error
            ' left the transaction open.
            If  hadTran = False AndALso m_oDbaLocal.inTrans Then m_oDbaLocal.CommitTrans()
            FldNextWftActorToLocalDB = True
        Catch ex As System.Runtime.InteropServices.COMException
            ' COM errors keep their code, and all other exceptions are raised with -1.
            Err.Raise(ex.ErrorCode, , ex.Message)
        Catch ex As System.Exception
            Err.Raise(-1, , ex.Message)
        Finally
            If Not hadTran AndAlso m_oDbaLocal.inTrans Then m_oDbaLocal.RollbackTrans()
        End Try
    End Function

#End Region

End Class
