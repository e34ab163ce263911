' Applies a queue of query rules to the workbook's tables and writes the results into the sheet.
' Rule_Apply pops rules from m_oRuleAgent one at a time and checks each rule's condition. It runs
' the rule's query page by page and hands each result to Rule_doAfterQry_, which clears, deletes
' or fills cells. The last two steps fill either by matching (Rule_FillMatch_) or by appending
' (Rule_fillNoMatch_). Field triggers seen while filling build up table maps, which later drive
' auto-id and barcode creation through CreAutoIdByBindChg. Option Compare Text makes the plain
' string comparisons below (=, <>) case-insensitive.
Option Compare Text

Imports System.Collections.Specialized
Imports ESBasic
Imports ESBasic.Constants
Imports ESBasic.Helper
Imports ESBasic.ObjectManagement
Imports ESCOMDAO
Imports ESCOMDAO.Helper

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "字段"

#End Region


    ''' <summary>
    ''' Rewrites flds in place. The input is entries separated by "&amp;", each being a table name,
    ''' a Tab, and field names separated by Chr(8). Each field found gets Chr(11), its end row,
    ''' Chr(12) and its end column appended. Tables or fields that are not found are dropped.
    ''' </summary>
    Private Sub GetFldSize(ByRef flds As String)
        Dim vParts() As String
        Dim vPart() As String
        Dim sParts() As String
        Dim iR2 As Integer, iC2 As Integer
        Dim sFlds As String, sFld As String, iV As Integer, iW As Integer
        Dim oFld As XlField
        Dim oTab As XlTable
        Dim ctFlds As Integer

        vParts = Split(flds, Chr(38), , vbTextCompare)
        ' The outer For bound is fixed when the loop starts, so reusing ctFlds for the inner count
        ' below does not cut the outer loop short.
        ctFlds = UBound(vParts)
        ' Default Dictionary comparer: keys are case-sensitive, and a table named twice in the
        ' input makes h.Add throw.
        Dim h As New Dictionary(Of String, String)
        For iV = 0 To ctFlds
            vPart = Split(vParts(iV), Chr(9), , vbTextCompare)
            sFlds = vPart(1)
            oTab = m_oXlTabs.Item(vPart(0))
            If Not oTab Is Nothing Then
                sParts = Split(sFlds, Chr(8), , vbTextCompare)
                ctFlds = UBound(sParts)
                sFlds = ""
                For iW = 0 To ctFlds
                    oFld = oTab.Item(sParts(iW))
                    If Not oFld Is Nothing Then
                        ' iR2 and iC2 receive the end row and end column of the cell at the
                        ' field's top-left corner.
                        Call m_oOperator.GetRngInfo(oFld.sheetId, oFld.Rng.r1, oFld.Rng.c1, iR2, iC2)
                        If oFld.is2dBarcode Then
                            ' For barcode types 1 and 3, the size is squared to the smaller side,
                            ' e.g. iR2=5, iC2=3 gives 3 and 3.
                            If oFld.fld2dBarcodeType = 1 Or oFld.fld2dBarcodeType = 3 Then
                                If iR2 > iC2 Then
                                    iR2 = iC2
                                Else
                                    iC2 = iR2
                                End If
                            End If
                        End If
                        ' E.g. field "A" with size 3x3 becomes "A" Chr(11) "3" Chr(12) "3".
                        sFld = sParts(iW) & Chr(11) & iR2 & Chr(12) & iC2
                        Call AppItemToList(sFld, sFlds, Chr(8), False)
                    End If
                Next
                Call h.Add(vPart(0), sFlds)
            End If
        Next

        If h.Count > 0 Then
            ' Rebuilds the string with the same "&" and Tab separators used to split it. When no
            ' table matched, the result is an empty string.
            flds = JoinHash(h, Chr(38), Chr(9), True)
        Else
            flds = ""
        End If
    End Sub

    ''' <summary>
    ''' Saves workbook data to the local DB and then asks g_oEMnew to create auto ids for flds. Any
    ''' failure is raised as an error, which the caller's handler reports.
    ''' </summary>
    Private Sub CreAutoIdByBindChg( _
                                ByVal flds As String, _
                                ByVal tabs As String, _
                                Optional ByVal manualFill As Boolean = False, _
                                Optional ByRef manualFillRng As XlRng = Nothing _
                                )
        Dim i As Integer, iC As Integer
        Dim vDb As String
        Dim oTmpTab As XlTable
        Dim bIfManualRng As Boolean

        iC = m_oXlTabs.Count
        For i = 1 To iC
            oTmpTab = m_oXlTabs.Item(i)
            ' Simple-style tables are always saved. Other tables are saved only when their
            ' LocalName is listed in tabs.
            If oTmpTab.Style = CESEnum_TabStyle.simple Then
                Call Xl_2_localDb_1(oTmpTab, "", False)
            Else
                If ItemExists(oTmpTab.LocalName, tabs) Then
                    bIfManualRng = False
                    ' The manual fill range is passed on only when it lies inside this table.
                    If manualFill Then bIfManualRng = Rule_rngInDestTab_(manualFillRng, oTmpTab)
                    If Not Xl_2_localDb_nx(oTmpTab, "", bIfManualRng, manualFillRng, False, False) Then
                        Call Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                    End If
                End If
            End If
        Next i

        vDb = ""
        ' vDb starts empty and, once the call succeeds, is shown on the fields without clearing
        ' others.
        If Not g_oEMnew.CreAutoIdBeforeSave(m_sKk, m_sRtId, m_oFillProp.tId, m_sRcId, m_sWiId, vDb, flds, 0) Then
            Call Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        Else
            Call ShowDataOnFlds(vDb, False, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every queued rule ran without error. It returns False, with nothing
    ''' changed, when there are no rules. When hTabs or hBarcodeTabs is supplied, the trigger maps
    ''' are handed back through them instead of creating auto ids or barcodes here. Any error is
    ''' shown to the user, and cleanup still runs.
    ''' </summary>
    Friend Function Rule_Apply( _
                    Optional ByVal sRules As String = "", _
                    Optional ByVal para1IsName As Boolean = False, _
                    Optional ByVal manualApply As Boolean = False, _
                    Optional ByVal manualFill As Boolean = False, _
                    Optional ByVal manualFillRng As XlRng = Nothing, _
                    Optional ByRef hTabs As Dictionary(Of String, String) = Nothing, _
                    Optional ByRef tabs As String = "", _
                    Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing,
                                                    Optional ByRef barcodeTabs As String = "") As Boolean
        On Error GoTo L2
        Dim sErr As String
        Dim errNum As Integer, errDesc As String
        Dim rule As cRuleQry
        Dim oTab As XlTable
        Dim hFldCleared As Dictionary(Of String, Integer)
        Dim needFill As Boolean, hasMatchRng As Boolean, lastRuleHasMatchRng As Boolean
        Dim fillNotMatched As Boolean
        Dim iRecNum As Integer, s As String
        Dim bIfEnableEvent As Boolean
        Dim curTabName As String
        Dim fromRow As Integer
        Dim insBatch As String
        Dim rngStr As String
        Dim reOrder As String
        Dim bIfEnableRefresh As Boolean, bIfProtect As Boolean
        Dim bIfEnableRefresh2 As Boolean, sInput As String
        Dim newTabs As String, newMapTabs As String
        Dim tabName As String
        Dim bHashDicProvidedForBind As Boolean
        Dim hBarcodeTabsProvidedForBind As Boolean
        Dim hNewMapTabs As Dictionary(Of String, String)
        Dim hBarcodeTabs2 As Dictionary(Of String, String)

        If sRules <> "" Then
            Call m_oRuleAgent.AppendRules(sRules, para1IsName, False, m_iWftId)
        End If
        ' This exit comes before the message, event and protection changes, so there is nothing to
        ' restore.
        If m_oRuleAgent.IsEmpty Then
            Exit Function
        End If

        Call CMControl.BeginShowMsg(ResourceControl.LoadResString(Pub.CLI00564, Pub.CLI00565))

        ' A caller-supplied map is filled in place. The flag makes the end of the function hand
        ' the map back rather than create ids itself.
        If hTabs Is Nothing Then
            hNewMapTabs = New Dictionary(Of String, String)
        Else
            hNewMapTabs = hTabs
            bHashDicProvidedForBind = True
        End If

        If hBarcodeTabs Is Nothing Then
            hBarcodeTabs2 = New Dictionary(Of String, String)
        Else
            hBarcodeTabs2 = hBarcodeTabs
            hBarcodeTabsProvidedForBind = True
        End If

        ' Each call returns whether the state was on before, so L1 restores only what was actually
        ' changed.
        bIfEnableEvent = DisableEvent()
        bIfEnableRefresh = DisableRefresh()
        bIfProtect = UnProtectBook(False)

        insBatch = ""
        hFldCleared = New Dictionary(Of String, Integer)
        ' m_hOrder is rebuilt for each call. It collects one reorder spec per table, and all of
        ' them are applied after every rule has run.
        m_hOrder = New OrderedDictionary()

        rule = Nothing
        Call m_oRuleAgent.Pop(rule)
        oTab = m_oXlTabs.Item(rule.DestTabLocalName)

        ' fromRow is 1-based within the table and is passed by reference down to the fill
        ' routines. A following rule on the same table can therefore continue from where the
        ' previous one stopped.
        fromRow = 1 '当前表从哪一行开始显示数据
        lastRuleHasMatchRng = False
        If manualFill Then
            If oTab.Style <> CESEnum_TabStyle.simple And rule.FillManner.HasMatchOp Then
                lastRuleHasMatchRng = Rule_rngInDestTab_(manualFillRng, oTab)
            End If
        ElseIf manualApply And oTab.Style <> CESEnum_TabStyle.simple And Not rule.FillManner.HasMatchOp And Not rule.FillManner.FillAtTop Then
            ' When rules are applied by hand, appending starts at the active cell. E.g. a byRow
            ' table starting at row 5 with the active cell on row 8 gives fromRow = 8 - 5 + 1 = 4.
            If Rule_rngInDestTab_(Me.ActiveRng, oTab) Then
                fromRow = IIf(oTab.Style = CESEnum_TabStyle.byRow, _
                                    Me.ActiveRng.r1 - oTab.Rng.r1 + 1, _
                                    Me.ActiveRng.c1 - oTab.Rng.c1 + 1)
            End If
        End If

        Do
            If Len(rule.ExecConSpec) > 0 Then
                s = m_oRuleAgent.getRepVar(rule.ExecConSpec)
                Call Rule_GetRepVar(s, oTab.TabId, lastRuleHasMatchRng, manualFillRng, True)
                ' A false condition skips this rule by jumping to errH1, where the next rule is
                ' popped. A false answer that also carries an error number is raised instead.
                If Not m_oRuleAgent.AnswerIsTrue(rule.ExecConSpec, m_sRtId, m_sRcId, m_sKk, m_sWftName) Then
                    If m_oRuleAgent.ErrNumber <> 0 Then
                        Call Err.Raise(m_oRuleAgent.ErrNumber, , m_oRuleAgent.ErrDescription)
                    End If
                    GoTo errH1
                End If
            End If

            '检查是否有必要提示用户输入相关参照变量
            rngStr = m_oRuleAgent.getInputVar(rule.RuleSpec)
            If Len(rngStr) > 0 Then
                ' Refresh is turned on while the input form is shown and turned off again
                ' afterwards, only if this call had turned it on.
                bIfEnableRefresh2 = EnableRefresh()
                sInput = ""
                If CMControl.ShowForm_RuleInput(rngStr, sInput) Then
                    m_oRuleAgent.InputVar = sInput
                End If
                If bIfEnableRefresh2 Then
                    Call DisableRefresh()
                End If
            Else
                m_oRuleAgent.InputVar = ""
            End If
            s = m_oRuleAgent.getRepVar(rule.RuleSpec)
            Call Rule_GetRepVar(s, oTab.TabId, lastRuleHasMatchRng, manualFillRng, False)

            hasMatchRng = False
            Dim dbNum As Integer
            dbNum = rule.PageSize
            ' Delete and no-change rules are not paged. dbNum = 0 makes the inner loop run exactly
            ' once.
            If rule.FillOp = Enum_RuleFillOp.DeleteX OrElse rule.FillOp = Enum_RuleFillOp.NoChg Then
                dbNum = 0
            End If
            Dim pageNo As Integer = 1
            Dim pageExecuted As Boolean
            Do
                If Not m_oRuleAgent.ApplyQry(lastRuleHasMatchRng, _
                  needFill, fillNotMatched, insBatch, hasMatchRng, iRecNum, False, 0, "", Nothing, dbNum, pageNo) Then
                    Call Err.Raise(m_oRuleAgent.ErrNumber, , m_oRuleAgent.ErrDescription)
                End If

                Call Rule_doAfterQry_(rule, needFill, fillNotMatched, insBatch, hFldCleared, hasMatchRng, manualFillRng, fromRow, hNewMapTabs, tabs, hBarcodeTabs2, barcodeTabs)

                ' E.g. dbNum=100 and iRecNum=250: pages 1 and 2 give 100 and 200 < 250, and page 3
                ' gives 300 >= 250, so the loop stops after three pages.
                pageExecuted = pageNo * dbNum >= iRecNum
                pageNo = pageNo + 1
            Loop Until Not (needFill AndAlso dbNum <> 0 AndAlso iRecNum > dbNum AndAlso m_oRuleAgent.ErrNumber = 0) Or pageExecuted

            If needFill And rule.FillManner.IfReOrder And _
                (oTab.Style = CESEnum_TabStyle.byRow Or oTab.Style = CESEnum_TabStyle.byCol) Then
                reOrder = rule.GetReOrder()
                If Len(reOrder) > 0 Then
                    ' A later rule on the same table replaces the earlier reorder spec.
                    If m_hOrder.Contains(oTab.LocalName) Then
                        m_hOrder.Item(oTab.LocalName) = reOrder
                    Else
                        m_hOrder.Add(oTab.LocalName, reOrder)
                    End If
                End If
            End If
' Reached both normally and from a skipped rule. curTabName keeps the current table so the next
' rule can tell whether it changed table.
errH1:
            curTabName = oTab.LocalName

            If Not m_oRuleAgent.IsEmpty Then
                Call m_oRuleAgent.Pop(rule)
                oTab = m_oXlTabs.Item(rule.DestTabLocalName)

                ' The manual range is carried to the next rule only when the last rule actually
                ' matched inside it.
                If Not lastRuleHasMatchRng Then manualFillRng = Nothing

                lastRuleHasMatchRng = False
                If manualFill Then
                    If oTab.Style <> CESEnum_TabStyle.simple And rule.FillManner.HasMatchOp Then
                        lastRuleHasMatchRng = Rule_rngInDestTab_(manualFillRng, oTab)
                    End If
                End If
                ' Appending goes back to the first row when the table changes, when the table is
                ' simple, or when the rule matches or fills at the top. Otherwise it continues
                ' from where the previous rule left fromRow.
                If oTab.Style = CESEnum_TabStyle.simple Or _
                    rule.FillManner.HasMatchOp Or _
                    rule.FillManner.FillAtTop Or _
                    oTab.LocalName <> curTabName Then
                    fromRow = 1
                End If
            Else
                Exit Do
            End If
        Loop Until m_oRuleAgent.ErrNumber <> 0

        If m_oRuleAgent.ErrNumber <> 0 Then
            Call Err.Raise(m_oRuleAgent.ErrNumber, , m_oRuleAgent.ErrDescription)
        Else

            If m_hOrder.Count > 0 Then
                For Each tabName In m_hOrder.Keys
                    Call ShowData_Reorder(tabName, m_hOrder.Item(tabName))
                Next
            End If
            Call RuleInsDetail_Apply()

            ' Without caller maps, the bound fields collected from triggers are joined with Chr(8)
            ' and Tab separators and used at once to create auto ids.
            If Not bHashDicProvidedForBind Then
                If hNewMapTabs.Count > 0 Then

                    newTabs = JoinHash(hNewMapTabs, Chr(8), Chr(9), True)
                    If newTabs <> "" Then
                        Call CreAutoIdByBindChg(newTabs, tabs, manualFill, manualFillRng)
                    End If
                End If
            Else
                hTabs = hNewMapTabs
            End If
            If Not hBarcodeTabsProvidedForBind Then
                If hBarcodeTabs2.Count > 0 Then
                    newMapTabs = JoinHash(hBarcodeTabs2, Chr(8), Chr(9), True)
                    If Not String.IsNullOrEmpty(newMapTabs) Then
                        Call CreBarcodeByBindChg(newMapTabs, barcodeTabs, manualFill, manualFillRng)
                    End If
                End If
            Else
                hBarcodeTabs = hBarcodeTabs2
            End If

            Rule_Apply = True
        End If
L1:
        ' Each cleanup step is attempted even if an earlier one fails, and the rule queue is
        ' always reset.
        On Error Resume Next
        Call m_oRuleAgent.Reset()
        If bIfEnableEvent Then Call EnableEvent()
        If bIfProtect Then Call ProtectBook(0)
        If bIfEnableRefresh Then Call EnableRefresh()
        Call CMControl.EndShowMsg()

        Exit Function
L2:
        ' rule is Nothing only if the failure came before the first Pop. Otherwise the message
        ' names the failing rule.
        If rule Is Nothing Then
            sErr = ResourceControl.LoadResString(Pub.CLI00566)
        Else
            sErr = ErrorControl.GetErrMsg(ResourceControl.LoadResString(Pub.CLI00570), rule.RuleName)
        End If
        errNum = Err.Number
        errDesc = Err.Description
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, errNum, errDesc, sErr, True)
        ' Resuming at L1 runs the cleanup, and the function result stays False.
        Resume L1
    End Function

    ''' <summary>
    ''' 每应用一规则后的显示 数据
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Rule_doAfterQry_( _
            ByRef rule As cRuleQry, _
            ByVal needFill As Boolean, _
            ByVal fillNotMatched As Boolean, _
            ByVal insBatch As String, _
            ByRef hFldCleared As Dictionary(Of String, Integer), _
            ByVal hasMatchRng As Boolean, ByRef matchRng As XlRng, _
            ByRef startR As Integer, _
            Optional ByRef hTabs As Dictionary(Of String, String) = Nothing, _
            Optional ByRef tabs As String = "", _
            Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing, _
                                         Optional ByRef barcodeTabs As String = "")
        ' The rule's GetInfo returns the applied fields and the query fields. The query fields are
        ' removed from the applied list before cells are touched.
        Dim s As String
        Dim fldApplied As String
        Dim vFld() As String
        Dim lastRuleIsSameTab As Boolean
        Dim fillOp As Enum_RuleFillOp
        Dim needShowPic As Boolean, keepRngAtMasterUpd As Boolean
        Dim destTab As XlTable
        Dim j As Integer, iMaxRn As Integer
        Dim tabName As String
        Dim codedCtrlFld As String
        Dim bindBarcodeCtrlFld As String

        fldApplied = ""
        s = ""
        tabName = ""
        codedCtrlFld = ""
        bindBarcodeCtrlFld = ""

        Call rule.GetInfo(fldApplied, fillOp, s, tabName, needShowPic, keepRngAtMasterUpd, codedCtrlFld, bindBarcodeCtrlFld)

        '1) 下一规则与当前规则是否在同一表中
        lastRuleIsSameTab = fldApplied = s
        '2)下面的赋值一定要放在 lastRuleIsSameTab 后面
        If Len(s) > 0 Then
            ' This must follow the comparison above, which needs the unmodified field list.
            fldApplied = SetMinus(fldApplied, s, Chr(8))
        End If

        destTab = m_oXlTabs.Item(rule.DestTabLocalName)
        If Not needFill Then
            If fillOp = Enum_RuleFillOp.DeleteX Or _
                fillOp = Enum_RuleFillOp.NoChg Then
                ' hFldCleared is keyed by the whole field string here, so the same field set is
                ' cleared only once per Rule_Apply call.
                If Not hFldCleared.ContainsKey(fldApplied) AndAlso rule.FillManner.IfClearDataFld Then
                    Call Rule_clearFlds(hFldCleared, destTab, fldApplied, fillOp, hasMatchRng, matchRng, 1, CESEnum_TabStyle.byRow, True, tabName)
                    Call Rule_clearDD(destTab, fldApplied, hasMatchRng, matchRng)
                End If
            ElseIf (destTab.Style = CESEnum_TabStyle.byRow Or destTab.Style = CESEnum_TabStyle.byCol) And Not rule.FillManner.HasMatchOp And rule.FillManner.IfDelRow Then
                '删除行
                iMaxRn = destTab.RecNum
                If startR <= iMaxRn Then
                    ' Converts the 1-based record position to a sheet row or column. E.g. startR=3
                    ' with the first field starting at row 5 gives j=7; with RecNum 10, 8 rows are
                    ' deleted.
                    j = startR + IIf(destTab.Style = CESEnum_TabStyle.byRow, destTab(1).Rng.r1, destTab(1).Rng.c1) - 1
                    If Not DeleteRC(destTab.Style, j, iMaxRn - startR + 1, destTab, 0, False) Then
                        Call Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                    End If
                End If
            Else
                If rule.FillManner.IfClearDataFld Then
                    Call Rule_clearFlds(hFldCleared, destTab, SetMinus(fldApplied, s, Chr(8)), fillOp, hasMatchRng, matchRng, startR, CESEnum_TabStyle.byRow, False, tabName)
                End If
            End If
        Else
            If fillOp = Enum_RuleFillOp.DeleteX Or _
                fillOp = Enum_RuleFillOp.NoChg Then
                If Not hFldCleared.ContainsKey(fldApplied) AndAlso rule.FillManner.IfClearDataFld Then
                    Call Rule_clearFlds(hFldCleared, destTab, SetMinus(fldApplied, s, Chr(8)), fillOp, hasMatchRng, matchRng, 1, CESEnum_TabStyle.byRow, False, tabName)
                End If
                Call ShowData_dd_(False)
            Else
                ' Triggers run before filling, adding the tables and barcode tables bound to these
                ' fields to the maps that Rule_Apply uses at the end.
                Call Rule_TriggerRule(SetMinus(fldApplied, s, Chr(8)), _
                                      destTab, _
                                      hTabs, _
                                      tabs, hBarcodeTabs, barcodeTabs)

                If destTab.Style = CESEnum_TabStyle.simple Then
                    Call ShowData_1_(destTab, False, fldApplied, s, tabName, lastRuleIsSameTab, rule.IsNullLock, rule.IsUnLock)
                Else
                    If rule.FillManner.HasMatchOp Then
                        Call Rule_FillMatch_(rule, hFldCleared, hasMatchRng, matchRng, startR, insBatch, fillNotMatched)
                    Else
                        Call Rule_fillNoMatch_(rule, hFldCleared, startR)
                    End If
                End If
                If needShowPic Then Call Show_Pic_(False, False, False)
                Call Show_Link_(False, False)
                Call SetLinkTo_()
            End If

            ' The prompt style is skipped in query-only mode. The column name falls back to the
            ' field list when the rule has no table name.
            If Not m_bQryOnly Then
                Dim promptColName As String = tabName
                If String.IsNullOrEmpty(tabName) Then
                    promptColName = fldApplied
                End If
                Call SetWorkSectionPromptStyle_(tabName.Replace(Pub.CLI00572, ""), g_oHome.WorkSectionPromptStyle, promptColName.Replace(Pub.CLI00573, ""))
            End If
        End If

        ' Each applied field is recorded individually, so later clear checks see it as already
        ' handled.
        If Len(fldApplied) > 0 Then
            vFld = Split(fldApplied, Chr(8), , vbTextCompare)
            For j = 0 To UBound(vFld)
                If Not hFldCleared.ContainsKey(vFld(j)) Then
                    Call hFldCleared.Add(vFld(j), 0)
                End If
            Next j
        End If
    End Sub

    ''' <summary>
    ''' For each Chr(8)-separated field name, collects the objects triggered by that field of table
    ''' t into the supplied maps. An empty list does nothing.
    ''' </summary>
    Private Sub Rule_TriggerRule(ByVal sFlds As String, _
                                 ByRef t As XlTable, _
                                Optional ByRef hTabs As Dictionary(Of String, String) = Nothing, _
                                Optional ByRef tabs As String = "", _
                                Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing, _
                                Optional ByRef barcodeTabs As String = "")

        If Len(sFlds) = 0 Then Exit Sub

        Dim vFld() As String, k As Integer

        vFld = Split(sFlds, Chr(8), , vbTextCompare)
        For k = 0 To UBound(vFld)
            Call GetTriggerObjs(t.LocalName, t(vFld(k)), hTabs, tabs, hBarcodeTabs, barcodeTabs, "")
        Next k
    End Sub

    Private Sub Rule_FillMatch_( _
        ByRef oRule As cRuleQry, _
        ByRef hFldCleared As Dictionary(Of String, Integer), _
        ByVal bHasMatchRng As Boolean, _
        ByRef manualFillRng As XlRng, _
        ByRef lStartR As Integer, _
        ByVal sInsBatch As String, _
        ByVal bFillNotMatched As Boolean)
        Dim bKeepRngAtDetailInsert As Boolean, bKeepRngAtMasterUPd As Boolean
        Dim opDetail As Enum_RuleFillOp
        Dim iIns As Integer
        Dim oDestTab As XlTable = m_oXlTabs.Item(oRule.DestTabLocalName)
        Dim sFlds As String = ""
        Dim sFldTypes As String, sCodedCtrlFld As String, sBindBarcodeCtrlFld As String
        Dim sQryFlds As String = ""

        sCodedCtrlFld = ""
        sFldTypes = ""
        sBindBarcodeCtrlFld = ""
        bKeepRngAtDetailInsert = False
        bKeepRngAtMasterUPd = False

        ' The same GetInfo slots as in Rule_doAfterQry_ are read here under different names: the
        ' fourth one is used as field types.
        Call oRule.GetInfo(sFlds, opDetail, sQryFlds, sFldTypes, bKeepRngAtDetailInsert, bKeepRngAtMasterUPd, sCodedCtrlFld, sBindBarcodeCtrlFld)

        If oRule.FillManner.IfClearDataFld Then
            Rule_clearFlds(hFldCleared, oDestTab, SetMinus(sFlds, sQryFlds, Chr(8)), opDetail, bHasMatchRng, manualFillRng, 1, CESEnum_TabStyle.byRow, False, sFldTypes)
        End If

        If Len(sInsBatch) > 0 Then
            iIns = 0
            Call Rule_insBatch(oDestTab, sInsBatch, iIns)
            ' Rows inserted by the batch push the end of the manual match range outward by the
            ' inserted count.
            If bHasMatchRng And iIns > 0 Then Call ExpandRng(manualFillRng, oDestTab.Style, iIns)
        End If

        Call ShowData_match(oDestTab, False, sFlds, True, sQryFlds, sFldTypes, oRule.FillManner.IfClearDataFld, oRule.IsNullLock, oRule.IsUnLock)

        ' When there is no match range and unmatched records must be filled, marked rows are first
        ' removed from the local DB. Unmatched records are then appended after the last row.
        ' lStartR is updated for the caller and for later rules on this table.
        If Not bHasMatchRng And bFillNotMatched Then
            Call Rule_delMarkedInLocalDB(oDestTab)
            lStartR = oDestTab.MaxRn + 1
            Call ShowData_n_(oDestTab, _
                            False, _
                            sFlds & Chr(9) & sBindBarcodeCtrlFld, _
                            sQryFlds, _
                            lStartR, sFldTypes, 0, "", False, False, oRule.IsNullLock, oRule.IsUnLock)
        End If
    End Sub

    ''' <summary>
    ''' Extends the end row for byRow tables or the end column for byCol tables by recordNum, e.g.
    ''' r2=10 and recordNum=3 gives 13. Other styles are left unchanged.
    ''' </summary>
    Private Sub ExpandRng(ByRef rng As XlRng, ByVal style As CESEnum_TabStyle, ByVal recordNum As Integer)
        Dim oRng As XlRng
        oRng = rng
        If style = CESEnum_TabStyle.byRow Then
            oRng.r2 = oRng.r2 + recordNum
        ElseIf style = CESEnum_TabStyle.byCol Then
            oRng.c2 = oRng.c2 + recordNum
        End If
        oRng = Nothing
    End Sub


End Class
