' Deletes rows or columns from a table in the workbook and keeps the local database records of
' pictures and links positioned in step with the sheet. It also refreshes a table from a
' recordset, writing the values into its cells. DeleteRC suspends events, screen refresh and book
' protection. It validates every block to delete, unmerges the table and deletes each block
' through m_oOperator. It then shifts the case_pic and case_link rows and adjusts the data ranges,
' and its L0 block restores whatever it suspended. ShowData_n_ grows the table with InsertRow or
' trims it through DeleteRC, writes each field column, and uses DumpPic to copy picture or link
' records that several rows share. These methods share m_oOperator, the local database m_oDbaLocal
' and the key m_sKk.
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



    '功能：删除行;
    'rcFlag=1:按行删除;=2:按列删除
    '标记是否弹窗调用
    '@return True=删除成功False=删除失败  
    Friend Function DeleteRC(Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.byRow, Optional ByVal base As Integer = 0, Optional ByVal delNum As Integer = 0, Optional ByVal t As XlTable = Nothing, Optional ByVal sheetId As Integer = 0, Optional ByVal manualOp As Boolean = False) As Boolean
        ' Passed to EchoError at L1 so the reported error names this procedure.
        Const PROC_NAME As String = "DeleteRc"
        m_err.Reset()
        Dim succeed As Boolean
        Dim bDsp As Boolean
        Dim bFreezePN As Boolean
        Dim bUnMerge As Boolean
        Dim bProtect As Boolean
        Dim i As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim NewBase As Integer
        Dim avUsedRng As Integer
        Dim zUsedRng As Integer
        Dim cleanR1 As Integer
        Dim cleanR2 As Integer
        Dim nRcNum As Integer
        Dim continueR1 As Integer
        Dim continueR2 As Integer
        Dim nRet1 As Integer
        Dim nRet2 As Integer
        Dim bRcDelUP As Boolean
        Dim bRcDelDOWN As Boolean
        Dim bAnyDelUP As Boolean
        Dim bAnyDelDOWN As Boolean
        Dim c As New Collection

        bUnMerge = False
        ' Any runtime error from here on, including those thrown by ErrorControl.RaiseError, jumps
        ' to L1. L1 reports the error and resumes at L0, so the function returns False and the
        ' cleanup still runs.
        On Error GoTo L1
        ' Each flag records whether this call changed that state, so L0 restores only what was
        ' actually suspended here.
        bDsp = DisableEvent()
        bFreezePN = DisableRefresh()
        bProtect = UnProtectBook(False)

        ' A base of 0 means the blocks come from m_oOperator.GetSkRcInfo2 for the table. Any other
        ' base means an explicit start position with delNum positions.
        If base = 0 Then
            'rcFlag=1:按行删除;=2:按列删除
            If t Is Nothing Then
                ' With no table passed in, the active table m_oActT is used.
                t = m_oActT
            End If
            If t Is Nothing Then
                Call ErrorControl.RaiseError(28613)
            End If
            '支持连续删除
            succeed = m_oOperator.GetSkRcInfo2(rcFlag, t.Rng.r1, t.Rng.r2, t.Rng.c1, t.Rng.c2, c)
            '剔除要删除的公式及验证的点
            For i = c.Count To 1 Step -1
                ' Each item of c is a "start.count" string. For example, "12.3" gives t1 = 12 and
                ' t2 = 3, a block covering positions 12 to 14.
                t1 = CInt(Split(c(i), ".")(0))
                t2 = CInt(Split(c(i), ".")(1))
                ' Its return value is not used; anything it raises goes to L1.
                CanDeleteRC(rcFlag, t.SheetId, t1, t2)

                ' RcInfo fills cleanR1 and cleanR2 with the range that contains t1. They are
                ' zeroed first so a stale bound from the previous item cannot pass the check
                ' below.
                cleanR1 = 0
                cleanR2 = 0
                Call RcInfo(rcFlag, t.SheetId, t1, cleanR1, cleanR2)
                ' This loop checks every block before anything is unmerged or deleted, so a single
                ' failing block aborts the whole deletion with the sheet untouched.
                If Not (t1 >= cleanR1 And t1 <= cleanR2) Then
                    '2012-11-13,现在修改情况按撤消后行列调整处理，这里面经常出问题
                    ErrorControl.RaiseError(28622)
                End If
            Next

            '2012-10-24,批注、备注等列宽调整问题，把界限放宽到表格首行，2012-10-30,底边界限也要放宽到表格末行
            avUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r1, t.Rng.c1))
            ' avUsedRng and zUsedRng are the first and last row (or column) of the table, and they
            ' bound every deletion below.
            zUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2))

            '2.先 UNMERGE
            bUnMerge = UnMerge(t)

            ' Walks c from its last item to its first. When the blocks are listed in ascending
            ' order, later blocks are removed before earlier ones, so the start positions still to
            ' be processed are not shifted.
            For i = c.Count To 1 Step -1
                t1 = CInt(Split(c(i), ".")(0))
                t2 = CInt(Split(c(i), ".")(1))

                bRcDelUP = False
                bRcDelDOWN = False

                ' The start is clamped to the table's first position. For example, t1 = 3 with a
                ' table starting at 5 gives NewBase = 5.
                NewBase = t1
                '2.1.是否有区域进出上移
                NewBase = CInt(Max(NewBase, avUsedRng))
                '2.2.是否有区域进出下移
                continueR1 = t1
                ' The end is clamped to the table's current last position. For example, t1 = 12,
                ' t2 = 3 and zUsedRng = 13 give continueR2 = 13 rather than 14.
                continueR2 = CInt(Min(t1 + t2 - 1, zUsedRng))

                ' The up/down flags and nRet1/nRet2 are read back as outputs. Because succeed is
                ' overwritten on each pass, only the last block's result reaches the final check.
                succeed = m_oOperator.DeleteRc(rcFlag, t.SheetId, NewBase, t2, avUsedRng, zUsedRng, bRcDelUP, bRcDelDOWN, nRet1, nRet2)

                '@purpose 	If updating a target Workbook metadata table, or user data table, the trigger should work finely;
                '@purpose 	If updating a local metadata table, the trigger does not work, 
                '@purpose and we need manually handle the local metadate according to user's local workbook context.
                Call DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, continueR1, continueR2, t2, zUsedRng)
                ' If the deletion reported the top edge and the base sits on it, the base moves
                ' one inward. For example, NewBase = avUsedRng = 5 becomes 6.
                If (bRcDelUP And NewBase = avUsedRng) Then NewBase = NewBase + 1
                If (bRcDelDOWN And NewBase = zUsedRng) Then NewBase = NewBase - 1

                ' These are sticky ORs, so any block that reported an edge keeps the flag set for
                ' the link handling after the loop.
                If Not bAnyDelUP Then bAnyDelUP = bRcDelUP
                If Not bAnyDelDOWN Then bAnyDelDOWN = bRcDelDOWN

                ' The total count grows and the table end shrinks, so the next block is clamped to
                ' the reduced table. For example, zUsedRng = 20 and t2 = 3 give 17.
                If t2 > 0 Then
                    nRcNum = nRcNum + t2
                    zUsedRng = zUsedRng - t2
                End If
                ' Keeps NewBase inside the shrunken table for AdjustDtRng below.
                If NewBase > zUsedRng Then NewBase = zUsedRng
            Next
        Else
            ' In the explicit path the count comes straight from delNum.
            nRcNum = delNum
            If t Is Nothing And sheetId > 0 Then
                ' When only a sheet is known, the table is looked up from the sheet, direction and
                ' position.
                t = GetTabForDelRow_(sheetId, rcFlag, base)
            End If
            If t Is Nothing Then
                Call ErrorControl.RaiseError(28614)
            End If

            '支持连续删除
            avUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r1, t.Rng.c1))
            zUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2))
            ' Clamps the requested base to the table's first row or column, as in the other path.
            NewBase = CInt(Max(base, avUsedRng))

            ' As in the other path, the check precedes UnMerge, so a failure leaves the sheet
            ' unchanged.
            CanDeleteRC(rcFlag, t.SheetId, NewBase, nRcNum)

            cleanR1 = 0
            cleanR2 = 0
            Call RcInfo(rcFlag, t.SheetId, NewBase, cleanR1, cleanR2)

            ' The base must lie inside the range RcInfo reports for it, or error 28622 sends
            ' control to L1.
            If Not (NewBase >= cleanR1 And NewBase <= cleanR2) Then
                '2012-11-13,现在修改情况按撤消后行列调整处理，这里面经常出问题
                ErrorControl.RaiseError(28622)
            End If
            bUnMerge = UnMerge(t)

            continueR1 = NewBase
            ' For example, NewBase = 8, nRcNum = 4 and zUsedRng = 10 give continueR2 = 10, not 11.
            continueR2 = CInt(Min(NewBase + nRcNum - 1, zUsedRng))

            ' Here the edge flags are written directly into bAnyDelUP and bAnyDelDOWN, because
            ' this path makes only one call.
            succeed = m_oOperator.DeleteRc(rcFlag, t.SheetId, NewBase, nRcNum, avUsedRng, zUsedRng, bAnyDelUP, bAnyDelDOWN, nRet1, nRet2)

            Call DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, continueR1, continueR2, nRcNum, zUsedRng)
            If (bAnyDelUP And NewBase = avUsedRng) Then NewBase = NewBase + 1
            If (bAnyDelDOWN And NewBase = zUsedRng) Then NewBase = NewBase - 1

        End If

        If nRcNum > 0 Then
            ' The data ranges are shifted once by the negated total. For example, 3 deleted
            ' positions give -3, starting at NewBase. In the multi-block path NewBase is the value
            ' left by the last pass.
            Call AdjustDtRng(rcFlag, t.SheetId, NewBase, nRcNum * -1, False)
        End If

        If bAnyDelUP Or bAnyDelDOWN Then    '20121030,批注 备注不能插行 操作过后不进行处理 插入行不是操作后删除里面的内容
            ' The bounds are re-read from t.Rng because the deletion and AdjustDtRng may have
            ' changed them.
            avUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r1, t.Rng.c1))
            zUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2))
            ' Links are re-added at the first position when the top edge was hit, otherwise at the
            ' last. The count is 1 or 2, depending on how many edges were hit.
            AddLink_InsertRow(rcFlag, t.SheetId, CInt(IIf(bAnyDelUP, avUsedRng, zUsedRng)), CInt(IIf(bAnyDelUP, 1, 0) + IIf(bAnyDelDOWN, 1, 0)))
        End If

        If succeed Then
            'bRcDelUP 和 bRcDelDOWN 在删除LocalName为空的对象时，永远为假，无论哪种情况，需要调用
            'ProcTriggerObjsOnDeleteRC，因为需要检查，光标是否位于应用了业务规则的单元格上。
            If manualOp Then
                ' Trigger objects are processed only for user-initiated deletions, and only when
                ' the delete reported success.
                ProcTriggerObjsOnDeleteRCAsync(t, rcFlag, continueR1, continueR2)
            End If
            DeleteRC = True
        End If

L0:
        ' Resume Next lets every restore step run even if an earlier one fails.
        On Error Resume Next
        ' The merge state and the suspended settings are restored only when their flags show this
        ' call changed them.
        If bUnMerge Then Call SetMerge(t)    '复位合并标记：MERGE
        If bFreezePN Then Call EnableRefresh()    '复位冻结标记：FreezePanes
        If bDsp Then Call EnableEvent()    '复位事件 DISP
        If bProtect Then Call ProtectBook(0) '复位保护
        c = Nothing
        Exit Function
L1:
        ' The error is reported, then Resume L0 clears it and runs the cleanup, leaving DeleteRC
        ' at its default False.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, PROC_NAME, True)
        Resume L0
    End Function

    Private Sub ProcTriggerObjsOnDeleteRCAsync(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Int32, ByVal delRngR2 As Int32)

        ' The lambda captures the table and the deleted span. g_oXlMain.Invoke runs it instead of
        ' this method calling ProcTriggerObjsOnDeleteRC inline.
        Dim proc As New SendOrPostCallback(Sub() Me.ProcTriggerObjsOnDeleteRC(t, rcFlag, delRngR1, delRngR2))
        g_oXlMain.Invoke(proc, Nothing, True)

    End Sub

    Private Sub ProcTriggerObjsOnDeleteRC(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Int32, ByVal delRngR2 As Int32)
        ' Nothing is done without a table or with a non-positive span, which covers the zero
        ' defaults of continueR1 and continueR2.
        If t Is Nothing Then Exit Sub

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

            ' For row-style tables, and both-style tables deleting rows, the changed range is the
            ' deleted rows across all table columns. For example, rows 8 to 10 in columns 2 to 6
            ' give (8,2)-(10,6).
            If t.Style = CESEnum_TabStyle.s_row OrElse (t.Style = CESEnum_TabStyle.s_both AndAlso rcFlag = CESEnum_TabStyle.s_row) Then
                Call changedRng.SetRng(delRngR1, t.Rng.c1, delRngR2, t.Rng.c2, t.SheetId)
            ElseIf t.Style = CESEnum_TabStyle.s_col OrElse (t.Style = CESEnum_TabStyle.s_both AndAlso rcFlag = CESEnum_TabStyle.s_col) Then
                ' The column case mirrors the row case: the deleted columns across all the table's
                ' rows.
                Call changedRng.SetRng(t.Rng.r1, delRngR1, t.Rng.r2, delRngR2, t.SheetId)
            Else
                '不是单表，不支持多行截取
                Exit Sub
            End If

            condObjs = New Dictionary(Of String, String)
            updObjs = New Dictionary(Of String, String)
            updFields = ""

            ' Trigger objects and field lists are collected for every field into the shared
            ' dictionaries and strings.
            For i = 1 To t.FieldNum
                GetTriggerObjs(t.LocalName, t(i), condObjs, condFields, updObjs, updFields, t.LocalName)
            Next

            ' Triggers are created once for all collected objects over the changed range.
            CreTriggerObjs(condObjs, condFields, updObjs, updFields, True, changedRng, True)

        Catch ex As Exception
            ' Errors are reported and swallowed, so the caller is not interrupted.
            Call ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        End Try

    End Sub

    '删除行列后对本地数据库中图片和链接位置的修改
    Private Sub DeleteRc_updatePicLinkInLocalDB(ByVal rcFlag As CESEnum_TabStyle, ByVal sh As Int32, ByVal r1 As Int32, ByVal r2 As Int32, ByVal deletedRowNumber As Int32, ByVal bottomRC As Int32)
        Dim rc As String
        Dim sql As String
        Dim kk As String

        ' Picks the database column that holds the position, r for rows and c for columns.
        rc = CStr(IIf(rcFlag = CESEnum_TabStyle.s_row, "r", "c"))
        ' Single quotes are doubled so the key fits inside the SQL string literal.
        kk = Replace(m_sKk, "'", "''")

        sql = "delete from case_pic"
        ' Removes picture records whose position falls inside the deleted span r1 to r2 on this
        ' sheet.
        sql = sql & " where kk = '" & kk & "' and sh = " & sh & " and " & rc & " >= " & r1 & " and " & rc & " <= " & r2
        Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
        ' The same statement is reused for links. The replacement relies on the table name
        ' appearing with a space on each side.
        sql = Replace(sql, " case_pic ", " case_link ")
        Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)

        ' With no positive count and a span above bottomRC, records after the span shift up by the
        ' span width, up to bottomRC. For example, r1 = 5 and r2 = 7 give an offset of 3, so
        ' position 8 becomes 5.
        If deletedRowNumber <= 0 AndAlso r2 < bottomRC Then
            Dim rowOffset As Int32
            rowOffset = r2 - r1 + 1
            sql = "update case_pic set " & rc & " = " & rc & " - " & rowOffset
            sql = sql & " where kk = '" & kk & "' and sh = " & sh & " and " & rc & " > " & r2 & " and " & rc & " <= " & bottomRC
            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            sql = Replace(sql, " case_pic ", " case_link ")
            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
        Else
            ' Otherwise every record past r2 shifts by the count, with no upper limit. For
            ' example, 2 deleted with r2 = 6 moves 9 to 7.
            sql = "update case_pic set " & rc & " = " & rc & " - " & deletedRowNumber
            sql = sql & " where kk = '" & kk & "' and sh = " & sh & " and " & rc & " > " & r2

            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
            sql = Replace(sql, " case_pic ", " case_link ")
            Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
        End If

    End Sub

    '刷新表单数据
    Private Sub ShowData_n_(ByRef t As XlTable, Optional ByVal callOnOpenCase As Boolean = False, Optional ByVal flds As String = "", Optional ByVal formulaFlds As String = "", Optional ByRef startRn As Int32 = 1, Optional ByVal lockFlds As String = "", Optional ByRef recordNum As Int32 = 0, Optional ByVal orderBy As String = "", Optional ByVal delBlankRows As Boolean = False, Optional ByVal clearFlds As Boolean = False, Optional ByVal isNullLock As Boolean = False, Optional ByVal isUnLock As Boolean = False, Optional ByVal baseIsLast As Boolean = False, Optional ByVal setFormulaVal As Boolean = False, Optional ByVal appendUpdStack As Boolean = False)
        Dim isCalStop As Boolean '自动计算是不是已停
        Dim srs As CLDBCommon.IESRecordset = Nothing
        Dim ownTrans As Boolean = False

        isCalStop = False


        Try

            Dim goon As Boolean
            Dim bound As Int32

            ' A non-empty orderBy selects the reordering path for pictures and links after each
            ' field's loop, instead of refreshing them row by row.
            goon = Not String.IsNullOrEmpty(orderBy)


            srs = ShowData_getRs(t, flds, False, goon, 0, 0, orderBy)

            isCalStop = DisableRefresh()

            ' Exit Sub inside Try still runs Finally, which disposes srs, restores refresh, clears
            ' the cache and calls AutoCalStart.
            If srs.eof Then Exit Sub

            '得到记录总数
            recordNum = srs.rowCount

            '得到字段数
            bound = srs.fieldCount

            Dim sty As CESEnum_TabStyle = t.Style

            Dim delta As Int32
            ' delta is the number of positions needed beyond the current records. For example,
            ' startRn = 3, recordNum = 5 and RecNum = 4 give 3 to insert, and a negative value
            ' means surplus.
            delta = startRn + recordNum - 1 - t.RecNum
            If delta > 0 Then '先插入行
                Dim base As Int32

                ' New rows are inserted at the table's last position.
                base = CInt(IIf(sty = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))
                ' When inserting in the middle, the base steps back one. Tables with at most 2
                ' records, or callers passing baseIsLast, keep the last position.
                If startRn < t.RecNum And Not (t.RecNum <= 2) AndAlso Not baseIsLast Then
                    base = base - 1 '如果在中间插入，不能套用表头行的格式
                End If

                ' A failed insert stops the refresh, and Finally still restores state.
                If Not InsertRow(sty, t.SheetId, base, delta, t, 0, callOnOpenCase, False, False, False) Then Exit Sub
            Else
                If delBlankRows And delta < 0 Then '删除空行
                    ' Surplus positions are removed from the end. For example, r2 = 20 and delta =
                    ' -3 delete 3 positions starting at 18.
                    If Not DeleteRC(t.Style, CInt(IIf(t.Style = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2) + delta + 1), delta * -1, t, 0, False, False) Then Exit Sub
                End If
            End If

            EnableRefresh()

            DisableRefresh()

            ' Automatic calculation is stopped only without merge-dependent formulas, but
            ' AutoCalStart in Finally runs either way.
            If Not MergeDependHasFormula(t) Then
                '为了优化速度，在刷新数据时，先关闭计算
                Call m_oOperator.AutoCalStop()
            End If

            Dim i As Int32
            Dim fldName As String
            Dim fldRng As XlRng
            Dim fld As XlField

            Dim RS_s As Object(,)
            Dim updPicLink As Boolean
            Dim canFill As Boolean
            Dim r As Int32
            Dim isUnmerged As Boolean

            '先取消字段的合并单元格
            For i = 0 To bound - 1
                ' Unmerging happens before any value is written. isUnmerged remembers whether
                ' re-merging is needed at the end.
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


            If recordNum > 1 Then
                ' The bulk writer reads multi-record values from this cache, which Finally clears.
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

                ' Formula and lock membership are tested against comma-separated field lists. An
                ' empty lockFlds locks nothing.
                fmFlds = InList_(fldName, formulaFlds, ",")
                If Len(lockFlds) > 0 Then
                    lcFlds = InList_(fldName, lockFlds, ",")
                Else
                    lcFlds = False
                End If
                ' Unlocking applies only to fields that are not in the lock list.
                unlockFld = isUnLock AndAlso Not lcFlds

                '首先要判断是否有图片、链接的更新
                If baseType = CESEnum_BaseType.s_pic Or baseType = CESEnum_BaseType.s_link Or fld.FldSpecial Or fld.isUrl Then
                    updPicLink = True '有图片或链接
                    ' Special fields that are neither picture, link nor URL count as picture/link
                    ' work only when case_format holds an r = 0 row for the field.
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


                    ' A transaction is opened only when none is active and there is work to do.
                    ' ownTrans tells Catch to roll back only its own transaction.
                    Dim existTrans As Boolean
                    existTrans = m_oDbaLocal.inTrans
                    If Not existTrans Then
                        '如果外部（批过程）已经开了事务，这里不再开启事务
                        If updPicLink Then
                            Call m_oDbaLocal.BeginTrans()
                            ownTrans = True
                        End If
                    End If

                    ' Counts the rows that use each non-empty number. For example, "A", "A", "B",
                    ' "A" gives A = 3, so DumpPic makes 2 extra copies.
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

                    ' Each record maps to sheet position j + startRn - 1. For example, startRn = 4
                    ' and j = 1 give position 4.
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

                    ' The reorder path works on the whole value column at once.
                    If goon Then
                        Call Rule_refreshPicOrLink_ReOrd(t, fld, RS_s, startRn)
                    End If

                    ' Commits only a transaction opened in this pass.
                    If Not existTrans Then
                        If updPicLink Then
                            Call m_oDbaLocal.CommitTrans()
                            ownTrans = False
                        End If
                    End If

                End If

                Dim wr2 As XlRng
                ' The target range covers recordNum records of the field, starting at startRn.
                wr2 = GetXlRngOnFld_(fld, t.Style, recordNum, startRn, 0, 1)
                Dim opOpened As Boolean
                '应该是计算模式为工作模式并且是第一次赋值的时候才需要计算
                opOpened = callOnOpenCase And Not (m_oTmpProp.LockFormula AndAlso IIf(IsReadonly, m_oTmpProp.CalculationFormula, m_oTmpProp.CalculationFormulaUpd))

                If recordNum = 1 Then
                    ' And binds tighter than Or, so the cell locks when (on open or no-link) and
                    ' the field is listed, or whenever the field is not local.
                    Call m_oOperator.setRngVal_1(RS_s(r, 0), wr2.sheetIdx, wr2.r1, wr2.c1, baseType, opOpened, fmFlds, (callOnOpenCase Or fld.LinkType = Enum_LinkType.e_noLink) And lcFlds Or Not fld.locType = CESEnum_LocType.e_local, isNullLock, unlockFld)
                    ' Adds the written cell range to the update stack for the shared document.
                    If appendUpdStack Then
                        'append upd stack
                        Call ProcFldChangeForShareDoc(wr2.r1, wr2.c1, wr2.r1, wr2.c1, fld, t, Nothing)
                    End If
                Else
                    ' Passes the column index r instead of values, matching the cache filled when
                    ' recordNum > 1.
                    Call m_oOperator.SetRngVal_n_(wr2.sheetIdx, wr2.r1, wr2.c1, wr2.r2, wr2.c2, r, t.Style, baseType, False, fld.l, opOpened, fmFlds, (callOnOpenCase Or fld.LinkType = Enum_LinkType.e_noLink) And lcFlds Or Not fld.locType = CESEnum_LocType.e_local, 1, 1, True, isNullLock, unlockFld, setFormulaVal)
                    If appendUpdStack Then
                        'append upd stack
                        Call ProcFldChangeForShareDoc(wr2.r1, wr2.c1, wr2.r2, wr2.c2, fld, t, Nothing)
                    End If
                End If
            Next


            ' Re-merges only fields that were fillable and merged, mirroring the unmerge loop.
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
            ' Rolls back only a transaction this method opened, leaving any caller's transaction
            ' alone.
            If ownTrans Then
                Call m_oDbaLocal.RollbackTrans()
            End If
            Call ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        Finally

            If Not srs Is Nothing Then srs.Dispose()

            '退出时再次打开刷新
            If isCalStop Then
                ' Refresh is re-enabled only if this method's DisableRefresh turned it off.
                Call EnableRefresh()
            End If

            m_oOperator.ClearTableValsCache()
            Call m_oOperator.AutoCalStart()

        End Try
    End Sub

    ''' <summary>
    ''' Copies a picture or link record so that several rows sharing one number each get their own
    ''' record.
    ''' </summary>
    Private Sub DumpPic(ByVal f As XlField, ByVal no As String, ByVal num As Int32)
        Dim sql As String
        Dim ds As IESRecordset
        Dim tab As String
        Dim kk As String

        no = no.Replace("'", "''")
        kk = Replace(m_sKk, "'", "''")
        ' The field's type selects the table: case_pic for pictures, case_link otherwise.
        tab = CStr(IIf(f.BaseType = CESEnum_BaseType.s_pic, "case_pic", "case_link"))
        sql = "select count(1) from  " & tab & " where kk = '" & kk & "' and rtfId = " & f.fldId & " and r = 0 and c = 0 and no = '" & no & "' and state = 1"
        ds = m_oDbaLocal.ExecQuery(sql, Nothing, Nothing)
        Using ds
            ' Copies are made only when exactly one active template record (r = 0, c = 0, state =
            ' 1) matches. A count of 0 or 2 inserts nothing.
            If ds.fieldsInt(0, 0) = 1 Then
                '复制一个
                sql = "insert into " & tab & " select * from " & tab & " where kk = '" & kk & "' and rtfId = " & f.fldId & " and r = 0 and c = 0 and no = '" & no & "' and state = 1  limit 1"
                ' Each execution inserts one copy because of limit 1. For example, num = 2 runs
                ' the insert twice.
                While num > 0
                    Call m_oDbaLocal.ExecSql(sql, Nothing, Nothing, False, Nothing)
                    num = num - 1
                End While
            End If
        End Using
    End Sub

End Class
