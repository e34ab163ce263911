' Loads the rule definitions that apply to this workbook and ties them to the agent that runs them
' and to the cells that trigger them. InitForRule must run before anything that reads the rule
' collections. It fills the query, mail, procedure and update rule sets, plus the print and export
' update sets, through one reused filter object. It then merges the query, mail and update rules
' into one sorted list for the rule agent. Last, it stamps each sheet field with the ids of the
' rules it triggers. The second region lazily caches the template record and derives the
' protection settings from it.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports CLDBCommon
Imports ESCloudService
Imports ESDataCache

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region " 规则管理:初始规则,设置计算字段的属性中的规则 "
    ''' <summary>
    ''' Each fetch below mutates the same filter, so settings made for an earlier fetch carry into
    ''' later ones unless they are reset. Rule_initAgent_ reads m_oRuleQrys, m_oRuleMail and
    ''' m_oRuleUpds, so it has to come after all three are loaded.
    ''' </summary>
    Friend Sub InitForRule()
        ''''在规则初始化时，把种子字段填入
        CreateAttchFldRule(m_oTabs)


        ' rtIds, and wftId when it is set, stay on this object for every query up to the point
        ' where it is replaced further down.
        Dim rule As New CESType_FilterRule
        rule.rtIds = m_sRtId
        ''''获取所有的流程规则,触发动作时取出

        rule.RuleType = EnumRuleType.ERT_EnumAppVariant
        ' RuleType holds a comma-separated list of numeric enum values, so the three types are
        ' fetched in one query.
        rule.RuleType = rule.RuleType & "," & EnumRuleType.ERT_UpdVariant
        rule.RuleType = rule.RuleType & "," & EnumRuleType.ERT_CustomCalcQuery

        If m_iWftId > 0 Then
            rule.wftId = m_iWftId
        End If
        m_oRuleQrys = SimpleQry.GetRuleQrys(rule, True)

        m_oRuleMail = New cRuleInsDTs
        rule.RuleType = EnumRuleType.ERT_SendEmail
        m_oRuleMail = SimpleQry.GetRulesMail(rule)

        ' This overwrites the type list, so only custom-calc-query and import-data rules come back
        ' as procedures.
        rule.RuleType = EnumRuleType.ERT_CustomCalcQuery & "," & EnumRuleType.ERT_ImportData
        m_oRuleProcedures = SimpleQry.GetRuleProcedures(rule)

        '''保存前执行的更新规则
        m_oRuleUpdsManualExec = New cRules


        ' Clearing the type list makes the next fetch select by SuperRuleType 2 alone. It is still
        ' limited by rtIds and by wftId if one was set above.
        rule.RuleType = ""


        rule.SuperRuleType = 2

        Dim bs As New cRuleBaseRepo
        Call bs.Connect(g_newConnState, "", "")
        '''只保存的时候执行的更新规则,包括两种
        '''1.查询的时候可执行更新的规则,op位11,
        '''2.Cloudcell的服务端提交，op为11
        m_oRuleUpds = bs.GetAll(rule)

        Dim RuleUpd As cRuleBase
        ' On a failed fetch the error is shown and an empty collection takes its place. The loops
        ' below and Rule_initAgent_ can then still iterate it.
        If m_oRuleUpds Is Nothing Then
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, _
           bs.ErrNumber, bs.ErrDescription, "Get Rules", True, False)
            m_oRuleUpds = New cRules
        End If

        ' Op is a comma-separated code list. Any rule whose list contains the manual-exec code is
        ' indexed here by its RuleId.
        m_oRuleUpdsManualExec = New cRules
        For Each RuleUpd In m_oRuleUpds
            '''手动执行的更新规则,
            If ItemExists(EnumOpCodeOfRule.opCode_UpdMannualExec, RuleUpd.Op, ",") Then
                m_oRuleUpdsManualExec.Add(RuleUpd.RuleId, RuleUpd, 0)
            End If
        Next

        ' The flag turns true at the first rule carrying either the before-open or the before-save
        ' code, and the loop stops there.
        m_bHasURuleWhenSave = False
        For Each RuleUpd In m_oRuleUpds
            '''判断是否显示包含保存时的更新规则，主要根据opCode--更新规则(页面加载后,保存时),
            '''以及--执行更新规则(保存时，在执行本方法之前):
            If ItemExists(EnumOpCodeOfRule.opCode_UpdBeforeOpen, RuleUpd.Op, ",") _
                Or ItemExists(EnumOpCodeOfRule.opCode_UpdBeforeSave, RuleUpd.Op, ",") Then
                m_bHasURuleWhenSave = True
                Exit For
            End If
        Next

        ''''打印后执行的更新规则
        rule = New CESType_FilterRule
        ' A fresh filter drops the RuleType left over from above, so rtIds, SuperRuleType and
        ' wftId have to be set again.
        rule.rtIds = m_sRtId
        rule.SuperRuleType = 2
        rule.Op = EnumOpCodeOfRule.opCode_UpdAfterFinished

        If m_iWftId > 0 Then
            rule.wftId = m_iWftId
        End If
        m_oRuleUpdPrint = bs.GetAll(rule)
        ' Unlike m_oRuleUpds, this set stays Nothing after a failed fetch, once the error has been
        ' shown.
        If m_oRuleUpdPrint Is Nothing Then
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, _
           bs.ErrNumber, bs.ErrDescription, "Get RuleUpdPrint", True, False)
        End If

        ' The same filter is reused and only the op code changes, which selects the update rules
        ' that follow an export.
        rule.Op = EnumOpCodeOfRule.opCode_UpdAfterExport
        m_oRuleUpdExport = bs.GetAll(rule)
        If m_oRuleUpdExport Is Nothing Then
            Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, _
           bs.ErrNumber, bs.ErrDescription, "Get RuleUpdExport", True, False)
        End If

        '''加载流程规则
        Call _
            Rule_initAgent_()

        ''''设置表格属性(含自增序字段，自动编号等)
        Call _
            Rule_setFldPropTriggerRule()

    End Sub


    ''' <summary>
    ''' Copies the query, mail and update rules into one list and sorts it with the comparison cg.
    ''' The ordered result becomes m_oRuleAll, which the agent receives at initialisation.
    ''' Procedure, print and export rules are not part of this list.
    ''' </summary>
    Private Sub Rule_initAgent_()
        m_oRuleAgent = New cRuleAgent

        m_oRuleAll = New cRules

        Dim al As New List(Of cRuleBase)

        al.AddRange(m_oRuleQrys.ToArray)
        al.AddRange(m_oRuleMail.ToArray)
        al.AddRange(m_oRuleUpds.ToArray)

        al.Sort(AddressOf cg)
        m_oRuleAll.AddRange(al)

        With m_oRuleAgent
            ' The agent is connected over m_conn before InitForApp hands it the user, the record
            ' and flow names, and the merged rule list.
            .Connect(g_newConnState, "", m_conn)
            .InitForApp(m_sRtId, g_newConnState.loginInfo.userId, _
             m_sRcId, _
             m_sKk, m_sWftName, Nothing, m_oRuleAll, True)
        End With

    End Sub

    ''' <summary>
    ''' Finds fields bound to text barcodes on this template. For each bound target field it records
    ''' which source fields feed it, in the form "T&lt;rttId&gt;.F&lt;rtfId&gt;" separated by
    ''' commas. Rows flagged for refresh also add the bound table to m_sBarcodeTabs. They also add
    ''' the source field to m_hBarcodeTabs, under the source table's key.
    ''' </summary>
    Private Sub Rule_setFldPropTriggerBarcode(fldHasAuth As String)
        Dim sqlC As New cESParams
        Dim rs As IESRecordset
        Dim sSqlBody As String
        sSqlBody = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId,"
        sSqlBody = sSqlBody & "a.StdValRefresh"
        sSqlBody = sSqlBody & " from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
        sSqlBody = sSqlBody & "  where a.rtId = ?"
        sSqlBody = sSqlBody & " and a.stdType = " & CESEnum_StdType.EST_BarcodeVal
        sSqlBody = sSqlBody & " and a.useTypeOf2dBarcode = " & CESEnum_2dType.est_TxtBarcod
        sSqlBody = sSqlBody & " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
        sSqlBody = sSqlBody & " order by a.rttId,a.rtfId,b.no"
        Call DBHelper.SetCol(sqlC, "rtId", m_sRtId, CLDBCommon.ESDataTypes.ESdtText)


        m_hBarcodeTabs = New Dictionary(Of String, String)
        Dim key As String
        Dim X As String
        Dim sKeyTriggerd As String
        Dim strKey As String
        Dim strKeyF As String
        Dim sTriggerdF As String
        ' The barcode state is reset before the query, so a template without barcode fields leaves
        ' an empty string and an empty dictionary.
        m_sBarcodeTabs = ""
        sKeyTriggerd = ""
        strKeyF = ""
        sTriggerdF = ""
        rs = Nothing
        rs = DBHelper.CreateDba2Local(m_conn, "").ExecQuery(sSqlBody, sqlC, Nothing)
        Using rs
            With rs
                If .eof Then Exit Sub
                Dim fldAuths As New Dictionary(Of String, String) ''[T15503970_图片, F15507272]

                Do While Not .eof

                    ' The key names the bound target field. For example, bindRttId 12 with
                    ' bindRtfId 34 gives "T12.F34", or "T12_H.F34" when the table style is
                    ' combined and its headmark is H.
                    key = "T" & .fields("bindRttId") & IIf(.fields("style") = CESEnum_TabStyle.EST_Combine, "_" & .fields("headmark"), "") & "." & "F" & .fields("bindRtfId")
                    X = "T" & .fields("rttId") & ".F" & .fields("rtfId")
                    If fldAuths.ContainsKey(key) Then
                        strKey = fldAuths.Item(key)
                        ' A second source for the same target is appended to that target's comma
                        ' list instead of replacing it.
                        Call PubFunc.AppItemToList(X, strKey, ",", False)
                        fldAuths.Item(key) = strKey
                    Else
                        fldAuths.Add(key, X)
                    End If
                    ' Only rows with a positive StdValRefresh mark tables for refresh, grouping
                    ' the triggering field ids under "T<rttId>".
                    If .fields("StdValRefresh", 0) > 0 Then
                        '''标识需要刷新的表
                        '''fldNameTrigger:要触发的field
                        Call PubFunc.AppItemToList("T" & .fields("bindRttId") & IIf(.fields("style") = CESEnum_TabStyle.EST_Combine, _
                                                                                    "_" & .fields("headmark"), ""), m_sBarcodeTabs, ",", False)
                        sKeyTriggerd = "T" & .fields("rttId")
                        sTriggerdF = "F" & .fields("rtfId")
                        If m_hBarcodeTabs.ContainsKey(sKeyTriggerd) Then
                            strKeyF = m_hBarcodeTabs.Item(sKeyTriggerd)
                            Call PubFunc.AppItemToList(sTriggerdF, strKeyF, ",", False)
                            m_hBarcodeTabs.Item(sKeyTriggerd) = strKeyF
                        Else
                            m_hBarcodeTabs.Add(sKeyTriggerd, sTriggerdF)
                        End If
                    End If

                    .MoveNext()
                Loop

                For Each key In fldAuths.Keys
                    ' The key splits at "." into a table key and a field key, and these are used
                    ' to reach the field object in m_oXlTabs.
                    With m_oXlTabs.Item(Split(key, ".")(0)).Item(Split(key, ".")(1))
                        .triggerBarcode = fldAuths.Item(key)
                    End With
                Next

            End With
        End Using
    End Sub
    ''' <summary>
    ''' Works like the barcode method, but for auto-id fields generated with autoIdGen2, and it
    ''' reads columns by position in select order. fldHasAuth is either "*" for every field or a
    ''' list of rtfIds placed directly into the IN clause.
    ''' </summary>
    Private Sub Rule_setFldPropTriggerAutoId(fldHasAuth As String)
        Dim sqlC As New cESParams
        Dim rs As IESRecordset
        Dim sSqlBody As String
        sSqlBody = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId"
        sSqlBody = sSqlBody & " from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
        sSqlBody = sSqlBody & "  where a.rtId = ?"
        sSqlBody = sSqlBody & " and a.stdType = " & CESEnum_StdType.EST_AutoId
        sSqlBody = sSqlBody & " and a.autoIdGen = " & CESEnum_AutoIdGen.EST_AutoIdGen2
        sSqlBody = sSqlBody & " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
        If fldHasAuth <> "*" Then
            sSqlBody = sSqlBody & " and a.rtfId in (" & fldHasAuth & ")"
        End If
        sSqlBody = sSqlBody & " order by a.rttId,a.rtfId,b.no"
        Call DBHelper.SetCol(sqlC, "rtId", m_sRtId, CLDBCommon.ESDataTypes.ESdtText)
        rs = DBHelper.CreateDba2Local(m_conn, "").ExecQuery(sSqlBody, sqlC, Nothing)
        Using rs
            With rs
                If .eof Then Exit Sub
                Dim key As String
                Dim X As String
                Dim sList As String
                Dim fldAuths As New Dictionary(Of String, String) ''[T15503970_图片, F15507272]

                Do While Not .eof
                    ' Positions 0, 3, 4 and 1 are bindRttId, style, headmark and bindRtfId, which
                    ' build the target key. Positions 5 and 2 are the source rttId and rtfId.
                    key = "T" & .fields(0) & IIf(.fields(3) = CESEnum_TabStyle.EST_Combine, _
                                                 "_" & .fields(4), "") & "." & "F" & .fields(1)

                    X = "T" & .fields(5) & ".F" & .fields(2)
                    If fldAuths.ContainsKey(key) Then
                        sList = fldAuths.Item(key)
                        Call PubFunc.AppItemToList(X, sList, ",", False)
                        fldAuths.Item(key) = sList
                    Else
                        fldAuths.Add(key, X)
                    End If
                    .MoveNext()
                Loop

                For Each key In fldAuths.Keys
                    With m_oXlTabs.Item(Split(key, ".")(0)).Item(Split(key, ".")(1))
                        .triggerAutoId = fldAuths.Item(key)
                    End With
                Next

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Builds, for every field, the comma list of rule ids that the field triggers, and stores it
    ''' in triggerRule. The rules come from two queries joined by a union: query and variable rules,
    ''' and update rules that run on save.
    ''' </summary>
    Private Sub Rule_setFldPropTriggerRule()
        Dim sqlC As New cESParams
        Dim rs As IESRecordset
        Dim sSqlBody As String
        '''提取所有有规则的字段列表
        sSqlBody = "select rf.rttId,rf.rtfId,r.ruleId,rf.style,rf.headmark,r.AppOrder"
        sSqlBody = sSqlBody & " From ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleQry r"
        '''添加查询规则
        sSqlBody = sSqlBody & " where r.rtId=?"

        sSqlBody = sSqlBody & " and r.ruleType in(" & EnumRuleType.ERT_EnumAppVariant & _
           "," & EnumRuleType.ERT_UpdVariant & "," & EnumRuleType.ERT_CustomCalcQuery & ")"

        ' AND binds tighter than OR, so a rule matches either when its op contains the before-save
        ' code, or when its op contains the trigger-field code and its StartCondSpec contains "F"
        ' followed by this field's rtfId.
        sSqlBody = sSqlBody & " and (r.op like ? or r.op like ? " & _
                 "and r.StartCondSpec like '%F'||rf.RtfId||'%') "
        sSqlBody = sSqlBody & " and r.op not like ? "
        sSqlBody = sSqlBody & " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "

        Call DBHelper.SetCol(sqlC, "rtId", m_sRtId, CLDBCommon.ESDataTypes.ESdtText)
        ' Parameter values are set in the order the ? markers appear: rtId, op, op2, op3 and an
        ' optional tid for the first query, then the same pattern for the second.
        Call DBHelper.SetCol(sqlC, "op", "%" & EnumOpCodeOfRule.opCode_UpdBeforeSave _
          & "%", CLDBCommon.ESDataTypes.ESdtText)

        Call DBHelper.SetCol(sqlC, "op2", "%" & EnumOpCodeOfRule.opCode_TriggerFld & _
           "%", CLDBCommon.ESDataTypes.ESdtText)

        Call DBHelper.SetCol(sqlC, "op3", "%" & EnumOpCodeOfRule.opCode_ImportData & _
           "%", CLDBCommon.ESDataTypes.ESdtText)

        If m_iWftId > 0 Then
            Call DBHelper.SetCol(sqlC, "tid", m_iWftId)

            ' When a flow id is set, only rules linked to that flow in ES_WftRules are kept.
            sSqlBody = sSqlBody & "and exists (select * from ES_WftRules _t " & _
           "where _t.tid= ? and _t.ruleId=r.ruleId) "
        End If

        sSqlBody = sSqlBody & " union "
        sSqlBody = sSqlBody & " select rf.RttId, rf.RtfId, r.RuleId, rf.Style, rf.HeadMark, r.AppOrder"
        sSqlBody = sSqlBody & " from ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_AllUpdRules r"
        '''添加查询规则
        sSqlBody = sSqlBody & " where r.rtId=?"
        sSqlBody = sSqlBody & " and r.op like ? " '保存时更新
        sSqlBody = sSqlBody & " and r.op not like ? "
        sSqlBody = sSqlBody & " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "

        Call DBHelper.SetCol(sqlC, "rtId", m_sRtId, CLDBCommon.ESDataTypes.ESdtText)
        Call DBHelper.SetCol(sqlC, "op", "%" & EnumOpCodeOfRule.opCode_UpdIfSave _
          & "%", CLDBCommon.ESDataTypes.ESdtText)

        Call DBHelper.SetCol(sqlC, "op1", "%" & EnumOpCodeOfRule.opCode_ImportData & _
           "%", CLDBCommon.ESDataTypes.ESdtText)

        If m_iWftId > 0 Then
            Call DBHelper.SetCol(sqlC, "tid", m_iWftId)

            sSqlBody = sSqlBody & " and exists (select * from ES_WftRules _t " & _
           "where _t.tid= ? and _t.ruleId=r.ruleId) "
        End If

        ' Wrapping the union makes the sort apply to the combined rows, so each field's rule ids
        ' come out in AppOrder order. Because this is a plain union, identical rows from both
        ' halves appear once.
        sSqlBody = "select RttId,RtfId,RuleId,Style,HeadMark,AppOrder from (" & sSqlBody & ") q"
        sSqlBody = sSqlBody & " order by q.rttId,q.rtfId,q.appOrder"


        rs = DBHelper.CreateDba2Local(m_conn, "").ExecQuery(sSqlBody, sqlC, Nothing)
        Using rs
            With rs
                If .eof Then Exit Sub
                Dim key As String
                Dim X As String
                Dim fldRules As New Dictionary(Of String, String) '规则列表

                Do While Not .eof
                    key = "T" & .fields(0) & IIf(.fields(3) = _
                           CESEnum_TabStyle.EST_Combine, "_" & _
                           .fields(4), "") & "." & "F" & .fields(1)

                    If fldRules.ContainsKey(key) Then
                        ' Rule ids build up per field key, so a field with rules 101 then 105 ends
                        ' with "101,105".
                        X = fldRules.Item(key) & "," & .fields(2)
                        fldRules.Item(key) = X
                    Else
                        fldRules.Add(key, .fields(2))
                    End If
                    .MoveNext()
                Loop

                For Each key In fldRules.Keys
                    With m_oXlTabs.Item(Split(key, ".")(0)).Item(Split(key, ".")(1))
                        .triggerRule = fldRules.Item(key)
                    End With
                Next
            End With
        End Using
    End Sub

    ''' <summary>
    ''' Passes to the rule agent each query rule whose comma-separated Op list shares at least one
    ''' code with the given op list. An empty m_oRuleQrys exits at once.
    ''' </summary>
    Private Sub GetQryRules(op As String)
        '''流程创建和初始化
        Dim i As Integer

        If m_oRuleQrys.Count = 0 Then
            Exit Sub
        End If

        For i = 0 To m_oRuleQrys.Count - 1
            If PubFunc.SetsHasIntersection(m_oRuleQrys.Item(i).Op, op, ",") Then
                Call m_oRuleAgent.AppendRuleObj(m_oRuleQrys.Item(i), True)
            End If
        Next
    End Sub
#End Region

#Region " 表单附加属性 "
    ''' <summary>
    ''' The first call loads the template record and its properties over m_conn and caches them in
    ''' m_oTmp. Later calls return the cache without touching the database. If the record is
    ''' missing, the repository's error is raised and m_oTmp stays Nothing.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Private Function InstanceTmp_() As cTmp
        If Not m_oTmp Is Nothing Then
            InstanceTmp_ = m_oTmp
            Exit Function
        End If

        m_oTmp = m_oRtRepo.GetOne_Local(m_sRtId, m_conn)
        If m_oTmp Is Nothing Then
            Err.Raise(m_oRtRepo.ErrNumber, , _
            m_oRtRepo.ErrDescription)
        End If
        Call m_oRtRepo.GetProp_Local(m_conn, m_oTmp)
        InstanceTmp_ = m_oTmp
    End Function

    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Shared Function GetRtName(rtId As String, conn As String) As String
        Dim m_oTmp As New cTmp,
        m_oRtRepo As New cTmpRepo
        m_oTmp = m_oRtRepo.GetOne_Local(rtId, conn)
        If m_oTmp Is Nothing Then
            Err.Raise(m_oRtRepo.ErrNumber, , _
            m_oRtRepo.ErrDescription)
        End If

        GetRtName = m_oTmp.RtName
    End Function

    ''' <summary>
    ''' Copies the template settings into instance fields. If the template has no password of its
    ''' own, the global one is used. m_sProtectSheetIds is then derived: "*" for a protected book,
    ''' "" for no protection, and otherwise a comma list of sheet ids such as "3,7" read from
    ''' es_tmpsheet rows filtered on rtId and ifProtect 1.
    ''' </summary>
    Friend Sub InitTmpProp()
        ' InstanceTmp_ is called three times here, but its cache means the record is loaded at
        ' most once.
        m_oTmpProp = InstanceTmp_.Prop

        m_bQryOnly = InstanceTmp_.QryOnly
        m_iFileFormat = InstanceTmp_.FileFormat
        '''获取密码
        If m_oTmpProp.ProtectPwd = "" And g_sTmpPwd <> "" Then
            m_oTmpProp.ProtectPwd = g_sTmpPwd
        End If


        Dim sqlC As New cESParams
        Dim rs As IESRecordset
        If m_oTmpProp.ProtectType = esdp.ESD_ProtectBook Then
            m_sProtectSheetIds = "*"
        ElseIf m_oTmpProp.ProtectType = esdp.ESD_NoProtect Then
            m_sProtectSheetIds = ""
        Else
            m_sProtectSheetIds = ""
            Call DBHelper.SetCol(sqlC, "rtId", m_sRtId, CLDBCommon.ESDataTypes.ESdtText)
            Call DBHelper.SetCol(sqlC, "ifProtect", 1, CLDBCommon.ESDataTypes.ESdtText)
            rs = DBHelper.CreateDba2Local(m_conn, "").SelectTable("es_tmpsheet", "sheetId", sqlC, Nothing, Nothing, Nothing, Nothing)
            Using rs
                With rs
                    Do While Not .eof
                        If Len(m_sProtectSheetIds) > 0 Then
                            m_sProtectSheetIds = m_sProtectSheetIds & ","
                        End If
                        m_sProtectSheetIds = m_sProtectSheetIds & .fields(0)
                        .MoveNext()
                    Loop
                End With
            End Using

        End If
        ' With no protection, locking formulas is switched off even when the template requests it.
        If m_oTmpProp.ProtectType = esdp.ESD_NoProtect And m_oTmpProp.LockFormula Then
            m_oTmpProp.LockFormula = False
        End If

    End Sub

    ''' <summary>
    ''' Uses the cached template, so the first call may load it and raise if the record is missing.
    ''' </summary>
    Friend Function GetRtName() As String
        GetRtName = InstanceTmp_.RtName
    End Function

#End Region


#Region " 初始化和加载表格 "
#End Region

End Class
