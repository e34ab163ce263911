Option Explicit On
Imports System.Threading
Imports ADODB
Imports ESCore
Imports CLDBCommon
Imports ESFpCore
Imports ESDm

Partial Friend Class XlCaseBook
    Inherits XlBook


    '具有本案的LOAD KEY



    '删除行(列)
    'rcFlag: 枚举：2=删除行，3=删除列
    '@base: 表单所在行(列)序号(因为插入时这行下面的行会下移，所以插入第一行时，新行后面的行会下移)。
    '       将插入第一行时，@base可以置0
    'delNum：要删除的行（列）数
    'sheetId:表单所在的sheet的ID号(如果是全表的截取可能直接定位不到表单，需要通过sheet定位到全表)
    '               当全表截取下会自动拓展的行(列)的表达式需要用到表单(全表)的行定义
    'callByUpdStack:标识该行(列)删除是否由更新栈回调发起的，若是则 保证不会再次追加到更新栈。
    Friend Function DeleteRC(Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.s_row, Optional ByVal base As Int32 = 0, Optional ByVal delNum As Int32 = 0, Optional ByVal t As XlTable = Nothing, Optional ByVal sheetId As Int32 = 0, Optional ByVal manualOp As Boolean = False, Optional ByVal callByUpdStack As Boolean = False) As Boolean

        ' Returns True only when the delete completes. base = 0 deletes the lines chosen by
        ' DeleteRCSelection within t, or within the active table; otherwise delNum lines are
        ' deleted from base.
        Dim isProtect As Boolean
        Dim eventDisabled As Boolean
        Dim refreshDisabled As Boolean
        Dim r1 As Int32
        Dim r2 As Int32
        Dim r3 As Int32
        Dim isChangeMerge As Boolean

        Dim deleted As Int32
        Dim todel As Int32
        Dim b1 As Int32
        Dim b2 As Int32
        Dim succ As Boolean
        Dim isAdded_R As Boolean
        Dim isAdded_C As Boolean
        Dim addedR As Boolean
        Dim addedC As Boolean

        Dim orgBase As Int32

        Dim rowStart As Int32

        Dim relateR1 As Int32
        Dim relateR2 As Int32

        Dim srcSheetIdx As Int32 '在多附件下用到

        Dim rngRS As Collection
        Dim rngCount As Int32

        Dim _isAdjustDtRng As Int32

        m_err.Reset()

        '获取拆分信息
        rngRS = New Collection
        isChangeMerge = False
        On Error GoTo ErrH1
        '关闭更新和刷新
        eventDisabled = DisableEvent()
        refreshDisabled = DisableRefresh()
        isProtect = UnProtectBook(False)
        orgBase = 0

        If base = 0 Then

            If t Is Nothing Then t = m_oActT

            If t Is Nothing Then
                Call ErrorControl.RaiseError(28613, "")
            End If

            ' For cross tables the operator also gets the table's first row (column style) or
            ' first column (row style); otherwise it gets 0.
            If t.IsCross Then
                If t.Style = CESEnum_TabStyle.s_col Then
                    orgBase = t.Rng.r1
                ElseIf t.Style = CESEnum_TabStyle.s_row Then
                    orgBase = t.Rng.c1
                End If
            End If

            '判断是否能完成删除
            succ = m_oOperator.DeleteRCSelection(rcFlag, t.Rng.r1, t.Rng.r2, t.Rng.c1, t.Rng.c2, rngRS)

            m_oOperator.ShowAllData(t.SheetId)
            rngCount = rngRS.Count
            '检查一下预删除区域的合法性
            For rng = rngCount To 1 Step -1

                r1 = CInt(Split(CStr(rngRS.Item(rng)), ":")(0))
                todel = CInt(Split(CStr(rngRS.Item(rng)), ":")(1))

                Call CanDeleteRC(rcFlag, t.SheetId, r1, todel)

                rowStart = 0
                r3 = 0

                RcInfo(rcFlag, t.SheetId, r1, rowStart, r3)

                ' The start must fall inside the line span that RcInfo returns.
                If Not (r1 >= rowStart And r1 <= r3) Then
                    Call ErrorControl.RaiseError(28622, "")
                End If

            Next

            b1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r1, t.Rng.c1))
            b2 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))

            '撤销相关的子表拆分
            isChangeMerge = UnMerge(t)

            ' b2 shrinks by each count, so later iterations clamp against the table's current
            ' bottom. relateR2 clamps the end to it: r1=5, todel=3, b2=6 gives 6.
            For rng = rngCount To 1 Step -1
                r1 = CInt(Split(CStr(rngRS.Item(rng)), ":")(0))
                todel = CInt(Split(CStr(rngRS.Item(rng)), ":")(1))
                addedR = False
                addedC = False
                r2 = r1
                r2 = CInt(Max(r2, b1)) '真正的删除行(列)的开始
                relateR1 = r1
                relateR2 = CInt(Min(r1 + todel - 1, b2))
                '删除行(列)
                succ = m_oOperator.DeleteRC(rcFlag, t.SheetId, r2, todel, b1, b2, orgBase, addedR, addedC, srcSheetIdx, _isAdjustDtRng)

                '更新本地库中图片和链接的位置
                DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, relateR1, relateR2, todel, b2)

                '处理 新增\删除行引起的 插入行时是否包括标题行
                If addedR And r2 = b1 Then r2 = r2 + 1
                If addedC And r2 = b2 Then r2 = r2 - 1

                ' Once any range reports an added row or column, the flag stays set.
                If Not isAdded_R Then isAdded_R = addedR
                If Not isAdded_C Then isAdded_C = addedC

                If todel > 0 Then
                    deleted = deleted + todel
                    b2 = b2 - todel
                End If

                If r2 > b2 Then r2 = b2
            Next
        Else '如果按照行拆分，不考虑多个子表同时拆分的特殊情况
            deleted = delNum

            If t Is Nothing And sheetId > 0 Then
                t = GetTabForDelRow_(sheetId, rcFlag, base)
            End If

            If t Is Nothing Then
                Call ErrorControl.RaiseError(28614, "")
            End If
            '获取变化前数据区必须显示所有数据
            m_oOperator.ShowAllData(t.SheetId)

            If t.IsCross Then
                If t.Style = CESEnum_TabStyle.s_col Then
                    orgBase = t.Rng.r1
                ElseIf t.Style = CESEnum_TabStyle.s_row Then
                    orgBase = t.Rng.c1
                End If
            End If

            b1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r1, t.Rng.c1))
            b2 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))
            ' A base before the table's first line is clamped to that line.
            r2 = CInt(Max(base, b1))


            '检查是否能删除指定行列
            CanDeleteRC(rcFlag, t.SheetId, r2, deleted)

            rowStart = 0
            r3 = 0

            RcInfo(rcFlag, t.SheetId, r2, rowStart, r3)

            If Not (r2 >= rowStart And r2 <= r3) Then
                Call ErrorControl.RaiseError(28622, "")
            End If

            isChangeMerge = UnMerge(t)

            relateR1 = r2
            relateR2 = CInt(Min(r2 + deleted - 1, b2))

            succ = m_oOperator.DeleteRC(rcFlag, t.SheetId, r2, deleted, b1, b2, orgBase, isAdded_R, isAdded_C, srcSheetIdx, _isAdjustDtRng)

            DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, relateR1, relateR2, deleted, b2)

            If isAdded_R And r2 = b1 Then r2 = r2 + 1
            If isAdded_C And r2 = b2 Then r2 = r2 - 1
        End If

        If deleted > 0 Then
            ' The negative count shrinks the data ranges.
            Call AdjustDtRng(rcFlag, t.SheetId, r2, deleted * -1, False)

            ' Deletes replayed from the update stack are not appended again, so each change is
            ' recorded once.
            If Me.EnableShareDoc AndAlso (Not callByUpdStack) Then
                Dim rng As New XlRng
                rng.sheetIdx = t.SheetId

                ' For row deletes, the range starts at the first deleted row (one further if a
                ' column was added) in the table's first column. Column deletes swap the roles.
                rng.r1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, IIf(isAdded_C, r2 + 1, r2), t.Rng.r1))
                rng.c1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.c1, IIf(isAdded_C, r2 + 1, r2)))



                Dim updInfo As New tUpdInfo
                updInfo.UpdOp = EnumUpdOp.DeleteRC
                updInfo.Rng = rng
                updInfo.tSty = rcFlag
                updInfo.NofInsOrDel = deleted

                m_oUpdStack.Add(updInfo)

            End If
        End If


        '为删除后出现的新行或新列添加链路
        If isAdded_R Or isAdded_C Then
            ' The bounds are re-read because the table range has changed. The control count is 1
            ' for each direction that gained a line, so 0 to 2.
            b1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r1, t.Rng.c1))
            b2 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))
            Call AddLink_InsertRow(rcFlag, t.SheetId, b1, b2 - b1 + 1)
            Call AddFormControl_InsertRow(rcFlag, t.SheetId, CInt(IIf(isAdded_R, b1, b2)), CInt(IIf(isAdded_R, 1, 0) + IIf(isAdded_C, 1, 0)))
        End If


        ' A failed delete skips the triggers and returns False; the cleanup below still runs.
        If Not succ Then GoTo ErrH

        '触发按钮
        If manualOp Then
            '逻辑上不需要和C表的操作交叠执行，故采用异步方式进行刷新，可以省下一个渲染周期的时间
            ProcTriggerObjsOnDeleteRCAsync(t, rcFlag, relateR1, relateR2)
        End If

        DeleteRC = True

' This is reached on success, on failure and after ErrH1. Merges, refresh, events and protection
' are restored only if this call changed them.
ErrH:
        On Error Resume Next

        If isChangeMerge Then
            Call SetMerge(t)
        End If


        If refreshDisabled Then
            EnableRefresh()
        End If

        If eventDisabled Then EnableEvent()

        If isProtect Then ProtectBook(0)

        rngRS = Nothing
        Exit Function


ErrH1:
        ' Errors are reported here instead of raised. The function then returns False through the
        ' cleanup.
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "Delete rows", True, False)
        Resume ErrH


    End Function

    ''' <summary>
    ''' The trigger refresh is posted through g_oXlMain. The lambda captures the table and the
    ''' bounds.
    ''' </summary>
    Private Sub ProcTriggerObjsOnDeleteRCAsync(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Int32, ByVal delRngR2 As Int32)

        Dim proc As New SendOrPostCallback(Sub() Me.ProcTriggerObjsOnDeleteRC(t, rcFlag, delRngR1, delRngR2))
        g_oXlMain.Invoke(proc, Nothing, True)

    End Sub

    Private Sub ProcTriggerObjsOnDeleteRC(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Int32, ByVal delRngR2 As Int32)
        If t Is Nothing Then Exit Sub

        ' A bound of 0 or less means nothing was recorded as deleted, so there are no triggers to
        ' fire.
        If delRngR1 <= 0 Then Exit Sub
        If delRngR2 <= 0 Then Exit Sub

        Dim i As Int32
        Dim conditionFormula As String
        Dim changedRng As XlRng
        Dim condObjs As Dictionary(Of String, String)
        Dim updObjs As Dictionary(Of String, String)
        Dim condFields As String
        Dim updFields As String

        Try
            changedRng = New XlRng
            conditionFormula = ""
            condFields = ""

            ' The changed range covers the deleted lines across the full width (or height) of the
            ' table. For s_both, the delete direction decides which.
            If t.Style = CESEnum_TabStyle.s_row OrElse (t.Style = CESEnum_TabStyle.s_both AndAlso rcFlag = CESEnum_TabStyle.s_row) Then
                Call changedRng.SetRng(delRngR1, t.Rng.c1, delRngR2, t.Rng.c2, t.SheetId)
            ElseIf t.Style = CESEnum_TabStyle.s_col OrElse (t.Style = CESEnum_TabStyle.s_both AndAlso rcFlag = CESEnum_TabStyle.s_col) Then
                Call changedRng.SetRng(t.Rng.r1, delRngR1, t.Rng.r2, delRngR2, t.SheetId)
            Else
                '不是单表，不支持多行截取
                Exit Sub
            End If

            condObjs = New Dictionary(Of String, String)
            updObjs = New Dictionary(Of String, String)
            updFields = ""

            For i = 1 To t.FieldNum
                GetTriggerObjs(t.LocalName, t(i), condObjs, condFields, updObjs, updFields, t.LocalName)
            Next

            CreTriggerObjs(condObjs, condFields, updObjs, updFields, True, changedRng, True)

        Catch ex As Exception
            Call ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        End Try

    End Sub

    '删除行列后对本地数据库中图片和链接位置的修改
    Private Sub DeleteRc_updatePicLinkInLocalDB(ByVal rcFlag As CESEnum_TabStyle, ByVal sh As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal deletedRowNumber As Int32, ByVal bottomRC As Int32)
        Dim rc As String
        Dim sql As String
        Dim kk As String

        rc = CStr(IIf(rcFlag = CESEnum_TabStyle.s_row, "r", "c"))
        kk = Replace(m_sKk, "'", "''")

        sql = "delete from case_pic"
        sql = sql & " where kk = '" & kk & "' and sh = " & sh & " and " & rc & " >= " & r1 & " and " & rc & " <= " & r2
        Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
        ' The table name is swapped by text replacement, so keep a space on both sides of case_pic
        ' in these statements; without it the case_link statement silently repeats the case_pic
        ' one.
        sql = Replace(sql, " case_pic ", " case_link ")
        Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)

        ' With no deleted count, records are shifted up by the span r1..r2, and only up to
        ' bottomRC. Example: r1=4, r2=6, bottomRC=10 moves 7..10 to 4..7. With a count, everything
        ' past r2 moves up by that count, with no upper bound.
        If deletedRowNumber <= 0 AndAlso r2 < bottomRC Then
            Dim rowOffset As Int32
            rowOffset = r2 - r1 + 1
            sql = "update case_pic set " & rc & " = " & rc & " - " & rowOffset
            sql = sql & " where kk = '" & kk & "' and sh = " & sh & " and " & rc & " > " & r2 & " and " & rc & " <= " & bottomRC
            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            sql = Replace(sql, " case_pic ", " case_link ")
            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
        Else
            sql = "update case_pic set " & rc & " = " & rc & " - " & deletedRowNumber
            sql = sql & " where kk = '" & kk & "' and sh = " & sh & " and " & rc & " > " & r2

            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            sql = Replace(sql, " case_pic ", " case_link ")
            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
        End If

    End Sub

    '刷新表单数据
    Private Sub ShowData_n_(ByRef t As XlTable, Optional ByVal callOnOpenCase As Boolean = False, Optional ByVal flds As String = "", Optional ByVal formulaFlds As String = "", Optional ByRef startRn As Int32 = 1, Optional ByVal lockFlds As String = "", Optional ByRef recordNum As Int32 = 0, Optional ByVal orderBy As String = "", Optional ByVal delBlankRows As Boolean = False, Optional ByVal clearFlds As Boolean = False, Optional ByVal isNullLock As Boolean = False, Optional ByVal isUnLock As Boolean = False, Optional ByVal baseIsLast As Boolean = False, Optional ByVal setFormulaVal As Boolean = False, Optional ByVal appendUpdStack As Boolean = False)
        ' startRn is advanced by the number of records written, so repeated calls append.
        ' recordNum returns the record count and is left unchanged when the result is empty.
        Dim isCalStop As Boolean '自动计算是不是已停
        Dim srs As CLDBCommon.IESRecordset = Nothing

        isCalStop = False


        Try

            Dim goon As Boolean
            Dim bound As Int32

            ' When an order is given, pictures and links are re-placed in one pass after the rows
            ' instead of per record.
            goon = Not String.IsNullOrEmpty(orderBy)


            srs = ShowData_getRs(t, flds, False, goon, 0, 0, orderBy)

            ' Refresh is turned off before the eof check. Finally turns it back on and restarts
            ' calculation, even on an early exit.
            isCalStop = DisableRefresh()

            If srs.eof Then Exit Sub

            '得到记录总数
            recordNum = srs.rowCount

            '得到字段数
            bound = srs.fieldCount

            Dim sty As CESEnum_TabStyle = t.Style

            Dim delta As Int32
            ' This is the number of lines needed beyond the table. Example: startRn=1,
            ' recordNum=5, RecNum=3 gives 2 lines to insert. A negative value means there are
            ' surplus lines.
            delta = startRn + recordNum - 1 - t.RecNum
            If delta > 0 Then '先插入行
                Dim base As Int32

                base = CInt(IIf(sty = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))
                ' A mid-table fill steps back one line, unless the table holds 2 or fewer records
                ' or baseIsLast is set.
                If startRn < t.RecNum And Not (t.RecNum <= 2) AndAlso Not baseIsLast Then
                    base = base - 1 '如果在中间插入，不能套用表头行的格式
                End If

                If Not InsertRow(sty, t.SheetId, base, delta, t, 0, callOnOpenCase, False, False, False) Then Exit Sub
            Else
                If delBlankRows And delta < 0 Then '删除空行
                    ' Surplus lines are removed from the bottom: with the bottom at 20 and delta
                    ' -3, 3 lines are deleted starting at 18.
                    If Not DeleteRC(t.Style, CInt(IIf(t.Style = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2) + delta + 1), delta * -1, t, 0, False, False) Then Exit Sub
                End If
            End If

            EnableRefresh()

            DisableRefresh()

            ' Calculation stays on when the merge dependencies contain formulas. Finally restarts
            ' it in both cases.
            If Not MergeDependHasFormula(t) Then
                '为了优化速度，在刷新数据时，先关闭计算
                Call m_oOperator.AutoCalStop()
            End If

            Dim i As Int32
            Dim fldName As String
            Dim fldRng As XlRng
            Dim fld As XlField

            ' RS_s is indexed (field, record), both from 0.
            Dim RS_s As Object(,)
            Dim updPicLink As Boolean
            Dim canFill As Boolean
            Dim r As Int32
            Dim isUnmerged As Boolean

            '先取消字段的合并单元格
            For i = 0 To bound - 1
                fldName = srs.fieldName(i)
                fld = t(fldName)

                canFill = Not (fld Is Nothing)
                If canFill Then
                    canFill = fld.Status
                End If

                If canFill AndAlso fld.isMerge Then
                    fldRng = fld.Rng
                    UnMerge(sty, fld)
                    isUnmerged = True
                End If
            Next

            '获取数据
            RS_s = CType(srs.GetRows(0, 0, False), Object(,))


            ' The values cache is filled only for loads of more than one record, which go through
            ' SetRngVal_n_. Finally always clears it.
            If recordNum > 1 Then
                Call m_oOperator.SetTableValsCache(RS_s)
            End If


            updPicLink = False
            '按字段逐列赋值
            For r = 0 To bound - 1
                '遍历所有的单元，刷新数据
                fldName = srs.fieldName(r)
                fld = t(fldName)

                canFill = Not (fld Is Nothing)
                If canFill Then
                    canFill = fld.Status
                End If

                If Not canFill Then Continue For

                Dim baseType As CESEnum_BaseType
                baseType = fld.BaseType

                Dim fmFlds As Boolean
                Dim lcFlds As Boolean
                Dim unlockFld As Boolean

                fmFlds = InList_(fldName, formulaFlds, ",")
                If Len(lockFlds) > 0 Then
                    lcFlds = InList_(fldName, lockFlds, ",")
                Else
                    lcFlds = False
                End If
                unlockFld = isUnLock AndAlso Not lcFlds

                '首先要判断是否有图片、链接的更新
                If baseType = CESEnum_BaseType.s_pic Or baseType = CESEnum_BaseType.s_link Or fld.FldSpecial Or fld.isUrl Then
                    updPicLink = True '有图片或链接
                    ' A special field that is not a picture, link or URL needs the per-row refresh
                    ' only if a style row (r = 0) exists for it in case_format.
                    If fld.FldSpecial AndAlso baseType <> CESEnum_BaseType.s_pic AndAlso baseType <> CESEnum_BaseType.s_link AndAlso Not fld.isUrl Then
                        '检查是否存在风格
                        Dim TmpSQL As String = "select  _ROWID_ as rowId from  case_format where kk = '" & Replace(m_sKk, "'", "''") & "' and rtfId = " & fld.fldId & " and r = 0"
                        Dim tmpSrs As CLDBCommon.IESRecordset = m_oDbaLocal.ExecQuery(TmpSQL, Nothing, Nothing)
                        Using tmpSrs
                            If tmpSrs.eof Then
                                updPicLink = False
                            End If
                        End Using
                    End If


                    Dim existTrans As Boolean
                    existTrans = m_oDbaLocal.inTrans
                    ' The transaction is opened only here when no outer one exists. The same
                    ' updPicLink test guards both begin and commit, so they stay paired.
                    If Not existTrans Then
                        '如果外部（批过程）已经开了事务，这里不再开启事务
                        If updPicLink Then
                            Call m_oDbaLocal.BeginTrans()
                        End If
                    End If

                    ' Count how many records reference each number. A number used by 3 records
                    ' gets 2 extra copies, so each row has its own record. Empty values are
                    ' ignored.
                    If baseType = CESEnum_BaseType.s_pic Or baseType = CESEnum_BaseType.s_link Then
                        Dim d As New Dictionary(Of String, Int32)
                        Dim count As Int32 = 1
                        For count = 1 To recordNum
                            Dim no As Object = RS_s(r, count - 1)
                            If String.IsNullOrEmpty(CStr(no)) Then
                                '空值不进入计算
                                Continue For
                            End If
                            If d.ContainsKey(CStr(no)) Then
                                d(CStr(no)) = d(CStr(no)) + 1
                            Else
                                d.Add(CStr(no), 1)
                            End If
                        Next
                        For Each no As String In d.Keys
                            If d(no) > 1 Then
                                '同一编号被多行引用时，复制出多余的记录
                                Call DumpPic(fld, no, d(no) - 1)
                            End If
                        Next

                    End If

                    For j = 1 To recordNum
                        Dim v As Object
                        v = RS_s(r, j - 1)


                        If clearFlds Then '清空
                            fldRng = GetXlRngOnFld_(fld, t.Style, 1, j + startRn - 1, 1, 0)
                            Call Rule_clearRng(0, fldRng, False, True, True, False, False, False)
                        End If

                        If updPicLink Then
                            If Not goon Then
                                Call Rule_refreshPicOrLink(t, fld, CStr(v), j + startRn - 1, 0, "")
                            End If

                            If fld.FldSpecial Then
                                Call Rule_refreshFldSpecial(t, fld, j + startRn - 1, 0)
                            End If
                        End If

                        RS_s(r, j - 1) = v
                    Next

                    If goon Then
                        Call Rule_refreshPicOrLink_ReOrd(t, fld, RS_s, startRn)
                    End If

                    If Not existTrans Then
                        If updPicLink Then
                            Call m_oDbaLocal.CommitTrans()
                        End If
                    End If

                End If

                Dim wr2 As XlRng
                wr2 = GetXlRngOnFld_(fld, t.Style, recordNum, startRn, 0, 1)
                Dim opOpened As Boolean
                '应该是计算模式为工作模式并且是第一次赋值的时候才需要计算
                opOpened = callOnOpenCase And Not (m_oTmpProp.LockFormula AndAlso IIf(IsReadonly, m_oTmpProp.CalculationFormula, m_oTmpProp.CalculationFormulaUpd))

                If recordNum = 1 Then
                    ' VB binds And before Or. The cell is locked when the field is in lockFlds and
                    ' either the case is opening or the field has no link, and always when the
                    ' field is not local.
                    Call m_oOperator.setRngVal_1(RS_s(r, 0), wr2.sheetIdx, wr2.r1, wr2.c1, baseType, opOpened, fmFlds, (callOnOpenCase Or fld.LinkType = Enum_LinkType.e_noLink) And lcFlds Or Not fld.locType = CESEnum_LocType.e_local, isNullLock, unlockFld)
                    If appendUpdStack Then
                        'append upd stack
                        Call ProcFldChangeForShareDoc(wr2.r1, wr2.c1, wr2.r1, wr2.c1, fld, t, Nothing)
                    End If
                Else
                    Call m_oOperator.SetRngVal_n_(wr2.sheetIdx, wr2.r1, wr2.c1, wr2.r2, wr2.c2, r, t.Style, baseType, False, fld.l, opOpened, fmFlds, (callOnOpenCase Or fld.LinkType = Enum_LinkType.e_noLink) And lcFlds Or Not fld.locType = CESEnum_LocType.e_local, 1, 1, True, isNullLock, unlockFld, setFormulaVal)
                    If appendUpdStack Then
                        'append upd stack
                        Call ProcFldChangeForShareDoc(wr2.r1, wr2.c1, wr2.r2, wr2.c2, fld, t, Nothing)
                    End If
                End If
            Next


            ' Only fields that are fillable and merged are re-merged, matching the ones undone
            ' above.
            If isUnmerged Then
                '恢复字段的合并单元格
                For i = 0 To bound - 1
                    fld = t(srs.fieldName(i))
                    canFill = Not (fld Is Nothing)
                    If canFill Then
                        canFill = fld.Status
                    End If

                    If canFill AndAlso fld.isMerge Then
                        Call SetMerge(fld)
                    End If
                Next
            End If

            '全数据更新后记录的条目 = 在记录的条目 + 新纪录的条目
            startRn = startRn + recordNum
        Catch ex As Exception
            Call ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        Finally

            If Not srs Is Nothing Then srs.Dispose()

            '退出时再次打开刷新
            If isCalStop Then
                Call EnableRefresh()
            End If

            m_oOperator.ClearTableValsCache()
            Call m_oOperator.AutoCalStart()

        End Try
    End Sub

    ''' <summary>
    ''' Both quoted values have their quotes doubled before they go into the SQL text.
    ''' </summary>
    Private Sub DumpPic(ByVal f As XlField, ByVal no As String, ByVal num As Int32)
        Dim sql As String
        Dim ds As IESRecordset
        Dim tab As String
        Dim kk As String

        no = no.Replace("'", "''")
        kk = Replace(m_sKk, "'", "''")
        tab = CStr(IIf(f.BaseType = CESEnum_BaseType.s_pic, "case_pic", "case_link"))
        sql = "select count(1) from  " & tab & " where kk = '" & kk & "' and rtfId = " & f.fldId & " and r = 0 and c = 0 and no = '" & no & "' and state = 1"
        ds = m_oDbaLocal.ExecQuery(sql, Nothing, Nothing)
        Using ds
            ' Copies are made only when exactly one live record (state=1, r=0, c=0) exists; with
            ' none or several, nothing is inserted. Each insert copies a single row through limit
            ' 1.
            If ds.fieldsInt(0, 0) = 1 Then
                '复制一个
                sql = "insert into " & tab & " select * from " & tab & " where kk = '" & kk & "' and rtfId = " & f.fldId & " and r = 0 and c = 0 and no = '" & no & "' and state = 1  limit 1"
                While num > 0
                    Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
                    num = num - 1
                End While
            End If
        End Using
    End Sub

End Class
