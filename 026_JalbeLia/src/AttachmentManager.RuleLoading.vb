' Loads the template's rules and per-field trigger lists from the local database, and applies
' fill-prompt styles, number formats and validation to the data cells of the workbook. LoadRules
' first converts attached query fields into rules. It then reads query, insert-data, procedure and
' control-condition rules and merges them into the rule agent in CompareAppOrder order. Finally it
' stores trigger rule ids on each XlField. Each trigger map keys rows as
' "T<table>[_<headmark>].F<field>", joins the values with commas and resolves the key through
' _tables. GetTemplate caches the template in _tempCase, and LoadTemplateProps and GetRtName reuse
' that cache.
Partial Friend Class AttachmentManager
    Inherits BookBase


#Region "填报单元格样式及合法性"

    '设置填报单元样式
    Private Sub ApplyFillPromptStyles(skipFldIds As String)

        ' Nothing is styled unless fill prompts were flagged; the view-only and preview checks
        ' below also exit before any caching.
        If _hasFillPrompts = False Then Exit Sub
        Dim t As XlTable, f As XlField, cur As Integer, l As Integer, curr As Integer, r As Integer

        If ViewOnly = True Then Exit Sub
        If PreviewMode = True Then Exit Sub
        '统一设置填报单元格
        For Each t In _tables
            l = t.FieldNum()
            For cur = 1 To l
                curr = 0
                f = t.Item(cur)
                ' skipFldIds is a comma-separated list of field ids left without prompt styling.
                If PubFunc.ItemExists(f.fldId, skipFldIds, ",") Then Continue For
                If String.IsNullOrEmpty(f.fillPrompt) Then Continue For '必须存在提示语才需要处理
                ' For Mix tables curr stays 0 and r is 1, but ResolveFillPromptRange ignores both
                ' for Mix and uses the field's whole range.
                If t.Style = CESEnum_TabStyle.enMix Then
                    r = 1
                ElseIf t.Style = CESEnum_TabStyle.enVer OrElse (t.Style = CESEnum_TabStyle.enMixNet AndAlso f.headMark = CESEnum_TabHeadMark.enHead1) Then
                    ' Vertical layout spans rows: with Rng rows 5..8, curr = 5 and r = 4, so rows
                    ' 5..8 are checked.
                    curr = f.Rng.r1
                    r = f.Rng.r2 - curr + 1
                ElseIf t.Style = CESEnum_TabStyle.enHor OrElse (t.Style = CESEnum_TabStyle.enMixNet AndAlso f.headMark = CESEnum_TabHeadMark.enHead2) Then
                    ' Horizontal layout spans columns: with Rng columns 3..4, curr = 3 and r = 2.
                    curr = f.Rng.c1
                    r = f.Rng.c2 - curr + 1
                End If

                ' If no style branch matched, ResolveFillPromptRange leaves all four bounds at 0,
                ' and CacheFillPromptStyle then falls back to the field's own range.
                ResolveFillPromptRange(f, t.Style, curr, r)
            Next

        Next
        ' Styles are only cached per field in the loop; this single call applies them all
        ' afterwards.
        CalcEngine.SetStyleOfFillPromptCell_All()

    End Sub

    '设置数据CellItem的提示样式
    Private Sub ResolveFillPromptRange(fld As XlField, style As CESEnum_TabStyle, startPos As Integer, span As Integer)
        Dim r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer, ifInRng As Boolean
        ifInRng = False
        If style = CESEnum_TabStyle.enVer OrElse (style = CESEnum_TabStyle.enMixNet AndAlso fld.headMark = CESEnum_TabHeadMark.enHead1) Then  '"Ver"
            r1 = startPos       '行起始处
            r2 = startPos + span - 1      '行终止处
            '设置行值
            ifInRng = (fld.Rng.r1 <= r1) And (fld.Rng.r2 >= r1) And (fld.Rng.r1 <= r2) And (fld.Rng.r2 >= r2)
            If ifInRng = False Then Exit Sub
            c1 = fld.Rng.c1         '起始列
            c2 = fld.Rng.c2         '终止列
        ElseIf style = CESEnum_TabStyle.enHor OrElse (style = CESEnum_TabStyle.enMixNet AndAlso fld.headMark = CESEnum_TabHeadMark.enHead2) Then  '"Hor"
            c1 = startPos        '起始列
            c2 = startPos + span - 1       '终止列
            '设置列值
            ifInRng = (fld.Rng.c1 <= c1) And (fld.Rng.c2 >= c1) And (fld.Rng.c1 <= c2) And (fld.Rng.c2 >= c2)
            If ifInRng = False Then Exit Sub
            r1 = fld.Rng.r1        '行起始处
            r2 = fld.Rng.r2        '行终止处
        ElseIf style = CESEnum_TabStyle.enMix Then  '"Mix"
            r1 = fld.Rng.r1        '行起始处
            r2 = fld.Rng.r2        '行终止处
            c1 = fld.Rng.c1        '起始列
            c2 = fld.Rng.c2        '终止列
        End If
        CacheFillPromptStyle(fld, r1, c1, r2, c2)
    End Sub

    '设置数据CellItem的提示样式
    Private Sub CacheFillPromptStyle(fld As XlField, Optional r1 As Integer = 0, Optional c1 As Integer = 0, Optional r2 As Integer = 0, Optional c2 As Integer = 0)
        ' Zero means "not given", so an omitted bound takes the field's range; an actual 0 row or
        ' column cannot be passed.
        If r1 = 0 Then r1 = fld.Rng.r1
        If r2 = 0 Then r2 = fld.Rng.r2
        If c1 = 0 Then c1 = fld.Rng.c1
        If c2 = 0 Then c2 = fld.Rng.c2
        ' The engine receives the prompt text, the sheet and the top-left cell (r1, c1).
        CalcEngine.CacheStyleOfFillPromptCellOnFld(fld.fillPrompt, fld.sheetId, r1, c1)
    End Sub

    '设置数据CellItem的合法性
    Private Sub ApplyFieldValidation()
        ' Any error, including the missing-sheet one raised below, jumps to L1, which shows it and
        ' resumes at L0. The remaining fields are then skipped, but the reference-style reset
        ' still runs.
        On Error GoTo L1
        Dim t As XlTable, f As XlField, cur As Integer, l As Integer
        Dim ifDateFormatChanged As Boolean
        For Each t In _tables
            l = t.FieldNum()
            For cur = 1 To l
                f = t.Item(cur)
                ' A sheetId of 0 means the field's table has no worksheet, and this aborts the
                ' whole loop through the handler.
                If f.sheetId = 0 Then
                    Err.Raise(-1, , "数据表 [" & t.TabName & "] 对应 Sheet 丢失，请模板设计者在管理数据表中重新设置所在工作表。")
                End If
                '设置日期类型的Numberformat
                If f.BaseType = CESEnum_BaseType.enDate Then
                    ' Note the argument order r1, r2, c1, c2 here and in SetRngValid, versus r1,
                    ' c1, r2, c2 in SetRngPattern.
                    CalcEngine.SetRngFormat(f.sheetId, f.Rng.r1, f.Rng.r2, f.Rng.c1, f.Rng.c2, f.TimeFmt)
                End If

                If f.BaseType = CESEnum_BaseType.enImage Then
                    CalcEngine.SetRngPattern(f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2)
                End If

                ' Validation is skipped in view-only mode, while date formats and image patterns
                ' are still applied.
                If Not ViewOnly Then
                    CalcEngine.SetRngValid(f.sheetId, f.Rng.r1, f.Rng.r2, f.Rng.c1, f.Rng.c2, CInt(f.BaseType), f.Level, ifDateFormatChanged)
                End If

                f = Nothing
            Next
        Next
L0:
        ' Reference style is reset once after all fields rather than per field, and only when the
        ' flag handed to SetRngValid ends up True.
        If ifDateFormatChanged Then CalcEngine.ResetReferenceStyle()
        Exit Sub
L1:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "SetValid", True, False)
        Resume L0
    End Sub

#End Region

#Region "Rule初始化过程"

    Friend Sub LoadOpGroups()
        Dim sger As New cTmpOpGroupRepo
        ' Operation groups are read for this template and, through WorkflowId, the current
        ' workflow.
        sger.Connect(AppState.ConnState, "", "")
        '获取操作组
        _opGroups = sger.GetAll(RtId, WorkflowId)
    End Sub

    '取得所有Rule
    Friend Sub LoadRules()
        '将属性 AttachQueryFld 转化为规则
        ConvertAttachFieldRules(RtTables)
        Dim sgs As New CESType_FilterRule
        sgs.rtIds = RtId
        ' RuleType is a comma-joined list of catalog values, here query, insert and procedure.
        sgs.RuleType = enRuleCatalog.enQry & "," & enRuleCatalog.enIns & "," & enRuleCatalog.enProc
        ' The workflow filter is set only for a positive WorkflowId; otherwise rules of every
        ' workflow are read.
        If WorkflowId > 0 Then sgs.wftId = WorkflowId
        '获取查询规则
        Queries = RuleCache.GetQueryRules(sgs, True)
        _insertDataRules = New cRuleInsDTs
        sgs.RuleType = enRuleCatalog.enInsDt
        _insertDataRules = RuleCache.GetInsDtRules(sgs)
        '获取过程
        sgs.RuleType = enRuleCatalog.enProc & "," & enRuleCatalog.enAPI
        _ruleProcedures = RuleCache.GetProcedures(sgs)
        '获取条件设置
        Rules = New cRules
        ' Clearing RuleType makes the next read select by the control-condition super type
        ' instead.
        sgs.RuleType = ""
        sgs.SuperRuleType = CESEnum_RuleSuperType.enCtrlCond
        Dim spr As New cRuleBaseRepo
        spr.Connect(AppState.ConnState, "", "")
        _auxRules = spr.GetAll(sgs)
        ' On a failed read the error is shown and an empty collection is used, so the loops below
        ' and InitRuleAgent still run.
        If _auxRules Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, spr.ErrNumber, spr.ErrDescription, "Get Rules", True, False)
            _auxRules = New cRules
        End If
        Rules = New cRules
        Dim r As cRuleBase
        ' Rules keeps only the control-condition rules whose comma-separated Op list contains the
        ' read-formula op.
        For Each r In _auxRules
            If PubFunc.ItemExists(enOpCatalog.enreadFml, r.Op, ",") Then
                Rules.Add(r.RuleId, r, 0)
            End If
        Next

        '当前模板中是否存在静态表
        _hasPendingChanges = False
        ' Stops at the first rule with a pattern add or delete op, so _hasPendingChanges is True
        ' if any such rule exists.
        For Each r In _auxRules
            If PubFunc.ItemExists(enOpCatalog.enPatternAdd, r.Op, ",") OrElse PubFunc.ItemExists(enOpCatalog.enPatternDel, r.Op, ",") Then
                _hasPendingChanges = True
                Exit For
            End If
        Next
        '取得prtFront或dataBind条件中体现的规则
        sgs = New CESType_FilterRule
        sgs.rtIds = RtId
        sgs.SuperRuleType = CESEnum_RuleSuperType.enCtrlCond
        sgs.Op = enOpCatalog.enAddData
        If WorkflowId > 0 Then sgs.wftId = WorkflowId
        _updPrintRules = spr.GetAll(sgs)
        ' No empty fallback is made here, so after the message the field remains Nothing.
        If _updPrintRules Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, spr.ErrNumber, spr.ErrDescription, "Get RuleUpdPrint", True, False)
        End If

        ' Reuses the same filter with only Op changed.
        sgs.Op = enOpCatalog.enreadData
        _formatRules = spr.GetAll(sgs)
        If _formatRules Is Nothing Then
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, spr.ErrNumber, spr.ErrDescription, "Get RuleUpdExport", True, False)
        End If
        '初始化规则代理
        InitRuleAgent()
        '取得加载数据时需要触发的规则
        LoadTriggerRules()
    End Sub
    '将属性 AttachQueryFld 转化为规则
    Private Sub ConvertAttachFieldRules(tables As ESRtTables)

        Dim sqry As New cRuleQryRepo
        sqry.ConnectLocal(AppState.ConnState.db, "")
        ' Conversion runs against the local database and takes the DBMS type into account.
        sqry.ConvertAttchFldToRule(tables, WorkflowId, True, AppState.ConnState.dbmsType)
    End Sub
    ''' <summary>
    ''' Needs Queries, _insertDataRules and _auxRules already set by LoadRules, because all three
    ''' are flattened into one list.
    ''' </summary>
    Private Sub InitRuleAgent()
        _ruleAgent = New cRuleAgent
        _rules = New cRules
        Dim spr As New List(Of cRuleBase)
        spr.AddRange(Queries.ToArray)   '查询操作
        spr.AddRange(_insertDataRules.ToArray)   '插入数据
        spr.AddRange(_auxRules.ToArray)   '将所有规则作为数组列出
        ' The combined list is ordered with CompareAppOrder before it is handed to the agent.
        spr.Sort(AddressOf CompareAppOrder)
        _rules.AddRange(spr)
        With _ruleAgent
            .Connect(AppState.ConnState, "", LocalDb)
            .InitForApp(RtId, AppState.ConnState.loginInfo.userId, CondParamOne, _caseKey, CondParamTwo, Nothing, _rules, True)
        End With
    End Sub

#End Region

#Region "取得触发规则"


    '取得触发二维码的规则
    Private Sub LoadBindingTriggers(rtfIds As String)
        Dim s As CLDBCommon.cESParams, rst As CLDBCommon.IESRecordset
        s = New CLDBCommon.cESParams
        Dim fldName, fldValue As String
        Dim sql, Sheet, sheetFlds, rtfId As String
        ' Selects barcode fields (stdType 8 with useTypeOf2dBarcode = 1) together with each field
        ' they are bound to and the bound field's style and headmark.
        sql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId,a.StdValRefresh from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
        sql = sql & "  where a.rtId = ? and a.stdType = 8"
        sql = sql & " and a.useTypeOf2dBarcode = 1"
        sql = sql & " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
        sql = sql & " order by a.rttId,a.rtfId,b.no"
        DBHelper.SetCol(s, "rtId", RtId, CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        ' The sheet maps are reset before the empty-result check, so they are cleared even when no
        ' row is returned.
        SheetNameMap = New Dictionary(Of String, String)
        SheetMapName = ""
        Sheet = "" : sheetFlds = "" : rtfId = ""
        rst = Nothing
        rst = DBHelper.CreateDba2Local(LocalDb, "").ExecQuery(sql, s, Nothing)
        Dim c As String
        Dim X As Dictionary(Of String, String)
        Using rst
            ' With no rows, no field's triggerBarcode is touched.
            If rst.eof = True Then Exit Sub
            X = New Dictionary(Of String, String)
            Do While Not rst.eof
                '数据准备
                fldName = "T" & rst.fields("bindRttId") & IIf(rst.fields("style") = CESEnum_TabStyle.enMixNet, "_" & rst.fields("headmark"), "") & "." & "F" & rst.fields("bindRtfId")
                ' Example: with bindRttId 3, style enMixNet, headmark 2, bindRtfId 10, rttId 5 and
                ' rtfId 7, the key is "T3_2.F10" and the value is "T5.F7".
                fldValue = "T" & rst.fields("rttId") & ".F" & rst.fields("rtfId")
                ' Several sources bound to one field are joined into one comma list through
                ' AppItemToList.
                If X.ContainsKey(fldName) Then
                    c = X.Item(fldName)
                    PubFunc.AppItemToList(fldValue, c, ",", False)
                    X.Item(fldName) = c
                Else
                    X.Add(fldName, fldValue)
                End If

                '保存需要初始化的数据表
                If rst.fields("StdValRefresh", 0) > 0 Then
                    ' Bound tables whose barcode field has a positive StdValRefresh are collected
                    ' in SheetMapName.
                    PubFunc.AppItemToList("T" & rst.fields("bindRttId") & IIf(rst.fields("style") = CESEnum_TabStyle.enMixNet, "_" & rst.fields("headmark"), ""), SheetMapName, ",", False)
                    Sheet = "T" & rst.fields("rttId")
                    rtfId = "F" & rst.fields("rtfId")
                    ' SheetNameMap maps each source table "T<rttId>" to a comma list of its
                    ' "F<rtfId>" fields.
                    If SheetNameMap.ContainsKey(Sheet) Then
                        sheetFlds = SheetNameMap.Item(Sheet)
                        PubFunc.AppItemToList(rtfId, sheetFlds, ",", False)
                        SheetNameMap.Item(Sheet) = sheetFlds
                    Else
                        SheetNameMap.Add(Sheet, rtfId)
                    End If
                End If

                rst.MoveNext()
            Loop

            For Each fullname As String In X.Keys
                ' The key is split at "." into the table key and the field key, and both must
                ' exist in _tables.
                Dim iFld As XlField = _tables.Item(Split(fullname, ".")(0)).Item(Split(fullname, ".")(1))
                iFld.triggerBarcode = X(fullname)
                iFld = Nothing
            Next

        End Using
    End Sub
    '取得自动编号的规则
    Private Sub LoadAutoIdTriggers(rtfIds As String)
        Dim s As CLDBCommon.cESParams, rst As CLDBCommon.IESRecordset
        s = New CLDBCommon.cESParams
        Dim fldName, fldValue As String
        Dim sql As String
        Dim ids() As String = Nothing
        sql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
        sql = sql & "  where a.rtId = ? and a.stdType = 2"
        sql = sql & " and a.autoIdGen = 2"
        sql = sql & " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
        ' "*" selects every field; otherwise one placeholder is written per id, so "4,9" yields
        ' "in (?,?)".
        If Not rtfIds = "*" Then
            ids = Split(rtfIds, ",")
            Dim marks As String = ""
            For i As Integer = 0 To UBound(ids)
                If i > 0 Then marks = marks & ","
                marks = marks & "?"
            Next
            sql = sql & " and a.rtfId in (" & marks & ")"
        End If
        sql = sql & " order by a.rttId,a.rtfId,b.no"
        ' Parameters are added in placeholder order: rtId first, then rtfId0, rtfId1 and so on,
        ' each trimmed.
        DBHelper.SetCol(s, "rtId", RtId, CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        If ids IsNot Nothing Then
            For i As Integer = 0 To UBound(ids)
                DBHelper.SetCol(s, "rtfId" & i, Trim(ids(i)), CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
            Next
        End If
        rst = DBHelper.CreateDba2Local(LocalDb, "").ExecQuery(sql, s, Nothing)
        Dim c As String
        Dim X As Dictionary(Of String, String)
        Using rst
            If rst.eof = True Then Exit Sub
            X = New Dictionary(Of String, String)
            Do While Not rst.eof
                ' Columns are read by position, in the select order bindRttId, bindRtfId, rtfId,
                ' style, headmark, rttId.
                fldName = "T" & rst.fields(0) & IIf(rst.fields(3) = CESEnum_TabStyle.enMixNet, "_" & rst.fields(4), "") & "." & "F" & rst.fields(1)
                fldValue = "T" & rst.fields(5) & ".F" & rst.fields(2)
                If X.ContainsKey(fldName) Then
                    c = X.Item(fldName)
                    PubFunc.AppItemToList(fldValue, c, ",", False)
                    X.Item(fldName) = c
                Else
                    X.Add(fldName, fldValue)
                End If
                rst.MoveNext()
            Loop
            For Each fullname As String In X.Keys
                Dim iFld As XlField = _tables.Item(Split(fullname, ".")(0)).Item(Split(fullname, ".")(1))
                ' Each bound field receives the comma list of auto-number source fields that point
                ' at it.
                iFld.triggerAutoId = X(fullname)
                iFld = Nothing
            Next
        End Using
    End Sub

#End Region

#Region "加载数据的时候需要触发的规则"

    Private Sub LoadTriggerRules()
        Dim sql As String
        Dim cr As CLDBCommon.cESParams = New CLDBCommon.cESParams()
        Dim rs As CLDBCommon.IESRecordset
        sql = "select rf.rttId,rf.rtfId,r.ruleId,rf.style,rf.headmark,r.AppOrder"
        sql = sql & " From ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleQry r"
        sql = sql & " where r.rtId=?"
        sql = sql & " and r.ruleType in(" & enRuleCatalog.enQry & "," & enRuleCatalog.enIns & "," & enRuleCatalog.enProc & ")"
        ' In SQL, AND binds tighter than OR, so the close-dialog op counts only when StartCondSpec
        ' mentions "F<rtfId>".
        sql = sql & " and (r.op like ? or r.op like ? and r.StartCondSpec like '%F'||rf.RtfId||'%') "
        sql = sql & " and r.op not like ? "
        sql = sql & " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "
        ' Placeholders are positional, so the SetCol order rtId, op, op2, op3 and optionally tid
        ' must follow their order in the text.
        DBHelper.SetCol(cr, "rtId", RtId, CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        DBHelper.SetCol(cr, "op", "%" & enOpCatalog.enPatternDel & "%", CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        DBHelper.SetCol(cr, "op2", "%" & enOpCatalog.enCloseDlg & "%", CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        DBHelper.SetCol(cr, "op3", "%" & enOpCatalog.enBatDynaCfm & "%", CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        If WorkflowId > 0 Then
            DBHelper.SetCol(cr, "tid", WorkflowId, CLDBCommon.ESDataTypes.esInteger, False, Nothing, False, -1)
            sql = sql & "and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) "
        End If
        sql = sql & " union "
        sql = sql & " select rf.RttId, rf.RtfId, r.RuleId, rf.Style, rf.HeadMark, r.AppOrder"
        sql = sql & " from ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_AllUpdRules r"
        sql = sql & " where r.rtId=?"
        sql = sql & " and r.op like ? "
        sql = sql & " and r.op not like ? "
        sql = sql & " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "
        ' Parameters for the second half of the union continue after those of the first.
        DBHelper.SetCol(cr, "rtId", RtId, CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        DBHelper.SetCol(cr, "op", "%" & enOpCatalog.enUpdFml & "%", CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        DBHelper.SetCol(cr, "op1", "%" & enOpCatalog.enBatDynaCfm & "%", CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
        If WorkflowId > 0 Then
            DBHelper.SetCol(cr, "tid", WorkflowId, CLDBCommon.ESDataTypes.esInteger, False, Nothing, False, -1)
            sql = sql & " and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) "
        End If
        ' The union is wrapped so that one ORDER BY sorts both halves. Each field's rule ids then
        ' come in AppOrder, for example rule 12 (AppOrder 1) and rule 7 (AppOrder 2) on T2.F5 give
        ' "12,7".
        sql = "select RttId,RtfId,RuleId,Style,HeadMark,AppOrder from (" & sql & ") q"
        sql = sql & " order by q.rttId,q.rtfId,q.appOrder"
        rs = DBHelper.CreateDba2Local(LocalDb, "").ExecQuery(sql, cr, Nothing)
        Dim fullname, aol As String
        Dim X As Dictionary(Of String, String)
        Using rs
            If rs.eof = True Then Exit Sub
            X = New Dictionary(Of String, String)
            Do While Not rs.eof
                fullname = "T" & rs.fields(0) & IIf(rs.fields(3) = CESEnum_TabStyle.enMixNet, "_" & rs.fields(4), "") & "." & "F" & rs.fields(1)
                If X.ContainsKey(fullname) Then
                    ' Rule ids are appended with a plain comma, keeping the sorted order.
                    aol = X.Item(fullname) & "," & rs.fields(2)
                    X.Item(fullname) = aol
                Else
                    X.Add(fullname, rs.fields(2))
                End If
                rs.MoveNext()
            Loop
            For Each str As String In X.Keys
                Dim iFld As XlField = _tables.Item(Split(str, ".")(0)).Item(Split(str, ".")(1))
                iFld.triggerRule = X(str)
                iFld = Nothing
            Next
        End Using
    End Sub

#End Region

#Region "初始化数据及规则运行"
    Private Sub AppendQueryRules(ops As String)
        ' An empty query list leaves the agent unchanged.
        If Queries.Count = 0 Then Exit Sub
        Dim cur As Integer
        For cur = 0 To Queries.Count - 1
            ' A query is added when its comma-separated Op list shares at least one item with ops;
            ' the agent must already exist from InitRuleAgent.
            If PubFunc.SetsHasIntersection(Queries.Item(cur).Op, ops, ",") Then
                _ruleAgent.AppendRuleObj(Queries.Item(cur), True)
            End If
        Next
    End Sub

#End Region

    Private Function GetTemplate() As cTmp
        ' The template is loaded once and cached; later calls return the same object.
        If _tempCase IsNot Nothing Then Return _tempCase
        _tempCase = _tempRepo.GetOne_Local(RtId, LocalDb)
        If _tempCase Is Nothing Then
            ' A failed load raises the repository's own error number and text.
            Err.Raise(_tempRepo.ErrNumber, , _tempRepo.ErrDescription)
        End If
        ' Properties are filled in after the load, so Prop is ready for LoadTemplateProps.
        _tempRepo.GetProp_Local(LocalDb, _tempCase)
        Return _tempCase
    End Function

    ''' <summary>
    ''' A Shared helper that reads directly from the given database and does not use the instance
    ''' cache.
    ''' </summary>
    Public Shared Function GetRtNameByIds(templateId As String, dbName As String) As String
        Dim t As New cTmp, o As New cTmpRepo
        t = o.GetOne_Local(templateId, dbName)
        If t Is Nothing Then
            Err.Raise(o.ErrNumber, , o.ErrDescription)
        End If
        Return t.RtName()
    End Function

    Friend Sub LoadTemplateProps()
        _tempProperties = GetTemplate.Prop
        ' _isBusy takes the template's query-only flag.
        _isBusy = GetTemplate.QryOnly

        TemplateFileFormat = GetTemplate().FileFormat()


        '如果模板没有设置保护密码，则使用默认的保护密码，如果也没有，那么就无法设置保护密码
        If _tempProperties.ProtectPwd = "" And ArrayHelper.DefaultProtectPwd <> "" Then
            _tempProperties.ProtectPwd = ArrayHelper.DefaultProtectPwd
        End If

        Dim s As CLDBCommon.cESParams, rst As CLDBCommon.IESRecordset
        ' LockSheetIds is "*" for whole protection, "" for none, and otherwise a comma list of
        ' protected sheet ids, such as "2,5".
        If _tempProperties.ProtectType = CESEnum_ProtectType.enWhole Then
            '设置为保护全部
            LockSheetIds = "*"
        ElseIf _tempProperties.ProtectType = CESEnum_ProtectType.enNone Then
            '设置为不保护任何表
            LockSheetIds = ""
        Else
            '仅保护设置为保护的sheet
            LockSheetIds = ""
            s = New CLDBCommon.cESParams
            DBHelper.SetCol(s, "rtId", RtId, CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
            DBHelper.SetCol(s, "ifProtect", 1, CLDBCommon.ESDataTypes.esString, False, Nothing, False, -1)
            ' Reads the sheetId of every es_tmpsheet row for this template with ifProtect = 1.
            rst = DBHelper.CreateDba2Local(LocalDb, "").SelectTable("es_tmpsheet", "sheetId", s, Nothing, Nothing, Nothing, Nothing)
            Using rst
                Do While Not rst.eof
                    If Len(LockSheetIds) > 0 Then LockSheetIds = LockSheetIds & ","
                    LockSheetIds = LockSheetIds & rst.fields(0)
                    rst.MoveNext()
                Loop
            End Using
        End If
        ' Without protection, formula locking is turned off as well.
        If _tempProperties.ProtectType = CESEnum_ProtectType.enNone And _tempProperties.LockFormula = True Then
            '如果没有设置保护，公式也不会设置为保护
            _tempProperties.LockFormula = False
        End If

    End Sub


    Friend Function GetRtName() As String
        ' Reads the name from the cached template, loading it on first use.
        Return GetTemplate.RtName
    End Function
End Class
