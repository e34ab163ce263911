' Runs a queue of inter-table rules against the workbook and then generates auto-numbers and
' barcodes for the fields those rules touched. Rule_Apply pops rules from m_oRuleAgent. Non-query
' rules go to Rule_ApplyU. Query rules fill a destination table page by page through ApplyQry and
' Rule_doAfterQry_. Pending field lists are kept in hAutoIdTabs and hBarcodes, which feed
' CreAutoIdByBindChg and CreBarcodeByBindChg before the next non-query rule and again at the end.
' Field lists travel as strings of the form "table:field,field;table:field", which GetFldEmpty and
' GetFldSize filter or annotate in place. Each entry point turns off events, screen refresh and
' protection, and restores only what its own calls report as changed.
Imports ESBasic
Imports ESBasic.Ado
Imports ESBasic.Security
Imports ESBasic.Parallel
Imports ESBasic.Collections
Imports ESBasic.Xml
Imports ESBasic.Docx

Imports ESMetroUI

Imports ADODB
Imports ESCommon
Imports ESDAO
Imports ESDao.ESDB
Imports ESFieldProp
Imports ESFieldProp.FldSecMgr
Imports ESTableProp
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports ESOffice


Partial Class XlCaseBook
    Inherits XlBook

#Region "根据BarCode整理的代码"

#Region "定义变量"

#End Region

#Region "清空指定字段的栏位条码"

#End Region

    '编辑窗体AfterSave后在表单显示只有BarCode字段的内容
    ''' <summary>
    '''编辑窗体AfterSave后在表单显示只有BarCode字段的内容 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowBarcodes()
        Dim bOk As Boolean
        ' The two returned flags gate the matching EnableRefresh and EnableEvent calls at the end,
        ' so each disable is paired with at most one enable.
        Dim bScreenUpdating As Boolean = Me.DisableRefresh
        Dim bEventDisabled As Boolean = Me.DisableEvent
        ' The book is unprotected before redrawing and protected again only when UnProtectBook
        ' returned True.
        bOk = Me.UnProtectBook(False)
        Me.Show_Pic_(False, False, False, True, True)

        If bOk = True Then
            Me.ProtectBook(0)
        End If

        If bEventDisabled = True Then '事件恢复
            Me.EnableEvent()
        End If

        If bScreenUpdating = True Then
            Me.EnableRefresh()
        End If
    End Sub

#Region "获取指定条码字段列表中编号为空的字段"
    ''' <summary>
    ''' 获取指定条码字段列表中栏位值为空的条码字段集
    ''' </summary>
    ''' <param name="flds">表名:字段名,字段名,......;表名:字段名,字段名,......</param>
    ''' <remarks></remarks>
    Private Sub GetFldEmpty(ByRef flds As String)
        Dim fldName As String, tabDispName As String
        Dim fldArrs() As String
        Dim fld As XlField
        Dim tb As XlTable
        Dim fldCount As Integer
        Dim tmpValue As Object

        Dim tmpFields As String
        Dim arrFields() As String
        ' Each ";" group must contain a colon. Otherwise indexing element (1) of its ":" split
        ' fails.
        arrFields = Split(flds, ";")
        Dim TabNum As Integer = UBound(arrFields)
        Dim hTabFlds As New Dictionary(Of String, String)

        For i As Integer = 0 To TabNum
            tabDispName = Split(arrFields(i), ":")(0)
            tmpFields = Split(arrFields(i), ":")(1)

            ' A table name not found in m_oXlTabs is skipped, so its fields never appear in the
            ' result.
            tb = m_oXlTabs.Item(tabDispName)
            If Not tb Is Nothing Then
                fldArrs = Split(tmpFields, ",")
                fldCount = UBound(fldArrs)

                ' tmpFields is reused: having served as the input list, it now collects only the
                ' fields found empty.
                tmpFields = ""
                For n As Integer = 0 To fldCount
                    fld = tb(fldArrs(n))
                    If Not fld Is Nothing Then
                        ' Only the top-left cell of the field's range is read, so a merged or
                        ' multi-cell field is judged by that one cell.
                        tmpValue = m_oOperator.getValue2(fld.sheetId, fld.Rng.r1, fld.Rng.c1)
                        ' A value that compares equal to Nothing counts as empty, and an empty
                        ' string does too. For example, "T1:A,B;T2:C" with only B blank yields a
                        ' single group for T1 holding B.
                        If tmpValue = Nothing Then
                            fldName = fldArrs(n)
                            Call AppItemToList(fldName, tmpFields, ",", False)
                        End If
                    End If
                Next
                ' Tables with no empty fields are left out entirely. If every field is filled,
                ' flds becomes "".
                If String.IsNullOrEmpty(tmpFields) = False Then
                    ' A table named twice in the input makes Dictionary.Add throw.
                    hTabFlds.Add(tabDispName, tmpFields)
                End If
            End If
        Next

        If hTabFlds.Count > 0 Then
            flds = JoinHash(hTabFlds, ";", ":", True)
        Else
            flds = ""
        End If
    End Sub
#End Region

#Region "获取指定条码字段列表中的字段尺寸"

    ''' <summary>
    ''' 获取指定条码字段的栏位值尺寸
    ''' </summary>
    ''' <param name="flds">格式：表名:字段名,字段名,......;表名:字段名,字段名,......</param>
    ''' <remarks></remarks>
    Private Sub GetFldSize(ByRef flds As String)
        Dim tabDispName As String
        Dim fldArrs() As String
        Dim fld As XlField
        Dim tb As XlTable
        Dim nWidth As Integer, nHeight As Integer
        Dim fldCount As Integer

        Dim tmpFields As String, newFld As String
        Dim arrFields() As String
        arrFields = Split(flds, ";")
        Dim TabNum As Integer = UBound(arrFields)
        Dim hTabFlds As New Dictionary(Of String, String)

        For i As Integer = 0 To TabNum
            tabDispName = Split(arrFields(i), ":")(0)
            tmpFields = Split(arrFields(i), ":")(1)
            tb = m_oXlTabs.Item(tabDispName)
            If Not tb Is Nothing Then
                fldArrs = Split(tmpFields, ",")
                fldCount = UBound(fldArrs)
                tmpFields = ""

                For n As Integer = 0 To fldCount
                    fld = tb(fldArrs(n))
                    If Not fld Is Nothing Then
                        ' nWidth and nHeight are filled by this call from the cell the field's
                        ' range starts at.
                        Call Me.m_oOperator.GetCellSizeForBarCode(fld.sheetId, fld.Rng.r1, fld.Rng.c1, nWidth, nHeight)
                        ' For 2D barcode types 1 and 3 the size is forced square using the smaller
                        ' side. For example, 120 by 80 becomes 80 by 80.
                        If fld.is2dBarcode Then
                            If fld.fld2dBarcodeType = 1 OrElse fld.fld2dBarcodeType = 3 Then
                                If nWidth > nHeight Then
                                    nWidth = nHeight
                                Else
                                    nHeight = nWidth
                                End If
                            End If
                        End If
                        ' Each entry becomes "name|width\height", for example "Code|80\80", so
                        ' callers can split size from name.
                        newFld = fldArrs(n) & "|" & nWidth & "\" & nHeight
                        Call AppItemToList(newFld, tmpFields, ",", False)
                    End If
                Next
                ' Unlike GetFldEmpty, the table is added even when none of its fields resolved,
                ' leaving an empty list after its colon. A duplicate table name makes Add throw.
                hTabFlds.Add(tabDispName, tmpFields)
            End If
        Next

        If hTabFlds.Count > 0 Then
            flds = JoinHash(hTabFlds, ";", ":", True)
        Else
            flds = ""
        End If
    End Sub
#End Region

#Region "由BarCode变化生成自动编号"
    ''' <summary>
    ''' 由BarCode变化生成自动编号
    ''' </summary>
    ''' <param name="flds">字段列表(格式：表名:字段名,字段名,......;表名:字段名,字段名,......)</param>
    ''' <param name="tabs">需要处理的表</param>
    ''' <remarks></remarks>
    Private Sub CreAutoIdByBindChg(ByVal flds As String, ByVal tabs As String, Optional ByVal manualFill As Boolean = False, Optional ByRef manualFillRng As XlRng = Nothing)
        Dim trueFlds As String

        Dim bLimitInTab As Boolean
        ' Every table is written to the local store first so auto-numbering sees the current sheet
        ' values. Style 1 tables are always written. Other tables are written only when their
        ' LocalName occurs anywhere inside tabs, which is a substring test.
        For i As Integer = 1 To m_oXlTabs.Count
            Dim tb As XlTable = m_oXlTabs.Item(i)
            If tb.Style = 1 Then
                Xl_2_localDb_1(tb)
            Else
                If InStr(1, tabs, tb.LocalName) > 0 Then
                    bLimitInTab = False
                    If manualFill Then
                        ' During manual fill, the write is limited to manualFillRng only when that
                        ' range lies inside this table.
                        bLimitInTab = Me.Rule_rngInDestTab_(manualFillRng, tb)
                    End If

                    If Not Xl_2_localDb_nx(tb, , bLimitInTab, manualFillRng) Then
                        Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                    End If
                End If
            End If
        Next

        trueFlds = ""
        ' trueFlds starts empty and is then handed to ShowDataOnFlds, so whatever this call leaves
        ' in it decides which fields are redrawn.
        If g_oEMnew.CreAutoIdBeforeSave(m_sKk, m_sRtId, m_oFillProp.tId, m_sRcId, m_sWiId, trueFlds, flds, 0) = False Then
            Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
        End If

        Call Me.ShowDataOnFlds(trueFlds, False, , Me.EnableShareDoc)
    End Sub

#End Region

#Region "按给定条件执行表间公式"
    ''' <summary>
    ''' 按给定条件执行表间公式
    ''' </summary>    
    ''' <remarks></remarks>
    Friend Function Rule_Apply(Optional ByVal sRules As String = "", Optional ByVal para1IsName As Boolean = False, _
    Optional ByVal manualApply As Boolean = False, _
    Optional ByVal manualFill As Boolean = False, Optional ByVal manualFillRng As XlRng = Nothing, _
    Optional ByRef hTabs As Dictionary(Of String, String) = Nothing, Optional ByRef tabs As String = "", _
    Optional ByRef hBarcodeTabs As Dictionary(Of String, String) = Nothing, Optional ByRef barcodeTabs As String = "", Optional ByVal useAppOrder As Boolean = True) As Boolean

        Dim bHTabsGiven As Boolean
        Dim bHBarcodeTabsGiven As Boolean
        Dim bRetFlag As Boolean
        Dim bLimitInTab As Boolean
        Dim bHasData As Boolean
        Dim nStartPos As Integer
        Dim sLastTabName As String = Nothing
        Dim nTotal As Integer
        Dim bEventDisabled As Boolean = False
        Dim bUnprotected As Boolean
        Dim bScreenUpdating As Boolean = False
        bUnprotected = False
        Dim hBarcodes As Dictionary(Of String, String), hAutoIdTabs As Dictionary(Of String, String)
        Dim oRuleQry As cRuleQry = Nothing
        Dim sQuickOpenCases As String = ""
        Dim sReSaveCases As String = ""
        Dim bFirstQry As Boolean, bAfterQry As Boolean, bIsQry As Boolean
        Dim hTabRows As Dictionary(Of String, Integer)
        Dim oRule As cRuleBase
        Dim sAutoIdFlds As String, sInputVar As String, sQryResult As String, sReOrder As String, sRepVar As String
        Dim bTruncated As Boolean, bLastPage As Boolean
        Dim nPageIdx As Integer, nPageSize As Integer
        Dim oDestTab As XlTable
        Dim bRefresh As Boolean
        Dim sInputVal As String, sTabName As String, sBarcodeFlds As String
        Dim sTitle As String

        Try
            ' Rules passed here are appended to the agent's queue. With none passed, whatever is
            ' already queued is run.
            If sRules <> "" Then
                m_oRuleAgent.AppendRules(sRules, para1IsName, False, m_iWftId, useAppOrder)
            End If
            ' An empty queue leaves through Finally with the default False, before any workbook
            ' state has been changed.
            If m_oRuleAgent.IsEmpty Then
                Exit Function
            End If

            If g_oHome.ExecRulePrompt Then
                ObtaTor.CMControl.BeginShowMsg(ResourceControl.LoadResString("R24599", "正在执行表间公式，请稍后......"))
            End If

            ' When the caller supplies hTabs or hBarcodeTabs, the collected fields are handed back
            ' through them at the end rather than processed here.
            If hTabs Is Nothing Then
                hAutoIdTabs = New Dictionary(Of String, String)
            Else
                hAutoIdTabs = hTabs
                bHTabsGiven = True
            End If
            If hBarcodeTabs Is Nothing Then
                hBarcodes = New Dictionary(Of String, String)
            Else
                hBarcodes = hBarcodeTabs
                bHBarcodeTabsGiven = True
            End If

            ' These flags record what this call changed. Finally restores exactly those states.
            bEventDisabled = DisableEvent()
            bScreenUpdating = DisableRefresh()
            bUnprotected = UnProtectBook(False)

            sQryResult = ""
            hTabRows = New Dictionary(Of String, Integer)
            ' m_hOrder is rebuilt on each run and keeps insertion order, so reorders are applied
            ' in the order their tables were first recorded.
            m_hOrder = New System.Collections.Specialized.OrderedDictionary
            oRule = New cRuleBase
            bIsQry = True
            ' bAfterQry starts True so that a non-query rule at the head of the queue first
            ' flushes any fields the caller passed in.
            bAfterQry = True
            bFirstQry = True

            ' The loop also stops as soon as the agent reports an error. That error is raised
            ' after the loop.
            Do While Not m_oRuleAgent.IsEmpty AndAlso m_oRuleAgent.ErrNumber = 0
                m_oRuleAgent.Pop(oRule)
                bIsQry = TypeOf oRule Is cRuleQry
                If Not bIsQry Then
                    oRuleQry = Nothing
                Else
                    oRuleQry = CType(oRule, cRuleQry)
                End If

                If Not bIsQry Then
                    ' Pending auto-numbers and barcodes are generated before the first non-query
                    ' rule after a run of queries. The dictionaries are not cleared, so the final
                    ' pass still covers everything collected.
                    If bAfterQry Then
                        If hAutoIdTabs.Count > 0 Then
                            CreAutoIdByBindChg(JoinHash(hAutoIdTabs, ";", ":", True), tabs, manualFill, manualFillRng)
                        End If
                        If hBarcodes.Count > 0 Then
                            CreBarcodeByBindChg(JoinHash(hBarcodes, ";", ":", True), barcodeTabs, manualFill, manualFillRng)
                        End If
                    End If
                    Rule_ApplyU(oRule, bAfterQry, sQuickOpenCases, sReSaveCases)
                    bAfterQry = False
                Else
                    bAfterQry = True
                    oDestTab = m_oXlTabs.Item(oRuleQry.DestTabLocalName)
                    ' The first query starts at position 1. In manual fill, it is limited to
                    ' manualFillRng for non-free tables with a match operation. In manual apply, a
                    ' non-free table without match or fill-at-top starts at the active cell's
                    ' offset. For example, a row table starting at row 5 with the active cell on
                    ' row 8 gives 4.
                    If bFirstQry Then
                        bFirstQry = False
                        nStartPos = 1
                        bLimitInTab = False
                        If manualFill Then
                            If Not (oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Free) And oRuleQry.FillManner.HasMatchOp Then
                                bLimitInTab = Rule_rngInDestTab_(manualFillRng, oDestTab)
                            End If
                        ElseIf manualApply And Not (oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Free) And Not oRuleQry.FillManner.HasMatchOp And Not oRuleQry.FillManner.FillAtTop Then
                            If Me.Rule_rngInDestTab_(ActiveRng, oDestTab) Then
                                nStartPos = CInt(IIf(oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Row, ActiveRng.r1 - oDestTab.Rng.r1 + 1, ActiveRng.c1 - oDestTab.Rng.c1 + 1))
                            End If
                        End If
                    Else
                        oDestTab = m_oXlTabs.Item(oRuleQry.DestTabLocalName)
                        ' Once a query has not limited itself to manualFillRng, the range is
                        ' dropped. Later queries can then never be limited by it.
                        If Not bLimitInTab Then
                            manualFillRng = Nothing
                        End If
                        bLimitInTab = False
                        If manualFill AndAlso (Not (oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Free) And oRuleQry.FillManner.HasMatchOp) Then
                            bLimitInTab = Rule_rngInDestTab_(manualFillRng, oDestTab)
                        End If
                        ' Otherwise nStartPos keeps the value it held after the previous query, so
                        ' consecutive queries into the same row or column table continue from
                        ' there.
                        If oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Free Or oRuleQry.FillManner.HasMatchOp Or oRuleQry.FillManner.FillAtTop Or Not (oDestTab.LocalName = sLastTabName) Then
                            nStartPos = 1
                        End If
                    End If

                    ' The execution condition is evaluated with its replacement variables resolved
                    ' first. A false answer skips the rule without updating sLastTabName, unless
                    ' the agent reported an error.
                    If Len(oRuleQry.ExecConSpec) > 0 Then
                        sRepVar = m_oRuleAgent.getRepVar(oRuleQry.ExecConSpec)
                        Rule_GetRepVar(sRepVar, oDestTab.TabId, bLimitInTab, manualFillRng, True)
                        If Not m_oRuleAgent.AnswerIsTrue(oRuleQry.ExecConSpec, m_sRtId, m_sRcId, m_sKk, m_sWftName) Then
                            If m_oRuleAgent.ErrNumber <> 0 Then
                                Throw New ESCustomedException(m_oRuleAgent.ErrDescription, m_oRuleAgent.ErrNumber)
                            End If
                            Continue Do
                        End If
                    End If

                    sInputVar = m_oRuleAgent.getInputVar(oRuleQry.RuleSpec, Nothing)
                    ' While the input form is shown, refresh is turned on and the progress message
                    ' closed. If the form returns False, InputVar is not assigned here.
                    If Len(sInputVar) > 0 Then
                        bRefresh = EnableRefresh()
                        ObtaTor.CMControl.EndShowMsg()
                        sInputVal = ""
                        If ObtaTor.CMControl.ShowForm_RuleInput(sInputVar, sInputVal) Then
                            m_oRuleAgent.InputVar = sInputVal
                        End If
                        If g_oHome.ExecRulePrompt Then
                            ObtaTor.CMControl.BeginShowMsg(ResourceControl.LoadResString("R24599", "正在执行表间公式，请稍后......"))
                        End If
                        If bRefresh Then
                            DisableRefresh()
                        End If
                    Else
                        ' Cleared so a value entered for an earlier rule is not reused.
                        m_oRuleAgent.InputVar = ""
                    End If

                    sRepVar = m_oRuleAgent.getRepVar(oRuleQry.RuleSpec)
                    Rule_GetRepVar(sRepVar, oDestTab.TabId, bLimitInTab, manualFillRng, False)

                    bTruncated = False
                    nPageSize = oRuleQry.PageSize
                    ' Update and delete operations are run unpaged, with a page size of 0.
                    If oRuleQry.FillOp = Enum_RuleFillOp.FillOp_Update OrElse oRuleQry.FillOp = Enum_RuleFillOp.FillOp_Delete Then
                        nPageSize = 0
                    End If
                    nPageIdx = 1
                    Do
                        If Not m_oRuleAgent.ApplyQry(bLimitInTab, bHasData, bRetFlag, sQryResult, bTruncated, nTotal, False, 0, "", Nothing, nPageSize, nPageIdx, False) Then
                            Throw New ESCustomedException(m_oRuleAgent.ErrDescription, m_oRuleAgent.ErrNumber)
                        End If
                        Rule_doAfterQry_(oRuleQry, bHasData, bRetFlag, sQryResult, hTabRows, bLimitInTab, manualFillRng, nStartPos, hAutoIdTabs, tabs, hBarcodes, barcodeTabs, manualFill)
                        ' With page size 100 and a total of 250, pages 1 and 2 give 100 and 200,
                        ' below 250, and page 3 gives 300, so the loop ends after three pages. The
                        ' loop also ends on no data, no paging, a total that fits in one page, or
                        ' an agent error.
                        bLastPage = nPageSize * nPageIdx >= nTotal
                        nPageIdx = nPageIdx + 1
                    Loop Until Not (bHasData AndAlso nPageSize <> 0 AndAlso nTotal > nPageSize AndAlso m_oRuleAgent.ErrNumber = 0) Or bLastPage

                    ' A reorder is recorded only when data came back and the table is row or
                    ' column style. A later rule on the same table replaces the earlier order.
                    If bHasData And oRuleQry.FillManner.IfReOrder And (oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Row Or oDestTab.Style = CESEnum_TabStyle.XlTableStyle_Col) Then
                        sReOrder = oRuleQry.GetReOrder()
                        If Len(sReOrder) > 0 Then
                            If m_hOrder.Contains(oDestTab.LocalName) Then
                                m_hOrder(oDestTab.LocalName) = sReOrder
                            Else
                                m_hOrder.Add(oDestTab.LocalName, sReOrder)
                            End If
                        End If
                    End If
                    sLastTabName = oDestTab.LocalName
                End If
            Loop

            If m_oRuleAgent.ErrNumber <> 0 Then
                Throw New ESCustomedException(m_oRuleAgent.ErrDescription, m_oRuleAgent.ErrNumber)
            End If

            ' Reorders run once, after all rules, so each table is sorted a single time with its
            ' last recorded order.
            If m_hOrder.Count > 0 Then
                For Each sTabName In m_hOrder.Keys
                    ShowData_Reorder(sTabName, CStr(m_hOrder(sTabName)))
                Next
            End If

            SetLinkTo_()

            ' Without caller-supplied dictionaries, the remaining auto-numbers and barcodes are
            ' generated here. With them, the collected lists are returned to the caller instead.
            If Not bHTabsGiven Then
                If hAutoIdTabs.Count > 0 Then
                    sAutoIdFlds = JoinHash(hAutoIdTabs, ";", ":", True)
                    If sAutoIdFlds <> "" Then
                        CreAutoIdByBindChg(sAutoIdFlds, tabs, manualFill, manualFillRng)
                    End If
                End If
            Else
                hTabs = hAutoIdTabs
            End If

            If Not bHBarcodeTabsGiven Then
                If hBarcodes.Count > 0 Then
                    sBarcodeFlds = JoinHash(hBarcodes, ";", ":", True)
                    If Not String.IsNullOrEmpty(sBarcodeFlds) Then
                        CreBarcodeByBindChg(sBarcodeFlds, barcodeTabs, manualFill, manualFillRng)
                    End If
                End If
            Else
                hBarcodeTabs = hBarcodes
            End If

            ' The case lists here are the ones passed to each Rule_ApplyU call in the loop, and
            ' are acted on once all rules have run.
            If Not String.IsNullOrEmpty(sReSaveCases) Then
                g_oXlMain.CaseNeedReSave(sReSaveCases)
            End If
            If Not String.IsNullOrEmpty(sQuickOpenCases) Then
                g_oXlMain.CaseNeedQuickOpen_(sQuickOpenCases, False)
            End If

            Return True

        Catch ex As ESCustomedException
            ObtaTor.CMControl.EndShowMsg()
            ' oRuleQry holds the last query rule popped and is Nothing when the current rule is
            ' not a query, in which case a generic title is used.
            If oRuleQry Is Nothing Then
                sTitle = ResourceControl.LoadResString("R28603")
            Else
                sTitle = ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28604"), oRuleQry.RuleName)
            End If
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, ex.errNumber, ex.Message, sTitle, True, False)
        Catch ex As Exception
            ObtaTor.CMControl.EndShowMsg()
            If oRuleQry Is Nothing Then
                sTitle = ResourceControl.LoadResString("R28603")
            Else
                sTitle = ErrorControl.GetErrMsg(ResourceControl.LoadResString("R28604"), oRuleQry.RuleName)
            End If
            ' The stack trace comes from Err.GetException, and the error number is fixed at -1 for
            ' non-custom exceptions.
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message & vbCrLf & "  StackTrace: " & Err.GetException().StackTrace, sTitle, True, False)
        Finally
            ' Cleanup runs on every path. The agent is reset, and only states this call changed
            ' are restored. Errors during restoring are swallowed so the progress message is still
            ' closed.
            Try
                m_oRuleAgent.Reset()
                If bEventDisabled Then
                    EnableEvent()
                End If
                If bUnprotected Then
                    ProtectBook(0)
                End If
                If bScreenUpdating Then
                    EnableRefresh()
                End If
            Catch ex2 As Exception
            End Try
            ObtaTor.CMControl.EndShowMsg()
        End Try

        ' Reached only after an exception was reported, since success returns True inside the Try.
        Return False
    End Function
#End Region

#End Region


End Class
