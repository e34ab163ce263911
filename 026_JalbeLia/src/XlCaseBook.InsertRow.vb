' Handles three jobs for a case workbook's tables: filling the active cell from a fingerprint
' match, inserting rows or columns inside a table, and re-reading field positions from the
' workbook file. InsertRow drives the insertion. It suspends events, refresh, protection and
' merged fields, and calls the operator to insert. It then adjusts the data ranges, unlocks the
' new cells for manual inserts and re-adds links through AddLink_InsertRow and the AddLink_byFld
' overloads. The merge helpers undo and restore merged fields around the insert.
' RefreshFieldWithFile recomputes field and table ranges, and shifts other tables on the same
' sheet when a table's record count changes.
Imports ObtaTor
Imports ObtaTor.CESEnum_SetPromptStyleType
Imports ADODB
Imports ESCore
Imports ESBase.DataTypeEnum
Imports ChnCharInfo
Imports SpireHelper
Imports ESBase.c_TableCode
Imports System.Runtime.InteropServices

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "Case独有属性"

#End Region

    ''' <summary>
    ''' Matches a captured fingerprint against stored templates and writes the returned value into
    ''' the active cell. The row r and column c locate the key cell when the match scope is a single
    ''' record. Errors jump to EH, which clears the write flag, restores events and reports the
    ''' error.
    ''' </summary>
    Friend Sub ValueFromFingerCheck(r As Integer, c As Integer)
        On Error GoTo EH
        Dim oFld As XlField = m_oActF
        Dim oTab As XlTable = m_oActT
        Dim sTmp As String = String.Empty
        ' The runtime field definition is looked up by the active table's and field's ids. Its
        ' FpTmpSource chooses between templates keyed by a table value (0) and templates taken
        ' from the case.
        Dim oESTmp As ESRtField = m_oTabs.ItemById(oTab.TabId).Fields.ItemById(oFld.fldId)
        Dim oFp As New ESFpCore.EsFpCore
        Dim FpDat() As String
        ReDim FpDat(0)
        Dim lIdx As Long  '当前指纹的值的索引

        If oESTmp.FpTmpSource = 0 Then '指纹数据源是表格字段
            ' With no workflow id, a workflow-serial scope cannot apply, so both the sheet field
            ' and the runtime field are switched to the case-number scope.
            If m_iWftId = 0 And oFld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.TView_wfTmpSN Then
                oFld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.TView_CaseNo
                oESTmp.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.TView_CaseNo
            End If
            ' For single-record scope, the key is read from the cell of another field
            ' (RtfIdForFpMatch). That field must exist and be active, or error 28600 is raised.
            If oFld.ScopeOfFpMatch = CESEnum_ScopeOfFpMatch.RECORD_ONE Then 'rtf
                Dim oXlRtfOrNonXlTab As XlField = m_oXlTabs.GetFld(oFld.RtfIdForFpMatch)
                If oXlRtfOrNonXlTab Is Nothing Then
                    Err.Raise(-1, , ResourceControl.LoadResString(28600))
                End If
                If Not oXlRtfOrNonXlTab.Status Then
                    Err.Raise(-1, , ResourceControl.LoadResString(28600))
                End If
                ' oTab is reassigned to the key field's table, so the trigger lookup after the
                ' write uses that table's LocalName, not the active table's.
                oTab = oXlRtfOrNonXlTab.Parent
                Dim oRng As XlRng = oXlRtfOrNonXlTab.Rng
                Dim iCountingRTF_Row_Or_Col As Integer, iCountingRTF_Col_Or_Row As Integer
                ' Free tables use the key field's own top-left cell. Vertical tables take the
                ' caller's row with the field's column, and horizontal tables take the field's row
                ' with the caller's column. Any other style leaves the method without writing
                ' anything.
                If oTab.Style = CESEnum_TabStyle.TABSTYLE_FREE Then
                    iCountingRTF_Row_Or_Col = oRng.r1
                    iCountingRTF_Col_Or_Row = oRng.c1
                ElseIf oTab.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
                    iCountingRTF_Row_Or_Col = r
                    iCountingRTF_Col_Or_Row = oRng.c1
                ElseIf oTab.Style = CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then
                    iCountingRTF_Row_Or_Col = oRng.r1
                    iCountingRTF_Col_Or_Row = c
                Else
                    Exit Sub
                End If
                oRng = Nothing
                Dim AddressForHint As String = String.Empty
                Dim oVRanges As Object
                oVRanges = m_oOperator.GetRngVal_(oTab.SheetId, iCountingRTF_Row_Or_Col, iCountingRTF_Col_Or_Row, iCountingRTF_Row_Or_Col, iCountingRTF_Col_Or_Row, True, AddressForHint, True)
                ' GetRngVal_ is asked for a one-cell range, so element (1,1) holds the key value.
                ' An empty key raises 28624, with the cell address for the message.
                sTmp = oVRanges(1, 1)

                If Len(sTmp) = 0 Then
                    RaiseError(28624, "", oFld.FldName, oXlRtfOrNonXlTab.FldName, AddressForHint)
                End If
            End If
            Dim FpFileFieldValue As String = String.Empty
            Dim FpTmp As String = String.Empty
            If Not g_oEMnew.GetFpTmp(oESTmp, m_bIsNew, m_sWiId, sTmp, FpFileFieldValue, FpTmp) Then '改
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription) '改
            End If

            If Len(FpTmp) = 0 Then
                RaiseError(28625, "", oFld.FldName)
            End If

            Erase FpDat
            ' The templates arrive as one comma-separated string. GatherAndMatchFpFeatures
            ' receives the resulting array and reports the matching position through lIdx.
            FpDat = Split(FpTmp, ",")

            If oFp.GatherAndMatchFpFeatures("", "", FpDat, lIdx, 0) Then
                If oFld.RtnTypeOnFpMatched = CESEnum_RtnTypeOnFpMatched.TView_UserPinYin Then
                    sTmp = oFld.RtnOnFpMatched
                Else
                    ' The return values are a comma list parallel to the templates. A match at
                    ' lIdx 2 in "a,b,c" returns "c".
                    Dim datas() As String = Split(FpFileFieldValue, ",")
                    sTmp = datas(lIdx)
                End If
            Else
                ' A failed match writes the field's configured failure text instead of raising an
                ' error.
                sTmp = oFld.RtnOnFpMatchFail
            End If
        Else 'xls rtn 文件字段
            Dim FpFileFieldValue As String = String.Empty
            Dim FpTmp As String = String.Empty
            If Not g_oEMnew.GetFpTmpFromCase(oESTmp, FpFileFieldValue, FpTmp) Then '改
                Err.Raise(g_oEMnew.ErrNumber, , g_oEMnew.ErrDescription) '改
            End If

            If Len(FpTmp) = 0 Then
                RaiseError(28625, "", oFld.FldName)
            End If

            Erase FpDat
            FpDat = Split(FpTmp, ",")

            If oFp.GatherAndMatchFpFeatures("", "", FpDat, lIdx, 0) Then
                ' For case-sourced templates, an empty value list means the fixed RtnOnFpMatched
                ' text is returned for any match.
                If FpFileFieldValue = "" Then
                    sTmp = oFld.RtnOnFpMatched
                Else
                    Dim datas() As String = Split(FpFileFieldValue, ",")
                    sTmp = datas(lIdx)
                End If
            Else
                sTmp = oFld.RtnOnFpMatchFail
            End If
        End If

        oFp = Nothing

        Dim bOrge As Boolean
        ' Events are suppressed only when the template property asks for it. bOrge is True only if
        ' DisableEvent returned True, so EnableEvent is called only in that case.
        If m_oTmpProp.DisableExlEventWhenGetFinger Then bOrge = DisableEvent()

        Dim sOrg As String = m_oOperator.value2
        ' The flag is True only while value2 is written; EH clears it if the write fails.
        m_bOnGetFingerPrintValue = True
        m_oOperator.value2 = sTmp
        m_bOnGetFingerPrintValue = False

        ' When events were left on, the method ends right after the write. Only when they were
        ' suppressed does the code run the field's triggers itself, and then only if the value
        ' changed.
        If Not m_oTmpProp.DisableExlEventWhenGetFinger Then Exit Sub

        If bOrge Then EnableEvent() : bOrge = False

        If sOrg = sTmp Then Exit Sub

        Dim oConditions As New Dictionary(Of String, String)
        Dim sAlLFields As String = String.Empty
        Dim oAllRngRefs As New Dictionary(Of String, String)
        Dim sTrigAllResult As String = String.Empty

        ' Collects the trigger conditions, fields and range references for this field, then builds
        ' them against the active range.
        GetTriggerObjs(oTab.LocalName, oFld, oConditions, sAlLFields, oAllRngRefs, sTrigAllResult, "")
        CreTriggerObjs(oConditions, sAlLFields, oAllRngRefs, sTrigAllResult, True, ActiveRng, True)

        ' m_oActV is updated to the new value only on this triggered path.
        m_oActV = sTmp
        Exit Sub

EH:
        m_bOnGetFingerPrintValue = False
        If bOrge Then EnableEvent() : bOrge = False
        EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "FingerChecked", True, False)
    End Sub

#Region "插入行列改进"

    ''' <summary>
    ''' Inserts num rows or columns at base in the table found at that position. It returns True
    ''' only when the operator insert succeeds. A False from the operator returns False, and an
    ''' exception is reported and also yields False. The Finally block restores merges, protection,
    ''' refresh, events and cell-edit mode on every path.
    ''' </summary>
    Public Function InsertRow(Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.byRow _
                                       , Optional ByVal sheetId As Integer = 0 _
                                       , Optional ByVal base As Integer = 0 _
                                       , Optional ByVal num As Integer = 1 _
                                       , Optional ByVal t As XlTable = Nothing _
                                       , Optional ByVal baseCopyToInsRng As Integer = 0 _
                                       , Optional ByVal callOnOpenCase As Boolean = False _
                                       , Optional ByVal isInBatch As Boolean = False _
                                       , Optional ByVal manualOp As Boolean = False _
                                      ) As Boolean

        '初始化
        If sheetId = 0 Then sheetId = m_oOperator.ActiveTable.SheetId
        ' A zero base means the active cell's row for row inserts, or its column otherwise.
        If base = 0 Then
            base = IIf(rcFlag = CESEnum_TabStyle.byRow, m_oOperator.ActiveCell.Row, m_oOperator.ActiveCell.Column)
        End If

        ' Each flag records whether the matching state was actually changed, so Finally restores
        ' only what this call changed.
        Dim bEnableEvent As Boolean = False
        Dim bEnableRefresh As Boolean = False
        Dim bProtectBook As Boolean = False
        Dim bForMergeCell As Boolean = False
        Dim bIsCellEdit As Boolean = False

        Try
            bIsCellEdit = m_oOperator.IsCellEdit(False)
            bEnableEvent = DisableEvent()
            bEnableRefresh = DisableRefresh()

            '不判断返回值,插入行操作应该可以一直进行下去
            bProtectBook = UnProtectBook(False)

            ' GetTabForDelRow_ finds the table at base when the caller gives none. Finding no
            ' table raises 28612.
            If t Is Nothing Then t = GetTabForDelRow_(sheetId, rcFlag, base)

            If t Is Nothing Then
                RaiseError(28612, "")
            End If

            Dim VB6_r1 As Integer
            Dim VB6_r2 As Integer
            ' RcInfo returns the allowed span for base on that sheet. A base outside it raises
            ' 28622.
            RcInfo(rcFlag, t.SheetId, base, VB6_r1, VB6_r2)
            If Not (base >= VB6_r1 And base <= VB6_r2) Then
                RaiseError(28622, "")
            End If

            '汇总行上移一行
            If (rcFlag = CESEnum_TabStyle.byRow And base = t.Rng.r1) _
                Or (rcFlag = CESEnum_TabStyle.byCol And base = t.Rng.c1) Then

                ' An insert on the table's first row or column is moved one step down or right.
                ' For example, base 4 on a table starting at row 4 becomes 5.
                base += 1
            End If

            '在最后一条记录上插入行
            Dim isInsRowOnLastRecord As Boolean = False
            ' The last-record case is not checked while a case is being opened. It changes where
            ' the new rows land and how many rows get links.
            If Not callOnOpenCase Then
                If rcFlag = CESEnum_TabStyle.byRow Then
                    isInsRowOnLastRecord = base = t.Rng.r2
                ElseIf rcFlag = CESEnum_TabStyle.byCol Then
                    isInsRowOnLastRecord = base = t.Rng.c2
                End If
            End If

            If Not isInBatch Then
                ' Merged fields are split before the insert unless a batch is running. UnMerge
                ' returns True when any field was split, so Finally merges them again.
                bForMergeCell = UnMerge(t)
            End If

            ' When the operator insert fails, the method returns False without adjusting ranges,
            ' and Finally still restores the saved state.
            If Not m_oOperator.InsertRow(rcFlag, sheetId, base, num, isInsRowOnLastRecord, baseCopyToInsRng, isInBatch) Then
                Return False
            End If

            '调整数据源(调整其他表格区域,汇总区域,约束区域,样式区域等)
            AdjustDtRng(rcFlag, sheetId, base, num, callOnOpenCase)

            '手动插入行，解锁插入行的字段
            If manualOp Then
                Dim c1 As Integer
                Dim c2 As Integer

                ' The new rows follow base when inserting on the last record. With base 5 and num
                ' 2, rows 5 to 6 are unlocked normally, and rows 6 to 7 are unlocked on the last
                ' record.
                c1 = base
                If isInsRowOnLastRecord Then c1 += 1

                c2 = base + num
                If Not isInsRowOnLastRecord Then c2 -= 1

                UnLockFldsOnInsertRc(t, rcFlag, c1, c2)
            End If

            '添加链接
            If Not (callOnOpenCase OrElse isInBatch) Then
                ' Links are re-added except while opening a case or in a batch. On the last record
                ' with no copy base, one extra row is covered, so num 2 links 3 rows.
                AddLink_InsertRow(rcFlag, sheetId, base, num + IIf(isInsRowOnLastRecord And baseCopyToInsRng = 0, 1, 0))
            End If

            Return True

        Catch exp As COMException
            ' COM errors are reported with their own code. Other exceptions are reported with
            ' -595.
            EchoError(exp, exp.ErrorCode, "插入行", AppInstance.ExcelAppHwnd)
        Catch exp As Exception
            EchoError(exp, -595, "插入行", AppInstance.ExcelAppHwnd)
        Finally
            Try
                ' Re-merging is wrapped in its own Try so that a failure there cannot skip the
                ' remaining restores.
                If bForMergeCell Then SetMerge(t)
            Catch
            End Try

            If bProtectBook Then ProtectBook()
            If bEnableRefresh Then EnableRefresh()
            If bEnableEvent Then EnableEvent()

            If bIsCellEdit Then m_oOperator.IsCellEdit(True)
        End Try

    End Function
    ''' <summary>
    ''' Unlocks each unlocked field's part of the inserted span. When rcFlag is TABSTYLE_VERTICAL,
    ''' the span is in rows and each field supplies its columns. For any other value, the span is in
    ''' columns and each field supplies its rows.
    ''' </summary>
    Private Sub UnLockFldsOnInsertRc(t As XlTable,
                                rcFlag As CESEnum_TabStyle,
                                rngFrom As Int32, rngTo As Int32)
        'isAllRc 是否为全行或列
        Dim bAllRc As Boolean = rngFrom = rngTo
        Dim c1 As Int32, c2 As Int32
        Dim r1 As Int32, r2 As Int32
        If rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
            r1 = rngFrom
            r2 = rngTo
        Else
            c1 = rngFrom
            c2 = rngTo
        End If
        For [iF] As Int32 = 1 To t.FieldNum
            With t.Item([iF])
                ' Fields that are locked, or whose formula lock is already done, are left as they
                ' are.
                If .isLock OrElse .lockeFormulaDone Then Continue For
                ' In grid tables, headMark 0 fields are never unlocked. headMark 1 fields are
                ' unlocked only for TABSTYLE_VERTICAL inserts, and headMark 2 fields only for
                ' TABSTYLE_HORIZONTAL inserts.
                If t.Style = CESEnum_TabStyle.TABSTYLE_GRID Then
                    If .headMark = 0 Then Continue For
                    If .headMark = 1 Then '合并表头的第一行在gridtable中数据插入行列时上方整体解锁否则完全不可修改。
                        If rcFlag <> CESEnum_TabStyle.TABSTYLE_VERTICAL Then Continue For
                    ElseIf .headMark = 2 Then
                        If rcFlag <> CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then Continue For
                    End If
                End If
                If rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
                    c1 = .Rng.c1
                    c2 = .Rng.c2
                Else
                    r1 = .Rng.r1
                    r2 = .Rng.r2
                End If
                ' False here unlocks the range, using the default prompt style.
                m_oOperator.SetRngLocked(.SheetId, r1, r2, c1, c2, False, bAllRc, CESEnum_SetPromptStyleType.TView_Defa)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Splits every active merged field of t and returns True if at least one was found. InsertRow
    ''' uses that result to decide whether SetMerge must run afterwards.
    ''' </summary>
    Private Function UnMerge(t As XlTable) As Boolean
        Dim f As XlField = Nothing
        UnMerge = False
        For iFld As Integer = 1 To t.FieldNum
            f = t.Item(iFld)
            With f
                If .Status AndAlso .isMerge Then
                    UnMerge = True
                    UnMerge(t.Style, f)
                End If
            End With
        Next
    End Function

    Private Sub UnMerge(style As CESEnum_TabStyle, f As XlField)
        ' The last argument tells the operator whether the field's base type is text.
        m_oOperator.UnMerge(style, f.sheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2, f.BaseType = CESEnum_BaseType.TView_Txt)
    End Sub
    ''' <summary>
    ''' Re-merges every active merged field of t, which reverses UnMerge(t) after an insert.
    ''' </summary>
    Private Sub SetMerge(t As XlTable)
        Dim f As XlField = Nothing

        For iFld As Integer = 1 To t.FieldNum
            f = t.Item(iFld)
            With f
                If .Status AndAlso .isMerge Then
                    SetMerge(f)
                End If
            End With
        Next

    End Sub
    ''' <summary>
    ''' Merges one field again, passing the range of its merge-dependency field if it has one. The
    ''' dependency is looked up by the key "F" plus the stored id. Without a dependency, zeros are
    ''' passed for its range.
    ''' </summary>
    Private Sub SetMerge(f As XlField)
        Dim t As XlTable = f.Parent
        Dim dependF As XlField = Nothing
        If f.MergeDependFld > 0 Then
            dependF = t.Item("F" & f.MergeDependFld)
        End If
        Dim dr1 = 0, dr2 = 0, dc1 = 0, dc2 = 0
        If Not dependF Is Nothing Then
            dr1 = dependF.Rng.r1
            dr2 = dependF.Rng.r2
            dc1 = dependF.Rng.c1
            dc2 = dependF.Rng.c2
        End If
        m_oOperator.SetMerge(t.Style, t.SheetId, f.Rng.r1, f.Rng.c1, f.Rng.r2, f.Rng.c2, f.LinkType <> Enum_LinkType.LinkType_none, dr1, dc1, dr2, dc2, f.BaseType = CESEnum_BaseType.TView_Txt)
        ' An active linked field has its links re-added over its whole range, because the short
        ' AddLink_byFld overload is called with zero bounds.
        If f.Status AndAlso f.LinkType <> Enum_LinkType.LinkType_none Then
            AddLink_byFld(f)
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as an active merged field's dependency field (matched by fldId) has a
    ''' formula in its top-left cell. A missing dependency, or any exception while scanning, gives
    ''' False.
    ''' </summary>
    Private Function MergeDependHasFormula(t As XlTable) As Boolean
        Dim fld As XlField, fldDepend As XlField
        fld = Nothing : fldDepend = Nothing
        Dim hasFmla As Boolean = False
        Try
            For iFld As Integer = 1 To t.FieldNum
                fld = t.Item(iFld)

                With fld
                    If .Status AndAlso .isMerge AndAlso .MergeDependFld > 0 Then
                        For iFldDp As Integer = 1 To t.FieldNum
                            fldDepend = t.Item(iFldDp)
                            If fldDepend.fldId = .MergeDependFld Then
                                hasFmla = m_oOperator.CellHasFormula(fldDepend.sheetId, fldDepend.Rng.r1, fldDepend.Rng.c1)
                                If hasFmla Then Return True
                                Exit For
                            End If
                        Next
                    End If
                End With
            Next

        Catch ex As Exception

        End Try
        Return False
    End Function
#Region "插入行处理跳转"
    ''' <summary>
    ''' Re-adds links after an insert for every active linked field in the active non-free tables on
    ''' the given sheet. In this loop, c holds the field count and r is the field index.
    ''' </summary>
    Private Sub AddLink_InsertRow(rcFlag As CESEnum_TabStyle, sheetId As Int32, base As Int32, num As Int32)
        Dim f As XlField
        '复制跳转
        Dim t As XlTable, c As Int32, r As Int32
        For Each t In m_oXlTabs
            If t.Status AndAlso t.Style <> CESEnum_TabStyle.TABSTYLE_FREE AndAlso t.SheetId = sheetId Then
                c = t.FieldNum
                For r = 1 To c
                    f = t.Item(r)
                    If f.Status AndAlso f.LinkType <> Enum_LinkType.LinkType_none Then
                        AddLink_byFld(f, rcFlag, base, num)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' 行列插入复制跳转
    ''' </summary>
    ''' <param name="f"></param>
    ''' <remarks></remarks>
    Private Sub AddLink_byFld(f As XlField, rcFlag As CESEnum_TabStyle, base As Int32, num As Int32)
        ' Decides which block of the field gets links. If rcFlag matches none of the three styles,
        ' every bound stays 0, and the next overload then uses the whole field range.
        Dim c1 As Int32, c2 As Int32
        Dim r1 As Int32, r2 As Int32
        Dim bIns As Boolean = False
        If rcFlag = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
            ' Vertical inserts cover rows base to base+num-1, and only when that span lies inside
            ' the field's rows. Base 10 with num 3 gives rows 10 to 12, which fit a field spanning
            ' rows 5 to 20.
            r1 = base
            r2 = base + num - 1
            bIns = f.Rng.r1 <= r1 And f.Rng.r2 >= r1 And f.Rng.r1 <= r2 And f.Rng.r2 >= r2
            If Not bIns Then Exit Sub
            c1 = f.Rng.c1
            c2 = f.Rng.c2
        ElseIf rcFlag = CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then
            c1 = base
            c2 = base + num - 1
            bIns = f.Rng.c1 <= c1 And f.Rng.c2 >= c1 And f.Rng.c1 <= c2 And f.Rng.c2 >= c2
            If Not bIns Then Exit Sub
            r1 = f.Rng.r1
            r2 = f.Rng.r2
        ElseIf rcFlag = CESEnum_TabStyle.TABSTYLE_FREE Then
            ' Free tables relink the field's whole range.
            r1 = f.Rng.r1 : r2 = f.Rng.r2
            c1 = f.Rng.c1 : c2 = f.Rng.c2
        End If
        AddLink_byFld(f, r1, c1, r2, c2)
    End Sub

    ''' <summary>
    ''' Adds links to the block r1..c2. Any bound passed as 0 is replaced by the field's own bound,
    ''' so calling with no bounds covers the whole field.
    ''' </summary>
    Private Sub AddLink_byFld(f As XlField, Optional r1 As Int32 = 0, Optional c1 As Int32 = 0, Optional r2 As Int32 = 0, Optional c2 As Int32 = 0)
        If r1 = 0 Then r1 = f.Rng.r1
        If r2 = 0 Then r2 = f.Rng.r2
        If c1 = 0 Then c1 = f.Rng.c1
        If c2 = 0 Then c2 = f.Rng.c2
        ' GetStyleOfLinkCellOnFld is called on the top-left cell before any link is added.
        ' SetStyleOfLinkCellOnFld is applied to the whole block afterward.
        m_oOperator.GetStyleOfLinkCellOnFld(f.sheetId, r1, c1)
        ' One AddLink spans the whole block only on non-PPk hosts, for unmerged fields, when
        ' MergeLink is set. Otherwise each cell gets its own link. Read-only workbooks or items,
        ' and locked fields, get the non-editable prompt style.
        If AppInstance.Host <> CESEnum_ESClientHostType.TView_PPk AndAlso Not f.isMerge AndAlso TmpProp.MergeLink Then
            '标准跳转规则产生的跳转，在打开文件时通常已经增加了跳转，如果再增加一层可能会导致默认值重复设置的问题
            '如字段跳转取自身值，刷新时，如果外围已存在跳转，会将主动产生的外围跳转取自身值，则会弹出一个提示框，提示用户重复，用户取消的话就设置默认失败(取自身值的跳转包含了设置默认值的操作)
            m_oOperator.AddLink(f.sheetId, r1, c1,
                                "", "", False, True, r2, c2, IIf(m_bReadOnly OrElse m_bWiIsReadOnly OrElse f.isLock, CESEnum_SetPromptStyleType.TView_NoneEditInExc, CESEnum_SetPromptStyleType.TView_Defa))
        Else
            For ir As Int32 = r1 To r2
                For ic As Int32 = c1 To c2
                    m_oOperator.AddLink(f.sheetId, ir, ic,
                                     "", "", False, True, 0, 0, IIf(m_bReadOnly OrElse m_bWiIsReadOnly OrElse f.isLock, CESEnum_SetPromptStyleType.TView_NoneEditInExc, CESEnum_SetPromptStyleType.TView_Defa))
                Next
            Next
        End If

        '设置跳转样式为工具栏设置
        m_oOperator.SetStyleOfLinkCellOnFld(f.sheetId, r1, c1, r2, c2)
    End Sub


#End Region

#End Region

    ''' <summary>
    ''' For each table, finds every field's position in the workbook file and rebuilds the field and
    ''' table ranges from the results. With changedStatus, field and table Status, FieldCount,
    ''' FldsList and cell locks are updated too. Without it, only tables whose fields were all found
    ''' get new ranges.
    ''' </summary>
    Friend Sub RefreshFieldWithFile(Optional ByVal changedStatus As Boolean = True, Optional ByVal extRows As Boolean = True)
        Dim bExtended As Boolean
        Dim bFound As Boolean = False
        For iTab As Integer = 1 To m_oXlTabs.Count()
            Dim oTab As XlTable = m_oXlTabs.Item(iTab)
            Dim orgRecNum As Integer = oTab.RecNum
            Dim fldCount As Integer = 0
            Dim sFlds As String = ""
            Dim minR1 As Integer = 0
            Dim minC1 As Integer = 0
            Dim maxR2 As Integer = 0
            Dim maxC2 As Integer = 0
            bExtended = False
            For iFld As Integer = 1 To oTab.FieldNum
                Dim oFld As XlField = oTab.Item(iFld)
                Dim r1 As Integer = oFld.Rng.r1
                Dim c1 As Integer = oFld.Rng.c1
                Dim r2 As Integer = oFld.Rng.r2
                Dim c2 As Integer = oFld.Rng.c2
                ' setFldRCByXlsFile receives the current range in r1..c2 and bExtended along with
                ' the field id. Its Boolean result says whether the field was found.
                bFound = m_oOperator.setFldRCByXlsFile(oTab.SheetId, oFld.fldId, r1, c1, r2, c2, oTab.Style, extRows, bExtended)
                If changedStatus Then
                    oFld.Status = bFound
                End If
                If bFound Then
                    fldCount += 1
                    With oFld
                        .InitRng(r1, c1, r2, c2)
                        ' A zero minimum means none has been recorded yet, so the first found
                        ' field sets it. The four values end as the bounding box of the found
                        ' fields.
                        If minR1 = 0 Or .Rng.r1 < minR1 Then minR1 = .Rng.r1
                        If minC1 = 0 Or .Rng.c1 < minC1 Then minC1 = .Rng.c1
                        If .Rng.r2 > maxR2 Then maxR2 = .Rng.r2
                        If .Rng.c2 > maxC2 Then maxC2 = .Rng.c2
                        ' The found fields' LocalNames build the comma list that becomes the
                        ' table's FldsList.
                        PubFunc.AppItemToList(.LocalName, sFlds, ",", False)
                        If changedStatus Then
                            ' Found fields are locked. The whole-row-or-column flag is set only
                            ' for free tables.
                            m_oOperator.SetRngLocked(.sheetId, .Rng.r1, .Rng.r2, .Rng.c1, .Rng.c2, True, oTab.Style = CESEnum_TabStyle.TABSTYLE_FREE, CESEnum_SetPromptStyleType.TView_Defa)
                        End If
                    End With
                End If
            Next
            If changedStatus Then
                ' Vertical tables align rows (minR1 to maxR2, own columns); horizontal tables
                ' align columns (minC1 to maxC2, own rows).
                If oTab.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL OrElse oTab.Style = CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then
                    For iFld As Integer = 1 To oTab.FieldNum
                        Dim oFld As XlField = oTab.Item(iFld)
                        If oFld.Status Then
                            If oTab.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
                                oFld.InitRng(minR1, oFld.Rng.c1, maxR2, oFld.Rng.c2)
                            Else
                                oFld.InitRng(oFld.Rng.r1, minC1, oFld.Rng.r2, maxC2)
                            End If
                        End If
                    Next
                End If
            End If
            If changedStatus Then
                oTab.FieldCount = fldCount
                oTab.FldsList = sFlds
                ' A table with no found fields is switched off. Otherwise its range becomes the
                ' bounding box.
                If fldCount = 0 Then
                    oTab.Status = False
                Else
                    oTab.InitRng(minR1, minC1, maxR2, maxC2)
                End If
            ElseIf fldCount = oTab.FieldNum Then
                oTab.InitRng(minR1, minC1, maxR2, maxC2)
                If oTab.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
                    For iFld As Integer = 1 To oTab.FieldNum
                        With oTab.Item(iFld)
                            .InitRng(.Rng.r1, .Rng.c1, oTab.Rng.r2, .Rng.c2)
                        End With
                    Next
                ElseIf oTab.Style = CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then
                    For iFld As Integer = 1 To oTab.FieldNum
                        With oTab.Item(iFld)
                            .InitRng(.Rng.r1, .Rng.c1, .Rng.r2, oTab.Rng.c2)
                        End With
                    Next
                End If
            End If
            ' RecNum is compared before and after the range updates. When the table grew or shrank
            ' and bExtended is set, other tables' fields on the same sheet are shifted by the
            ' difference.
            If orgRecNum <> oTab.RecNum Then
                If bExtended Then
                    For iOther As Integer = 1 To m_oXlTabs.Count()
                        Dim oOther As XlTable = m_oXlTabs.Item(iOther)
                        If oOther.TabId = oTab.TabId Then Continue For
                        If oOther.SheetId <> oTab.SheetId Then Continue For
                        For iFld As Integer = 1 To oOther.FieldNum
                            With oOther.Item(iFld)
                                ' Only fields below the table (vertical) or to its right
                                ' (horizontal) move. RecNum going from 3 to 5 moves a field at
                                ' rows 20–22 to rows 22–24.
                                If .Rng.r1 > oTab.Rng.r1 AndAlso oTab.Style = CESEnum_TabStyle.TABSTYLE_VERTICAL Then
                                    .InitRng(.Rng.r1 + oTab.RecNum - orgRecNum, .Rng.c1, .Rng.r2 + oTab.RecNum - orgRecNum, .Rng.c2)
                                ElseIf .Rng.c1 > oTab.Rng.c1 AndAlso oTab.Style = CESEnum_TabStyle.TABSTYLE_HORIZONTAL Then
                                    .InitRng(.Rng.r1, .Rng.c1 + oTab.RecNum - orgRecNum, .Rng.r2, .Rng.c2 + oTab.RecNum - orgRecNum)
                                End If
                            End With
                        Next
                    Next
                End If
            End If
        Next
    End Sub
End Class
