' Fills the active cell from a fingerprint match, and inserts rows or columns into a table while
' merged field cells are temporarily split. ValueFromFingerCheck gets pipe-delimited templates and
' return values, matches a captured print against them and writes the chosen value into the active
' cell. When the template disables Excel events, it fires the field's triggers itself. InsertRow
' pauses events, refresh, protection and merges, has the operator insert, fixes ranges, locks,
' links and controls, then restores every paused setting in Finally. Option Compare Text makes
' string comparisons here, such as the old/new value check, case-insensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ADODB
Imports ESFpCore
Imports ESRtFld.ESRtField
Imports ESFingerPrint
Imports ESBiz

Imports System.Windows.Forms

Partial Friend Class XlCaseBook
    Inherits XlBook
#Region "字段"

#Region "在赋值事件中用"
#End Region

#End Region

#Region "取指纹值"
    ''' <summary>
    ''' 取指纹值后设置单元格的值时,直接退出事件,不进行相关控制
    ''' </summary>

    ''' <summary>
    ''' 根据指纹提取值
    ''' </summary>
    Friend Sub ValueFromFingerCheck(ByVal r As Integer, ByVal c As Integer)
        Dim bEnableEvent As Boolean
        Dim lMatchIndex As Long

        ' Any error jumps to ErrHandler, which clears the fingerprint flag, re-enables events if
        ' they were turned off here, and reports the error instead of raising it.
        On Error GoTo ErrHandler

        Dim arrFpTmps() As String
        Dim dicTrigFlds, dicTrigTabs As Dictionary(Of String, String)
        Dim fld As XlField = m_oActF
        Dim tab As XlTable = m_oActT
        Dim rtf As ESRtField
        Dim oFp As ESFpCore.EsFpCore
        Dim sTrigFlds, sTrigTabs As String
        Dim sValue As String = String.Empty

        ' The runtime field matching the active table and field decides where templates come from
        ' and is updated when the match scope is widened.
        rtf = m_oTabs.ItemById(tab.TabId).Fields.ItemById(fld.fldId)
        oFp = New ESFpCore.EsFpCore

        Dim sOldValue As String
        Dim sFpTmps As String
        Dim sRtnValues As String
        Dim col As Integer
        Dim row As Integer
        Dim fldForMatch As XlField
        Dim sCellAddr As String
        Dim sFpTmpsFromCase As String
        Dim sRtnFromCase As String

        ' With FpTmpSource 0, templates come from GetFpTmp, optionally keyed by another field's
        ' value; otherwise they are taken from the case.
        If rtf.FpTmpSource = 0 Then
            ' With no workflow id, a workflow scope is widened to all on both the field and its
            ' runtime field, so the change lasts for later calls.
            If m_iWftId = 0 And fld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.workFlow Then
                fld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.all
                rtf.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.all
            End If

            ' The byFld scope reads the key from another field's cell, chosen by that field's
            ' table style. For example, with a byRow table and the field at column 5, event row 12
            ' reads cell (12,5). Any other style exits without writing a value.
            If fld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.byFld Then
                fldForMatch = m_oXlTabs.GetFld(fld.RtfIdForFpMatch)
                ' A missing field and an inactive field raise the same error.
                If fldForMatch Is Nothing Then
                    Err.Raise(-1, , ResourceControl.LoadResString(28600))
                End If
                If Not fldForMatch.Status Then
                    Err.Raise(-1, , ResourceControl.LoadResString(28600))
                End If

                tab = fldForMatch.Parent
                With fldForMatch.Rng
                    If tab.Style = CESEnum_TabStyle.simple Then
                        row = .r1
                        col = .c1
                    ElseIf tab.Style = CESEnum_TabStyle.byRow Then
                        row = r
                        col = .c1
                    ElseIf tab.Style = CESEnum_TabStyle.byCol Then
                        row = .r1
                        col = c
                    Else
                        Exit Sub
                    End If
                End With

                sCellAddr = String.Empty
                ' Only element (1,1) of the single-cell result is used. The cell address is passed
                ' for the empty-value error.
                sValue = m_oOperator.GetRngValue(tab.SheetId, row, col, row, col, True, sCellAddr, True)(1, 1)
                If Len(sValue) = 0 Then
                    RaiseError(28624, "", fld.FldName, fldForMatch.FldName, sCellAddr)
                End If
            End If

            sRtnValues = String.Empty
            sFpTmps = String.Empty
            ' On success sRtnValues and sFpTmps hold parallel pipe-delimited lists. On failure the
            ' manager's own error number and text are raised.
            If Not g_oEMnew.GetFpTmp(rtf, m_bIsNew, m_sWiId, sValue, sRtnValues, sFpTmps) Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
            If Len(sFpTmps) = 0 Then
                RaiseError(28625, "", fld.FldName)
            End If

            ' lMatchIndex is the position of the matching template and selects the return value at
            ' the same position. For example, with returns "A|B|C" and index 1, the value is "B".
            arrFpTmps = Split(sFpTmps, "|")
            If oFp.GatherAndMatchFpFeatures("", "", arrFpTmps, lMatchIndex, 0) Then
                ' A fixedValue return type ignores the returned list.
                If fld.RtnTypeOnFpMatched = CESEnum_RtnTypeOnFpMatched.fixedValue Then
                    sValue = fld.RtnOnFpMatched
                Else
                    sValue = Split(sRtnValues, "|")(lMatchIndex)
                End If
            Else
                sValue = fld.RtnOnFpMatchFail
            End If
        Else
            sFpTmpsFromCase = ""
            sRtnFromCase = ""
            If Not g_oEMnew.GetFpTmpFromCase(rtf, sRtnFromCase, sFpTmpsFromCase) Then
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription)
            End If
            If Len(sFpTmpsFromCase) = 0 Then
                RaiseError(28625, "", fld.FldName)
            End If

            arrFpTmps = Split(sFpTmpsFromCase, "|")
            If oFp.GatherAndMatchFpFeatures("", "", arrFpTmps, lMatchIndex, 0) Then
                ' An empty return list from the case falls back to the field's fixed matched
                ' value.
                If sRtnFromCase = "" Then
                    sValue = fld.RtnOnFpMatched
                Else
                    sValue = Split(sRtnFromCase, "|")(lMatchIndex)
                End If
            Else
                sValue = fld.RtnOnFpMatchFail
            End If
        End If

        oFp = Nothing

        ' When events are off during the write, the change handler does not run, so triggers are
        ' created manually below.
        If m_oTmpProp.DisableExlEventWhenGetFinger Then
            bEnableEvent = DisableEvent()
        End If

        sOldValue = m_oOperator.ActiveValue

        ' The flag is set only around the write and is also cleared in ErrHandler if the write
        ' fails.
        m_bOnGetFingerPrintValue = True
        m_oOperator.ActiveValue = sValue
        m_bOnGetFingerPrintValue = False

        If m_oTmpProp.DisableExlEventWhenGetFinger Then
            If bEnableEvent Then EnableEvent()
            bEnableEvent = False

            ' Triggers fire only when the value really changed. m_oActV is then updated so the new
            ' value becomes the remembered active value.
            If sOldValue <> sValue Then
                dicTrigTabs = New Dictionary(Of String, String)
                sTrigTabs = String.Empty
                dicTrigFlds = New Dictionary(Of String, String)
                sTrigFlds = ""
                GetTriggerObjs(fld.Parent.LocalName, fld, dicTrigTabs, sTrigTabs, dicTrigFlds, sTrigFlds, "")
                CreTriggerObjs(dicTrigTabs, sTrigTabs, dicTrigFlds, sTrigFlds, True, ActiveRng)
                m_oActV = sValue
            End If
        End If

        Exit Sub

ErrHandler:
        m_bOnGetFingerPrintValue = False
        If bEnableEvent Then EnableEvent()
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "根据指纹提取值", True)
    End Sub

#End Region

#Region "插入行"

    ''' <summary>
    ''' Returns True only when the insert completes. A failed InsertRC or any exception yields
    ''' False. Exceptions are reported, not rethrown, and Finally always undoes the suspended state.
    ''' </summary>
    Public Function InsertRow(Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.TABSTYLE_VERTICAL,
                              Optional ByVal sheetId As Integer = 0,
                              Optional ByVal base As Integer = 0,
                              Optional ByVal num As Integer = 1,
                              Optional ByVal t As XlTable = Nothing,
                              Optional ByVal baseCopyToInsRng As Integer = 0,
                              Optional ByVal callOnOpenCase As Boolean = False,
                              Optional ByVal isInBatch As Boolean = False,
                              Optional ByVal manualOp As Boolean = False,
                              Optional ByVal callByUpdStack As Boolean = False) As Boolean
        ' A zero sheet or base defaults to the active sheet, and to the active row for vertical
        ' inserts or the active column otherwise.
        If sheetId = 0 Then sheetId = m_oOperator.activeSheetId
        If base = 0 Then base = IIf(rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL, m_oOperator.activeRow, m_oOperator.activeColumn)
        Dim bOEv As Boolean = False
        Dim bOrR As Boolean, bUnProtect As Boolean = False
        bUnProtect = False
        Dim bUnMerged As Boolean = False
        Dim bTmp As Boolean = False

        Try

            If t Is Nothing Then
                ' The table is located from sheet, orientation and base. If none is found, error
                ' 28612 is raised.
                t = GetTabForDelRow_(sheetId, rcFlag, base)
                If t Is Nothing Then
                    RaiseError(28612, "")
                End If
            End If
            bTmp = m_oOperator.EnableExcel(False) '2.0
            bOEv = DisableEvent()
            ' Shared documents record the insert on the update stack. This is skipped while
            ' opening a case or replaying the stack, so replays are not recorded again.
            If EnableShareDoc AndAlso Not callOnOpenCase AndAlso Not callByUpdStack Then
                Dim rng As New XlRng
                rng.sheetIdx = sheetId
                ' The recorded anchor pairs base with the table's first column for vertical
                ' inserts, or the table's first row with base otherwise.
                rng.r1 = IIf(rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL, base, t.Rng.r1)
                rng.c1 = IIf(rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL, t.Rng.c1, base)
                Dim oUpdInfo As New tUpdInfo With {.UpdOp = EnumUpdOp.InsertRC, .Rng = rng, .tSty = rcFlag, .NofInsOrDel = num}
                m_oUpdStack.Add(oUpdInfo)
            End If

            bOrR = DisableRefresh() '2.0

            bUnProtect = UnProtectBook(False)

            Dim rStart As Integer, rEnd As Integer
            ' RcInfo supplies the allowed span. A base outside rStart..rEnd raises error 28622.
            RcInfo(rcFlag, t.SheetId, base, rStart, rEnd)
            If base >= rStart And base <= rEnd Then
            Else
                RaiseError(28622, "")
            End If

            ' An insert at the table's first row or column is moved one on. For example, with a
            ' table starting at row 3, base 3 becomes 4.
            If (rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL And base = t.Rng.r1) Or
               (rcFlag = CESEnum_TabStyle.TABSTYLE_HORIZONTAL And base = t.Rng.c1) Then
                base += 1
            End If


            ' This is computed after that shift, stays False while opening a case, and steers both
            ' InsertRC and the new-cell span below.
            Dim isBaseAtTableLastRC As Boolean = False
            If Not callOnOpenCase Then
                If rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
                    'base在表格最后一行
                    isBaseAtTableLastRC = base = t.Rng.r2
                ElseIf rcFlag = CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then
                    isBaseAtTableLastRC = base = t.Rng.c2
                End If
            End If
            If Not isInBatch Then
                ' Batch inserts leave merges alone. bUnMerged is True only if some field was
                ' actually unmerged, so Finally re-merges only then.
                bUnMerged = UnMerge(t)
            End If
            If Not m_oOperator.InsertRC(rcFlag, sheetId, base, num, isBaseAtTableLastRC, baseCopyToInsRng, isInBatch) Then
                InsertRow = False
                Exit Function
            End If
            AdjustDtRng(rcFlag, sheetId, base, num, callOnOpenCase)

            ' The new cells span base..base+num-1, or base+1..base+num when base was the table's
            ' last row. For example, base 10 and num 2 give 10..11 normally and 11..12 at the last
            ' row.
            Dim rng_beInsRows_From As Integer = base
            If isBaseAtTableLastRC Then rng_beInsRows_From += 1

            Dim rng_beInsRows_To As Integer = base + num
            If Not isBaseAtTableLastRC Then rng_beInsRows_To -= 1
            If manualOp Then

                UnLockFldsOnInsertRc(t, rcFlag, rng_beInsRows_From, rng_beInsRows_To)
            End If
            If Not callOnOpenCase AndAlso Not isInBatch Then
                ' Links are rebuilt over the whole table span, measured along the table's own
                ' style. Form controls get one extra row or column when base was last and no copy
                ' source was given.
                AddLink_InsertRow(rcFlag, sheetId, IIf(t.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL, t.Rng.r1, t.Rng.c1), IIf(t.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL, t.Rng.r2 - t.Rng.r1 + 1, t.Rng.c2 - t.Rng.c1 + 1))
                AddFormControl_InsertRow(rcFlag, sheetId, base, num + IIf(isBaseAtTableLastRC AndAlso baseCopyToInsRng = 0, 1, 0))
            End If
            InsertRow = True
            Exit Function

        Catch excom As COMException
            EchoError(excom, excom.ErrorCode, "InsertRow", AppInstance.ExcelAppHwnd)
        Catch ex As Exception
            EchoError(ex, -595, "InsertRow", AppInstance.ExcelAppHwnd)
        Finally
            ' Re-merging has its own Try, so a failure there cannot stop protection, refresh,
            ' events and Excel from being restored.
            Try
                If bUnMerged Then
                    SetMerge(t)
                End If
            Catch
            End Try

            If bUnProtect Then ProtectBook(0) '2.0
            If bOrR Then EnableRefresh() '2.0
            If bOEv Then EnableEvent() '2.0
            If bTmp Then
                m_oOperator.EnableExcel(True) '2.0
            End If
        End Try

        InsertRow = False
    End Function

    Private Sub UnLockFldsOnInsertRc(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal rngFrom As Integer, ByVal rngTo As Integer)

        ' sameRng tells UnLockRng the span is a single row or column.
        Dim sameRng As Boolean = (rngFrom = rngTo)

        Dim c1 As Integer
        Dim c2 As Integer
        Dim r1 As Integer
        Dim r2 As Integer

        ' One dimension of the unlock area comes from the new-cell span and stays fixed. The other
        ' is taken from each field's range inside the loop.
        If rcFlag = CESEnum_TabStyle.byRow Then
            r1 = rngFrom
            r2 = rngTo
        Else
            c1 = rngFrom
            c2 = rngTo
        End If

        '为什么不从最后一个字段开始循环获取.因为要解锁没解锁的字段,不然在插入行的时候,如果这种区域被覆盖则会报错.
        For i As Integer = 1 To t.FieldNum

            Dim f As XlField = t(i)

            If f.isLock Then GoTo Next_i
            If f.lockeFormulaDone Then GoTo Next_i
            ' In cross tables, fields with headMark 0 are skipped. A field with headMark 1 is
            ' unlocked only for byRow inserts and one with headMark 2 only for byCol inserts. Any
            ' other nonzero mark is always unlocked.
            If t.Style = CESEnum_TabStyle.cross AndAlso Not (f.headMark <> 0 AndAlso _
                                                 (f.headMark <> 1 OrElse rcFlag = CESEnum_TabStyle.byRow) AndAlso _
                                                 (f.headMark <> 2 OrElse rcFlag = CESEnum_TabStyle.byCol)) Then GoTo Next_i

            If rcFlag = CESEnum_TabStyle.byRow Then
                c1 = f.Rng.c1
                c2 = f.Rng.c2
            Else
                r1 = f.Rng.r1
                r2 = f.Rng.r2
            End If

            m_oOperator.UnLockRng(f.sheetId, r1, r2, c1, c2, False, sameRng)

Next_i:
            f = Nothing
        Next
    End Sub

    ''' <summary>
    '''临时解除表格所在区域的合并
    ''' </summary>

    Private Function UnMerge(ByVal t As XlTable) As Boolean

        ' Returns True if at least one active merged field was split, which tells InsertRow to
        ' call SetMerge afterwards.
        Dim f As XlField = Nothing
        UnMerge = False

        For i As Integer = 1 To t.FieldNum
            f = t(i)

            With f
                If Not (.Status AndAlso .isMerge) Then GoTo Next_i

                UnMerge = True
                UnMerge(t.Style, f)

            End With

Next_i:
        Next
    End Function

    Private Sub UnMerge(ByVal style As CESEnum_TabStyle, ByVal f As XlField)
        ' The last argument tells the operator whether the field's base type is GH.
        m_oOperator.UnMerge(CInt(style), f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2, f.BaseType = CESEnum_BaseType.GH)
    End Sub
    ''' <summary>
    '''恢复合并的单元格
    ''' </summary>

    Private Sub SetMerge(ByVal t As XlTable)
        ' Only active merged fields are re-merged, the same set UnMerge split.
        Dim f As XlField = Nothing

        For i As Integer = 1 To t.FieldNum
            f = t(i)
            If Not (f.Status AndAlso f.isMerge) Then GoTo Next_i

            SetMerge(f)
Next_i:
        Next
    End Sub

    Private Sub SetMerge(ByVal f As XlField)
        Dim t As XlTable = f.Parent

        Dim f1 As XlField = Nothing
        ' A positive MergeDependFld names a sibling field "fld" & n whose range is passed as the
        ' merge dependency. Otherwise that range is left as zeros.
        If f.MergeDependFld > 0 Then
            f1 = t("fld" & f.MergeDependFld)
        End If

        Dim r1 As Integer
        Dim r2 As Integer
        Dim c1 As Integer
        Dim c2 As Integer

        If Not f1 Is Nothing Then
            r1 = f1.Rng.r1
            r2 = f1.Rng.r2
            c1 = f1.Rng.c1
            c2 = f1.Rng.c2
        End If
        m_oOperator.SetMergeRng(CInt(t.Style), t.SheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2, _
                                f.LinkType <> Enum_LinkType.none, r1, c1, r2, c2, f.BaseType = CESEnum_BaseType.GH)

        '添加链接
        If f.Status <> False AndAlso f.LinkType <> Enum_LinkType.none Then
            AddLink_byFld(f, 0, 0, 0, 0)
        End If

    End Sub

#End Region


End Class
