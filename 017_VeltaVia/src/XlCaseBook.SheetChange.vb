' Handles an edit to a cell in a case workbook. SheetChange finds the field under the edited cell
' and puts back or clears values in fields the user may not change. It then gathers the rules,
' auto-ID fields and barcode fields that the edited field and any other pasted cells trigger, and
' CreTriggerObjs runs them. GetTriggerObjs fills the shared dictionaries and table lists and also
' queues sub-table insert entries in m_oRuleInsDetailsWaiting, which RuleInsDetail_Apply runs and
' then empties. m_oActV holds the value the active cell had before the edit. Option Compare Text
' makes plain string comparisons case-insensitive.
Option Compare Text
Imports System.Runtime.InteropServices
Imports System
Imports ESCore
Imports ESFpCore
Imports CLDBCommon
Imports CLDBCommon.Action
Imports ESMbCoreObj
Imports Spire.Xls
Imports VeltaVia.Action
Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "Variables"
#End Region
    ''' <summary>
    ''' 模板处理单元
    ''' </summary>
    Friend Sub SheetChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal isSingleCell As Boolean)
        '获取变化单元格对应的字段
        Dim ob As XlTable = Nothing
        Dim [of] As XlField = Nothing
        Dim ots As CESEnum_TabStyle = CESEnum_TabStyle.simple
        ' Only the top-left cell (r1,c1) is checked; the call also sets the field, the table style
        ' and the table by reference, and a False result means the cell lies in no field.
        Dim bExistsFld As Boolean = CheckCellInFld(sheetId, r1, c1, r1, c1, [of], ots, ob, False, False, Nothing)
        '此单元没有对应的字段 或者 字段不可用
        If bExistsFld = False Then Exit Sub
        ' The field must be set and have a True Status before any trigger runs.
        bExistsFld = Not [of] Is Nothing
        If bExistsFld Then
            bExistsFld = [of].Status
        End If
        If bExistsFld = False Then Exit Sub
        ' GetTriggerObjs fills these dictionaries through GetFldsAutoId, one for auto-ID fields
        ' and one for barcode fields, and CreTriggerObjs later joins their contents into field
        ' strings.
        Dim hTabs As New Dictionary(Of String, String), hBarcodeTabs As New Dictionary(Of String, String)
        Dim autoIdTabs As String = ""
        Dim barcodeTabs As String = ""
        '非只读字段 || 是只读字段但关联非触发新记录 || 有自动化ID-->执行触发器
        '隐藏字段不执行（包括关联隐藏字段）
        If (([of].StdType = CESEnum_StdType.stdTree OrElse [of].StdType = CESEnum_StdType.stdList OrElse [of].StdType = CESEnum_StdType.stdInfoCollection) AndAlso [of].StdMia = False) _
            OrElse ([of].LinkType <> Enum_LinkType.NoLink AndAlso [of].CtlType = CESxlEnum_ctlType.eXlReadOnly) _
            OrElse [of].CtlType = CESxlEnum_ctlType.eXlHidden _
            OrElse [of].triggerAutoId <> "" _
            OrElse (g_oHome.UseFingerPrint AndAlso [of].InputFingerPrint) _
            OrElse [of].BaseType = CESEnum_BaseType.FingerPrint _
            OrElse ([of].BaseType = CESEnum_BaseType.Barcode AndAlso [of].m_oFldStdList.Count > 0 AndAlso [of].m_oFldStdList.Item(0).BarcodeMia = False) _
            OrElse [of].locType <> CESEnum_LocType.LetField Then
            '隐藏字段还原单元格值
            Dim sActV As String = m_oOperator.ActV(sheetId, r1, c1)
            ' Binary comparison is needed because Option Compare Text would treat a change in
            ' letter case only as no change. For a locked kind of field (a tree, list or
            ' info-collection field without StdMia and with a non-empty value, a read-only linked
            ' field, a hidden field, a fingerprint field or a barcode field), any real change is
            ' undone.
            If StrComp(sActV, CStr(m_oActV), CompareMethod.Binary) <> 0 AndAlso ((Len(sActV) > 0 AndAlso (([of].StdType = CESEnum_StdType.stdTree OrElse [of].StdType = CESEnum_StdType.stdList OrElse [of].StdType = CESEnum_StdType.stdInfoCollection) AndAlso [of].StdMia = False)) _
                OrElse ([of].LinkType <> Enum_LinkType.NoLink AndAlso [of].CtlType = CESxlEnum_ctlType.eXlReadOnly) _
                OrElse [of].CtlType = CESxlEnum_ctlType.eXlHidden _
                OrElse (g_oHome.UseFingerPrint AndAlso ([of].InputFingerPrint OrElse [of].BaseType = CESEnum_BaseType.FingerPrint)) _
                OrElse [of].BaseType = CESEnum_BaseType.Barcode) Then
                '此单元格新值<>旧值
                If Not m_bOnGetFingerPrintValue = True Then
                    ' Errors while writing the cell back are skipped, so the event state below is
                    ' still restored.
                    On Error Resume Next
                    ' DisableEvent reports whether events were on, so writing the old value does
                    ' not call SheetChange again, and events are turned back on only if they were
                    ' on before.
                    Dim bEnableEventFlag As Boolean = DisableEvent()
                    m_oOperator.ActV(sheetId, r1, c1, m_oActV)
                    If (Len(sActV) = 0 And ([of].BaseType = CESEnum_BaseType.ImageField Or [of].LinkType <> Enum_LinkType.NoLink)) Then
                        m_oOperator.ClearActV(sheetId, r1, c1)
                    End If
                    If bEnableEventFlag = True Then EnableEvent()
                    ' A reverted edit fires no triggers; while m_bOnGetFingerPrintValue is True
                    ' this branch is skipped and the triggers still run.
                    Exit Sub
                End If
            ElseIf Len(sActV) > 0 And sActV = CStr(m_oActV) And [of].triggerAutoId = "" Then
                Exit Sub '新旧值一样
            ElseIf Len(sActV) = 0 Then
                If [of].BaseType = CESEnum_BaseType.ImageField Or [of].LinkType <> Enum_LinkType.NoLink Then
                    '使用私有的设置单元格值方法，避免改变单元格背景色为黄色
                    m_oOperator.ClearActV(sheetId, r1, c1)
                End If
            ElseIf [of].locType <> CESEnum_LocType.LetField Then
                m_oOperator.ActV(sheetId, r1, c1, "") '结构化字段内容只能靠老库传入，不允许用户输入
            End If
        End If
        '获取单元格变更后的值，将数据传给后台
        Dim oLocRng As New XlRng
        Dim sFldStdAcs As String = ""
        Dim sFldCustom As String = ""
        '条码类型的处理
        If [of].StdType = CESEnum_StdType.std2dBarcode AndAlso [of].m_oFldStdList.Count > 0 AndAlso [of].m_oFldStdList.Item(0).BarcodeMia Then
            '设置了不允许修改
            Dim sBarcode As String = m_oOperator.ActV(sheetId, r1, c1)
            If Len(sBarcode) > 0 Then
                DecodeBarcode("", r1, c1, [of], Nothing, hTabs, sFldStdAcs, hBarcodeTabs, barcodeTabs, sBarcode)
            End If
        End If
        ' Gathers the triggers of the edited field itself before any other pasted cells are
        ' scanned.
        Call GetTriggerObjs(ob.LocalName, [of], hTabs, sFldStdAcs, hBarcodeTabs, barcodeTabs)
        If isSingleCell Then
            oLocRng.SetRng(r1, c1, r2, c2, ob.SheetId)
        Else
            Dim nMaxR As Integer, nMinR As Integer, nMaxC As Integer, nMinC As Integer
            Dim r As Integer, c As Integer
            ' For a multi-cell paste, oLocRng becomes the range the triggers use, and nMinR..nMaxR
            ' and nMinC..nMaxC become the cells scanned for more fields; when the minimum exceeds
            ' the maximum, the scan runs zero times.
            If ots = CESEnum_TabStyle.simple Then
                oLocRng.SetRng(r1, c1, r2, c2, ob.SheetId)
                nMinR = r1
                nMaxR = r2
                nMinC = c1
                nMaxC = c2
            ElseIf ots = CESEnum_TabStyle.byRow Then
                ' Row-style table: only row r1 is scanned, to the right of the edited field. For
                ' example, a field at columns 2–3 with a paste over columns 2–6 scans columns 4 to
                ' 6.
                oLocRng.SetRng(r1, [of].Rng.c1, r2, [of].Rng.c2, ob.SheetId)
                nMinR = r1
                nMaxR = r1
                nMinC = [of].Rng.c2 + 1
                nMaxC = c2
            ElseIf ots = CESEnum_TabStyle.byCol Then
                ' Column-style table: only column c1 is scanned, below the edited field's rows.
                oLocRng.SetRng([of].Rng.r1, c1, [of].Rng.r2, c2, ob.SheetId)
                nMinR = [of].Rng.r2 + 1
                nMaxR = r2
                nMinC = c1
                nMaxC = c1
            Else
                ' Cross table: the range is the overlap of the field's range and the pasted range,
                ' and no further cells are scanned.
                oLocRng.SetRng(Max([of].Rng.r1, r1), Max([of].Rng.c1, c1), Min([of].Rng.r2, r2), (Min([of].Rng.c2, c2)), ob.SheetId)
            End If
            '交叉表只用粘贴范围
            If ots <> CESEnum_TabStyle.cross Then
                For r = nMinR To nMaxR
                    For c = nMinC To nMaxC
                        ' Each match sets [of], ots and ob again, so after the loop they refer to
                        ' the last field found.
                        If CheckCellInFld(sheetId, r, c, r, c, [of], ots, ob, False, False, Nothing) Then
                            Call GetTriggerObjs(ob.LocalName, [of], hTabs, sFldStdAcs, hBarcodeTabs, barcodeTabs)
                        End If
                    Next
                Next
            End If
        End If
        ' sFldStdAcs is passed as the auto-ID table list, and manualFill is True so that later
        ' steps use oLocRng as the pasted area.
        CreTriggerObjs(hTabs, sFldStdAcs, hBarcodeTabs, barcodeTabs, True, oLocRng)
        ' Stores the new value as the baseline for the next change to this cell.
        m_oActV = m_oOperator.ActV(sheetId, r1, c1) '记录单元格的新值
    End Sub

    Private Sub RuleInsDetail_Apply()
        ' Collects the rule names of all queued insert entries into one list, runs them in a
        ' single ExecURule call, and then drops the queue.
        If Not m_oRuleInsDetailsWaiting Is Nothing AndAlso m_oRuleInsDetailsWaiting.Count > 0 Then
            Dim sResult As String = "", bHasError As Boolean = False, sRuIds As String = ""
            '有新增子表接口待执行
            For Each oRuleInsDetailWaiting As cRuleInsDetail In m_oRuleInsDetailsWaiting
                AppItemToList(oRuleInsDetailWaiting.RuleName, sRuIds)
            Next
            ExecURule(sRuIds, sResult, bHasError)
            m_oRuleInsDetailsWaiting = Nothing
        End If
    End Sub
    Private Sub CreTriggerObjs(ByRef hTabs As Dictionary(Of String, String), ByVal autoIdTabs As String, _
                               ByRef hBarcodeTabs As Dictionary(Of String, String), ByVal barcodeTabs As String, _
                               Optional ByVal manualFill As Boolean = False, Optional ByVal manualFillRng As XlRng = Nothing, Optional ByVal triggerRule As Boolean = True)
        ' Set only when this call unprotected the book, so that Finally protects the book again
        ' only in that case.
        Dim bUnProtect As Boolean = False

        Try
            ' The order is: queued rules first, then auto-ID generation, then the rules that
            ' depend on those fields, and finally barcode creation.
            If Not m_oRuleAgent.IsEmpty Then
                If triggerRule Then
                    '7,8 执行规则
                    If Not bUnProtect Then bUnProtect = UnProtectBook()
                    Rule_Apply("", False, False, manualFill, manualFillRng, hTabs, autoIdTabs, hBarcodeTabs, barcodeTabs)
                End If
            End If

            Dim sFlds As String
            If hTabs.Count > 0 Then
                ' The dictionary is joined with ';' and ':' as separators into the field string
                ' that CreAutoIdByBindChg and GetTriggerRulesOnFlds expect.
                sFlds = ModESClient.JoinHash(hTabs, ";", ":")
                If Not String.IsNullOrEmpty(sFlds) Then
                    If Not bUnProtect Then bUnProtect = UnProtectBook()
                    '7,8 
                    CreAutoIdByBindChg(sFlds, autoIdTabs, manualFill, manualFillRng)

                    ' Runs after the auto-IDs exist, so rules based on those fields see the
                    ' generated values.
                    GetTriggerRulesOnFlds(sFlds, hTabs, autoIdTabs, hBarcodeTabs, barcodeTabs)
                End If
            End If

            If hBarcodeTabs.Count > 0 Then
                sFlds = ModESClient.JoinHash(hBarcodeTabs, ";", ":")
                If Not String.IsNullOrEmpty(sFlds) Then
                    If Not bUnProtect Then bUnProtect = UnProtectBook()
                    '7,8 
                    CreBarcodeByBindChg(sFlds, barcodeTabs, manualFill, manualFillRng)
                End If
            End If

        Catch ex As Exception
            ' Any failure comes back as an ESCustomedException with code -988 that keeps the
            ' original message.
            Throw New ESCustomedException(ex.Message, -988)
        Finally
            If bUnProtect Then ProtectBook()
        End Try
    End Sub

    '解析字段后的表、列范围, 获取表名、自动化ID、规则ID
    Private Sub GetTriggerObjs(ByVal tabName As String, ByRef f As XlField, ByRef hTabs As Dictionary(Of String, String), ByRef autoIdTabs As String, ByRef hBarcodeTabs As Dictionary(Of String, String), ByRef barcodeTabs As String, Optional ByVal exceptDestTable As String = "")
        ' Setting this local copy to Nothing at the end does not clear the caller's field.
        Dim [of] As XlField = f
        If Not String.IsNullOrEmpty([of].triggerRule) Then
            ' With exceptDestTable set, a rule is kept only when m_oRuleQrys knows it and its
            ' destination table differs; rule IDs missing from m_oRuleQrys are dropped.
            If Not String.IsNullOrEmpty(exceptDestTable) Then
                Dim sRuleIds As String = ""
                '需要过滤源表为exceptDestTable的规则
                Dim ss As String() = [of].triggerRule.Split(","c)
                For Each sRuleId As String In ss
                    If m_oRuleQrys.ContainsKey(sRuleId) Then
                        If m_oRuleQrys.Item(sRuleId).DestTabLocalName <> exceptDestTable Then
                            AppItemToList(sRuleId, sRuleIds)
                        End If
                    End If
                Next
                If Not String.IsNullOrEmpty(sRuleIds) Then
                    m_oRuleAgent.AppendRules(sRuleIds, False, False, 0)
                End If
            Else
                m_oRuleAgent.AppendRules([of].triggerRule, False, False, 0)
            End If
            '读取子表新增接口
            If Not m_oRuleInsDetails Is Nothing Then
                ' Each call adds to the waiting list, so after a multi-cell paste the matches
                ' of every field with a triggerRule remain.
                If m_oRuleInsDetailsWaiting Is Nothing Then m_oRuleInsDetailsWaiting = New cRuleInsDetails
                For Each oRuleInsDetail As cRuleInsDetail In m_oRuleInsDetails
                    ' ItemExists matches each entry's RuleId against the field's comma-separated
                    ' triggerRule list.
                    If ItemExists(oRuleInsDetail.RuleId, [of].triggerRule) Then
                        m_oRuleInsDetailsWaiting.Add(oRuleInsDetail)
                    End If
                Next
            End If
        End If
        ' The table name is added so that CreAutoIdByBindChg knows which tables to sync.
        If Not String.IsNullOrEmpty([of].triggerAutoId) Then
            Call GetFldsAutoId(hTabs, [of].triggerAutoId)
            AppItemToList(tabName, autoIdTabs)
        End If
        If Not String.IsNullOrEmpty([of].triggerBarcode) Then
            Call GetFldsAutoId(hBarcodeTabs, [of].triggerBarcode)
            AppItemToList(tabName, barcodeTabs)
        End If
        [of] = Nothing
    End Sub
    ''' <summary>
    ''' 根据父表或者子表操作（新增、删除、粘贴）所关联的条形码创建
    ''' </summary>
    Private Sub CreBarcodeByBindChg(ByVal flds As String, ByVal tabs As String, Optional ByVal manualFill As Boolean = False, Optional ByRef manualFillRng As XlRng = Nothing)
        ' Table indexes start at 1. Simple tables are always written to the local database, while
        ' other tables are written only when they appear in tabs.
        For i As Integer = 1 To m_oXlTabs.Count
            Dim ot As XlTable = m_oXlTabs.Item(i)
            '单表的绑定字段,由于绑定表只有一行，百分百有同步粘贴区，不需要重新创建绑定表
            If ot.Style = CESEnum_TabStyle.simple Then
                Call Xl_2_localDb_1(ot, "", False)
            ElseIf ItemExists(ot.LocalName, tabs) Then
                Dim bInRuleRng As Boolean = False
                If manualFill Then
                    ' For a manual fill, this tells the write step whether the pasted range lies
                    ' inside this table.
                    bInRuleRng = Rule_rngInDestTab_(manualFillRng, ot)
                End If
                If Not Xl_2_localDb_nx(ot, "", bInRuleRng, manualFillRng, False, False) Then
                    Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                End If
            End If
        Next
        GetFldSize(flds)
        ' Barcodes are created for the current case's identifiers, and a failure is raised with
        ' the error number and description from g_oEMnew.
        If Not g_oEMnew.CreBarcode(Me.m_sKk, Me.m_sRtId, Me.m_iWftId, Me.m_sRcId, flds) Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If
        ShowBarcodes()
    End Sub


    Private Sub ShowBarcodes()
        ' Each Disable/UnProtect call reports the earlier state, so refresh, events and protection
        ' are restored only if they were on before.
        Dim bEnableFresh As Boolean = Me.DisableRefresh()
        Dim bEnableEvent As Boolean = Me.DisableEvent()
        Dim bProtect As Boolean = Me.UnProtectBook(False)
        Show_Pic_(False, False, False) '防止Bark是图片
        If bProtect = True Then Me.ProtectBook(0)
        If bEnableEvent = True Then EnableEvent()
        If bEnableFresh = True Then EnableRefresh()

    End Sub

    Private Sub GetFldEmpty(ByRef flds As String)
        ' flds holds entries split by CURSTEP_SEP, each made of a table name and fields split by
        ' CType_SEP, with the fields themselves split by "\". Every entry must contain CType_SEP,
        ' or index (1) fails.
        Dim fs() As String = Split(flds, CURSTEP_SEP)
        Dim ubFldOld As Integer = UBound(fs)
        Dim hTab As New Dictionary(Of String, String)
        For f As Integer = 0 To ubFldOld
            Dim sTabLocalName As String = Split(fs(f), CType_SEP)(0)
            Dim sFldLocalNames As String = Split(fs(f), CType_SEP)(1)
            ' Tables that cannot be found are skipped, so their entries vanish from the result.
            Dim ot As XlTable = m_oXlTabs.Item(sTabLocalName)
            '源表不存在
            If ot Is Nothing Then Continue For
            Dim sFlds() As String = Split(sFldLocalNames, "\")
            Dim ubFld As Integer = UBound(sFlds)
            Dim sFldLocalName As String
            Dim [of] As XlField
            Dim sNewFlds As String = ""
            For j As Integer = 0 To ubFld
                [of] = ot.Item(sFlds(j))
                If [of] Is Nothing = False Then
                    ' Only the field's top-left cell is checked; in VB an empty string equals
                    ' Nothing, so a blank cell counts as empty.
                    If m_oOperator.ActV([of].sheetId, [of].Rng.r1, [of].Rng.c1) = Nothing Then
                        sFldLocalName = sFlds(j)
                        AppItemToList(sFldLocalName, sNewFlds)
                    End If
                End If
            Next
            If String.IsNullOrEmpty(sNewFlds) = False Then
                hTab.Add(sTabLocalName, sNewFlds)
            End If
        Next
        '将含空值字段的表名反向给原列表，没有空值字段的表名过滤掉
        If hTab.Count > 0 Then
            ' Example: an entry of table T1 with fields A and B, where only A's cell is blank,
            ' comes back as T1 with just A. If no field is empty, flds becomes "".
            flds = JoinHash(hTab, CURSTEP_SEP, CType_SEP, True)
        Else
            flds = ""
        End If
    End Sub


End Class
