' Prepares the sheet's table and field metadata and copies sheet values into the local database
' for BaseBook. Three trigger setters query rule, auto-id and barcode bindings and group them by a
' key of the form "T<rttId>[_<headMark>].F<rtfId>". They then write each comma list onto the
' matching field in m_oTabs, so m_oTabs must already hold tables and fields under those local
' names. initTables_1Tab_ and fldIsNotNull_ turn template metadata into xlTable objects, each with
' ranges, record counts and required flags. xl_2_localDb writes every table in one m_oDba
' transaction: xl_2_localDb_1 updates single-record rows, and xl_2_localDb_nx deletes and
' reinserts multi-record rows for thisBook.kk.
Imports ADODB

Imports Newtonsoft.Json

Imports CLDBCommon
Imports CLDBCommon._PubDBFun
Imports ESCore3.Interface
Imports ESCore3.Entity
Imports ESCore3.Tool
Imports ESCore3.LocalBook

Imports ESCal3
Imports ClESNfs
Imports ESDm
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb10.ESWeb10
Imports Spire.Xls


Namespace ESWeb10.ESWeb10
    Partial Public Class BaseBook
#Region "    成员变量  "

#End Region
        ''' <summary>
        ''' 设置字段是否触发补齐规则
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Rule_setFldPropTriggerRule()
            ' Parameters are positional and must follow the order of the "?" marks in the final
            ' SQL; indices 0 and 1 bind RtId and the "%1%" op pattern of the new-case branch.
            Dim parms As New cESParams
            parms.SetText(0, "RtId", thisBook.RtId, False, False, Nothing)
            parms.SetText(1, "op", "%" & 1 & "%", False, False, Nothing)
            Dim oRs As IESRecordset
            Dim sSql As String
            sSql = "select rf.rttId,rf.rtfId,r.ruleId,rf.style,rf.headmark,r.AppOrder"
            sSql &= " From ES_v_rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleQry r"
            sSql &= " where r.rtId=? and r.ruleType=" & Enum_RuleType.eRuleNewCase
            sSql &= " and r.op like ? "
            sSql &= " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "
            ' With a workflow template each branch also requires the rule to be listed in
            ' ES_WftRules, which adds one placeholder per branch and shifts the later parameter
            ' indices.
            If thisBook.wftId > 0 Then
                parms.SetInt(2, "tid", thisBook.wftId, False, Nothing)
                sSql &= "and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) "
            End If

            ' UNION drops rows that both branches return identically.
            sSql &= " union "

            sSql &= " select rf.RttId, rf.RtfId, r.RuleId, rf.Style, rf.HeadMark, r.AppOrder"
            sSql &= " from ES_v_Rtfs rf, ES_RuleRel_Rtfs rela, ES_v_RuleInsDeta r"
            sSql &= " where r.rtId=?"
            sSql &= " and r.ruleType=" & Enum_RuleType.eRuleInsDetail
            sSql &= " and r.op like ? "
            sSql &= " and r.ruleId=rela.ruleId and rela.rtfId=rf.rtfid "
            ' An insert-detail rule is linked to a field only when the rule's filter condition
            ' contains a dot followed by the field's full name; || is SQL string concatenation.
            sSql &= " and r.FilterCond like '%.'||rf.fullName||'%'"
            ' The second branch's parameters start at index 3 when the first branch has a tid
            ' placeholder and at 2 when it has none, so these indices must stay in step with the
            ' first branch.
            If thisBook.wftId > 0 Then
                parms.SetText(3, "RtId", thisBook.RtId, False, False, Nothing)
                parms.SetText(4, "op", "%" & 5 & "%", False, False, Nothing)
                parms.SetInt(5, "tid", thisBook.wftId, False, Nothing)
                sSql &= " and exists (select * from ES_WftRules _t where _t.tid= ? and _t.ruleId=r.ruleId) "
            Else
                parms.SetText(2, "RtId", thisBook.RtId, False, False, Nothing)
                parms.SetText(3, "op", "%" & 5 & "%", False, False, Nothing)
            End If
            ' The outer query orders by table, field and AppOrder, so each field's rule ids are
            ' gathered in application order.
            sSql = "select RttId,RtfId,RuleId,Style,HeadMark,AppOrder from (" & sSql & ") q"
            sSql &= " order by q.rttId,q.rtfId,q.appOrder"

            oRs = m_oDba.ExecQuery(sSql, parms, Nothing)
            Using oRs
                ' With no matching rules, every field's triggerRule is left as it was.
                If oRs.eof Then Exit Sub

                Dim hRules As New Dictionary(Of String, String)
                Dim tLocal As String
                Dim rules As String
                While Not oRs.eof
                    ' Example: rttId 12, HeadModify style, headmark 1, rtfId 30 gives "T12_1.F30",
                    ' the same form initTables_1Tab_ uses for split head-modify table names.
                    tLocal = "T" & oRs.fields(0)
                    If oRs.fields(3) = CESEnum_TabStyle.HeadModify Then tLocal &= "_" & oRs.fields(4)
                    tLocal &= "." & "F" & oRs.fields(1)
                    ' Rule ids accumulate comma-separated per field, e.g. rules 7 then 9 give
                    ' "7,9"; nothing here removes repeats.
                    If hRules.ContainsKey(tLocal) Then
                        rules = hRules.Item(tLocal) & "," & oRs.fields(2)
                        hRules.Item(tLocal) = rules
                    Else
                        hRules.Add(tLocal, oRs.fields(2))
                    End If
                    oRs.MoveNext()
                End While

                Dim sKey As String
                ' Splitting the key on "." yields the table local name and the field local name
                ' used to index m_oTabs.
                For Each sKey In hRules.Keys
                    ' local.key=tid.fid
                    m_oTabs.item(Split(sKey, ".")(0)).item(Split(sKey, ".")(1)).triggerRule = hRules.Item(sKey)
                Next
            End Using

        End Sub
        ''' <summary>
        ''' 设置字段触发自动ID生成的规则信息
        ''' </summary>
        ''' <param name="fldHasAuth"></param>
        ''' <remarks></remarks>
        Private Sub SetFldPropTriggerAutoId(ByVal fldHasAuth As String)
            Dim parms As New cESParams
            parms.SetText(0, "rtId", thisBook.RtId, False, False, Nothing)
            Dim sSql As String
            ' a is the auto-id field (local-table standard type, generated on save), b lists the
            ' fields it is bound to, and c is that bound field, whose style and head mark build
            ' the key.
            sSql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
            sSql &= "  where a.rtId = ? and a.stdType = " & CESEnum_STDType.localTab
            sSql &= " and a.autoIdGen = " & CESEnum_AutoIdGen.OnSave
            sSql &= " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
            ' "*" means every field is authorised; otherwise entries are trimmed and non-integer
            ' ones dropped before being joined into the IN list, so only numeric text reaches the
            ' SQL.
            If fldHasAuth <> "*" Then
                sSql &= " and a.rtfId in (" & String.Join(",", Split(fldHasAuth, ",").Select(Function(sId) Trim(sId)).Where(Function(sId) Long.TryParse(sId, Nothing))) & ")"
            End If
            sSql &= " order by a.rttId,a.rtfId,b.no"
            Dim oRs As IESRecordset
            Dim hTriggers As New Dictionary(Of String, String)
            Dim key, triggerFld, v As String
            oRs = m_oDba.ExecQuery(sSql, parms, Nothing)
            Using oRs
                If oRs.eof Then Exit Sub
                While Not oRs.eof
                    ' The key is the bound source field and the value lists auto-id fields, e.g.
                    ' source field 40 and auto-id field 41, both in table 5, give "T5.F40" →
                    ' "T5.F41".
                    key = "T" & oRs.fields(0)
                    If oRs.fields(3) = CESEnum_TabStyle.HeadModify Then key &= "_" & oRs.fields(4)
                    key &= "." & "F" & oRs.fields(1)

                    triggerFld = "T" & oRs.fields(5) & ".F" & oRs.fields(2)

                    ' Further auto-id fields bound to the same source are appended to its list
                    ' through f_appItemToList.
                    If hTriggers.ContainsKey(key) Then
                        v = hTriggers(key)
                        f_appItemToList(triggerFld, v, ",", True)
                        hTriggers(key) = v
                    Else
                        hTriggers.Add(key, triggerFld)
                    End If

                    oRs.MoveNext()

                End While
            End Using

            ' TriggerAutoId on each source field thus names the auto-id fields that are bound to
            ' it.
            For Each key In hTriggers.Keys
                m_oTabs.item(Split(key, ".")(0)).item(Split(key, ".")(1)).TriggerAutoId = hTriggers.Item(key)
            Next
        End Sub
        ''' <summary>
        ''' 设置字段触发适配的规则信息
        ''' </summary>
        ''' <param name="fldHasAuth"></param>
        ''' <remarks></remarks>
        Private Sub SetFldPropTriggerEncode(ByVal fldHasAuth As String)
            Dim parms As New cESParams
            parms.SetText(0, "rtId", thisBook.RtId, False, False, Nothing)
            Dim sSql As String
            ' Same join as the auto-id query, but for barcode fields that encrypt data;
            ' StdValRefresh is read as well.
            sSql = "select b.bindRttId,b.bindRtfId,b.rtfId,c.style,c.headmark,b.rttId,a.StdValRefresh from ES_v_RTFS a,ES_v_RTFIDBIND b,ES_v_RTFS c"
            sSql &= "  where a.rtId = ? and a.stdType = " & CESEnum_STDType.Barcode
            sSql &= " and a.UseTypeOf2dBarcode = " & CESEnum_UseTypeOf2dBarcode.DataEncry
            sSql &= " and a.rtfId = b.rtfId and c.rtfId = b.bindRtfId"
            sSql &= " order by a.rttId,a.rtfId,b.no"
            ' The dictionary is replaced before the query runs, so an empty result leaves it empty
            ' rather than holding entries from an earlier call.
            Me.m_hBarcodeTabs = New Dictionary(Of String, String)
            Dim sBarcodeTab As String = ""
            Dim sBarcodeFld As String = ""
            Dim key As String = ""
            Dim triggerFld As String
            Dim v As String

            Dim hTriggers As New Dictionary(Of String, String)
            Dim oRs As IESRecordset
            oRs = m_oDba.ExecQuery(sSql, parms, Nothing)
            Using oRs
                If oRs.eof Then Exit Sub
                While Not oRs.eof
                    key = "T" & oRs.fields(0)
                    If oRs.fields(3) = CESEnum_TabStyle.HeadModify Then key &= "_" & oRs.fields(4)
                    key &= "." & "F" & oRs.fields(1)

                    triggerFld = "T" & oRs.fields(5) & ".F" & oRs.fields(2)

                    If hTriggers.ContainsKey(key) Then
                        v = hTriggers(key)
                        f_appItemToList(triggerFld, v, ",", True)
                        hTriggers(key) = v
                    Else
                        hTriggers.Add(key, triggerFld)
                    End If

                    ' Only barcode fields with StdValRefresh above zero are recorded, per barcode
                    ' table, e.g. a barcode in table 3 bound to fields 20 and 21 gives "T3" →
                    ' "F20,F21".
                    If oRs.fields("StdValRefresh", 0) > 0 Then
                        ' 因为通过外观刷新二维码时要用到（条码表、字段、引用的表）信息
                        sBarcodeTab = "T" & oRs.fields("rttId")
                        sBarcodeFld = "F" & oRs.fields("BindRtfId")
                        If Me.m_hBarcodeTabs.ContainsKey(sBarcodeTab) Then
                            v = m_hBarcodeTabs.Item(sBarcodeTab)
                            f_appItemToList(sBarcodeFld, v, ",", True)
                            m_hBarcodeTabs.Item(sBarcodeTab) = v
                        Else
                            Me.m_hBarcodeTabs.Add(sBarcodeTab, sBarcodeFld)
                        End If
                    End If

                    oRs.MoveNext()
                End While
            End Using

            Dim sKey As String
            ' TriggerEncode on each bound source field lists the barcode fields that depend on it,
            ' in "T<rttId>.F<rtfId>" form.
            For Each sKey In hTriggers.Keys
                ' local.key=tid.fid

                m_oTabs.item(Split(sKey, ".")(0)).item(Split(sKey, ".")(1)).TriggerEncode = hTriggers.Item(sKey)

            Next
        End Sub
        ''' <summary>
        ''' Reads only the first Rt_FillProp row for the template and table id, returning column 1
        ''' and handing column 4 back through the ByRef argument; with no row it returns "" and
        ''' leaves that argument as passed.
        ''' </summary>
        Private Function case_FillPropFromLocal_(ByVal rtId As String, ByVal tId As Integer, ByRef fldIdsHasAutoIdBeforeSave As String) As String
            Dim sVals As String = ""
            Dim parms As New cESParams
            parms.SetText(0, "rtId", rtId, False, False, Nothing)
            parms.SetInt(1, "TId", tId, False, Nothing)
            Dim oRs As IESRecordset
            oRs = m_oDba.SelectTable("Rt_FillProp", "*", parms, Nothing, Nothing, Nothing)
            Using oRs
                If Not oRs.eof Then
                    sVals = oRs.fields(1)
                    fldIdsHasAutoIdBeforeSave = oRs.fields(4)
                End If
            End Using
            Return sVals
        End Function
        ''' <summary>
        ''' Copies one template table into an xlTable; for head-modify tables headMark picks which
        ''' part (0 head, 1 head-field, 2 head-record) is built.
        ''' </summary>
        Private Sub initTables_1Tab_(ByRef xlTab As xlTable, ByRef ESTab As ESRtTable, ByVal fldsHasAuth As String _
         , Optional ByVal headMark As Integer = -1, Optional ByVal fldIdsHasAutoIdBeforeSave As String = "")
            Dim minRf As Integer, maxRf As Integer
            Dim minCf As Integer, maxCf As Integer
            Dim sFlds As String = ""
            Dim bModifyHeadTab As Boolean
            bModifyHeadTab = ESTab.Style = CESEnum_TabStyle.HeadModify
            Dim fld As xlField
            With ESTab
                xlTab.tabId = .Id
                xlTab.TabName = .Name
                xlTab.SheetId = .SheetId
                ' Passing "*" as fldsHasAuth treats every field as authorised.
                xlTab.required = TableRequired_(ESTab, fldsHasAuth)     'fldsHasAuth=* mean all fld has Auth

                '--------因为从Excel读模版时-----------------------------
                If bModifyHeadTab Then xlTab.LocalName = "T" & .Id & "_" & headMark
                ' Mark 1 becomes HeadFld and any other non-zero mark HeadRecord; mark 0 keeps
                ' HeadModify, which xl_2_localDb_nx later routes through xl_2_localDb_x.
                If bModifyHeadTab And (headMark <> 0) Then
                    '-----------2009-09-24   headMark: 0 单据头表；1： 修改表头表；2： 修改表体表-------------
                    xlTab.Style = IIf(headMark = 1, CESEnum_TabStyle.HeadFld, CESEnum_TabStyle.HeadRecord)
                Else
                    xlTab.Style = .Style
                End If
                '--------------2009-04-15------------------
                xlTab.IsCross = .Style = CESEnum_TabStyle.HeadModify
                xlTab.ExtRightward = .ExtRightward
                xlTab.ExtDownward = .ExtDownward
                ' Zero marks the minimum bounds as unset, so the first included field sets them.
                minRf = 0 : minCf = 0
                maxRf = 0 : maxCf = 0
                Dim i As Integer
                Dim nn As Integer = .Fields.Count()
                For i = 0 To nn - 1
                    With .Fields.Item(i)
                        ' Head-modify tables take only fields whose head mark matches; other
                        ' tables take all fields.
                        If Not bModifyHeadTab OrElse .HeadMark = headMark Then
                            fld = New xlField
                            fld.Parent = xlTab
                            fld.fldId = .Id
                            fld.FldName = .Name
                            fld.LocalName = "F" & .Id
                            fld.BaseType = .BaseType
                            fld.TimeFmt = .TimeFmt
                            fld.LocType = .LocType
                            '--------因为从Excel读模版时用到------------
                            fld.headMark = .HeadMark
                            fld.notNull = fldIsNotNull_(ESTab.Fields.Item(i), fldsHasAuth, fldIdsHasAutoIdBeforeSave)
                            fld.notNullPrompt = .Prompt
                            fld.linkType = .LinkType
                            ' Link details come from the first FldLinks entry and only for link
                            ' types 1, 2 and 4.
                            If (.LinkType > 0 AndAlso .LinkType < 3) OrElse .LinkType = 4 Then
                                With .FldLinks.Item(0)
                                    fld.linkRtId = .LinkRtId
                                    fld.linkRtName = .LinkRtName
                                    fld.linkUrl = .LinkToUrl
                                    fld.linkPara = .LinkPara
                                    fld.linkEditMode = .LinkEditMode
                                End With
                            End If
                            fld.TreeSeparateFill = .TreeSeparateFill
                            fld.StdId = .StdId
                            fld.StdType = .StdType
                            fld.StdFilter = .StdFilter
                            fld.StdFilterSpec = .StdFilterSpec
                            ' The boolean StdMia is stored as 1 or 0.
                            fld.StdMia = IIf(.StdMia, 1, 0)
                            fld.ListFill = .ListFill
                            fld.NoClear = .NoClear
                            fld.isMerge = .IsMerge
                            fld.mergeDependFld = .MergeDependFld
                            fld.multiSelList = .MultiSel
                            fld.m_oFldStdList = .FldStdList
                            fld.opCondSpec = .OpCondSpec    ' 对象操作的条件
                            fld.m_oFldIdBinds = .FldIdBinds
                            fld.isUrl = .IsUrl
                            fld.Is2dBarcode = .Is2dBarcode
                            fld.IsSignature = .IsSignature
                            fld.InputFingerPrint = .InputFingerPrint
                            fld.RtnTypeOnFpMatched = .RtnTypeOnFpMatched
                            fld.RtnOnFpMatched = .RtnOnFpMatched
                            fld.RtnOnFpMatchFail = .RtnOnFpMatchFail
                            fld.ScopeOfFpMatch = .ScopeOfFpMatch
                            fld.RtfIdForFpMatch = .RtfIdForFpMatch
                            fld.FldMeanForFpMatch = .FldMeanForFpMatch
                            fld.SpecialBaseType = .SpecialBaseType
                            fld.stdName = .StdName
                            fld.stdObject = Nothing

                            fld.l = .L
                            fld.sheetId = .SheetId
                            fld.rng0.setRng(.Rf, .Cf, .Rt, .Ct, .SheetId)
                            fld.rng.setRng(.Rf, .Cf, .Rt, .Ct, .SheetId)      ' is the same as .T
                            ' set minRf,minCf,maxRf,maxCf
                            If (minRf = 0 Or .Rf < minRf) Then minRf = .Rf
                            If (minCf = 0 Or .Cf < minCf) Then minCf = .Cf
                            If (.Rt > maxRf) Then maxRf = .Rt
                            If (.Ct > maxCf) Then maxCf = .Ct
                            xlTab.addFld(fld)
                            ' fldsList collects local names such as "F30,F31" in field order.
                            f_appItemToList(fld.LocalName, sFlds, ",", True)
                        End If
                    End With
                Next

                xlTab.fldsList = sFlds
                xlTab.rng0.setRng(minRf, minCf, maxRf, maxCf, xlTab.SheetId)
                xlTab.rng.setRng(minRf, minCf, maxRf, maxCf, xlTab.SheetId)    ' is the same as .T

                ' SingleModify holds one record, HeadFld one per row and HeadRecord one per
                ' column; with the range above HeadRecord gives 6-2+1 = 5. Other styles keep their
                ' existing RecNum0.
                If xlTab.Style = CESEnum_TabStyle.SingleModify Then
                    xlTab.RecNum0 = 1
                ElseIf xlTab.Style = CESEnum_TabStyle.HeadFld Then
                    xlTab.RecNum0 = maxRf - minRf + 1
                ElseIf xlTab.Style = CESEnum_TabStyle.HeadRecord Then
                    xlTab.RecNum0 = maxCf - minCf + 1
                End If
                ' The current record count starts equal to the template count.
                xlTab.RecNum = xlTab.RecNum0

            End With
        End Sub
        ''' <summary>
        ''' Returns True only for a NotNull non-identity field whose id is absent from the
        ''' auto-id-before-save list and, unless fldsHasAuth is "*", present in the authorised list;
        ''' e.g. NotNull field 30 with authorised "31,32" gives False.
        ''' </summary>
        Private Function fldIsNotNull_(ByRef f As ESRtField, ByVal fldsHasAuth As String, ByVal fldIdsHasAutoIdBeforeSave As String) As Boolean
            Dim bNotNull As Boolean
            bNotNull = f.NotNull And Not f.IsIdentity
            '----2009-08-18-----------------
            '   AutoId may be not be set on prevous save, but it has been filled automatically now.

            If bNotNull Then
                '-----Start 2009-09-10 --------------
                If f_itemExists(f.Id, fldIdsHasAutoIdBeforeSave, ",") Then
                    bNotNull = False    ' autoId生成后，可能为空，不能强制其非空
                End If

                If bNotNull Then
                    '-----End 2009-09-10 --------------------


                    If (fldsHasAuth <> "*") Then

                        If Not f_itemExists(f.Id, fldsHasAuth, ",") Then
                            bNotNull = False
                        End If
                    End If

                End If

            End If

            Return bNotNull
        End Function
        ''' <summary>
        ''' 步骤五：更新本地数据库+
        ''' </summary>
        ''' <param name="detailTabs">需要更新的表体</param>
        ''' <param name="hasMatchRng">是否使用匹配范围</param>
        ''' <param name="rngLimit"></param>
        ''' <remarks></remarks>
        Public Function xl_2_localDb(Optional ByVal detailTabs As String = "", Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As xlRng = Nothing) As Boolean
            ' Errors raised here or in the called methods land at L1.
            On Error GoTo L1

            Dim i As Integer
            Dim iTs As Integer = m_oTabs.Count()
            ' With no tables it returns False without opening a transaction.
            If iTs = 0 Then Exit Function

            ' One transaction covers all tables, so a failure in any table undoes the tables
            ' written before it.
            m_oDba.BeginTrans()
            Dim t As xlTable
            ' m_oTabs is indexed from 1 here.
            For i = 1 To iTs
                t = m_oTabs.item(i)
                ' Single-record tables are always written; other tables only when detailTabs is
                ' empty or lists their local name.
                If t.Style = CESEnum_TabStyle.SingleModify Then
                    If Not xl_2_localDb_1(t, "") Then m_oDba.RollbackTrans() : Return False
                Else
                    If String.IsNullOrEmpty(detailTabs) OrElse f_itemExists(t.LocalName, detailTabs, ",") Then
                        ' xl_2_localDb_nx reports failure through its return value after its own
                        ' handler, so the rollback happens here.
                        If Not xl_2_localDb_nx(t, "", hasMatchRng, rngLimit, False) Then m_oDba.RollbackTrans() : Return False
                    End If
                End If
            Next
            m_oDba.CommitTrans()

            ' case_clearObject runs after the commit only when no match range was used.
            If Not hasMatchRng Then
                case_clearObject()
            End If

            xl_2_localDb = True
L0:
            Exit Function
' The error path stores the error in m_err, rolls back any open transaction and resumes at L0,
' returning False.
L1:
            xl_2_localDb = False
            assignErr(m_err, Err.Number, Err.Description, "xl_2_localDb")
            If m_oDba.inTrans Then
                m_oDba.RollbackTrans()
            End If
            Resume L0
        End Function
        ''' <summary>
        ''' 把单条记录表填充到数据库
        ''' </summary>
        ''' <param name="t"></param>
        ''' <param name="fldIds"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function xl_2_localDb_1(ByVal t As xlTable, Optional ByVal fldIds As String = "") As Boolean
            ' Writes one record: each field's value is read from its top-left cell and set as
            ' column "F<fldId>".
            Dim i, c, [iF] As Integer
            Dim oParms As CLDBCommon.cESParams
            Dim v As Object, bOK As Boolean
            Dim f As xlField, sTab As String
            c = t.fieldNum
            Dim bUseAllFld As Boolean = True
            Dim arrFIds() As String
            ' A non-empty fldIds restricts the write to the listed ids, looked up by id instead of
            ' by position 1..fieldNum.
            If Len(fldIds) > 0 Then
                bUseAllFld = False
                arrFIds = Split(fldIds, ",")
                c = UBound(arrFIds) + 1
            End If
            Dim parms As New cESParams
            ' ArrV is indexed by zero-based sheet, so SheetId 1 reads ArrV(0).
            [iF] = t.SheetId - 1
            For i = 1 To c
                If bUseAllFld Then
                    f = t.Fld(i)
                Else
                    f = t.Fld(arrFIds(i - 1))
                End If
                '---------------2009-05-07---------------------
                With f
                    ' Each cell is held as a Hashtable whose "v" entry is the value, taken at the
                    ' field range's first row and column.
                    v = DirectCast(ArrV([iF])(.rng.r1)(.rng.c1), Hashtable)("v")
                    bOK = True
                    ' xl_getV converts the value for the field's base type and time format and
                    ' sets bOK, and both are then handed to SetCol.
                    xl_getV(v, .BaseType, bOK, False, .TimeFmt)

                    DBHelper.SetCol(parms, "F" & .fldId, v, dbType_(.BaseType), bOK, Nothing, False, i - 1)
                End With
            Next
            sTab = "T" & t.tabId
            oParms = New cESParams
            oParms.SetText(0, "kk", thisBook.kk, False, False, Nothing)
            ' Updates table "T<tabId>" where kk equals thisBook.kk; with no handler here,
            ' exceptions reach the caller's handler and True is returned otherwise.
            m_oDba.UpdateTable(sTab, parms, oParms, Nothing, Nothing, Nothing)

            Return True
        End Function
        ''' <summary>
        ''' 把多条记录表填充到数据库
        ''' </summary>
        ''' <param name="t"></param>
        ''' <param name="fldIds"></param>
        ''' <param name="hasMatchRng">是否使用匹配范围</param>
        ''' <param name="rngLimit"></param>
        ''' <param name="ruleExecCon"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function xl_2_localDb_nx(ByRef t As xlTable, Optional ByVal fldIds As String = "", Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As xlRng = Nothing, Optional ByVal ruleExecCon As Boolean = False) As Boolean
            ' Failures jump to L1, which records the error and returns False without ending the
            ' transaction; xl_2_localDb rolls it back.
            On Error GoTo L1

            Dim c As Integer, iRow As Integer
            Dim parms As cESParams
            Dim bUseAllFld As Boolean = True
            c = t.fieldNum
            Dim arrFIds() As String
            If Len(fldIds) > 0 Then
                bUseAllFld = False
                arrFIds = Split(fldIds, ",")
                c = UBound(arrFIds) + 1
            End If
            Dim f As xlField
            Dim [iF] As Integer
            ' Every requested field is checked before anything is deleted, raising error -4795
            ' when one cannot be found.
            For [iF] = 1 To c
                If bUseAllFld Then
                    f = t.Fld([iF])
                Else
                    f = t.Fld(arrFIds([iF] - 1))
                End If
                If f Is Nothing Then
                    Err.Raise(-4795, , Global.ESWeb10.Resources.res.S01020)
                End If
            Next [iF]
            Dim sTab As String
            ' LocalName includes the head-mark suffix for split head-modify tables, unlike the
            ' "T<tabId>" name used by xl_2_localDb_1.
            sTab = t.LocalName
            parms = New CLDBCommon.cESParams
            parms.SetText(0, "kk", thisBook.kk, False, False, Nothing)
            ' Rows for this kk are deleted first, so the table ends up holding only the current
            ' sheet content.
            m_oDba.DeleteTable(sTab, parms, Nothing, Nothing, Nothing)
            Dim fldsV = Nothing
            Dim oParmsV As cESParams = Nothing
            '2014-06-26
            If t.Style <> CESEnum_TabStyle.HeadModify Then
                xl_2_localDb_n(t, fldIds, oParmsV, iRow, hasMatchRng, rngLimit, ruleExecCon)
            Else
                xl_2_localDb_x(oParmsV, t.Fld(1), iRow, ruleExecCon)
            End If
            ' With no prepared rows nothing is inserted, and the table stays empty for this kk.
            If iRow > 0 Then
                m_oDba.InsertTable(sTab, oParmsV, Nothing, Nothing, Nothing)
            End If

            Dim oRs As IESRecordset
            Dim oParmsKk As New cESParams
            oParmsKk.SetText(0, "kk", thisBook.kk, False, False, Nothing)
            ' ifnull makes the maximum 0 when no rows remain.
            Dim sSql As String = "select ifnull(max(rn),0) as maxRn from " & sTab & " where kk=? "
            oRs = m_oDba.ExecQuery(sSql, oParmsKk, Nothing)
            Using oRs
                ' MaxRn only grows; a smaller maximum after the rewrite leaves it unchanged.
                If oRs.fields(0) > t.MaxRn Then
                    t.MaxRn = oRs.fields(0)
                End If
            End Using

            xl_2_localDb_nx = True
L0:
            Exit Function
L1:
            assignErr(m_err, Err.Number, Err.Description, "xl_2_localdb_nx")
            Resume L0
        End Function

    End Class
End Namespace
