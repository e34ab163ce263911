' Runs configured fill and check rules against an open BaseBook and writes their results back into
' its tables. Rule_Apply is the entry point: Rule_Apply_ loads the requested rule ids into a
' cRuleAgent and pops them one at a time. For each rule it evaluates the condition, sets the
' working range with SetRngByAddress, runs the query, and writes the output through
' UpdateSheetTable, DealTab or DealTabByMatch. AppendTriggerRules adds field-triggered rules to
' the same agent while the loop runs, and records fields to recalculate or clear. Rule ids it
' records in the thread-static g_s_rule are run through ExecURule once Rule_Apply_ returns, which
' is also what the row-change case calls.
Option Explicit On

Imports ESCM10
Imports ESCal3.Calculate
Imports ESBL0003
Imports ESBY0001
Imports System.Xml
Imports ESEL0002
Imports System.Text
Imports ESExcel10
Imports ESRelativeDB10


Namespace ESWeb10.ESWeb10
Public Class Rules
    ''' <summary>
    ''' Error state for callers: ClearErr resets it at the start of Rule_Apply and ExecURule.
    ''' </summary>
    Public errNumber As Integer
    Public errDesc As String
    '-------------------------------------------------------------------------------------
    Private mDebug As ESDebug 'For Debug method 
    ''' <summary>
    ''' Set only by ExecURule and used there to look up the "CstAppNotFound" message.
    ''' </summary>
    Private rm As System.Resources.ResourceManager

    ''' <summary>
    ''' Set by SetBaseBook, which both public entry points call first, so an instance built with the
    ''' parameterless constructor still works through them.
    ''' </summary>
    Private thisBook As BaseBook '一个连接只可能打开一个Book实例
    ''' <summary>
    ''' Taken from thisBook.Tables; every table lookup by local name or index in this class goes
    ''' through it.
    ''' </summary>
    Private mTables As xlTables

    ''' <summary>
    ''' Set from thisconn.oDBAccessor in Rule_Apply; none of the methods shown here read it
    ''' afterwards.
    ''' </summary>
    Private oDB As CLDBCommon.IDBAccessor

    'ruleagent
    Private ag As cRuleAgent

    ''' <summary>
    ''' Set True in Rule_Apply_ when a rule uses a replace fill op, and copied out through
    ''' Rule_Apply's hasOps. Nothing in this class sets it back to False, so it stays True for the
    ''' rest of the instance's life.
    ''' </summary>
    Private mHasOps As Boolean

    'Rule应用事件回调时的相关变量
    Private chgRecalcFlds As String
    ''' <summary>
    ''' The four chg lists are filled ByRef by AppendTriggerRules during the rule loop:
    ''' chgRecalcFlds gets trigger auto-id fields, chgClearFlds the tables that own them,
    ''' chgRelClearFlds trigger encode fields, chgRelClearToFlds their tables. Rule_Apply_ resets
    ''' all four at its start and applies them after its loop.
    ''' </summary>
    Private chgClearFlds As String
    Private chgRelClearFlds As String
    Private chgRelClearToFlds As String

    ''' <summary>
    ''' 格式 | 连接 例如 B1|cstFields, B1|cstExprr,B2|cstRange
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstSplitInV As String = "#####"

    ''' <summary>
    ''' g_s_rule 用于记录映射值，先保存，后exec规则,exec后及时清空
    ''' </summary>
    ''' <remarks></remarks>
    <ThreadStatic()> Private Shared g_s_rule As String

    ''' <summary>
    ''' Shared per thread, so every Rules instance on a thread sees the details of the book passed
    ''' to the most recent SetBaseBook on that thread. The Shared AppendTriggerRules reads it from there.
    ''' </summary>
    <ThreadStatic()> Private Shared _RuleInsDetails As cRuleInsDetails

    ''' <summary>
    ''' Leaves thisBook unset; both Rule_Apply and ExecURule call SetBaseBook themselves before
    ''' using it.
    ''' </summary>
    Public Sub New()
        chgRecalcFlds = ""
        chgClearFlds = ""
        chgRelClearFlds = ""
        chgRelClearToFlds = ""
    End Sub

    ''' <summary>
    ''' Binds the book at once, and so also replaces the thread's _RuleInsDetails.
    ''' </summary>
    Public Sub New(ByVal oBaseBook As BaseBook)
        MyBase.New()

        chgRecalcFlds = ""
        chgClearFlds = ""
        chgRelClearFlds = ""
        chgRelClearToFlds = ""

        Call SetBaseBook(oBaseBook)


    End Sub

    Public ReadOnly Property errDescription() As String
        Get
            Return errDesc
        End Get
    End Property


#Region "Private Procedures"

    Private Sub ClearErr()
        errNumber = 0
        errDesc = ""
    End Sub

    Private Sub Set_Err(ByVal errNumber As Integer, ByVal errDesc As String)
        Me.errNumber = errNumber
        Me.errDesc = errDesc
    End Sub

    ''' <summary>
    ''' oBaseBook must not be Nothing, because its Tables property is read at once. Every call also
    ''' overwrites the thread-static _RuleInsDetails, so the last book bound on a thread decides
    ''' which rule details AppendTriggerRules and the row-change branch can see.
    ''' </summary>
    Private Sub SetBaseBook(ByVal oBaseBook As BaseBook)
        Me.thisBook = oBaseBook
        Me.mTables = Me.thisBook.Tables
        Me.mDebug = Me.thisBook.moDebug
        _RuleInsDetails = Me.thisBook.RuleInsDetails
    End Sub

#End Region


    ''' <summary>
    ''' 规则应用总入口函数
    ''' </summary>
    ''' <param name="useBy">应用场景：如保存，切换Sheet，标签改变，按钮执行等</param>
    ''' <param name="rules">rule buid id</param>
    ''' <param name="inputRoot">输入参数，gs模式下构造的参数xml</param>
    ''' <param name="thisconn"></param>
    ''' <param name="rm"></param>
    ''' <param name="oBaseBook">data book or form book</param>
    ''' <param name="hasOps">true: 有rule要执行UNDO,REDO之前要重置缓存，仅用于eform, required=False</param>
    ''' <param name="expanded">返回值，行有add时=true，默认为false</param>
    ''' <param name="expandThenReturn">终止规则应用，直到有行add返回时才返回</param>
    ''' <param name="sh"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Rule_Apply(useBy As String, rules As String, inputRoot As System.Xml.XmlElement,
                               thisconn As connInfo, rm As System.Resources.ResourceManager,
                               ByRef oBaseBook As BaseBook, Optional ByRef hasOps As Boolean = False, Optional ByRef expanded As Boolean = False,
                               Optional ByVal expandThenReturn As Boolean = False,
                               Optional ByVal sh As Integer = -1,
                               Optional ByVal r1 As Integer = -1, Optional ByVal c1 As Integer = -1,
                               Optional ByVal r2 As Integer = -1, Optional ByVal c2 As Integer = -1) As Boolean

        '1. 取得规则信息，利用agent把规则转成传统规则cRuleAgent，此处转换顺序即eq的执行顺序
        '2. 按照传统引擎执行：
        '   循环：1. pop rule
        '   2. 执行填报
        '   3. 执行校验

        ClearErr()
        ' The ByRef book is rebound here, so the same Rules instance can be reused across books.
        SetBaseBook(oBaseBook)
        oDB = thisconn.oDBAccessor

        ' An empty root element stands in for a missing input, so Rule_Apply_ can test ChildNodes
        ' without a null check.
        If inputRoot Is Nothing Then
            Dim oDoc As New XmlDocument
            inputRoot = oDoc.CreateElement(cstRoot)
        End If

        ' Defaults of -1 for the sheet and all corners reach the xlRng unchanged; the range is
        ' passed ByRef, and Rule_Apply_ may set it to Nothing.
        Dim oRng As New xlRng()
        oRng.SetXlRng(r1, c1, r2, c2, sh)
        ' expandThenReturn becomes subCall. isLoad is True only for load. isCheck is True for
        ' load, update or save, so a load sets both flags, and in Rule_Apply_ the isCheck branch
        ' is tested first.
        Call Rule_Apply_(rules, inputRoot, thisconn, expandThenReturn, expanded, useBy = cstESLoad, useBy = cstESLoad OrElse useBy = cstESUpdate OrElse useBy = cstESSave, oRng)

        ' On a row/focus change, only the requested ids that also appear in the book's rule
        ' details are passed to ExecURule. Their names come from the same detail entries, so the
        ' id and name lists stay in step.
        If useBy = cstESRowChg Then 'Focus Change

            Dim sRuleIds() As String = Split(rules, ESConst.cstMESepa)
            Dim ids As String = "", RuleNames As String = ""
            For i As Integer = 0 To sRuleIds.Length - 1
                For Each ins As cRuleInsDetail In _RuleInsDetails
                    If sRuleIds(i) = ins.RuleId Then
                        Call Pubfunc.f_appItemToList(ins.RuleId, ids, ESConst.cstMESepa, False)
                        Call Pubfunc.f_appItemToList(ins.RuleName, RuleNames, ESConst.cstMESepa, False)
                    End If
                Next
            Next
            If Not String.IsNullOrEmpty(ids) Then
                Call ExecURule(ids, RuleNames, thisconn, rm, oBaseBook, "", "")
                ' g_s_rule is cleared here only when something was executed; otherwise a value
                ' left by AppendTriggerRules stays for a later call on this thread.
                g_s_rule = ""
            End If

        ElseIf Not String.IsNullOrEmpty(g_s_rule) Then

            ' g_s_rule holds ids and names joined by ESConst.cstSplitInV, so index 0 is the id
            ' list and index 1 the name list.
            Dim rule As String = Split(g_s_rule, ESConst.cstSplitInV)(0), RuleName As String = Split(g_s_rule, ESConst.cstSplitInV)(1)
            Call ExecURule(rule, RuleName, thisconn, rm, oBaseBook, "", "")
            g_s_rule = ""

        End If

        hasOps = mHasOps

        ' Failures are reported by Err.Raise from the inner calls, not by this return value, which
        ' is always True.
        Return True

    End Function

#Region "Rule Apply Methods"


    ''' <summary>
    ''' Returns True without doing anything when the agent ends up with no rules. The agent is kept
    ''' in ag and in thisBook.m_oRuleAgent, so trigger rules appended during UpdateSheetTable are
    ''' popped later in this same loop.
    ''' </summary>
    Private Function Rule_Apply_(ByVal rules As String, ByVal inputRoot As System.Xml.XmlElement,
            ByVal thisconn As connInfo, ByVal subCall As Boolean, ByRef expanded As Boolean, Optional ByVal isLoad As Boolean = False,
            Optional ByVal isCheck As Boolean = False, Optional ByRef rng As xlRng = Nothing) As Boolean
        ' These lists build up over one whole pass and are applied once after the loop, so they
        ' must start empty.
        chgRecalcFlds = "" : chgClearFlds = "" : chgRelClearFlds = "" : chgRelClearToFlds = ""
        ag = New cRuleAgent
        ag.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
        ag.InitForApp(thisBook.BookProp.RtId, thisconn.m_stateForEsCore3.loginInfo.userId, thisBook.BookProp.RcId, thisBook.BookProp.kk, thisBook.BookProp.wftName, Nothing, Nothing)
        ag.AppendRules(rules, False, False, 0)
        If ag.IsEmpty Then Return True


        ' The book keeps a reference to the running agent, even after ag is set to Nothing at the
        ' end.
        thisBook.m_oRuleAgent = ag

        'loop
        Dim oQ As cRuleQry, s As xlTable
        Dim bEnd As Boolean, bEnd1 As Boolean
        Dim fillingT As String = ""
        ' Records field lists and single fields already written in this pass, so later replace ops
        ' in UpdateSheetTable can skip them.
        Dim rowChanged As New Dictionary(Of String, Integer)
        ' Maps a table local name to its newest non-empty reorder string; later rules for the same
        ' table overwrite earlier ones, and all are applied after the loop.
        Dim oTabReorder As New Dictionary(Of String, String)

        '加载第一个规则
        oQ = New cRuleQry()
        ag.Pop(oQ)
        s = mTables.item(oQ.DestTabLocalName)
        ' One-based row (or column, for cross tables) inside the destination table where the next
        ' fill starts. UpdateSheetTable gets it ByRef and may move it on.
        Dim r2start As Integer = 1
        ' bEnd1 True means the working range rng limits the rule to part of the table. It is
        ' passed to every fill and clear call.
        bEnd1 = False '是否进行了一次清空数据
        If isCheck Then '执行校验规则时，需要判断是否需要清除原数据区，如需要则进行清除
            If s.Style <> CESEnum_TabStyle.styleSingleCell And oQ.FillManner.HasMatchOp Then bEnd1 = setWorkingExAll(rng, s)
        ElseIf isLoad And s.Style <> CESEnum_TabStyle.styleSingleCell And Not oQ.FillManner.HasMatchOp And Not oQ.FillManner.FillAtTop AndAlso setWorkingExAll(rng, s) Then
            '加载时，过滤值到表头之前需判断是否需要清除原始数据区
            '执行了清除操作，则新值从表头之后开始填充，防止原有数据被覆盖
            r2start = IIf(s.Style = CESEnum_TabStyle.styleEntry, rng.r1 - s.rng.r1 + 1, rng.c1 - s.rng.c1 + 1)
        End If

        ' The first rule was popped before the loop; each later rule is popped at NextRule. The
        ' loop stops when the agent is empty or reports an error.
        Do
            ' The condition's address XML is applied with isCondition True before the condition is
            ' evaluated. A false answer with no agent error skips the rule; an agent error is
            ' raised.
            If Len(oQ.ExecConSpec) > 0 Then  '执行条件
                Dim sAdd = ag.getRepVar(oQ.ExecConSpec)
                Call SetRngByAddress(sAdd, s.tabId, bEnd1, rng, True)
                If Not ag.AnswerIsTrue(oQ.ExecConSpec, thisBook.BookProp.RtId, thisBook.BookProp.RcId, thisBook.BookProp.kk, thisBook.BookProp.wftName) Then
                    If ag.ErrNumber = 0 Then GoTo NextRule
                    Err.Raise(ag.ErrNumber, , ag.ErrDescription)
                    GoTo NextRule
                End If
            End If

            ' With the delete-row flag and more than two records, the pass counts as expanded. A
            ' nested call (subCall) stops here, but only when this rule is one of the ids it was
            ' asked to run, not one added by a trigger.
            If (oQ.FillManner.IfDelRow And s.RecNum > 2) Then  'Incase after deleting all rows, it tries to delete again...
                expanded = True
                If PubWeb.f_itemExists(oQ.RuleId, rules, ESConst.cstMESepa) Then
                    'When the outermost subcall tries to empty a table, the parent rules could also
                    If subCall Then Return True
                End If
            End If

            ' Either replace variant marks the pass as having ops, which Rule_Apply reports
            ' through hasOps.
            If oQ.FillOp = Enum_RuleFillOp.replace_replaceAll Or oQ.FillOp = Enum_RuleFillOp.replace_replaceSame Then
                mHasOps = True
            End If

            Dim sInput As String = ""
            ' Each "r" child of the first input child adds its "n" attribute and its text as CDATA
            ' to the agent's input string, and the last character is dropped. When that child has
            ' no "r" elements, InputVar keeps the value it already had.
            If Not inputRoot Is Nothing AndAlso inputRoot.ChildNodes.Count > 0 Then
                Dim iNodes As XmlNodeList = inputRoot.ChildNodes(0).SelectNodes("r")
                If iNodes.Count > 0 Then
                    For Each n As System.Xml.XmlElement In iNodes
                        sInput &= n.Attributes("n").Value & "><![CDATA[" & n.InnerText & "]]></r>"
                    Next
                    ag.InputVar = sInput.Substring(0, sInput.Length - 1)
                End If
            Else
                ag.InputVar = ""
            End If


            '-----------------执行填报规则：调用传统的执行函数
            Dim sAdd2 = ag.getRepVar(oQ.RuleSpec)

            '获取区域地址
            Call SetRngByAddress(sAdd2, s.tabId, bEnd1, rng, False)

            '与旧规则的区别，不判断是否是超出的entry table，eq引擎会判断entry的位置，调用后直接返回

            Dim b1, b2 As Boolean
            Dim dummy As Integer = 0
            ' The last-but-four argument is the number of rows still available from r2start: with
            ' RecNum 20 and r2start 5 it is 20 - 5 + 1 = 16. b1, b2 and fillingT are outputs that
            ' UpdateSheetTable and the reorder test below read.
            If Not ag.ApplyQry(bEnd1, b2, b1, fillingT, expanded, dummy, subCall, s.RecNum - r2start + 1, "", Nothing, 0, 0) Then
                Err.Raise(ag.ErrNumber, , ag.ErrDescription)
            End If

            ' A nested call returns as soon as a requested rule has expanded the table, leaving
            ' the remaining rules to the caller.
            If PubWeb.f_itemExists(oQ.RuleId, rules, ESConst.cstMESepa) Then
                'Return from child subcall, if any rule cleared
                If expanded Then
                    'When a child subcall tries to empty a table, this rule stops 
                    If subCall Then Return True
                End If
            End If
            ' After an expansion the book's cached cell-change flag is cleared.
            If expanded Then
                thisBook.CacheCellsChanged = False
            End If
            ' Expended is reset before UpdateSheetTable so that afterwards it shows only what this
            ' rule's output did.
            thisBook.Expended = False


            'handle RuleFillOp 
            UpdateSheetTable(oQ, b2, b1, fillingT, rowChanged, bEnd1, rng, r2start)

            If thisBook.Expended Then
                expanded = True
            End If

            ' Reorder strings are collected only for entry or match-body tables, and only when the
            ' query produced output (b2) with the reorder flag set.
            If b2 And oQ.FillManner.IfReOrder And (s.Style = CESEnum_TabStyle.styleEntry Or s.Style = CESEnum_TabStyle.styleMatchBody) Then
                Dim sNewOrder As String = oQ.GetReOrder
                If Len(sNewOrder) > 0 Then '替换原有oldvalue顺序
                    If oTabReorder.ContainsKey(s.LocalName) Then
                        oTabReorder(s.LocalName) = sNewOrder
                    Else
                        oTabReorder.Add(s.LocalName, sNewOrder)
                    End If
                End If
            End If

            ' Formulas are recalculated after each rule, so later rules and their conditions read
            ' the updated values.
            If thisBook.NeedCalFormulas Then thisBook.CalFormulas()

' Shared exit for both skipped and executed rules; it moves to the next rule and resets range
' state.
NextRule:
            Dim sTab As String = s.LocalName
            If Not ag.IsEmpty Then
                ag.Pop(oQ)
                s = mTables.item(oQ.DestTabLocalName)
                ' A range that did not limit the previous rule is dropped, so rules for other
                ' tables do not inherit it.
                If bEnd1 = False Then rng = Nothing   '调用后及时删除区域变量
                bEnd1 = False
                ' Only the check case sets up a limiting range again for the next rule; in the
                ' load case only the first rule ever used one.
                If isCheck AndAlso s.Style <> CESEnum_TabStyle.styleSingleCell And oQ.FillManner.HasMatchOp Then
                    bEnd1 = setWorkingExAll(rng, s)
                End If
                ' The start row carries on only when the next rule targets the same
                ' non-single-cell table without match or fill-at-top; otherwise filling restarts
                ' at row 1.
                If s.Style = CESEnum_TabStyle.styleSingleCell Or oQ.FillManner.HasMatchOp Or oQ.FillManner.FillAtTop Or (s.LocalName <> sTab) Then
                    r2start = 1
                End If
            Else
                bEnd = True
            End If
        Loop While Not bEnd And ag.ErrNumber = 0

        ' An agent error that ended the loop is raised here, before any cached or reordered
        ' changes are applied.
        If ag.ErrNumber <> 0 Then Err.Raise(ag.ErrNumber, , ag.ErrDescription)

        'reorder old value
        If Not String.IsNullOrEmpty(chgRecalcFlds) Then
            ' These two calls use the bEnd1 and rng left by the last rule.
            thisBook.UpdateSheetCache(chgRecalcFlds, chgClearFlds, bEnd1, rng)
        End If
        If Not String.IsNullOrEmpty(chgRelClearFlds) Then
            thisBook.ClearCStr(chgRelClearFlds, chgRelClearToFlds, bEnd1, rng)
        End If

        ' Reordering runs once per table after all rules, with the last reorder string stored for
        ' that table.
        If oTabReorder.Count > 0 Then
            Dim sTabName As String
            For Each sTabName In oTabReorder.Keys
                thisBook.reorderOldValue(sTabName, oTabReorder(sTabName))
            Next
        End If
        ' Only this reference is released; the book still holds the agent.
        ag = Nothing
        If thisBook.NeedCalFormulas Then thisBook.CalFormulas()
        Return True

    End Function

    ''' <summary>
    ''' Runs the named rules through cESM. They are first fetched by id as SuperRuleType 2 rules for
    ''' the book's RtId, and their spec and title address is applied to the book. Raises, and does
    ''' not return False, when names are missing or cESM fails.
    ''' </summary>
    Public Function ExecURule(ByVal rules As String,
            ByVal ruleNames As String,
            ByVal thisconn As connInfo, ByVal rm As System.Resources.ResourceManager,
            ByRef oBaseBook As BaseBook,
            Optional ByRef openIds As String = "",
            Optional ByVal formFile As String = "") As Boolean

        '----------------------------------------------------------------------------
        ClearErr()
        SetBaseBook(oBaseBook)

        ' The agent is loaded here so it can extract the spec and title address from the fetched
        ' rules further down.
        ag = New cRuleAgent
        ag.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
        ag.InitForApp(thisBook.BookProp.RtId, thisconn.m_stateForEsCore3.loginInfo.userId, thisBook.BookProp.RcId, thisBook.BookProp.kk, thisBook.BookProp.wftName, Nothing, Nothing)
        ag.AppendRules(rules, False, False, 0)

        Me.rm = rm
        Dim strNames() As String
        Dim i As Integer, nameCount As Integer

        Dim oSvr As New cRuleBaseRepo
        oSvr.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)
        Dim filter As New CESType_FilterRule
        filter.rtIds = thisBook.BookProp.RtId
        filter.SuperRuleType = 2
        filter.Ids = rules
        ' Only rules that match the id list, the book's RtId and type 2 are returned, so the count
        ' can be lower than the number of names passed.
        Dim rules2 As cRules = oSvr.GetAll(filter)
        If oSvr.ErrNumber <> 0 Then
            Err.Raise(oSvr.ErrNumber, , oSvr.ErrDescription)
            Return False
        End If

        strNames = Split(ruleNames, ESConst.cstMESepa)
        nameCount = UBound(strNames) + 1


        Dim nName As String = ""
        ' No rule fetched means every requested name is reported as missing. When the counts
        ' match, no name check is done.
        If rules2.Count = 0 Then
            nName = ruleNames
        Else
            ' Names not found among the fetched rule names are collected. For example, if A, B and
            ' C are requested and only A and C are fetched, nName becomes B.
            If rules2.Count <> nameCount Then
                Dim fetchedNames As String = ""
                For i = 0 To rules2.Count - 1
                    Call PubWeb.f_appItemToList(rules2(i).RuleName, fetchedNames, ESConst.cstMESepa, True)
                Next
                For i = 0 To nameCount - 1
                    If Not Pubfunc.f_itemExists(strNames(i), fetchedNames, ESConst.cstMESepa) Then
                        Call PubWeb.f_appItemToList(strNames(i), nName, ESConst.cstMESepa, True)

                    End If
                Next
            End If
        End If

        If Len(nName) > 0 Then
            ' The missing names fill the "CstAppNotFound" resource message.
            Err.Raise(ag.ErrNumber, , PubWeb.rmFunc(Me.rm.GetString("CstAppNotFound"), New String() {nName}))
        End If
        ' Spec and title addresses are applied with no table id, no sheet limit and no range, so
        ' the whole field area of each table is set.
        Dim specTP As String = ag.GetRepVarInRules(rules2, Enum_DataIn.spec + Enum_DataIn.title)
        Call SetRngByAddress(specTP, 0, False, Nothing, False)
        '----------------------------------------------------------------------

        '调用xlRule新规则
        Dim oEsm As New cESM

        oEsm.Connect(thisconn.m_stateForEsCore3, "", thisconn.localDBKey)

        ' The book's identifiers plus openIds and formFile are passed to cESM, and a failure there
        ' is raised with its own error number.
        If Not oEsm.ExecURules(rules2, thisBook.BookProp.RtId, thisBook.BookProp.RcId, openIds, thisBook.BookProp.kk, thisBook.BookProp.wftId, thisBook.BookProp.wftName, formFile) Then
            Err.Raise(oEsm.ErrNumber, , oEsm.ErrDescription)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Writes one rule's output into the destination table: it clears, deletes or replaces existing
    ''' data, fills new values, queues trigger rules, and records the filled fields in rowChanged.
    ''' b2 picks between the clear and fill halves; y is the start row and may move on.
    ''' </summary>
    Private Sub UpdateSheetTable(ByRef q As cRuleQry, ByVal b2 As Boolean, ByVal b1 As Boolean, ByVal fillingT As String,
                                  ByRef rowChanged As Dictionary(Of String, Integer), ByVal bEnd1 As Boolean, ByRef rng As xlRng, ByRef y As Integer)

        Dim ifFillAtTop As Boolean, hasMatchOp As Boolean
        Dim fillOp As Enum_RuleFillOp
        Dim intoT As String = ""
        Dim matchFld As String, mismatchFields As String, clearFields As String
        Dim ReplaceToList As String = ""
        matchFld = "" : clearFields = "" : mismatchFields = ""

        ' GetInfo fills all the out values; only intoT, fillOp, ReplaceToList, matchFld and
        ' clearFields are used here.
        q.GetInfo(intoT, fillOp, ReplaceToList, matchFld, hasMatchOp, ifFillAtTop, clearFields, mismatchFields)

        ' Fields listed as replaced are removed from the fill list, so only the remaining fields
        ' get new values.
        If Len(ReplaceToList) > 0 Then '去掉被替换掉的字段
            intoT = PubWeb.f_setMinus(intoT, ReplaceToList, ESConst.cstMESepa)
        End If

        Dim s As xlTable = mTables.item(q.DestTabLocalName)
        'First move the DestTab side in case it also moves in the FillFld side


        If Not b2 Then '不输出clef
            ' A replace op resets the target fields from row 1 and sets the table's other fields
            ' to null. It is skipped when this exact intoT key is already in rowChanged, for
            ' example when a single field was filled by an earlier rule in this pass.
            If fillOp = Enum_RuleFillOp.replace_replaceSame Or fillOp = Enum_RuleFillOp.replace_replaceAll Then
                If Not rowChanged.ContainsKey(intoT) Then
                    thisBook.SetFieldsValue(rowChanged, s, intoT, fillOp, bEnd1, rng, 1, CESEnum_TabStyle.styleEntry, True, matchFld)
                    '同时设置非指定字段为null，rule中只考虑填充行
                    thisBook.SetOtherFieldsNull(s, intoT, bEnd1, rng)
                End If

            ElseIf (s.Style = CESEnum_TabStyle.styleEntry Or s.Style = CESEnum_TabStyle.styleMatchBody) And Not q.FillManner.HasMatchOp And q.FillManner.IfDelRow Then
                '输出clef时，一般情况下不删除数据行，做特例处理：删除[y,rows]的数据,200显示留2行，如果显示要生成500行时需要删除下面的400行
                Dim iRec As Integer = s.RecNum '取实际的行数，clef中的行数用EQ变量$CLEFRECNUM获取
                ' Rows y to iRec are deleted. For an entry table whose first field starts at row
                ' 10, with y = 5 and iRec = 20, dr = 14 and 16 rows are removed. For other styles
                ' columns are used.
                If y < iRec Then
                    Dim dr As Integer = y + IIf(s.Style = CESEnum_TabStyle.styleEntry, s.Item(1).rng.r1, s.Item(1).rng.c1) - 1
                    thisBook.delRC(IIf(s.Style = CESEnum_TabStyle.styleEntry, cRAREA, cCAREA), iRec - y + 1, dr, s.Item(1), 0, 0, 0, False)
                End If
            ElseIf q.FillManner.IfClearDataFld Then
                thisBook.SetFieldsValue(rowChanged, s, PubWeb.f_setMinus(intoT, ReplaceToList, ESConst.cstMESepa), fillOp, bEnd1, rng, y, CESEnum_TabStyle.styleEntry, False, matchFld)
            End If

        Else
            ' With output present, a replace op sets the fields from row 1. It then queues the
            ' trigger rules of the book's open-id fields, which can differ from the filled ones.
            If fillOp = Enum_RuleFillOp.replace_replaceSame Or fillOp = Enum_RuleFillOp.replace_replaceAll Then
                If Not rowChanged.ContainsKey(intoT) Then
                    thisBook.SetFieldsValue(rowChanged, s, PubWeb.f_setMinus(intoT, ReplaceToList, ESConst.cstMESepa), fillOp, bEnd1, rng, 1, CESEnum_TabStyle.styleEntry, False, matchFld)
                End If

                Dim openIds As String = ""
                Call thisBook.GetOpenId(True, openIds)
                If Not String.IsNullOrEmpty(openIds) Then
                    Call AppendTriggerRules(openIds, s, ag, chgRecalcFlds, chgClearFlds, chgRelClearFlds, chgRelClearToFlds)
                End If

            Else '输出clef时，需要清空操作

                ' Trigger rules of the filled fields are queued on the running agent before the
                ' values are written, and the chg lists collect their recalc and clear fields.
                Call AppendTriggerRules(PubWeb.f_setMinus(intoT, ReplaceToList, ESConst.cstMESepa), s, ag, chgRecalcFlds, chgClearFlds, chgRelClearFlds, chgRelClearToFlds)

                If s.Style = CESEnum_TabStyle.styleSingleCell Then
                    thisBook.FillSingleTab(s, False, intoT, ReplaceToList, matchFld, False, q.IsNullLock, q.IsUnLock)
                ElseIf q.FillManner.HasMatchOp Then
                    DealTabByMatch(q, rowChanged, bEnd1, rng, y, fillingT, b1)
                Else
                    DealTab(q, rowChanged, y)
                End If

            End If
        End If

        'Then handle the FillFld side
        ' '往表格中填值------------------------------------
        If Len(intoT) > 0 Then
            Dim x() As String = Split(intoT, ESConst.cstMESepa)
            For i As Integer = 0 To UBound(x)
                If Not rowChanged.ContainsKey(x(i)) Then
                    rowChanged.Add(x(i), 0)
                End If
            Next
        End If


    End Sub

    ''' <summary>
    '''  真正的replace操作，无field表头
    '''     1.a与b存在交集时，先行添加，然后替换
    '''     2.若a是b的子集，当有空行时，全部填null
    '''     3.若a不是b的子集，需要添加行并填充a-b_intesect(a,b)
    ''' </summary>
    ''' <param name="oQ"></param>
    ''' <param name="rowChanged"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Private Sub DealTab(ByRef oQ As cRuleQry, ByRef rowChanged As Dictionary(Of String, Integer), ByRef y As Integer)

        ' Loads the rule's output into a table without match fields, starting at row y. For cross
        ' tables, clearing can first reset their plain-field table.
        Dim ifFillAtTop As Boolean, hasMatchOp As Boolean
        Dim fillOp As Enum_RuleFillOp
        Dim oRows As Integer
        Dim FillToList As String = ""
        Dim matchFld As String, mismatchFields As String, clearFields As String
        Dim ReplaceToList As String = ""
        matchFld = "" : clearFields = ""
        hasMatchOp = False : ifFillAtTop = False
        mismatchFields = ""


        oQ.GetInfo(FillToList, fillOp, ReplaceToList, matchFld, hasMatchOp, ifFillAtTop, clearFields, mismatchFields)

        Dim s As xlTable = mTables.item(oQ.DestTabLocalName) '目标表
        Dim t As xlTable


        ' For a cross table, the separate field-list table named cstTab & tabId & c_cTabFldsList
        ' holds its plain fields and is cleared with the cross table's style.
        If s.IsCross Then
            '如果目标表为交叉表需要先清除普通字段需要进行清除
            If oQ.FillManner.IfClearDataFld Then
                t = mTables.item(cstTab & CStr(s.tabId) & c_cTabFldsList)
                thisBook.SetFieldsValue(rowChanged, t, t.fldsList, fillOp, False, Nothing, y, s.Style, False, "")
            End If
        End If

        '先清空清空交叉区域的所有字段，防止原有数据影响rule的执行--------------------------
        If Len(clearFields) > 0 Then
            ' Listed clear fields are reset only when the clear-data flag is set as well.
            If oQ.FillManner.IfClearDataFld Then
                thisBook.SetFieldsValue(rowChanged, s, clearFields, fillOp, False, Nothing, y, CESEnum_TabStyle.styleEntry, False, "")
            End If
        End If

        '根据表格格式加载先----------------------
        thisBook.GetLoad(s, False, FillToList, ReplaceToList, y, matchFld, 0, "", oQ.FillManner.IfDelRow, oQ.IsNullLock, oQ.IsUnLock)

        ' Read after GetLoad, so it counts the rows as they are after loading.
        oRows = s.RecNum

        ' When row y is still inside the table and rows are not deleted, the remaining fill fields
        ' are cleared with y as start.
        If y <= oRows Then
            If Not oQ.FillManner.IfDelRow Then
                If oQ.FillManner.IfClearDataFld Then thisBook.SetFieldsValue(rowChanged, s, PubWeb.f_setMinus(FillToList, ReplaceToList, ESConst.cstMESepa), fillOp, False, Nothing, y, CESEnum_TabStyle.styleEntry, False, "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills a table by matching on title fields. Unmatched results are then appended after the
    ''' last used row. y is changed here, and through UpdateSheetTable that new value reaches
    ''' r2start in the rule loop.
    ''' </summary>
    Private Sub DealTabByMatch(ByRef oQ As cRuleQry, ByRef rowChanged As Dictionary(Of String, Integer), ByVal bEnd1 As Boolean,
                               ByRef rng As xlRng, ByRef y As Long, ByVal fillingT As String, ByVal b1 As Boolean)

        Dim ifFillAtTop As Boolean, hasMatchOp As Boolean
        Dim fillOp As Enum_RuleFillOp
        Dim FillToList As String, matchFld As String, mismatchFields As String, clearFields As String, ReplaceToList As String
        Dim s As xlTable = mTables.item(oQ.DestTabLocalName) '目标表
        FillToList = "" : ReplaceToList = "" : matchFld = "" : mismatchFields = ""
        hasMatchOp = False : ifFillAtTop = False
        clearFields = ""

        oQ.GetInfo(FillToList, fillOp, ReplaceToList, matchFld, hasMatchOp, ifFillAtTop, clearFields, mismatchFields)

        ' Fill fields are reset from row 1 before matching, so rows that match nothing keep no old
        ' values.
        If oQ.FillManner.IfClearDataFld Then
            thisBook.SetFieldsValue(rowChanged, s, PubWeb.f_setMinus(FillToList, ReplaceToList, ESConst.cstMESepa), fillOp, bEnd1, rng, 1, CESEnum_TabStyle.styleEntry, False, "")
        End If

        ' When the query names a filling title, its field index is looked up. The result value is
        ' placed in the working range only when that range limits the rule and the index is
        ' positive.
        If Len(fillingT) > 0 Then
            Dim titleIdx As Integer = 0
            thisBook.GetTitleFldIdx(s, fillingT, titleIdx)
            If bEnd1 And titleIdx > 0 Then
                thisBook.SetResultV(rng, s.Style, titleIdx)
            End If
        End If

        thisBook.FillByTitle(s, False, FillToList, True, ReplaceToList, matchFld, oQ.FillManner.IfClearDataFld, oQ.IsNullLock, oQ.IsUnLock)

        ' Only without a limiting range and with b1 set, results that matched no title are loaded
        ' after the current maximum. For example, MaxRn 12 gives y = 13, and mismatchFields are
        ' added to the loaded fields.
        If Not bEnd1 And b1 Then
            thisBook.RefreshMaxRn(s)
            y = s.MaxRn + 1
            thisBook.GetLoad(s, False, FillToList & ESConst.cstMESepa & mismatchFields, ReplaceToList, y, matchFld, 0, "", False, oQ.IsNullLock, oQ.IsUnLock)
        End If

    End Sub

    ''' <summary>
    ''' 追加字段上的触发规则，并记录需要重算及清除的字段
    ''' </summary>
    Friend Shared Sub AppendTriggerRules(ByVal fields As String, ByRef oTab As xlTable, ByRef oAgent As cRuleAgent,
                                         ByRef autoIdFlds As String, ByRef autoIdTabs As String,
                                         ByRef encodeFlds As String, ByRef encodeTabs As String)
        ' Shared so it can be called without an instance. It reads the thread-static
        ' _RuleInsDetails that the latest SetBaseBook on this thread stored. The four ByRef lists
        ' are merged into, never cleared here.
        If Len(fields) = 0 Then Exit Sub

        Dim arrFlds() As String = Split(fields, ESConst.cstMESepa)
        Dim i As Integer
        Dim ids As String, names As String
        Dim ins As cRuleInsDetail
        Dim fld As xlField
        For i = 0 To UBound(arrFlds)
            ' Field names that are not in oTab are skipped without error.
            If oTab(arrFlds(i)) IsNot Nothing Then
                fld = oTab(arrFlds(i))
                ' Trigger rules are appended to the passed agent. When that is the agent in
                ' Rule_Apply_'s loop, they run later in the same pass.
                If Len(fld.triggerRule) > 0 AndAlso oAgent IsNot Nothing Then
                    oAgent.AppendRules(fld.triggerRule, False, False, 0)
                End If
                If Len(fld.triggerRule) > 0 AndAlso _RuleInsDetails IsNot Nothing Then
                    ids = ""
                    names = ""
                    For Each ins In _RuleInsDetails
                        If Pubfunc.ItemExists(ins.RuleId, fld.triggerRule, ESConst.cstMESepa) Then
                            Call Pubfunc.f_appItemToList(ins.RuleId, ids, ESConst.cstMESepa, False)
                            Call Pubfunc.f_appItemToList(ins.RuleName, names, ESConst.cstMESepa, False)
                        End If
                    Next
                    If Not String.IsNullOrEmpty(ids) Then
                        ' Each field with matching rule details overwrites g_s_rule, so only the
                        ' last such field's rules survive until Rule_Apply runs them. g_s_rule is
                        ' shared across all instances on the same thread.
                        g_s_rule = ids & ESConst.cstSplitInV & names
                    End If
                End If
                ' Auto-id fields are merged as a set, and the owning table is recorded only when
                ' it is not single-cell.
                If Not String.IsNullOrEmpty(fld.TriggerAutoId) Then
                    PubWeb.f_mergeSet(autoIdFlds, fld.TriggerAutoId, ESConst.cstMESepa)
                    If oTab.Style <> CESEnum_TabStyle.styleSingleCell Then
                        PubWeb.f_appItemToList(oTab.LocalName, autoIdTabs, ESConst.cstMESepa, True)
                    End If
                End If
                If Not String.IsNullOrEmpty(fld.TriggerEncode) Then
                    PubWeb.f_mergeSet(encodeFlds, fld.TriggerEncode, ESConst.cstMESepa)
                    If oTab.Style <> CESEnum_TabStyle.styleSingleCell Then
                        PubWeb.f_appItemToList(oTab.LocalName, encodeTabs, ESConst.cstMESepa, True)
                    End If
                End If
                fld = Nothing
            End If
        Next
    End Sub


    'for eq, thisBook.SetWorkingAreaNull(t, oRng, 1) 
    Friend Function setWorkingExAll(ByRef rng As xlRng, ByRef t As xlTable) As Boolean
        If t.Style = CESEnum_TabStyle.styleSingleCell Then Return Nothing
        If rng Is Nothing Then Return Nothing

        'setworkingcellExpanded -> workareaNull
        Dim s As Integer = rng.sheetIdx, c1 As Integer
        Dim r1 As Integer = rng.r1
        c1 = rng.c1
        Dim rCS As Integer
        Dim bRet As Boolean
        Dim rst As String = ""
        ' Only r1 and c1 are tested, as a one-cell rectangle; the far corner of rng is ignored.
        If setWorkingCell(s, r1, c1, r1, c1, rCS, rst) AndAlso t.Item("f" & CStr(rCS)) IsNot Nothing Then
            bRet = True
        End If
        Return bRet

    End Function

    ''' <summary>
    ''' Wraps FindField and returns its Boolean as Object. On a miss fldId becomes 0 and fldName
    ''' empty, while baseType keeps its incoming value.
    ''' </summary>
    Private Function setWorkingCell(ByVal sheetIdx As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer,
                                    ByRef fldId As Integer, ByRef fldName As String,
                                    Optional ByRef baseType As CESEnum_BaseType = CESEnum_BaseType.baseString,
                                    Optional ByRef tabStyle As CESEnum_TabStyle = CESEnum_TabStyle.styleSingleCell) As Object
        Dim oFld As xlField = Nothing
        Dim result As Object
        result = FindField(sheetIdx, r1, c1, r2, c2, oFld, tabStyle)
        If oFld IsNot Nothing Then
            fldId = oFld.fldId
            fldName = oFld.FldName
            baseType = oFld.BaseType
        Else
            fldId = 0
            fldName = ""
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns True when the rectangle overlaps a field on the given sheet and returns that field
    ''' and its table. inside tells whether the rectangle lies fully within the field. Tables are
    ''' scanned from index 1.
    ''' </summary>
    Friend Function FindField(ByVal sheetIdx As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer,
                              ByRef oFld As xlField,
                              Optional ByRef tabStyle As CESEnum_TabStyle = CESEnum_TabStyle.styleSingleCell,
                              Optional ByRef oTab As xlTable = Nothing,
                              Optional ByRef inside As Boolean = False) As Boolean
        Dim found As Boolean = False
        inside = True
        Dim i As Integer, j As Integer, fldNum As Integer
        Dim tabCount As Integer = mTables.Count()
        For i = 1 To tabCount
            Dim t As xlTable = mTables.item(i)
            ' Once a match sets oTab, all tables with other names are skipped, so the first
            ' overlapping field of the first matching table wins. A caller's oTab limits the
            ' search the same way from the start.
            If oTab IsNot Nothing AndAlso t.LocalName <> oTab.LocalName Then Continue For
            If t.SheetId = sheetIdx Then
                fldNum = t.fieldNum
                For j = 1 To fldNum
                    Dim f As xlField = t(j)
                    ' Closed-interval overlap test. For a field on rows 5 to 10 in column 2, the
                    ' cell (7,2) overlaps and is inside, while rows 4 to 6 in column 2 overlap but
                    ' are not inside.
                    If r1 <= f.rng.r2 And c1 <= f.rng.c2 And r2 >= f.rng.r1 And c2 >= f.rng.c1 Then
                        found = True
                        ' In a cross table the field's headMark picks the style: 1 is entry, 2 is
                        ' match body, anything else cross.
                        If t.Style = CESEnum_TabStyle.styleCross Then
                            If f.headMark = 1 Then
                                tabStyle = CESEnum_TabStyle.styleEntry
                            ElseIf f.headMark = 2 Then
                                tabStyle = CESEnum_TabStyle.styleMatchBody
                            Else
                                tabStyle = CESEnum_TabStyle.styleCross
                            End If
                        Else
                            tabStyle = t.Style
                        End If
                        oFld = t(j)
                        oTab = t
                        inside = r1 >= f.rng.r1 And c1 >= f.rng.c1 And r2 <= f.rng.r2 And c2 <= f.rng.c2
                        Exit For
                    End If
                    f = Nothing
                Next
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' 根据规则中的地址信息设置表格的工作区域
    ''' </summary>
    Friend Sub SetRngByAddress(ByVal sAddress As String, Optional ByVal s_bookTabId As Integer = 0, Optional ByVal sheetLimit As Boolean = False,
                               Optional ByRef rng As xlRng = Nothing, Optional ByVal isCondition As Boolean = False)
        ' Each child of the address XML's root is one of two forms. Leaf nodes carry "tabs",
        ' "flds" and "names" attributes and set table fields. Nodes with children carry an "id"
        ' and per-field "sel" and "fld" children and set ranges. An empty address does nothing.
        If Len(sAddress) = 0 Then Exit Sub

        Dim tabIds() As String, pair() As String, fldPairs() As String
        Dim tabFlds As Hashtable
        Dim i As Integer, k As Integer, tabId As Integer
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(sAddress)
        Dim n As Integer
        Dim oFld As xlField
        Dim oTab As xlTable
        Dim sTab As String, fldName As String, flds As String, subFlds As String, tabName As String

        For Each oNode As XmlElement In oDoc.DocumentElement.ChildNodes
            If oNode.ChildNodes.Count = 0 Then
                tabIds = Split(oNode.GetAttribute("tabs"), ESConst.cstMESepa)
                fldPairs = Split(oNode.GetAttribute("flds"), ESConst.cstMESepa)
                ' Each id in "tabs" starts with an empty field list. A table id listed twice makes
                ' Hashtable.Add throw.
                tabFlds = New Hashtable
                For Each sTab In tabIds
                    tabFlds.Add(sTab, "")
                Next
                ' Each "flds" entry must have tab.field form. Fields missing from the book are
                ' dropped without error.
                For Each sPair As String In fldPairs
                    pair = Split(sPair, ".")
                    sTab = pair(0)
                    fldName = pair(1)
                    tabName = cstTab & sTab
                    oTab = mTables.item(tabName)
                    If oTab IsNot Nothing Then
                        oFld = oTab(fldName)
                        If oFld IsNot Nothing Then
                            PubWeb.f_appItemToList(fldName, tabFlds(sTab), ESConst.cstMESepa, True)
                        End If
                    End If
                Next
                ' Every listed table must exist, or -721 is raised with the display name at the
                ' same position in "names".
                For i = 0 To UBound(tabIds)
                    tabName = cstTab & tabIds(i)
                    If Not mTables.exists(tabName) Then
                        Err.Raise(-721, , PubWeb.rmFunc(Global.ESWeb10.Resources.res.S01018, New String() {Split(oNode.GetAttribute("names"), ESConst.cstMESepa)(i)}))
                    End If
                    oTab = mTables.item(tabName)
                    flds = CStr(tabFlds(tabIds(i)))
                    thisBook.SetTableFlds(oTab, flds)
                Next
            Else
                tabId = CInt(oNode.GetAttribute("id"))
                tabName = cstTab & CStr(tabId)
                flds = ""
                For Each oChild As XmlElement In oNode.ChildNodes
                    ' Only children with a "sel" value above zero are taken, with the field name
                    ' built as "f" plus the "fld" attribute.
                    If CDbl(oChild.GetAttribute("sel")) > 0 Then
                        PubWeb.f_appItemToList("f" & oChild.GetAttribute("fld"), flds, ESConst.cstMESepa, True)
                    End If
                Next
                If mTables.exists(tabName) Then
                    oTab = mTables.item(tabName)
                    ' The sheet limit applies only to the table whose tabId equals s_bookTabId.
                    thisBook.SetRngByFields(oTab, flds, sheetLimit And oTab.tabId = s_bookTabId, rng, isCondition)
                Else
                    ' A table id that does not exist as a whole is looked for as parts cstTab & id
                    ' & "_0" through "_2". Each existing part takes the fields it owns, and those
                    ' are removed from flds. A missing part raises -752 only while fields are
                    ' still unassigned.
                    i = 0
                    Do
                        If Len(flds) > 0 Then
                            tabName = cstTab & CStr(tabId) & "_" & CStr(i)
                            If Not mTables.exists(tabName) Then
                                Err.Raise(-752, , PubWeb.rmFunc(Global.ESWeb10.Resources.res.S01019, New String() {oNode.GetAttribute("name")}))
                            End If
                            oTab = mTables.item(tabName)
                            tabIds = Split(flds, ESConst.cstMESepa)
                            n = UBound(tabIds)
                            subFlds = ""
                            For k = 0 To n
                                fldName = tabIds(k)
                                If oTab(fldName) IsNot Nothing Then
                                    PubWeb.f_appItemToList(fldName, subFlds, ESConst.cstMESepa, True)
                                    flds = PubWeb.f_setMinus(flds, fldName, ESConst.cstMESepa)
                                End If
                            Next
                            If Len(subFlds) > 0 Then
                                thisBook.SetRngByFields(oTab, subFlds, sheetLimit And oTab.tabId = s_bookTabId, rng, isCondition)
                            End If
                        End If
                        i += 1
                    Loop While i <= 2
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses the operation case from the book's state: new, then read-only, then keep-edit, with
    ''' the approved case added when the work item is temp-saved. It collects matching query rules
    ''' into OpenDoRule, then appends rules tied to the changed fields. Switch evaluates all its
    ''' arguments, including the IIf.
    ''' </summary>
    Public Shared Sub GetOpenDoRule_(ByRef RuleQrys As cRuleQrys, thisBook As ESCM10.BookProp, ByVal tsNode As XmlElement, ByRef OpenDoRule As String, sChangedFlds As String)


        Dim sOp As String = Switch(thisBook.IsNew, Enum_esRuleOp.caseenter, thisBook.IsReadOnly, Enum_esRuleOp.caseread, True, Enum_esRuleOp.casekeepedit & IIf(thisBook.WiIsTempSaved, cslAutoevent & Enum_esRuleOp.caseapproved, ""))
        Dim sRuleNames As String = "", sRuleTypes As String = "", sRuleDescs As String = "", sAppHides As String = ""
        GetQryRules(RuleQrys, OpenDoRule, sOp, sRuleNames, sRuleTypes, sRuleDescs, sAppHides)

        GetRules(OpenDoRule, sChangedFlds, tsNode)

    End Sub

    ''' <summary>
    ''' for querryRules
    ''' </summary>
    ''' <param name="oRules"></param>
    ''' <param name="ruleIds"></param>
    ''' <param name="op"></param>
    ''' <param name="ruleNames"></param>
    ''' <param name="ruleTypes"></param>
    ''' <param name="ruleDescs"></param>
    ''' <param name="appHides"></param>
    ''' <remarks></remarks>
    Public Shared Sub GetQryRules(ByRef oRules As cRuleQrys, ByRef ruleIds As String, op As String, Optional ByRef ruleNames As String = "", Optional ByRef ruleTypes As String = "",
                                  Optional ByRef ruleDescs As String = "", Optional ByRef appHides As String = "")
        'select * from rules where markdeletedtime is null 
        'and (';'+Objects+';' like '%;Table_A;%' or ';'+Objects+';' like '%;*;%')
        'and ';'+[Op]+';' like '%;case,read;%')
        If oRules.Count = 0 Then Exit Sub

        Dim i As Integer, r As Enum_RuleType
        Dim bAppHide As Integer
        For i = 0 To oRules.Count - 1
            r = oRules.Item(i).RuleType
            If PubWeb.f_hasIntersection(oRules.Item(i).Op, op) Then
                Call PubWeb.f_appItemToList(oRules.Item(i).RuleId, ruleIds, ESConst.cstMESepa, True)
                Call PubWeb.f_appItemToList(oRules.Item(i).RuleName, ruleNames, ESConst.cstMESepa, True)
                Call PubWeb.f_appItemToList(CStr(r), ruleTypes)
                bAppHide = IIf(oRules.Item(i).AppHide, 1, 0)
                Call PubWeb.f_appItemToList(CStr(bAppHide), appHides)
                ' Hidden rules get the resource key instead of their description.
                If bAppHide = 1 Then
                    Call PubWeb.f_appItemToList("CstBookName_RuleAppHide", ruleDescs)
                Else
                    Call PubWeb.f_appItemToList(oRules.Item(i).RuleDesc, ruleDescs)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' for 传统规则
    ''' </summary>
    ''' <param name="oRules"></param>
    ''' <param name="ruleIds"></param>
    ''' <param name="op"></param>
    ''' <param name="ruleNames"></param>
    ''' <param name="ruleTypes"></param>
    ''' <param name="ruleDescs"></param>
    ''' <param name="appHides"></param>
    ''' <remarks></remarks>
    Public Shared Sub GetQryRules(ByRef oRules As cRules, ByRef ruleIds As String, op As String, Optional ByRef ruleNames As String = "", Optional ByRef ruleTypes As String = "",
                                  Optional ByRef ruleDescs As String = "", Optional ByRef appHides As String = "")
        'select * from rules where markdeletedtime is null 
        'and (';'+Objects+';' like '%;Table_A;%' or ';'+Objects+';' like '%;*;%')
        'and ';'+[Op]+';' like '%;case,read;%')
        If oRules.Count = 0 Then Exit Sub

        Dim i As Integer, r As Enum_RuleType
        Dim bAppHide As Integer
        For i = 0 To oRules.Count - 1
            r = oRules.Item(i).RuleType
            If PubWeb.f_hasIntersection(oRules.Item(i).Op, op) Then
                Call PubWeb.f_appItemToList(oRules.Item(i).RuleId, ruleIds, ESConst.cstMESepa, True)
                Call PubWeb.f_appItemToList(oRules.Item(i).RuleName, ruleNames, ESConst.cstMESepa, True)
                Call PubWeb.f_appItemToList(CStr(r), ruleTypes)
                bAppHide = IIf(oRules.Item(i).AppHide, 1, 0)
                Call PubWeb.f_appItemToList(CStr(bAppHide), appHides)
                If bAppHide = 1 Then
                    Call PubWeb.f_appItemToList("CstBookName_RuleAppHide", ruleDescs)
                Else
                    Call PubWeb.f_appItemToList(oRules.Item(i).RuleDesc, ruleDescs)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' 根据改动字段查找需要加载的规则
    ''' </summary>
    ''' <param name="rules">规则集，会追加规则</param>
    ''' <param name="sChangedFlds">字段集字符串</param>
    ''' <param name="tsRoot">元数据xmlelement</param>
    ''' <remarks></remarks>
    Public Shared Sub GetRules(ByRef rules As String, sChangedFlds As String, ByRef tsRoot As System.Xml.XmlElement)

        ' An empty change list adds nothing.
        If sChangedFlds.Length > 0 Then

            ' When the change list holds "£"-separated items of the form key=value, it is rebuilt
            ' from the text after each "=", without duplicates. A "£" only at position 0 does not
            ' trigger this.
            If sChangedFlds.IndexOf("£") > 0 Then
                Dim s() As String = Split(sChangedFlds, "£")
                sChangedFlds = ""
                For i As Integer = 0 To UBound(s)
                    Call PubWeb.f_appItemToList(Split(s(i), "=")(1), sChangedFlds, noDup:=True)
                Next
            End If
            sChangedFlds = sChangedFlds.Replace("véÀ", "") '去掉特殊分隔符

            ' The rebuilt list is compared as one string with each rf node's b1 attribute, so a
            ' rule is added only when b1 equals the whole changed-field list. Its v1 id is
            ' appended without duplicates.
            Dim tnList As System.Xml.XmlNodeList = tsRoot.SelectNodes("t/d/rf[@b1='" & sChangedFlds & "']")
            If tnList.Count > 0 Then
                For Each r As System.Xml.XmlElement In tnList
                    Call PubWeb.f_appItemToList(r.GetAttribute("v1"), rules, ESConst.cstMESepa, True)
                Next
            End If

        End If
    End Sub

#End Region


    ''' <summary>
    ''' Builds a comma-separated value string from arrV, indexed by late binding as
    ''' arrV(group)(row)(col). Each comma-separated param has the form group:row:col. Row or col may
    ''' be "_" for thisR or thisC, or a range a.b whose values are joined by ";".
    ''' </summary>
    Public Shared Function getTreeParams(ByVal params As String, ByVal arrV As ArrayList, ByVal thisR As Integer, ByVal thisC As Integer) As String
        Dim ii As Integer
        Dim sRAttrs() As String = params.Split(New Char() {","c})
        Dim i As Integer
        Dim sr_c_r_c1() As String, sr_c_r_c As String = ""
        Dim iColIdx As Integer, sR1 As String, sC1 As String
        Dim dotPos As Integer, r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer
        For i = 0 To sRAttrs.Length - 1
            sr_c_r_c1 = sRAttrs(i).Split(New Char() {":"c})
            iColIdx = CInt(sr_c_r_c1(0)) : sR1 = sr_c_r_c1(1) : sC1 = sr_c_r_c1(2)
            If i > 0 Then sr_c_r_c &= ","
            ' When both row and col are "_", only the row is replaced. The col stays "_" as an
            ' index.
            If sR1 = "_" Or sC1 = "_" Then
                If sR1 = "_" Then
                    sR1 = thisR
                ElseIf sC1 = "_" Then
                    sC1 = thisC
                End If
                '按坐标
                sr_c_r_c &= arrV(iColIdx)(sR1)(sC1).toString
            ElseIf sR1.IndexOf(".") <= 0 And sC1.IndexOf(".") <= 0 Then
                '按坐标
                sr_c_r_c &= arrV(iColIdx)(sR1)(sC1).toString
            Else
                ' A row range takes precedence. For example, "1:2.4:0" yields
                ' arrV(1)(2)(0);arrV(1)(3)(0);arrV(1)(4)(0), and a second group is added after a
                ' comma.
                dotPos = sR1.IndexOf(".")
                If dotPos > 0 Then '确定行范围
                    r1 = CInt(sR1.Substring(0, dotPos)) : r2 = CInt(sR1.Substring(dotPos + 1, sR1.Length - dotPos - 1))
                    For ii = r1 To r2
                        If ii > r1 Then sr_c_r_c &= ";"
                        sr_c_r_c &= arrV(iColIdx)(ii)(sC1).toString
                    Next
                Else
                    dotPos = sC1.IndexOf(".")
                    If dotPos > 0 Then        '确定列范围
                        c1 = CInt(sC1.Substring(0, dotPos)) : c2 = CInt(sC1.Substring(dotPos + 1, sC1.Length - dotPos - 1))
                        For ii = c1 To c2
                            If ii > c1 Then sr_c_r_c &= ";"
                            sr_c_r_c &= arrV(iColIdx)(sR1)(ii).toString
                        Next
                    End If
                End If
            End If
        Next i
        Return sr_c_r_c

    End Function

    ''' <summary>
    ''' Inserts empty cells into group sIdx of arrV, where sIdx is one-based. The Up direction adds
    ''' insertNum empty rows at insertPos; any other direction inserts insertNum empty entries at
    ''' insertPos in every existing row. Optionally it appends related b1 values to resVStr.
    ''' </summary>
    Private Sub InsertEmptyCells(ByRef arrV As ArrayList, ByVal sDirection As String, ByVal sIdx As Integer, ByVal insertPos As Integer, ByVal insertNum As Integer,
                         getFldV As Boolean, oTypeDef As System.Xml.XmlElement, iRow As Integer, ByRef resVStr As String)
        Dim arrFld As ArrayList = arrV.Item(sIdx - 1), arrRow As ArrayList, tmpRow As Integer
        Dim EmptystrFldInfo As String = ""
        'for arrFld.count . Col. Array insert Empty Str Col(com)
        EmptystrFldInfo = EmptystrFldInfo.PadLeft(arrFld(0).Length, ","c)

        If sDirection.ToLower = cubDirect(enumubDirect.Up) Then
            'Add a onefield array into the array 
            For tmpRow = 1 To insertNum
                arrRow = New ArrayList
                arrRow.AddRange(Split(EmptystrFldInfo, ESConst.cstMESepa))
                arrFld.Insert(insertPos, arrRow)
            Next
        Else
            'for LeftRight
            EmptystrFldInfo = EmptystrFldInfo.PadLeft(insertNum, ","c)
            For Each arrRow In arrFld
                arrRow.InsertRange(insertPos, Split(EmptystrFldInfo, ESConst.cstMESepa))
            Next
        End If
        If getFldV Then
            ' SelectNodes runs once with the resVStr value at entry, so the values appended inside
            ' the loop do not change which nodes match.
            For Each row As System.Xml.XmlElement In oTypeDef.SelectNodes("d[@rn='" + CStr(iRow) + "']" + "/rf" & "[@v1='" & resVStr & "']")
                resVStr &= ESConst.cstMESepa & row.GetAttribute("b1")
            Next
        End If
    End Sub

End Class
End Namespace
