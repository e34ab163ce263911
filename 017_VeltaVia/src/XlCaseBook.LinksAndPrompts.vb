' Keeps a case workbook's fields, links, fill prompts and rule conditions in line with what the
' sheets hold, and Option Compare Text makes string comparisons in this file case-insensitive.
' Show is the main entry point: it can re-read field ranges through RefreshFieldWithFile, picks
' query rules by new, read-only or modify state, and applies locks, hidden fields, data, pictures,
' links and formats. It then builds trigger objects from the before/after dictionaries it filled
' along the way. The link and fill-prompt helpers each come as two overloads: the first narrows an
' inserted band or a table style to a cell range, and the second treats zero coordinates as the
' field's own bounds.
Option Compare Text

Imports ESBASE.Const.ConstPublish
Imports ESBASE.Const.ConstValue
Imports ESSP.Const
Imports ESMBAPP.Const
Imports ESMBAPP.PubFunc
Imports ESMBAPP.Const.ConstValue

Partial Friend Class XlCaseBook
    Inherits XlBook

    '是否只读，主要用于，案件处理完毕，提交以后，将不能再修改这个页面，
    '只能查看，所以这个属性赋值后，原则上不再改变
    '通过规则运算（时间规则），手动设置运算时间的
    'k:sheetName  v:id,id...
    '条码处理相关字段不能锁定和隐藏
    '条码处理相关的sheet不能锁定

#Region "合并"
    ''' <summary>
    ''' 合并对应的数据依赖字段公式字段
    ''' </summary>
    Private Function MergeDependHasFormula(ByVal t As XlTable) As Boolean
        ' Any exception, including the one from a null table, falls through the Catch and leaves
        ' the default result False.
        Try
            Dim oFld As XlField = Nothing
            Dim f As XlField = Nothing
            ' IIf evaluates both branches, so t.FieldNum is read even when t is Nothing.
            Dim fldNum As Integer = IIf(t IsNot Nothing, t.FieldNum, 0)
            Dim isexit As Boolean = False
            Dim i As Integer
            Dim j As Integer
            For i = 1 To fldNum
                oFld = t.Item(i)
                With oFld
                    ' Only active merged fields that name a dependency field id (greater than
                    ' zero) are checked.
                    If Not .Status Then Continue For
                    If Not .isMerge Then Continue For
                    If .MergeDependFld <= 0 Then Continue For
                    ' The dependency is searched for within the same table only, and only its
                    ' top-left cell is tested for a formula.
                    For j = 1 To fldNum
                        f = t.Item(j)
                        If f.fldId = .MergeDependFld Then
                            isexit = m_oOperator.MergeDependHasFormula_(f.sheetId, f.Rng.r1, f.Rng.c1)
                            ' A dependency without a formula stops the inner search, and the outer
                            ' loop moves on to the next merged field; the first dependency with a
                            ' formula returns True at once.
                            If Not isexit Then Exit For
                            Return True
                        End If
                    Next
                End With
            Next
            Return False
        Catch ex As Exception : End Try
    End Function

#End Region

#Region "插入行处理相关的链接设置"
    ''' <summary>
    ''' Resets links for every active, link-typed field of each active non-simple table on the given
    ''' sheet after rows or columns base..base+num-1 were inserted.
    ''' </summary>
    Private Sub AddLink_InsertRow(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)
        Dim i As Integer, j As Integer
        Dim t As XlTable, f As XlField
        For Each t In m_oXlTabs
            With t
                If .Status Then
                    If .Style <> CESEnum_TabStyle.simple Then
                        If .SheetId = sheetId Then
                            j = .FieldNum
                            For i = 1 To j
                                f = .Item(i)
                                If f.Status Then
                                    If f.LinkType Then
                                        AddLink_byFld(f, rcFlag, base, num)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    Private Sub AddLink_byFld(ByVal f As XlField, ByVal rcFlag As CESEnum_TabStyle, _
                                   ByVal base As Integer, ByVal num As Integer)
        Dim r1 As Integer, r2 As Integer, c1 As Integer, c2 As Integer
        Dim isexit As Boolean = False
        ' The inserted band must lie wholly inside the field's span. For example, with field rows
        ' 5-10, base 7 and num 3 give rows 7-9, which are inside, so links are rebuilt over rows
        ' 7-9 across the field's columns; base 9 and num 3 reach row 11, so nothing happens.
        If rcFlag = CESEnum_TabStyle.byRow Then
            r1 = base : r2 = base + num - 1
            isexit = (f.Rng.r1 <= r1 And f.Rng.r2 >= r1) And (f.Rng.r1 <= r2 And f.Rng.r2 >= r2)
            If Not isexit Then Exit Sub
            c1 = f.Rng.c1 : c2 = f.Rng.c2
        ElseIf rcFlag = CESEnum_TabStyle.byCol Then
            c1 = base : c2 = base + num - 1
            isexit = (f.Rng.c1 <= c1 And f.Rng.c2 >= c1) And (f.Rng.c1 <= c2 And f.Rng.c2 >= c2)
            If Not isexit Then Exit Sub
            r1 = f.Rng.r1 : r2 = f.Rng.r2
        ElseIf rcFlag = CESEnum_TabStyle.simple Then
            r1 = f.Rng.r1 : r2 = f.Rng.r2
            c1 = f.Rng.c1 : c2 = f.Rng.c2
        End If
        AddLink_byFld(f, r1, c1, r2, c2)
    End Sub

    ''' <summary>
    ''' A zero coordinate means "use the field's own bound", so row or column 0 can never be
    ''' targeted explicitly.
    ''' </summary>
    Private Sub AddLink_byFld(ByVal f As XlField, Optional ByVal r1 As Integer = 0, _
                               Optional ByVal c1 As Integer = 0, Optional ByVal r2 As Integer = 0, _
                                Optional ByVal c2 As Integer = 0)
        Dim i As Integer, j As Integer
        If r1 = 0 Then r1 = f.Rng.r1
        If r2 = 0 Then r2 = f.Rng.r2
        If c1 = 0 Then c1 = f.Rng.c1
        If c2 = 0 Then c2 = f.Rng.c2
        '删掉相应的link，按照给定的区域
        m_oOperator.SetLinkDeleting_(f.sheetId, r1, c1)

        '为了方便遍历。。。
        If AppInstance.Host <> Enum_product.esCapture Then
            '删掉先前记下的link, 找到包含的link，不删掉，更新一下link的信息
            m_oOperator.SetLinkToRng_(f.sheetId, r1, c1, "", "", False, True, r2, c2)
        Else
            ' Under the capture host, the link info is cleared cell by cell instead of with one
            ' range call.
            For i = r1 To r2
                For j = c1 To c2
                    m_oOperator.SetLinkToRng_(f.sheetId, i, j, "", "", False, True)
                Next
            Next
        End If

        m_oOperator.SetLink_(f.sheetId, r1, c1, r2, c2)
    End Sub
#End Region

#Region "刷新flds , with... "
    ''' <summary>
    ''' 刷新字段在file如果file变化的话
    ''' </summary>
    Friend Sub RefreshFieldWithFile(Optional ByVal changedStatus As Boolean = True, Optional ByVal extRows As Boolean = True)
        ' Recomputes each table's field ranges and bounding box from the sheet. With
        ' changedStatus, it also updates field and table status, field count, field list and
        ' links; without it, it only widens ranges when every field is still found.
        Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        Dim isExit As Boolean = False
        Dim i As Integer, j As Integer, k As Integer
        Dim m As Integer, minR1 As Integer, minC1 As Integer, maxR2 As Integer
        Dim maxC2 As Integer
        Dim f As XlField
        Dim t As XlTable
        Dim lists As String
        j = m_oXlTabs.Count()
        For i = 1 To j
            t = m_oXlTabs.Item(i)
            m = 0 : lists = ""
            ' A zero minimum means "not set yet", so the first found field always sets minR1 and
            ' minC1.
            minR1 = 0 : minC1 = 0
            maxR2 = 0 : maxC2 = 0
            For k = 1 To t.FieldNum
                f = t.Item(k)
                r1 = f.Rng.r1 : c1 = f.Rng.c1
                r2 = f.Rng.r2 : c2 = f.Rng.c2
                ' The field range is re-initialised from r1..c2 after this check, and only fields
                ' the check reports as present count toward m and the bounding box.
                isExit = m_oOperator.IsRngHasField_(t.SheetId, f.fldId, r1, c1, r2, c2, t.Style, extRows)
                If changedStatus Then f.Status = isExit
                If Not isExit Then Continue For '不存在就先不弄了
                m = m + 1
                With f
                    .InitRng(r1, c1, r2, c2)
                    If minR1 = 0 Or .Rng.r1 < minR1 Then minR1 = .Rng.r1
                    If minC1 = 0 Or .Rng.c1 < minC1 Then minC1 = .Rng.c1
                    If .Rng.r2 > maxR2 Then maxR2 = .Rng.r2
                    If .Rng.c2 > maxC2 Then maxC2 = .Rng.c2
                    AppItemToList(.LocalName, lists)
                    If changedStatus Then
                        ' The last argument tells the operator whether the table is simple.
                        m_oOperator.SetLink_(.sheetId, .Rng.r1, .Rng.c1, .Rng.r2, .Rng.c2, True, t.Style = CESEnum_TabStyle.simple)
                    End If
                End With
            Next
            If changedStatus Then
                ' In row tables, every active field is stretched to the table's common row span.
                ' For example, field A rows 3-7 and field B rows 3-9 give minR1 3 and maxR2 9, so
                ' both become rows 3-9.
                If t.Style = CESEnum_TabStyle.byRow Then
                    For k = 1 To t.FieldNum
                        f = t.Item(k)
                        If f.Status Then f.InitRng(minR1, f.Rng.c1, maxR2, f.Rng.c2)
                    Next
                End If
                t.FieldCount = m
                t.FldsList = lists
                ' A table with no field found on the sheet is deactivated, and its range is left
                ' unchanged.
                If m = 0 Then
                    t.Status = False
                Else
                    t.InitRng(minR1, minC1, maxR2, maxC2)
                End If
            Else
                ' Without status changes, the ranges are only adjusted when all fields were found,
                ' so a partly missing table keeps its old geometry.
                If m = t.FieldNum Then '为什么如此
                    t.InitRng(minR1, minC1, maxR2, maxC2)
                    If t.Style = CESEnum_TabStyle.byRow Then
                        For k = 1 To t.FieldNum
                            f = t.Item(k)
                            With f
                                .InitRng(.Rng.r1, .Rng.c1, t.Rng.r2, .Rng.c2)
                            End With
                        Next
                    ElseIf t.Style = CESEnum_TabStyle.byCol Then
                        For k = 1 To t.FieldNum
                            f = t.Item(k)
                            With f
                                .InitRng(.Rng.r1, .Rng.c1, .Rng.r2, t.Rng.c2)
                            End With
                        Next
                    End If
                End If
            End If
        Next
    End Sub
#End Region

    '''<summary>
    '''展示canvas，显示数据
    '''时需要设置一下
    ''' lockflds:显示，锁定的filds,一定是有值的
    ''' hideflds; changedflds：手动改变了哪些字段。主要是为了计算下拉列表用的
    '''</summary>
    Friend Function Show(ByVal lockFlds As String, ByVal hideFlds As String, ByVal changedFlds As String, _
                     Optional ByRef withFile As Boolean = False, Optional ByVal fromRcId As Boolean = False, _
                Optional ByVal linkFile As Boolean = False, Optional ByVal workSectionPromptStyle As String = "", _
                Optional ByVal removePic As Boolean = False) As Boolean
        ' The before/after dictionaries and strings collect trigger rules for changed fields, and
        ' CreTriggerObjs consumes them near the end of Show.
        Dim oBeforeShowChanged As Dictionary(Of String, String), oAfterShowChanged As Dictionary(Of String, String)
        Dim sBeforeShowChanged As String, sAfterShowChanged As String
        Dim bRefreshDisabled As Boolean = False
        Dim bEventDisabled As Boolean = False
        Try
            oBeforeShowChanged = New Dictionary(Of String, String)
            oAfterShowChanged = New Dictionary(Of String, String)
            sBeforeShowChanged = "" : sAfterShowChanged = ""
            ' Pending barcode tables seed the after-show trigger set, so their triggers are
            ' created along with the changed-field ones.
            If Not String.IsNullOrEmpty(m_sBarcodeTabs) Then
                sAfterShowChanged = m_sBarcodeTabs
                oAfterShowChanged = m_hBarcodeTabs '暂时如此处理，因为canvasChanged对这个liteUp使用的方式是raises。应该不会有问题的
            End If
            ' Refresh and events are re-enabled in Finally only if this call disabled them, so an
            ' outer caller that already disabled them keeps control.
            If Not m_oOperator.CurrentRelateID Then bRefreshDisabled = DisableRefresh()
            bEventDisabled = DisableEvent()     '禁止事件的响应，放在响应结束后再启用
            m_sHiddenFlds = ""
            If withFile Then RefreshFieldWithFile()
            SetValid_()
            ' Interaction.Switch takes the first true condition: a new case uses the on-new rules,
            ' a read-only case the read-only rules, and otherwise the modify rules, with the
            ' Auditing status appended when the work item was temp-saved.
            GetQryRules(Interaction.Switch(m_bIsNew, Enum_esRuleOp.qryOnNew, m_bReadOnly, Enum_esRuleOp.qryOnReadOnly, _
                               True, Enum_esRuleOp.qryOnModify & IIf(m_bWiIsTempSaved, CESEnum_CaseStatus.Auditing, "")))
            If Len(changedFlds) > 0 Then  '表示手动更新过，或者是通过文件更新过数据，都是通过手动
                GetTriggerRulesOnFlds(changedFlds, oBeforeShowChanged, sBeforeShowChanged, oAfterShowChanged, sAfterShowChanged)
                ' For new cases not opened from a record id, the manually changed fields are shown
                ' immediately.
                If m_bIsNew And Not fromRcId Then ShowDataOnFlds(changedFlds, True, False)
            End If
            If Not m_bReadOnly And Not m_bWiIsReadOnly Then
                SetLock_(lockFlds)
                If m_oTmpProp.LockFormula Then
                    If IfNeedProtect() Then LockFormula_()
                End If
                If Not m_bQryOnly Then
                    SetWorkSectionPromptStyle_(lockFlds, workSectionPromptStyle, "")
                End If
            Else
                ' Read-only cases lock nothing field by field; the whole book is marked for
                ' protection only if the template asks for protection on open.
                m_sProtectSheetIds = IIf(m_oTmpProp.ProtectOnOpen, ConstMark.Mark_AllSheetsAreLocked, "")
            End If
            If Len(hideFlds) > 0 Then SetHidden_(hideFlds)
            If Not m_bReadOnly And Not m_bWiIsReadOnly Then ShowData_dd_(True)
            ' Existing cases (or cases opened from a record id) reload stored data. With a file,
            ' only system variables are loaded, because the file already supplied field data.
            If Not m_bIsNew Or fromRcId Then
                If Not withFile Then
                    ' Auto-raised refreshes are suspended while the whole case is written and
                    ' resumed right after.
                    m_oOperator.DisableAutoRaiseRefresh_()
                    ShowDataOnOpenCase_()
                    m_oOperator.EnableAutoRaiseRefresh_()
                Else
                    ShowSysVarDataOnOpenCase_()
                End If
            End If
            SimpleQry.DumpSqlite("Open后show_pic前")
            If m_bHasPicFld Then Show_Pic_(True, removePic, True)
            If removePic Then
                For Each sFileName As String In m_oClearFiles
                    ' A failed delete throws, which skips all remaining display steps and makes
                    ' Show return False.
                    System.IO.File.Delete(sFileName)
                Next
            End If
            Show_Link_(True, linkFile)
            If m_bHasSpecialFld Then Show_Format_(True)
            ' Triggers are created only after data, pictures, links and formats are in place, and
            ' before the book is protected.
            CreTriggerObjs(oBeforeShowChanged, sBeforeShowChanged, oAfterShowChanged, sAfterShowChanged, False, Nothing)
            SetLinkTo_()
            ProtectBook(0)
            InitExecQry()
            InitTimingSave()
            m_oOperator.ClearUnNeedSys_()

            Show = True
        Catch ex As Exception
            ' Any failure is recorded in m_err, and Show keeps its default value False.
            m_err.SetError(ex, -1)
        Finally
            If bRefreshDisabled Then EnableRefresh()
            If bEventDisabled Then EnableEvent()
        End Try
    End Function

    ''' <summary>
    ''' 是否有定时执行的公式存在
    ''' </summary>
    Friend ReadOnly Property HasExecTime() As Boolean
        Get
            ' True as soon as at least one time rule has been collected.
            Return m_oTimeRulesBySort.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' 获取当前确定的运算公式的执行时间,null如果不存在的话
    ''' </summary>
    Friend ReadOnly Property ExecTime() As Date
        Get
            ' With no time rules, this returns the default Date value, since a Date cannot hold
            ' null.
            If m_oTimeRulesBySort.Count = 0 Then Return Nothing
            ' The key at position 0 in the collection's sort order is parsed as the execution
            ' time.
            Dim sVal As Date = CDate(m_oTimeRulesBySort.GetKey(0))
            ExecTime = sVal
        End Get
    End Property

    ''' <summary>
    ''' Evaluates a rule query's stop condition only at the judging point it was set for. It returns
    ''' True only when the condition holds; a mismatch, an empty spec, a false answer or any error
    ''' returns False, and errors are also shown to the user.
    ''' </summary>
    Private Function ExecStopCond(ByVal qry As cRuleQry, ByVal judgeAt As CESEnum_RuleQryStopCondJudgeAt)
        'if judgeAt=Start,针对定时和持续，长度不同，断点触发任务开始时如果请求成立也执行，例如6点时我帮忙(查询中排除忙)，7点时1号复合，下一步结果为真，但不用执行
        '             =Exec ,针对公式，因为也需要作为触发条件
        Dim destTab As XlTable
        If qry.StopCondJudgeAt <> judgeAt Then Return False
        If String.IsNullOrEmpty(qry.StopCondSpec) Then Return False
        Try
            ' Replacement variables are resolved against the query's destination table, so an
            ' unknown table name ends up in the error path.
            destTab = m_oXlTabs.Item(qry.DestTabLocalName)
            Dim getValue As String = m_oRuleAgent.getRepVar(qry.StopCondSpec)
            Me.Rule_GetRepVar(getValue, destTab.TabId, False, Nothing, True)
            If m_oRuleAgent.AnswerIsTrue(qry.StopCondSpec, m_sRtId, m_sRcId, m_sKk, m_sWftName) Then
                Return True
            Else
                ' A false answer with an agent error is turned into an exception, so it is echoed
                ' instead of silently treated as false.
                If m_oRuleAgent.ErrNumber <> 0 Then
                    Throw New ESCustomedException(m_oRuleAgent.ErrDescription, m_oRuleAgent.ErrNumber)
                End If
            End If
        Catch ex As System.Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "ExecStopCond", True, False)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Start counterpart of ExecStopCond, resolved with table id 0. An empty spec counts as True,
    ''' while a false or failed condition falls off the end and returns Nothing, which converts to
    ''' False in a Boolean context.
    ''' </summary>
    Private Function ExecStartCond(ByVal qry As cRuleQry) As Object
        '下面跟stopCond不同，对应公式类型是没有startCond的，所以设当作true立执行
        If String.IsNullOrEmpty(qry.StartCondSpec) Then Return True
        Try
            Dim getValue As String = m_oRuleAgent.getRepVar(qry.StartCondSpec)
            Me.Rule_GetRepVar(getValue, 0, False, Nothing, True)
            If m_oRuleAgent.AnswerIsTrue(qry.StartCondSpec, m_sRtId, m_sRcId, m_sKk, m_sWftName) Then
                Return True
            Else
                If m_oRuleAgent.ErrNumber <> 0 Then
                    Throw New ESCustomedException(m_oRuleAgent.ErrDescription, m_oRuleAgent.ErrNumber)
                End If
            End If
        Catch ex As System.Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "ExecStartCond", True, False)
        End Try

    End Function

    ''' <summary>
    ''' Caches and then applies fill-prompt cell styles for every field with a prompt, except the
    ''' ids listed in the comma-separated disabledFlds; nothing is done for read-only cases.
    ''' </summary>
    Private Sub SetFillPrompt(ByVal disabledFlds As String)
        If Not Me.m_bHasFillPromptFld Then Exit Sub
        If m_bReadOnly OrElse m_bWiIsReadOnly Then Exit Sub
        Dim xlTab As XlTable
        Dim i, r, c As Integer
        Dim xlFld As XlField
        For Each xlTab In m_oXlTabs
            For i = 1 To xlTab.FieldNum
                c = 0
                xlFld = xlTab.Item(i)
                If PubFunc.ItemExists(CStr(xlFld.fldId), disabledFlds, ",") Then Continue For
                If Not String.IsNullOrEmpty(xlFld.fillPrompt) Then
                    ' Here c holds the base and r the count. For example, a row-style field on
                    ' rows 4-6 gives c 4 and r 3, which is exactly its own span, so the whole
                    ' field passes the range check below.
                    If xlTab.Style = CESEnum_TabStyle.esFormTabRC Then
                        r = 1
                    ElseIf xlTab.Style = CESEnum_TabStyle.esFormTabR OrElse _
                        (xlTab.Style = CESEnum_TabStyle.esFormTabRC_R AndAlso xlFld.headMark = 1) Then
                        c = xlFld.Rng.r1
                        r = xlFld.Rng.r2 - c + 1
                    ElseIf xlTab.Style = CESEnum_TabStyle.esFormTabC OrElse _
                        (xlTab.Style = CESEnum_TabStyle.esFormTabRC_R AndAlso xlFld.headMark = 2) Then
                        c = xlFld.Rng.c1
                        r = xlFld.Rng.c2 - c + 1
                    End If
                    Me.AddFillPrompt_byFld(xlFld, xlTab.Style, c, r)
                End If
            Next
        Next
        ' The styles cached field by field are applied in one pass at the end.
        Me.m_oOperator.SetStyleOfFillPromptCell_All()
    End Sub

    ''' <summary>
    ''' Same band-to-range logic as the link overload, keyed on the form styles; headMark 1 means
    ''' row-wise and 2 column-wise for the mixed style. Any other style leaves all bounds at zero,
    ''' so the whole field range is used.
    ''' </summary>
    Private Sub AddFillPrompt_byFld(ByVal f As XlField, ByVal rcFlag As CESEnum_TabStyle, ByVal base As Integer, ByVal num As Integer)
        Dim r1, r2, c1, c2 As Integer
        Dim valid As Boolean = False
        If rcFlag = CESEnum_TabStyle.esFormTabR OrElse _
            (rcFlag = CESEnum_TabStyle.esFormTabRC_R AndAlso f.headMark = 1) Then  '个案按行，域行相同
            r1 = base : r2 = base + num - 1
            valid = (f.Rng.r1 <= r1) And (f.Rng.r2 >= r1) And (f.Rng.r1 <= r2) And (f.Rng.r2 >= r2)
            If Not valid Then Exit Sub
            c1 = f.Rng.c1 : c2 = f.Rng.c2
        ElseIf rcFlag = CESEnum_TabStyle.esFormTabC OrElse _
            (rcFlag = CESEnum_TabStyle.esFormTabRC_R AndAlso f.headMark = 2) Then      '个案按列，列相同
            c1 = base : c2 = base + num - 1
            valid = (f.Rng.c1 <= c1) And (f.Rng.c2 >= c1) And (f.Rng.c1 <= c2) And (f.Rng.c2 >= c2)
            If Not valid Then Exit Sub
            r1 = f.Rng.r1 : r2 = f.Rng.r2
        ElseIf rcFlag = CESEnum_TabStyle.esFormTabRC Then
            r1 = f.Rng.r1 : r2 = f.Rng.r2
            c1 = f.Rng.c1 : c2 = f.Rng.c2
        End If

        Me.AddFillPrompt_byFld(f, r1, c1, r2, c2)
    End Sub

    Private Sub AddFillPrompt_byFld(ByVal f As XlField, Optional ByVal r1 As Integer = 0, _
        Optional ByVal c1 As Integer = 0, Optional ByVal r2 As Integer = 0, Optional ByVal c2 As Integer = 0)
        If r1 = 0 Then r1 = f.Rng.r1
        If r2 = 0 Then r2 = f.Rng.r2
        If c1 = 0 Then c1 = f.Rng.c1
        If c2 = 0 Then c2 = f.Rng.c2
        ' Only the field's top-left cell is cached with the prompt text.
        Me.m_oOperator.CacheStyleOfFillPromptCellOnFld(f.fillPrompt, f.sheetId, r1, c1)
    End Sub

    ''' <summary>
    ''' Loads all operation groups for the current record type and workflow into m_oOpGrps through a
    ''' fresh repository connection.
    ''' </summary>
    Friend Sub InitOpGrps()
        Dim rpOpGrps As New cTmpOpGroupRepo
        rpOpGrps.Connect(g_newConnState, "", "")
        Me.m_oOpGrps = rpOpGrps.GetAll(m_sRtId, m_iWftId)
    End Sub
End Class
