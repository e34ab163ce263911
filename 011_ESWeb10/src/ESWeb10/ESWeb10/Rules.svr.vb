' Runs query rules against an open workbook and writes their results into its tables. Rule_Apply
' binds the book and hands the rule list to Apply. Apply pops rules one at a time from a
' cRuleAgent. For each rule it copies the cells the rule reads into the local database through
' Rule_GetRepVar, runs the query, and lets Rule_doAfterQry_ clear, delete or fill the destination
' table. Filling fields can queue more work: Rule_TriggerRule appends the fields' trigger rules to
' the same agent, gathers auto-id and encode fields that Apply handles after its loop, and stores
' rule-instance rules that Rule_Apply then runs through ExecURule. The Shared helpers pick rule
' ids by operation or by changed field, and build parameter strings from a nested cell array.
Imports System.Xml
Imports System.Text
Imports CLDBCommon
Imports ESWeb10.PubWeb
Imports ESWeb10.cTabSet
Imports ESWeb10.Rule
Imports ESWeb10
Imports ESWeb10.cTabSet.xlTable
Imports ESWeb10.cRuleAgent
Imports System.Web
Imports ESCore3
Imports System.Text.RegularExpressions
Imports ADODB
Namespace ESWeb10.ESWeb10
    Partial Public Class Rules


        ''' <summary>
        ''' Last error number. ResetErr_ sets it to 0 at the start of Rule_Apply and ExecURule,
        ''' while failures inside them are raised with Err.Raise.
        ''' </summary>
        Public errNumber As Integer
        ''' <summary>
        ''' Text for errNumber, exposed through errDescription.
        ''' </summary>
        Public errDesc As String
        ''' <summary>
        ''' Debug helper taken from the bound BaseBook in setBaseBook.
        ''' </summary>
        Private moDebug As ESDebug
        ''' <summary>
        ''' Resource manager stored by ExecURule and used only to format the message for missing
        ''' rule names.
        ''' </summary>
        Private mRm As System.Resources.ResourceManager

        ''' <summary>
        ''' Workbook being processed; Rule_Apply and ExecURule rebind it through setBaseBook before
        ''' touching any table.
        ''' </summary>
        Private moBaseBook As BaseBook
        ''' <summary>
        ''' Table collection of moBaseBook, looked up by local names such as "T" &amp; tabId or "T"
        ''' &amp; tabId &amp; "_" &amp; n.
        ''' </summary>
        Private m_oTabs As xlTables
        ''' <summary>
        ''' Local database accessor of the connection passed to Rule_Apply.
        ''' </summary>
        Private m_conn As CLDBCommon.IDBAccessor
        ''' <summary>
        ''' Agent holding the rule queue of the current Apply or ExecURule run. Apply also publishes
        ''' it as moBaseBook.m_oRuleAgent and sets this field to Nothing when it finishes.
        ''' </summary>
        Private m_oRuleAgent As cRuleAgent
        ''' <summary>
        ''' Set when a rule fills by matching display values, and reported by Rule_Apply through
        ''' hasOps. Nothing here clears it, so once True it stays True for later calls on the same
        ''' instance.
        ''' </summary>
        Private mbMakedDropDown As Boolean
        ''' <summary>
        ''' Comma set of fields whose auto-id was triggered during one Apply run, paired with the
        ''' non-simple tables they belong to. Apply empties both at its start and passes them to
        ''' MakeAutoIdOnFldChged after the rule loop.
        ''' </summary>
        Private m_sFldsTriggerAutoId As String = ""
        Private m_sBindTabs As String = ""

        ''' <summary>
        ''' Same pair as above for field encoding, consumed by EncodeOnFldChged.
        ''' </summary>
        Private m_sFldsTriggerEncode As String = ""
        Private m_sBindTabsEncode As String = ""

        ''' <summary>
        ''' Separator placed between the values of one row or column range in getTreeParams; commas
        ''' separate the parameter entries.
        ''' </summary>
        Public Const cstSplitInV As String = "#####"
        ''' <summary>
        ''' Shared "ids|names" pair of rule-instance rules queued by field triggers. It is Shared
        ''' per thread because the Shared Rule_TriggerRule writes it.
        ''' </summary>
        <ThreadStatic()> Private Shared m_sRuleInsDetailsWaiting As String
        ''' <summary>
        ''' Rule-instance details of the bound book, replaced by setBaseBook and read by Rule_Apply
        ''' and Rule_TriggerRule to map rule ids to rule names.
        ''' </summary>
        <ThreadStatic()> Private Shared m_oRuleInsDetails As cRuleInsDetails


        ''' <summary>
        ''' Leaves the instance unbound; Rule_Apply and ExecURule bind a book themselves.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Binds the book at construction, so m_oTabs and moDebug are ready before any call.
        ''' </summary>
        Public Sub New(ByVal oBaseBook As BaseBook)
            setBaseBook(oBaseBook)
        End Sub

        ''' <summary>
        ''' Read-only view of errDesc.
        ''' </summary>
        Public ReadOnly Property errDescription() As String
            Get
                errDescription = errDesc
            End Get
        End Property
        '********************************************************************
        '
        '功能､機能:初始化错误
        '
        '输入:空
        '返回:空
        '********************************************************************
        Private Sub ResetErr_()
            errNumber = 0
            errDesc = ""
        End Sub
        '********************************************************************
        '
        '功能､机能:产生错误
        '
        '输入:errno ――错误号
        '     strDesc   ――错误描述
        '返回:空
        '********************************************************************

        Private Sub pushErr_(ByVal num As Integer, ByVal desc As String)
            errNumber = num
            errDesc = desc
        End Sub
        ''' <summary>
        ''' Caches the book's tables and debug helper. It must run before any method that reads
        ''' m_oTabs or moBaseBook.
        ''' </summary>
        Private Sub setBaseBook(ByVal basebook As BaseBook)
            moBaseBook = basebook
            m_oTabs = moBaseBook.Tables
            moDebug = moBaseBook.moDebug
            ' m_oRuleInsDetails is Shared per thread, so this replaces the details that
            ' Rule_TriggerRule reads, for every Rules instance on this thread.
            m_oRuleInsDetails = moBaseBook.RuleInsDetails

        End Sub

        ''' <summary>
        ''' Entry point for applying a comma list of rule ids. useBy selects the mode: "manualApply"
        ''' lets a non-matching rule start at the record of the given cell, while "first", "second"
        ''' and "manualFill" let a matching rule limit itself to that cell's range. sh, r1, c1, r2
        ''' and c2 describe the range and stay -1 when no cell is given. After the rules,
        ''' rule-instance rules run through ExecURule: in "first" mode those whose id is requested,
        ''' otherwise those queued by Rule_TriggerRule. The result is True; failures are raised.
        ''' </summary>
        Public Function Rule_Apply(ByVal useBy As String, ByVal rules As String, ByVal inputRoot As XmlElement, ByVal thisconn As connInfo, ByVal rm As System.Resources.ResourceManager, ByRef oBaseBook As BaseBook, Optional ByRef hasOps As Boolean = False,
           Optional ByRef expanded As Boolean = False, _
           Optional ByVal expandThenReturn As Boolean = False, _
           Optional ByVal sh As Integer = -1, Optional ByVal r1 As Integer = -1, _
            Optional ByVal c1 As Integer = -1, Optional ByVal r2 As Integer = -1,
            Optional ByVal c2 As Integer = -1) As Boolean

            ' Error state is cleared before binding, so a description from a previous call does
            ' not carry into this one.
            ResetErr_()

            setBaseBook(oBaseBook)
            m_conn = thisconn.localDba

            ' Apply reads input variables from the first child of this element, so an empty root
            ' makes Apply clear the agent's input variables.
            If inputRoot Is Nothing Then
                Dim uio As New Xml.XmlDocument
                inputRoot = uio.CreateElement("allInputVars")
            End If
            Dim rng As New xlRng

            rng.setRng(r1, c1, r2, c2, sh)
            ' The two flags exclude each other: manualApply is True only for "manualApply", and
            ' manualFill only for "first", "second" and "manualFill".
            Me.Apply(rules,
                inputRoot, thisconn, expandThenReturn, expanded, (useBy = "manualApply"),
               (useBy = "first" OrElse useBy = "second" OrElse useBy = "manualFill"), rng)


            Dim tRuleIds As String()
            Dim i As Integer

            Dim sRuleIds As String
            Dim sRuleNames As String
            ' In "first" mode the requested ids are matched against the book's rule-instance
            ' details. For example, rules "3,8" with details for 8 and 11 send id "8" and its name
            ' to ExecURule.
            If useBy = "first" Then

                tRuleIds = Split(rules, ",")

                sRuleIds = ""
                sRuleNames = ""


                For i = 0 To tRuleIds.Length - 1
                    For Each oRuleInsDetail As cRuleInsDetail In m_oRuleInsDetails
                        If tRuleIds(i) = oRuleInsDetail.RuleId Then
                            ' Ids and names are appended in the same order, giving parallel lists
                            ' for ExecURule.
                            Pubfunc.f_appItemToList(oRuleInsDetail.RuleId, sRuleIds, ",", False)
                            Pubfunc.f_appItemToList(oRuleInsDetail.RuleName, sRuleNames, ",", False)
                        End If
                    Next
                Next

                If Not String.IsNullOrEmpty(sRuleIds) Then
                    ExecURule(sRuleIds, sRuleNames, thisconn, rm, oBaseBook)
                    ' The queue is cleared only after a run, so an entry queued by a trigger stays
                    ' in place when no requested id matched. The next call in another mode then
                    ' runs it.
                    m_sRuleInsDetailsWaiting = ""
                End If
            ElseIf Not String.IsNullOrEmpty(m_sRuleInsDetailsWaiting) Then

                ' The queue holds "ids|names" as written by Rule_TriggerRule, so index 0 is the id
                ' list and index 1 the matching name list.
                tRuleIds = Split(m_sRuleInsDetailsWaiting, "|")
                sRuleIds = tRuleIds(0)
                sRuleNames = tRuleIds(1)
                ExecURule(sRuleIds, sRuleNames, thisconn, rm, oBaseBook)
                m_sRuleInsDetailsWaiting = ""
            End If


            ' Reports whether any display-value matching rule has run on this instance; see
            ' mbMakedDropDown.
            hasOps = mbMakedDropDown

            Return True
        End Function
        '2011.8.22 运行规则
        Private Function Apply(ByVal rules As String,
           ByVal inputRoot As XmlElement,
           ByVal thisconn As connInfo,
           ByVal expandThenReturn As Boolean,
           ByRef expanded As Boolean,
           Optional ByVal manualApply As Boolean = False,
           Optional ByVal manualFill As Boolean = False,
            Optional ByRef manualFillRng As xlRng = Nothing) As Boolean

            ' Every path that does not raise returns True: an empty agent, an early return under
            ' expandThenReturn, or a full run. Agent errors are raised.
            Apply = True
            ' The trigger accumulators collect across every rule of this run, so they start empty
            ' here and are consumed after the loop.
            m_sFldsTriggerAutoId = ""
            m_sBindTabs = ""
            m_sFldsTriggerEncode = ""
            m_sBindTabsEncode = ""

            m_oRuleAgent = New cRuleAgent
            ' Each run gets a fresh agent, connected, initialised with the book's identifiers and
            ' loaded with the requested rules. Fields filled later may append trigger rules to its
            ' queue.
            m_oRuleAgent.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
            m_oRuleAgent.InitForApp(moBaseBook.BookProp.RtId, thisconn.m_stateForEsCore3.loginInfo.userId, moBaseBook.BookProp.RcId, moBaseBook.BookProp.kk, moBaseBook.BookProp.wftName, Nothing, Nothing)
            m_oRuleAgent.AppendRules(rules, False, False, 0)

            '运行第一组规则
            If m_oRuleAgent.IsEmpty Then Exit Function
            ' Published on the book for the duration of the run.
            moBaseBook.m_oRuleAgent = m_oRuleAgent

            Dim bFirstFilled As Boolean '第一个 需 规则填写的对象表(表集或表组)，已填写的标记(用于 但规则只执行一次只只填写一个对象表的情形)
            Dim bFilledDartTab As Boolean  '第 n 个 需 规则填写的对象表(表集或表组)，已填写的标记(用于 单规则要同时填写多个对象表的情形)
            Dim sExecConSpec_RepVar As String
            Dim sDataDartTab As String = ""
            Dim hFldCleared As New Dictionary(Of String, Integer)() '在对每一条规则的处理中 已清空数据的数据字段清单的ht
            ' Last reorder spec recorded for each destination table. The reorders run once per
            ' table after all rules have finished.
            Dim dictDestTabReOrders As New Dictionary(Of String, String)()

            Dim oRule As New cRuleQry
            ' The first rule is popped before the loop so the mode checks below can look at its
            ' destination table. Each later rule is popped at skipTheRule.
            m_oRuleAgent.Pop(oRule)
            Dim oDestTab As xlTable = m_oTabs.item(oRule.DestTabLocalName)

            ' Record (row or column), counted from 1, from which this rule writes or clears its
            ' results.
            Dim startR As Integer = 1

            ' True when the manual cell lies in a field of the current destination table and the
            ' rule fills by matching. Loading and clearing are then limited to that range.
            Dim hasMatchRng As Boolean = False
            Dim sDestTab_ForReOrder As String
            ' manualFill limits a matching rule to the cell's range. manualApply instead lets a
            ' plain appending rule, one that does not fill at top, start at the cell's record.
            If manualFill Then
                If (oDestTab.Style <> CESEnum_TabStyle.simple) And oRule.FillManner.hasMatchOp Then hasMatchRng = Rule_rngInDestTab_(manualFillRng, oDestTab)
            ElseIf manualApply Then
                If (oDestTab.Style <> CESEnum_TabStyle.simple) And Not oRule.FillManner.hasMatchOp And Not oRule.FillManner.fillAtTop Then
                    If Rule_rngInDestTab_(manualFillRng, oDestTab) Then
                        ' Offset of the cell inside the table, counted from 1 along the record
                        ' direction: rows for a horizontal table, columns otherwise. For example,
                        ' a table whose rows start at 5 and a cell in row 8 give startR = 4.
                        startR = IIf(oDestTab.Style = CESEnum_TabStyle.EstfieldHorizontal, manualFillRng.r1 - oDestTab.rng.r1 + 1, manualFillRng.c1 - oDestTab.rng.c1 + 1)
                    End If
                End If
            End If

            '执行一条规则
            Do
                ' The execution condition is evaluated on current cell values, so the fields it
                ' references are first copied into the local database, with ruleExecCon set.
                If Len(oRule.ExecConSpec) > 0 Then
                    sExecConSpec_RepVar = m_oRuleAgent.getRepVar(oRule.ExecConSpec)
                    Rule_GetRepVar(sExecConSpec_RepVar, oDestTab.tabId, hasMatchRng, manualFillRng, True)
                    If Not (m_oRuleAgent.AnswerIsTrue(oRule.ExecConSpec, moBaseBook.BookProp.RtId, moBaseBook.BookProp.RcId, moBaseBook.BookProp.kk, moBaseBook.BookProp.wftName)) Then
                        ' A false answer together with an agent error is a failure. Without an
                        ' error the rule is only skipped and still reaches the code that pops the
                        ' next rule.
                        If m_oRuleAgent.errNumber <> 0 Then
                            Err.Raise(m_oRuleAgent.errNumber, , m_oRuleAgent.errDescription)
                        End If
                        GoTo skipTheRule
                    End If
                End If
                ' A row-deleting rule on a table with more than two records counts as expanding
                ' it. With expandThenReturn set, a requested rule returns here before anything is
                ' written.
                If oRule.FillManner.IfDelRow And oDestTab.RecNum > 2 Then
                    expanded = True
                    If pubfunc.f_itemExists(oRule.RuleId, rules, ",") Then
                        If expandThenReturn Then Return True
                    End If
                End If


                ' Display-value matching fills drop-downs, which Rule_Apply reports through
                ' hasOps.
                If oRule.FillOp = Enum_RuleFillOp.matchOrAppendDisplayValue Or oRule.FillOp = Enum_RuleFillOp.MatchDisplayValue Then

                    mbMakedDropDown = True
                End If
                Dim thisRepVar As String = ""

                ' Input variables become "name:value" pairs joined by commas. For example, two
                ' InputVar elements named a and b with texts 1 and 2 give "a:1,b:2". When the root
                ' has children but no InputVar elements, the agent keeps its previous value.
                If Not inputRoot Is Nothing AndAlso inputRoot.ChildNodes.Count > 0 Then
                    Dim uInVarls As XmlNodeList = inputRoot.ChildNodes(0).SelectNodes("InputVar")

                    If uInVarls.Count > 0 Then
                        For Each oUIn As XmlElement In uInVarls
                            thisRepVar = thisRepVar & oUIn.Attributes("name").Value & ":" & oUIn.InnerText & ","
                        Next
                        ' Substring drops the comma added after the last pair.
                        m_oRuleAgent.InputVar = thisRepVar.Substring(0, thisRepVar.Length - 1)
                    End If
                Else
                    m_oRuleAgent.InputVar = ""
                End If

                ' Fields referenced by the rule body are loaded next, with ruleExecCon False.
                sExecConSpec_RepVar = m_oRuleAgent.getRepVar(oRule.RuleSpec)
                Rule_GetRepVar(sExecConSpec_RepVar, oDestTab.tabId, hasMatchRng, manualFillRng, False)

                ' The record budget is the number of records from startR to the end; for example,
                ' 10 records and startR 4 give 7. bFilledDartTab, bFirstFilled and sDataDartTab
                ' are passed ByRef and handed on to Rule_doAfterQry_.
                If Not m_oRuleAgent.ApplyQry(hasMatchRng, bFilledDartTab, bFirstFilled, sDataDartTab, expanded, 0, expandThenReturn, oDestTab.RecNum - startR + 1, "", Nothing, 0, 0) Then
                    Err.Raise(m_oRuleAgent.errNumber, , m_oRuleAgent.errDescription)
                End If

                ' Second early exit: a requested rule whose query expanded the table ends the run
                ' when expandThenReturn is set.
                If pubfunc.f_itemExists(oRule.RuleId, rules, ",") Then
                    If expanded Then


                        If expandThenReturn Then Return True
                    End If
                End If

                ' Expended is cleared before the fill, so a True read after Rule_doAfterQry_
                ' reflects only this rule.
                If expanded Then moBaseBook.CacheCellsChanged = False
                moBaseBook.Expended = False
                Rule_doAfterQry_(oRule, bFilledDartTab, bFirstFilled, sDataDartTab, hFldCleared, hasMatchRng, manualFillRng, startR)

                If moBaseBook.Expended Then expanded = True

                ' Reordering applies only to Estfield tables that were filled. A later rule on the
                ' same table replaces the spec stored for it.
                If bFilledDartTab And oRule.FillManner.IfReOrder _
                    And (oDestTab.Style = CESEnum_TabStyle.EstfieldHorizontal Or oDestTab.Style = CESEnum_TabStyle.EstfieldVertical) Then


                    sDestTab_ForReOrder = oRule.GetReOrder
                    If Len(sDestTab_ForReOrder) > 0 Then
                        If dictDestTabReOrders.ContainsKey(oDestTab.LocalName) Then
                            dictDestTabReOrders.Item(oDestTab.LocalName) = sDestTab_ForReOrder
                        Else
                            dictDestTabReOrders.Add(oDestTab.LocalName, sDestTab_ForReOrder)
                        End If
                    End If
                End If
                ' Recalculation happens after each rule, before the next rule's inputs are copied
                ' from the sheet.
                If moBaseBook.NeedCalFormulas Then
                    moBaseBook.CalFormulas()
                End If
' Reached after every rule, including skipped ones. The loop ends when the queue, which trigger
' rules may have lengthened, is empty.
skipTheRule:
                Dim oLastDestTab As xlTable = oDestTab
                If Not m_oRuleAgent.IsEmpty Then
                    m_oRuleAgent.Pop(oRule)

                    ' The next rule may target a different table, so it is looked up by local name
                    ' before the mode checks repeat.
                    oDestTab = m_oTabs.item(oRule.DestTabLocalName)
                    ' A range that did not match the previous table is dropped, so later rules do
                    ' not treat it as a limit. A matched range is kept for later rules and for the
                    ' steps after the loop.
                    If Not hasMatchRng Then manualFillRng = Nothing
                    hasMatchRng = False
                    If manualFill Then
                        ' Only manualFill evaluates the match range again for each rule. Under
                        ' manualApply, the start record computed for the first rule is carried
                        ' forward instead.
                        If (oDestTab.Style <> CESEnum_TabStyle.simple) And oRule.FillManner.hasMatchOp Then hasMatchRng = Rule_rngInDestTab_(manualFillRng, oDestTab)
                    End If

                    ' startR carries over only between consecutive rules on the same non-simple
                    ' table that neither match nor fill at top. In every other case the next rule
                    ' starts at record 1.
                    If oDestTab.Style = CESEnum_TabStyle.simple Or oRule.FillManner.hasMatchOp Or oRule.FillManner.fillAtTop Or oDestTab.LocalName <> oLastDestTab.LocalName Then
                        startR = 1
                    End If
                Else
                    Exit Do
                End If
            Loop Until Not m_oRuleAgent.errNumber = 0

            ' The loop also stops on an agent error, which is raised here.
            If m_oRuleAgent.errNumber <> 0 Then
                Err.Raise(m_oRuleAgent.errNumber, , m_oRuleAgent.errDescription)
            End If
            ' Auto-id and encoding run once for all fields collected by Rule_TriggerRule, using
            ' the range state left by the last rule.
            If Not String.IsNullOrEmpty(m_sFldsTriggerAutoId) Then

                moBaseBook.MakeAutoIdOnFldChged(m_sFldsTriggerAutoId, m_sBindTabs, hasMatchRng, manualFillRng)

            End If
            If Not String.IsNullOrEmpty(m_sFldsTriggerEncode) Then

                moBaseBook.EncodeOnFldChged(m_sFldsTriggerEncode, m_sBindTabsEncode, hasMatchRng, manualFillRng)

            End If
            '触发自动编码end
            If dictDestTabReOrders.Count > 0 Then
                Dim sk As String
                ' Each table is reordered once, with the last spec stored for it.
                For Each sk In dictDestTabReOrders.Keys '字典的键集合
                    moBaseBook.showData_Reorder(sk, dictDestTabReOrders.Item(sk))
                Next

            End If
            ' The agent is released, and formulas are recalculated once more after the auto-id,
            ' encoding and reorder steps.
            m_oRuleAgent = Nothing
            If moBaseBook.NeedCalFormulas Then
                moBaseBook.CalFormulas()
            End If
            Return True
        End Function
        '2012.5.24 执行规则
        Public Function ExecURule(ByVal rules As String, ByVal ruleNames As String, ByVal thisconn As connInfo, ByVal rm As System.Resources.ResourceManager, ByRef oBaseBook As BaseBook, Optional ByRef openIds As String = "",
                                 Optional ByVal formFile As String = "") As Boolean

            ' Runs rule-instance rules by id through the ESM engine. It loads their definitions,
            ' reports requested names that were not found, copies the cells they reference into
            ' the local database, and executes them. openIds is passed ByRef to ExecURules.
            ResetErr_()
            setBaseBook(oBaseBook)

            ' The agent is loaded with the same rules. It supplies GetRepVarInRules and the error
            ' number of the missing-name message, while cESM performs the execution.
            m_oRuleAgent = New cRuleAgent
            m_oRuleAgent.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
            m_oRuleAgent.InitForApp(moBaseBook.BookProp.RtId, thisconn.m_stateForEsCore3.loginInfo.userId, moBaseBook.BookProp.RcId, moBaseBook.BookProp.kk, moBaseBook.BookProp.wftName, Nothing, Nothing)
            m_oRuleAgent.AppendRules(rules, False, False, 0)
            mRm = rm

            Dim i As Integer
            Dim oESM As cESM
            ' Definitions are filtered to main-book rules of the book's RtId with the requested
            ' ids.
            Dim oRuleBaseRepo As New cRuleBaseRepo
            oRuleBaseRepo.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
            Dim oFilterRule As New CESType_FilterRule
            oFilterRule.rtIds = moBaseBook.BookProp.RtId
            oFilterRule.SuperRuleType = CESEnum_RuleApp.mainBook
            oFilterRule.Ids = rules
            Dim oRules As cRules = oRuleBaseRepo.GetAll(oFilterRule)

            Dim tRuleNames() As String = Split(ruleNames, ",")
            ' cntRules counts the requested names; for example, "A,B" gives 2.
            Dim cntRules As Integer = UBound(tRuleNames) + 1
            Dim sTmp As String
            ' A failed lookup is raised before any names are compared.
            If oRuleBaseRepo.errNumber <> 0 Then
                Err.Raise(oRuleBaseRepo.errNumber, , oRuleBaseRepo.errDescription)
                Return False
            End If
            Dim sNoExistRuleNames As String = ""
            ' No rules found means every name is missing. A count mismatch lists the requested
            ' names absent from the fetched ones. When the counts agree, names are not compared.
            If oRules.Count = 0 Then
                sNoExistRuleNames = ruleNames
            ElseIf oRules.Count <> cntRules Then
                Dim fetchedNames As String = ""
                For i = 0 To oRules.Count - 1
                    ' Fetched names are gathered first so each requested name can be checked
                    ' against one comma list.
                    Call pubfunc.f_appItemToList(oRules(i).RuleName, fetchedNames, ",", True)
                Next
                For i = 0 To cntRules - 1
                    If Not Pubfunc.f_itemExists(tRuleNames(i), fetchedNames, ",") Then Call pubfunc.f_appItemToList(tRuleNames(i), sNoExistRuleNames, ",", True)
                Next
            End If
            If Len(sNoExistRuleNames) > 0 Then
                ' The error number comes from the agent; the message is resource S5754 filled with
                ' the missing names.
                Err.Raise(m_oRuleAgent.errNumber, , PubWeb.rmFunc(mRm.GetString("S5754"), sNoExistRuleNames)) 'rule name not existed!
            End If
            ' GetRepVarInRules returns the repVar XML for Enum_DataIn.MainDb inputs of these
            ' rules. Rule_GetRepVar copies those cells into the local database before execution.
            sTmp = m_oRuleAgent.GetRepVarInRules(oRules, Enum_DataIn.MainDb)
            Rule_GetRepVar(sTmp)
            oESM = New cESM
            oESM.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
            ' ExecURules receives the book's identifiers and the optional form file; its error is
            ' raised unchanged.
            If Not oESM.ExecURules(oRules, moBaseBook.BookProp.RtId, moBaseBook.BookProp.RcId, openIds, moBaseBook.BookProp.kk, moBaseBook.BookProp.wftId, moBaseBook.BookProp.wftName, formFile) Then
                Err.Raise(oESM.errNumber, , oESM.errDescription)
            End If

            Return True
        End Function
        '2010.4.7
        Private Sub Rule_doAfterQry_(ByRef rule As cRuleQry, ByVal needFill As Boolean, ByVal fillNotMatched As Boolean, ByVal insBatch As String, ByRef hFldCleared As Dictionary(Of String, Integer), ByVal hasMatchRng As Boolean, ByRef matchRng As xlRng, ByRef startR As Integer)
            ' Decides what a rule's query result does to its destination table. needFill,
            ' fillNotMatched and insBatch receive Apply's bFilledDartTab, bFirstFilled and
            ' sDataDartTab. Without data to fill, it clears fields or deletes trailing records.
            ' With data, it collects triggers and writes values according to table style and match
            ' mode. hFldCleared lives for one Apply run; it records fields already filled or
            ' cleared and is checked before clearing in the display-value branches.
            Dim sDestFlds As String = ""
            Dim sClearFlds As String = ""
            Dim fillOp As Enum_RuleFillOp
            Dim delRows As Boolean, fillNotMatchedData As Boolean
            Dim sFillAutoIdFlds As String = ""

            Dim existingCol As String = ""
            Dim oDestTab As xlTable
            Dim sFillFixedValueFlds As String = ""
            rule.GetInfo(sDestFlds, fillOp, sClearFlds, existingCol, delRows, fillNotMatchedData, sFillAutoIdFlds, sFillFixedValueFlds)


            If Len(sClearFlds) > 0 Then sDestFlds = PubWeb.f_setMinus(sDestFlds, sClearFlds, ",")
            oDestTab = m_oTabs.item(rule.DestTabLocalName)


            If Not needFill Then
                If fillOp = Enum_RuleFillOp.MatchDisplayValue Or fillOp = Enum_RuleFillOp.matchOrAppendDisplayValue Then '<分类规则>、<标识规则>
                    ' The lookup key is the whole field-list string, while the loop at the end of
                    ' this method stores single fields. For a one-field list, a field handled by
                    ' an earlier rule is therefore not cleared again.
                    If Not hFldCleared.ContainsKey(sDestFlds) Then
                        moBaseBook.Rule_clearFlds(hFldCleared, oDestTab, sDestFlds, fillOp, hasMatchRng, matchRng, 1, CESEnum_TabStyle.EstfieldHorizontal, True, existingCol)


                        moBaseBook.Rule_clearDD(oDestTab, sDestFlds, hasMatchRng, matchRng)

                    End If
                ElseIf (oDestTab.Style = CESEnum_TabStyle.EstfieldHorizontal Or oDestTab.Style = CESEnum_TabStyle.EstfieldVertical) And Not rule.FillManner.hasMatchOp And rule.FillManner.IfDelRow Then
                    ' Deletes from startR to the last record. dr turns startR into a sheet row or
                    ' column using the first field's range. For example, startR 3 and a first
                    ' field starting at row 10 give dr 12, and 8 records delete 6. Nothing is
                    ' deleted unless startR is below the record count.
                    Dim upr As Integer = oDestTab.RecNum

                    If startR < upr Then
                        Dim dr As Integer = startR + IIf(oDestTab.Style = CESEnum_TabStyle.EstfieldHorizontal, oDestTab(1).rng.r1, oDestTab(1).rng.c1) - 1
                        moBaseBook.delRC(IIf(oDestTab.Style = CESEnum_TabStyle.EstfieldHorizontal, "r", "c"), upr - startR + 1, dr, oDestTab(1), 0, 0, 0, False)
                    End If
                ElseIf rule.FillManner.IfClearDataFld Then
                    '不是分类和标识规则，不关联执行，确定的运行结果，定位清除
                    moBaseBook.Rule_clearFlds(hFldCleared, oDestTab, PubWeb.f_setMinus(sDestFlds, sClearFlds, ","), _
                       fillOp, hasMatchRng, matchRng, startR, CESEnum_TabStyle.EstfieldHorizontal, False, existingCol)
                End If



            ElseIf fillOp = Enum_RuleFillOp.MatchDisplayValue Or fillOp = Enum_RuleFillOp.matchOrAppendDisplayValue Then
                ' With matched drop-down data, clearing still starts at record 1 and is skipped
                ' when an earlier rule already stored the same key.
                If Not hFldCleared.ContainsKey(sDestFlds) Then
                    moBaseBook.Rule_clearFlds(hFldCleared, oDestTab, PubWeb.f_setMinus(sDestFlds, sClearFlds, ","), fillOp, hasMatchRng, matchRng, 1, CESEnum_TabStyle.EstfieldHorizontal, False, existingCol)
                End If
                Dim sFldHasdd As String = ""
                ' showData_dd_ returns, through sFldHasdd, the fields that received drop-downs;
                ' only those fields fire triggers.
                moBaseBook.showData_dd_(True, sFldHasdd)
                If Not String.IsNullOrEmpty(sFldHasdd) Then
                    Rule_TriggerRule(sFldHasdd, oDestTab, m_oRuleAgent, m_sFldsTriggerAutoId, m_sBindTabs, m_sFldsTriggerEncode, m_sBindTabsEncode)
                End If
            Else
                '需要填写数据字段
                Rule_TriggerRule(PubWeb.f_setMinus(sDestFlds, sClearFlds, ","), oDestTab, m_oRuleAgent, m_sFldsTriggerAutoId, m_sBindTabs, m_sFldsTriggerEncode, m_sBindTabsEncode)

                ' Triggers are collected before any value is written, from the fill list without
                ' the cleared fields.
                If oDestTab.Style = CESEnum_TabStyle.simple Then
                    moBaseBook.showData_1_(oDestTab, (False), sDestFlds, sClearFlds, existingCol, (False), rule.IsNullLock, rule.IsUnLock)
                ElseIf rule.FillManner.hasMatchOp Then        '如果可能匹配：
                    Me.Rule_FillMatch_(rule, hFldCleared, hasMatchRng, matchRng, startR, insBatch, fillNotMatched)
                Else
                    Rule_fillNoMatch_(rule, hFldCleared, startR)
                End If
            End If

            ' Every field this rule filled is recorded, so the clearing done by later rules in the
            ' same run sees it.
            If Len(sDestFlds) > 0 Then
                Dim tIdxOfFlds() As String = Split(sDestFlds, ",")
                For i As Integer = 0 To UBound(tIdxOfFlds)
                    If Not hFldCleared.ContainsKey(tIdxOfFlds(i)) Then hFldCleared.Add(tIdxOfFlds(i), 0)
                Next
            End If
        End Sub


        Private Sub Rule_fillNoMatch_(ByRef oRule As cRuleQry, ByRef hFldCleared As Dictionary(Of String, Integer), ByRef lStartR As Integer)
            ' Writes a non-matching rule's result from lStartR onward and clears what lies beyond.
            ' Auto-id fields are cleared from lStartR first when the rule clears data fields.
            Dim sFldList As String = "" '要发生数据改变的字段清单
            Dim fillOp As Enum_RuleFillOp, upr As Integer
            Dim sClearFlds As String = ""
            Dim existingCol As String = "", delRows As Boolean = False, fillNotMatchedData As Boolean = False
            Dim sFillAutoIdFlds As String = ""
            Dim sFillFixedValueFldList As String = ""

            oRule.GetInfo(sFldList, fillOp, sClearFlds, existingCol, delRows, fillNotMatchedData, sFillAutoIdFlds, sFillFixedValueFldList)

            Dim oDestTab As xlTable = m_oTabs.item(oRule.DestTabLocalName)

            If oDestTab.IsCross Then
                If oRule.FillManner.IfClearDataFld Then
                    ' Cross tables keep their data in a part named "T" & tabId & "_0". All its
                    ' fields are cleared from lStartR, in the style of the cross table.
                    Dim sCrossDataTab As xlTable = m_oTabs.item("T" & oDestTab.tabId & "_0")
                    moBaseBook.Rule_clearFlds(hFldCleared, sCrossDataTab, sCrossDataTab.fldsList, fillOp, False, Nothing, lStartR, oDestTab.Style, False, "")
                End If

            End If

            If Len(sFillAutoIdFlds) > 0 Then
                If oRule.FillManner.IfClearDataFld Then
                    moBaseBook.Rule_clearFlds(hFldCleared, oDestTab, sFillAutoIdFlds, fillOp, False, Nothing, lStartR, CESEnum_TabStyle.EstfieldHorizontal, False, "")
                End If
            End If

            ' showData_n_ writes the result records from lStartR; the rule's IfDelRow and lock
            ' settings are passed through.
            moBaseBook.showData_n_(oDestTab, (False), sFldList, sClearFlds, lStartR, existingCol, 0, "", oRule.FillManner.IfDelRow, oRule.IsNullLock, oRule.IsUnLock)

            ' The clear runs after the write and starts at lStartR. It happens only when lStartR
            ' does not pass the record count and the rule keeps its rows.
            upr = oDestTab.RecNum
            If lStartR <= upr Then
                If Not oRule.FillManner.IfDelRow Then
                    If oRule.FillManner.IfClearDataFld Then
                        '清除未填充行的数据
                        moBaseBook.Rule_clearFlds(hFldCleared, oDestTab, PubWeb.f_setMinus(sFldList, sClearFlds, ","), fillOp, False, Nothing, lStartR, CESEnum_TabStyle.EstfieldHorizontal, False, "")
                    End If
                End If
            End If
        End Sub

        '2010.8.31 插入匹配数据
        Private Sub Rule_FillMatch_(ByRef oRule As cRuleQry, ByRef hFldCleared As Dictionary(Of String, Integer), ByVal bHasMatchRng As Boolean, ByRef manualFillRng As xlRng, ByRef lStartR As Long, ByVal sInsBatch As String, ByVal bFillNotMatched As Boolean)
            ' Fills a matching rule's result. It clears target fields, over the whole table or
            ' over the manual range when bHasMatchRng is set. It then inserts the rows described
            ' by sInsBatch, writes the matched values, and in the append case adds new records
            ' after the highest record number.
            Dim oDestTab As xlTable = m_oTabs.item(oRule.DestTabLocalName)
            Dim sFldList As String = "" '为规则列出的接收数据的字段清单
            Dim sFillAutoIdFlds As String = ""
            Dim delRows As Boolean = False, fillNotMatchedData As Boolean = False
            Dim fillOp As Enum_RuleFillOp
            Dim sClearFlds As String = ""
            Dim existingCol As String = ""
            Dim sFillFixedValueFldList As String = ""

            oRule.GetInfo(sFldList, fillOp, sClearFlds, existingCol, delRows, fillNotMatchedData, sFillAutoIdFlds, sFillFixedValueFldList)
            If oRule.FillManner.IfClearDataFld Then
                moBaseBook.Rule_clearFlds(hFldCleared, oDestTab, PubWeb.f_setMinus(sFldList, sClearFlds, ","), fillOp, bHasMatchRng, manualFillRng, 1, CESEnum_TabStyle.EstfieldHorizontal, False, "")
            End If

            ' Rows inserted while a manual range is in use are passed to expandRng with their
            ' count, so the range accounts for them.
            If Len(sInsBatch) > 0 Then
                Dim tInsRow As Integer = 0
                moBaseBook.Rule_insBatch(oDestTab, sInsBatch, tInsRow)
                If (bHasMatchRng And tInsRow > 0) Then
                    moBaseBook.expandRng(manualFillRng, oDestTab.Style, tInsRow)
                End If
            End If

            ' showData_match writes the matched records; the rule's clear-data setting decides
            ' whether it clears as well.
            moBaseBook.showData_match(oDestTab, False, sFldList, True, sClearFlds, existingCol, oRule.FillManner.IfClearDataFld, oRule.IsNullLock, oRule.IsUnLock)
            ' With no manual range and bFillNotMatched set, Rule_delMarkedInLocalDB runs first.
            ' lStartR then moves past MaxRn, and the fixed-value fields are written together with
            ' the fill fields. The new lStartR is passed back to Apply through startR.
            If Not bHasMatchRng And bFillNotMatched Then
                '对于手工应用时未匹配到行的情形，自动增行
                moBaseBook.Rule_delMarkedInLocalDB(oDestTab)
                lStartR = oDestTab.MaxRn + 1
                moBaseBook.showData_n_(oDestTab, False, sFldList & "," & sFillFixedValueFldList, sClearFlds, lStartR, existingCol, 0, "", False, oRule.IsNullLock, oRule.IsUnLock)
            End If

        End Sub
        '2010.6.29 对指定字段 检查触发规则与自动编码
        Friend Shared Sub Rule_TriggerRule(ByVal sFlds As String, ByRef t As xlTable, ByRef ruleAgent As cRuleAgent, ByRef fldsTriggerAutoId As String, ByRef bindTabs As String, ByRef fldsTriggerEncode As String, ByRef bindTabsEncode As String)


            ' Handles each listed field found in t. Its trigger rules join the agent's queue,
            ' which Apply keeps popping until it is empty. Rule-instance rules among them are
            ' queued in m_sRuleInsDetailsWaiting for Rule_Apply. Its auto-id and encode targets
            ' are merged into the caller's sets, together with t's name when t is not simple. An
            ' empty list does nothing.
            If Len(sFlds) = 0 Then Exit Sub
            Dim tIdsFld() As String = Split(sFlds, ",")
            Dim i As Integer
            Dim sRuleNames As String
            Dim sRuleIds As String

            For i = 0 To UBound(tIdsFld)
                If t(tIdsFld(i)) Is Nothing Then Continue For
                Dim fld As xlField = t(tIdsFld(i))
                If Len(fld.triggerRule) > 0 Then
                    ' With no agent, only the rule-instance lookup below is done.
                    If ruleAgent IsNot Nothing Then ruleAgent.AppendRules(fld.triggerRule, False, False, 0)
                End If
                If Len(fld.triggerRule) > 0 Then
                    ' Each field with matches overwrites the queue, so when several fields match,
                    ' only the last one's ids and names remain.
                    If m_oRuleInsDetails IsNot Nothing Then
                        sRuleIds = ""
                        sRuleNames = ""
                        For Each oRuleInsDetail As cRuleInsDetail In m_oRuleInsDetails
                            If Pubfunc.ItemExists(oRuleInsDetail.RuleId, fld.triggerRule, ",") Then
                                Pubfunc.f_appItemToList(oRuleInsDetail.RuleId, sRuleIds, ",", False)
                                Pubfunc.f_appItemToList(oRuleInsDetail.RuleName, sRuleNames, ",", False)
                            End If
                        Next
                        If Not String.IsNullOrEmpty(sRuleIds) Then
                            m_sRuleInsDetailsWaiting = sRuleIds & "|" & sRuleNames

                        End If
                    End If

                End If
                If Not String.IsNullOrEmpty(fld.TriggerAutoId) Then
                    PubWeb.f_mergeSet(fldsTriggerAutoId, fld.TriggerAutoId, ",")
                    ' Bound table names are gathered only for non-simple tables; for a simple
                    ' table only the field ids are added.
                    If t.style <> CESEnum_TabStyle.simple Then
                        pubfunc.f_appItemToList(t.LocalName, bindTabs, ",", True)
                    End If
                End If
                If Not String.IsNullOrEmpty(fld.TriggerEncode) Then
                    PubWeb.f_mergeSet(fldsTriggerEncode, fld.TriggerEncode, ",")
                    If t.style <> CESEnum_TabStyle.simple Then
                        pubfunc.f_appItemToList(t.LocalName, bindTabsEncode, ",", True)
                    End If
                End If
                fld = Nothing
            Next
        End Sub

        Friend Function Rule_rngInDestTab_(ByRef rng As xlRng, ByRef t As xlTable) As Boolean
            ' Tests only the top-left cell of rng: the result is True when that cell lies in a
            ' field whose "F" & id key exists in t. Simple tables and a missing range give False.
            If t.Style = CESEnum_TabStyle.simple Then Return False
            If rng Is Nothing Then Return False
            Dim sheetIdx As Integer = rng.sheetIdx, r1 As Integer = rng.r1, c1 As Integer = rng.c1
            Dim FldId As Integer
            Dim rtfName As String = ""  '验证其所在的字段
            If xlBook_CheckCellInFld(sheetIdx, r1, c1, r1, c1, FldId, rtfName) Then
                If t("F" & FldId) IsNot Nothing Then
                    Rule_rngInDestTab_ = True
                End If
            End If
        End Function
        Private Function xlBook_CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer,
               ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByRef rtfId As Integer, ByRef rtfName As String,
            Optional ByRef bt As CESEnum_BaseType = 2, _
            Optional ByRef style As CESEnum_TabStyle = CESEnum_TabStyle.simple) As Object

            ' Adapts CheckCellInFld to return the hit field's id, name and base type. With no hit,
            ' the id is 0 and the name empty, while bt keeps its incoming value.
            Dim f As xlField = Nothing
            Dim res As Object = Me.CheckCellInFld(sheetId, r1, c1, r2, c2, f, style)
            If f IsNot Nothing Then
                rtfId = f.FldId
                rtfName = f.FldName
                bt = f.BaseType
            Else
                rtfId = 0
                rtfName = ""
            End If
            Return res
        End Function
        Friend Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer,
               ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByRef f As xlField,
            Optional ByRef style As CESEnum_TabStyle = CESEnum_TabStyle.simple, Optional ByRef t0 As xlTable = Nothing, Optional ByRef singleFld As Boolean = False) As Boolean

            ' Finds a field overlapping the rectangle r1,c1 to r2,c2 on sheetId, scanning tables
            ' in order and fields from 1. A field overlaps unless one rectangle lies wholly beside
            ' the other; for example, a field spanning rows 5 to 9 and columns 2 to 4 overlaps the
            ' cell (7,3). A hit sets f, t0 and style, and the t0 test then skips every other
            ' table, so the first hit is final. singleFld tells whether the rectangle lies fully
            ' inside the field and stays True when nothing overlaps.
            CheckCellInFld = False
            singleFld = True

            Dim i, j, lFields As Integer
            Dim lngTotal As Integer = m_oTabs.Count
            Dim t As xlTable

            For i = 1 To lngTotal
                t = m_oTabs.item(i)
                If t0 IsNot Nothing AndAlso t.LocalName <> t0.LocalName Then Continue For
                If t.SheetId = sheetId Then
                    lFields = t.fieldNum
                    For j = 1 To lFields
                        With t(j)
                            If r1 <= .rng.r2 And c1 <= .rng.c2 And r2 >= .rng.r1 And c2 >= .rng.c1 Then
                                CheckCellInFld = True
                                ' Estdsht tables take the record direction from the field's
                                ' headMark: 1 gives horizontal, 2 vertical, and anything else
                                ' Estdsht.
                                If t.style = CESEnum_TabStyle.Estdsht Then
                                    If .headMark = 1 Then
                                        style = CESEnum_TabStyle.EstfieldHorizontal
                                    ElseIf .headMark = 2 Then
                                        style = CESEnum_TabStyle.EstfieldVertical
                                    Else
                                        style = CESEnum_TabStyle.Estdsht
                                    End If
                                Else
                                    style = t.style
                                End If

                                f = t(j)
                                t0 = t
                                singleFld = (r1 >= .rng.r1 And c1 >= .rng.c1 And r2 <= .rng.r2 And c2 <= .rng.c2)
                                Exit For
                            End If
                        End With
                    Next 'end for f
                End If
            Next 'end for t
        End Function
        Friend Sub Rule_GetRepVar(ByVal repVarXml As String, Optional ByVal tId As Integer = 0,
            Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As xlRng = Nothing, Optional ByVal ruleExecCon As Boolean = False)
            ' Copies the cell values named in a repVar XML into the local database. A table node
            ' without children lists simple tables in its id attribute and "tab|fld" pairs in fid;
            ' these are loaded by xl_2_localDb_1. A node with field children names one table,
            ' loaded by xl_2_localDb_nx, or spread over its parts "T" & id & "_0" to "_2" when "T"
            ' & id is absent. Only the table whose id equals tId is limited to rngLimit.
            Dim sTmp As String, sTabFldsid As String
            Dim oFld As xlField, i As Integer
            ' An empty XML means the rule reads no cells.
            If Len(repVarXml) = 0 Then Exit Sub
            Dim tIdOfTab() As String, tIdOfFld() As String, tTabFldIds() As String, tTmp As String
            Dim sFldsOfTab As String
            Dim lidOfFldClection As Hashtable
            Dim lmaxFld As Integer, lmaxTab As Integer, j As Integer, k As Integer
            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(repVarXml)
            Dim tabnode, fldElmt As XmlElement
            Dim oTab As xlTable, sTabName As String
            For Each tabnode In xmlDoc.DocumentElement.ChildNodes

                If tabnode.ChildNodes.Count = 0 Then
                    tIdOfTab = Split(tabnode.GetAttribute("id"), ",")
                    tIdOfFld = Split(tabnode.GetAttribute("fid"), ",")
                    lidOfFldClection = New Hashtable
                    For Each sTmp In tIdOfTab
                        ' Every listed table gets an entry, so a table with no valid fields is
                        ' still passed to xl_2_localDb_1, with an empty field list.
                        lidOfFldClection.Add(sTmp, "")
                    Next
                    For Each sTabFldsid In tIdOfFld
                        ' Each fid entry is "tabId|fldKey". A field is kept only if its table and
                        ' the field both exist; for example, "4|x" adds x to table 4's list when
                        ' T4 has field x.
                        tTabFldIds = Split(sTabFldsid, "|")
                        sTmp = tTabFldIds(0)
                        tTmp = tTabFldIds(1)
                        sTabName = "T" & sTmp
                        oTab = m_oTabs.item(sTabName)
                        If oTab IsNot Nothing Then
                            oFld = oTab(tTmp)
                            If oFld IsNot Nothing Then
                                ' The hashtable entry is passed ByRef to f_appItemToList, and VB
                                ' writes the updated value back into the entry.
                                pubfunc.f_appItemToList(tTmp, lidOfFldClection.Item(sTmp), ",", True)

                            End If

                        End If
                    Next
                    For i = 0 To UBound(tIdOfTab)
                        sTabName = "T" & tIdOfTab(i)
                        If Not m_oTabs.exists(sTabName) Then

                            ' Names are separated by spaces in the same order as the ids, so the
                            ' i-th name goes into the error.
                            Err.Raise(-721, , PubWeb.rmFunc(Global.ESWeb10.Resources.res.S01018, Split(tabnode.GetAttribute("name"), " ")(i)))

                        End If
                        oTab = m_oTabs.item(sTabName)
                        sTmp = lidOfFldClection.Item(tIdOfTab(i))
                        moBaseBook.xl_2_localDb_1(oTab, sTmp)
                    Next
                Else
                    lmaxTab = CInt(tabnode.GetAttribute("id"))
                    sTabName = "T" & lmaxTab

                    sTmp = ""
                    For Each fldElmt In tabnode.ChildNodes
                        ' Children whose id is 0 or less are ignored; the rest become "F" & id.
                        If fldElmt.GetAttribute("id") > 0 Then
                            pubfunc.f_appItemToList("F" & fldElmt.GetAttribute("id"), sTmp, ",", True)

                        End If
                    Next

                    If m_oTabs.exists(sTabName) Then
                        oTab = m_oTabs.item(sTabName)
                        ' The match-range limit applies only to the destination table passed as
                        ' tId.
                        moBaseBook.xl_2_localDb_nx(oTab, sTmp, hasMatchRng And oTab.tabId = tId, rngLimit, ruleExecCon)
                    Else
                        ' Each field goes to the first part that holds it and is then removed, so
                        ' later parts see only what is left. For example, F1,F2,F3 with F1 in part
                        ' _0 and F2,F3 in part _1 loads those two parts and skips _2 because
                        ' nothing remains.
                        For j = 0 To 2
                            If Len(sTmp) > 0 Then

                                sTabName = "T" & lmaxTab & "_" & j
                                ' A missing part is an error only while fields are still waiting
                                ' to be placed.
                                If Not m_oTabs.exists(sTabName) Then
                                    Err.Raise(-752, , PubWeb.rmFunc(Global.ESWeb10.Resources.res.S01019, tabnode.GetAttribute("name")))

                                End If
                                oTab = m_oTabs.item(sTabName)
                                tIdOfFld = Split(sTmp, ",")
                                lmaxFld = UBound(tIdOfFld)
                                sFldsOfTab = ""

                                For k = 0 To lmaxFld
                                    tTmp = tIdOfFld(k)
                                    If oTab(tTmp) IsNot Nothing Then
                                        pubfunc.f_appItemToList(tTmp, sFldsOfTab, ",", True)

                                        sTmp = PubWeb.f_setMinus(sTmp, tTmp, ",")
                                    End If
                                Next
                                If Len(sFldsOfTab) > 0 Then
                                    moBaseBook.xl_2_localDb_nx(oTab, sFldsOfTab, hasMatchRng And oTab.tabId = tId, rngLimit, ruleExecCon)
                                End If
                            End If
                        Next

                    End If
                End If
            Next
        End Sub
        '
        Public Shared Sub GetOpenDoRule_(ByRef RuleQrys As cRuleQrys,
            ByVal thisBook As BookProp,
            ByVal tsNode As XmlElement, ByRef OpenDoRule As String, ByVal sChangedFlds As String)
            ' Collects the rules to run when a book opens. The operation list is chosen in order:
            ' a new book uses NewBook, a read-only book ReadOnlyBook, and any other book
            ' nonNewBook, plus tmpSaveBook when WiIsTempSaved is set. Rules in RuleQrys whose Op
            ' shares an entry with that list are appended to OpenDoRule, followed by the rules
            ' attached to the changed fields in tsNode.
            Dim sOps As String = Interaction.Switch(thisBook.IsNew, Enum_esRuleOp.NewBook,
                               thisBook.IsReadOnly, Enum_esRuleOp.ReadOnlyBook,
                               True, Enum_esRuleOp.nonNewBook & IIf(thisBook.WiIsTempSaved, "," & Enum_esRuleOp.tmpSaveBook, ""))

            Dim shtRuleNames As String = ""
            Dim shtRuleTypes As String = ""
            Dim shtRuleDescs As String = ""
            Dim shtRuleAppHides As String = ""


            GetQryRules(RuleQrys, OpenDoRule, sOps, shtRuleNames, shtRuleTypes, shtRuleDescs, shtRuleAppHides)

            GetRules(OpenDoRule, sChangedFlds, tsNode)

        End Sub

        ''' <summary>
        ''' Appends to parallel lists the rules whose comma Op list shares an entry with op: id,
        ''' name, numeric type and a 1/0 hide flag. The description list uses "###" as its separator
        ''' and holds a single space for hidden rules. An empty collection leaves every list
        ''' unchanged.
        ''' </summary>
        Public Shared Sub GetQryRules(ByRef oRules As cRuleQrys, ByRef ruleIds As String, ByVal op As String, Optional ByRef ruleNames As String = "", Optional ByRef ruleTypes As String = "", Optional ByRef ruleDescs As String = "", Optional ByRef appHides As String = "")
            If oRules.Count = 0 Then Exit Sub
            Dim i, iHide As Integer
            Dim ruleType As Enum_RuleType
            For i = 0 To oRules.Count - 1
                ruleType = oRules.Item(i).RuleType
                If PubWeb.f_hasIntersection(oRules.Item(i).Op, op, ",") Then
                    pubfunc.f_appItemToList(oRules.Item(i).RuleId, ruleIds, ",", True)
                    pubfunc.f_appItemToList(oRules.Item(i).RuleName, ruleNames, ",", True)
                    pubfunc.f_appItemToList(CStr(CInt(ruleType)), ruleTypes, ",", False)
                    iHide = IIf(oRules.Item(i).AppHide, 1, 0)
                    pubfunc.f_appItemToList(CStr(iHide), appHides, ",", False)
                    If iHide = 1 Then
                        pubfunc.f_appItemToList(" ", ruleDescs, "###", False)
                    Else
                        pubfunc.f_appItemToList(oRules.Item(i).RuleDesc, ruleDescs, "###", False)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same selection for a cRules collection.
        ''' </summary>
        Public Shared Sub GetQryRules(ByRef oRules As cRules, ByRef ruleIds As String, ByVal op As String, Optional ByRef ruleNames As String = "", Optional ByRef ruleTypes As String = "", Optional ByRef ruleDescs As String = "", Optional ByRef appHides As String = "")
            If oRules.Count = 0 Then Exit Sub
            Dim i, iHide As Integer
            Dim ruleType As Enum_RuleType
            For i = 0 To oRules.Count - 1
                ruleType = oRules.Item(i).RuleType
                If PubWeb.f_hasIntersection(oRules.Item(i).Op, op, ",") Then
                    pubfunc.f_appItemToList(oRules.Item(i).RuleId, ruleIds, ",", True)
                    pubfunc.f_appItemToList(oRules.Item(i).RuleName, ruleNames, ",", True)
                    pubfunc.f_appItemToList(CStr(CInt(ruleType)), ruleTypes, ",", False)
                    iHide = IIf(oRules.Item(i).AppHide, 1, 0)
                    pubfunc.f_appItemToList(CStr(iHide), appHides, ",", False)
                    If iHide = 1 Then
                        pubfunc.f_appItemToList(" ", ruleDescs, "###", False)
                    Else
                        pubfunc.f_appItemToList(oRules.Item(i).RuleDesc, ruleDescs, "###", False)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Appends the rules attached to changed fields. sChangedFlds is either "F1,F2" or
        ''' "x:F1;y:F2"; the second form is reduced to the part after each colon. Every "F" is then
        ''' removed, and the XPath keeps t/f nodes whose i is in the list and whose rules attribute
        ''' is not empty. For example, "a:F12;b:F15" becomes "12,15" and matches i=12 and i=15.
        ''' </summary>
        Public Shared Sub GetRules(ByRef rules As String, ByVal sChangedFlds As String, ByRef tsRoot As XmlElement)
            If sChangedFlds.Length > 0 Then
                ' A colon after the first character marks the prefixed form.
                If sChangedFlds.IndexOf(":") > 0 Then
                    Dim tFlds() As String = Split(sChangedFlds, ";")
                    sChangedFlds = ""
                    Dim i As Integer
                    For i = 0 To UBound(tFlds)
                        pubfunc.f_appItemToList(Split(tFlds(i), ":")(1), sChangedFlds, ",", True)
                    Next
                End If
                sChangedFlds = sChangedFlds.Replace("F", "")
                ' Wrapping both the list and each id in commas makes the contains test match whole
                ' ids only, so 1 does not match 12.
                Dim node As XmlNodeList = tsRoot.SelectNodes("t/f[contains('," & sChangedFlds & ",',concat(',',@i,','))  and @rules!='']")
                If node.Count > 0 Then

                    Dim thisFld As XmlElement
                    For Each thisFld In node
                        pubfunc.f_appItemToList(thisFld.GetAttribute("rules"), rules, ",", True)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Builds a parameter string from cell values in arrV, indexed by sheet, row and column,
        ''' with the value under key "v". Entries have the form "sheet:row:col"; "n" in the row or
        ''' column stands for thisR or thisC, and "a-b" in one of them reads a range. Values within
        ''' a range are joined by cstSplitInV, and entries by commas. For example, "0:n:3,0:2-4:1"
        ''' with thisR 5 gives v(0,5,3), a comma, then v(0,2,1)#####v(0,3,1)#####v(0,4,1).
        ''' </summary>
        Public Shared Function getTreeParams(ByVal params As String, ByVal arrV As ArrayList, ByVal thisR As Integer, ByVal thisC As Integer) As String

            '格式0:n:c,0:0:c-d,0:0-2:2,0:0-2:c-d,"

            Dim sSubParams() As String = params.Split(","c)
            Dim z As Integer
            getTreeParams = ""
            For z = 0 To sSubParams.Length - 1
                Dim s As String = sSubParams(z) '0:0-0:0
                Dim a() As String = s.Split(":"c) '0, 0-0, 0
                Dim sheetID As Integer = CInt(a(0))
                Dim r As String = a(1) '0-0
                Dim c As String = a(2) '0

                If z > 0 Then getTreeParams = getTreeParams & ","
                If r = "n" Or c = "n" Then  '只取当前行或列
                    If r = "n" Then
                        r = thisR
                    ElseIf c = "n" Then
                        c = thisC
                    End If
                    getTreeParams = getTreeParams & arrV(sheetID)(r)(c).item("v")
                ElseIf r.IndexOf("-") <= 0 And c.IndexOf("-") <= 0 Then
                    getTreeParams = getTreeParams & arrV(sheetID)(r)(c).item("v")

                Else

                    Dim i As Integer
                    Dim xr1, xr2, xc1, xc2, z0 As Integer
                    i = r.IndexOf("-")
                    ' A row range takes precedence; a column range is read only when the row has
                    ' none.
                    If i > 0 Then
                        xr1 = CInt(r.Substring(0, i))
                        xr2 = CInt(r.Substring(i + 1, r.Length - i - 1))
                        For z0 = xr1 To xr2
                            If z0 > xr1 Then getTreeParams = getTreeParams & cstSplitInV

                            getTreeParams = getTreeParams & arrV(sheetID)(z0)(c).item("v")
                        Next

                    Else

                        i = c.IndexOf("-")
                        If i > 0 Then
                            xc1 = CInt(c.Substring(0, i))
                            xc2 = CInt(c.Substring(i + 1, c.Length - i - 1))
                            For z0 = xc1 To xc2
                                If z0 > xc1 Then getTreeParams = getTreeParams & cstSplitInV
                                getTreeParams = getTreeParams & arrV(sheetID)(r)(z0).item("v")
                            Next

                        End If
                    End If
                End If
            Next
        End Function
        '2010.12.8
        Private Sub expandArrV0(ByRef arrV As ArrayList, ByVal insertAt As String, ByVal sheetNo As Integer, ByVal baseRC As Integer, _
                 ByVal insertNum As Integer, ByVal match As Boolean, ByVal tpRoot As XmlElement, ByVal tId As Integer, _
            ByRef fldLst As String)
            ' Inserts insertNum blank rows or columns into sheet sheetNo of arrV at position
            ' baseRC; sheetNo counts from 1, hence the -1. Blank rows are built by splitting a
            ' string of commas, with as many commas as the first row has entries. When match is
            ' set, fldLst is also extended with field ids.
            Dim arr As ArrayList = CType(arrV.Item(sheetNo - 1), ArrayList)
            Dim r As ArrayList, i1, i2 As Integer
            Dim newRow As String = ""
            newRow = newRow.PadLeft(CInt(arr(0).Count), ","c)
            i2 = insertNum

            If insertAt.ToLower = "r" Then

                ' Each new row is inserted at the same index, pushing the rows inserted before it
                ' down.
                For i1 = 1 To i2
                    r = New ArrayList
                    r.AddRange(Split(newRow, ","))
                    arr.Insert(baseRC, r)

                Next
            Else
                newRow = newRow.PadLeft(insertNum, ","c)
                ' For columns, the same blank entries are inserted into every row at baseRC.
                For Each r In arr
                    r.InsertRange(baseRC, Split(newRow, ","))

                Next

            End If
            ' fldLst grows by the ids of table tId's fields in tpRoot's ts/t/f nodes that are not
            ' already listed. Wrapping the list in commas means only whole ids are excluded.
            If match Then

                '如果是 匹配到行(处理组操作)的所有字段，
                Dim oNodeFlds As XmlNodeList = tpRoot.SelectNodes("ts/t/f[../@i='" & tId & "' and not(contains('," _
                                                                   & fldLst & ",',concat(',',@i,',')))]")
                Dim thisFld As XmlElement

                For Each thisFld In oNodeFlds
                    fldLst &= "," & thisFld.GetAttribute("i")
                Next
            End If
        End Sub

    End Class

End Namespace
