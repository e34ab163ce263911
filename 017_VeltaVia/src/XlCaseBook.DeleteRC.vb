' Deletes rows or columns from a table in the workbook and keeps dependent data in step with the
' sheet. DeleteRC either splits the table's current selection into "start:count" ranges or takes
' an explicit start and count. It validates every range, removes any sub-table merge, and deletes
' through m_oOperator. It then shifts the picture and lock records in the local database and
' adjusts data ranges. It records the change for shared documents and re-links new rows or
' columns. Trigger objects are rebuilt later on the operator's posted queue.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Threading

Partial Friend Class XlCaseBook
    Inherits XlBook

    '删除行(列)
    'rcFlag: 枚举：2=删除行，3=删除列
    '@base: 表单所在行(列)序号(因为插入时这行下面的行会下移，所以插入第一行时，新行后面的行会下移)。
    '       将插入第一行时，@base可以置0
    'delNum：要删除的行（列）数
    'sheetId:表单所在的sheet的ID号(如果是全表的截取可能直接定位不到表单，需要通过sheet定位到全表)
    '               当全表截取下会自动拓展的行(列)的表达式需要用到表单(全表)的行定义
    'callByUpdStack:标识该行(列)删除是否由更新栈回调发起的，若是则 保证不会再次追加到更新栈。
    Friend Function DeleteRC(Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.s_row, Optional ByVal base As Int32 = 0, Optional ByVal delNum As Int32 = 0, Optional ByVal t As XlTable = Nothing, Optional ByVal sheetId As Int32 = 0, Optional ByVal manualOp As Boolean = False, Optional ByVal callByUpdStack As Boolean = False) As Boolean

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

        ' The later sections read m_err, events, refresh and protection state, so the error state
        ' is reset and those settings are switched off before any sheet change.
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

        ' A base of 0 means the selection of the given or active table decides what is deleted.
        ' Otherwise base and delNum name one explicit block.
        If base = 0 Then

            If t Is Nothing Then t = m_oActT

            If t Is Nothing Then
                Call ErrorControl.RaiseError(28613, "")
            End If

            ' For a cross table, orgBase holds the table's first row (column-style) or first
            ' column (row-style) and is passed to the operator's delete.
            If t.IsCross Then
                If t.Style = CESEnum_TabStyle.s_col Then
                    orgBase = t.Rng.r1
                ElseIf t.Style = CESEnum_TabStyle.s_row Then
                    orgBase = t.Rng.c1
                End If
            End If

            '判断是否能完成删除
            succ = m_oOperator.DeleteRCSelection(rcFlag, t.Rng.r1, t.Rng.r2, t.Rng.c1, t.Rng.c2, rngRS)

            ' Each rngRS item is a "start:count" string filled by DeleteRCSelection.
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

                ' The range start must lie inside the span that RcInfo reports, from rowStart to
                ' r3.
                If Not (r1 >= rowStart And r1 <= r3) Then
                    Call ErrorControl.RaiseError(28622, "")
                End If

            Next

            ' b1 and b2 are the table's first and last row, or first and last column, in the
            ' deletion direction.
            b1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r1, t.Rng.c1))
            b2 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))

            '撤销相关的子表拆分
            isChangeMerge = UnMerge(t)

            ' Ranges are deleted from last to first, so deleting one range cannot shift the start
            ' of a range still waiting.
            For rng = rngCount To 1 Step -1
                r1 = CInt(Split(CStr(rngRS.Item(rng)), ":")(0))
                todel = CInt(Split(CStr(rngRS.Item(rng)), ":")(1))
                addedR = False
                addedC = False
                r2 = r1
                ' The deletion start is clamped to the table's first row or column. For example,
                ' r1=3 with b1=5 starts at 5. relateR2 likewise stops at b2.
                r2 = CInt(Max(r2, b1)) '真正的删除行(列)的开始
                relateR1 = r1
                relateR2 = CInt(Min(r1 + todel - 1, b2))
                '删除行(列)
                succ = m_oOperator.DeleteRC(rcFlag, t.SheetId, r2, todel, b1, b2, orgBase, addedR, addedC, srcSheetIdx, _isAdjustDtRng)

                '更新本地库中图片和链接的位置
                DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, relateR1, relateR2, todel, b2)

                '处理 新增\删除行引起的 插入行时是否包括标题行
                If addedR And r2 = b1 Then r2 = r2 + 1
                ' When the operator added a row or column at the boundary, r2 is moved off it so
                ' that later uses point past the added one.
                If addedC And r2 = b2 Then r2 = r2 - 1

                ' The added flags stay True once any range reports an addition.
                If Not isAdded_R Then isAdded_R = addedR
                If Not isAdded_C Then isAdded_C = addedC

                If todel > 0 Then
                    deleted = deleted + todel
                    ' The table's end moves up by each deleted count. Later clamps and the next
                    ' iteration's b2 then refer to the shrunken table.
                    b2 = b2 - todel
                End If

                If r2 > b2 Then r2 = b2
            Next
        Else '如果按照行拆分，不考虑多个子表同时拆分的特殊情况
            deleted = delNum

            ' With no table given, the sheet id and base are used to find the table that holds the
            ' position.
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
            ' The start is clamped to the table's first row or column, as in the selection path.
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
            ' The count is negated so that AdjustDtRng shrinks data ranges from r2 by the number
            ' deleted.
            Call AdjustDtRng(rcFlag, t.SheetId, r2, deleted * -1, False)

            ' Deletions replayed from the update stack are not pushed again, so a replayed change
            ' is not recorded twice.
            If Me.EnableShareDoc AndAlso (Not callByUpdStack) Then
                Dim rng As New XlRng
                rng.sheetIdx = t.SheetId

                ' For a row deletion the range starts at row r2, or r2+1 when a column was added,
                ' and at the table's first column. A column deletion mirrors this. For example,
                ' with r2=7 and no addition, the row case gives r1=7 and c1 set to the table's c1.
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
            ' The bounds are read again from the table's range after the deletion, so the whole
            ' current band of b2-b1+1 rows or columns is re-linked.
            b1 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r1, t.Rng.c1))
            b2 = CInt(IIf(rcFlag = CESEnum_TabStyle.s_row, t.Rng.r2, t.Rng.c2))
            Call AddLink_InsertRow(rcFlag, t.SheetId, b1, b2 - b1 + 1)
            ' Form controls start at b1 when a row was added and at b2 otherwise. The count is 1
            ' per kind of addition, so it is 2 when both a row and a column were added.
            Call AddFormControl_InsertRow(rcFlag, t.SheetId, CInt(IIf(isAdded_R, b1, b2)), CInt(IIf(isAdded_R, 1, 0) + IIf(isAdded_C, 1, 0)))
        End If


        ' A failed operator delete skips the True result but still runs the shared cleanup below.
        If Not succ Then GoTo ErrH

        '触发按钮
        If manualOp Then
            '逻辑上不需要和C表的操作交叠执行，故采用异步方式进行刷新，可以省下一个渲染周期的时间
            ProcTriggerObjsOnDeleteRCAsync(t, rcFlag, relateR1, relateR2)
        End If

        ' Only this path returns True. Every other path reaches ErrH with the default False.
        DeleteRC = True

ErrH:
        ' Cleanup continues past its own errors. Each setting is restored only if this call
        ' changed it.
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
        ' The error is shown to the user, then Resume ErrH runs the cleanup so the function
        ' returns False instead of raising.
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "Delete rows", True, False)
        Resume ErrH


    End Function

    '@功能：本表发生行列位置调整时，处理监视位置、随机类系统函数表达处rng对象位置
    '@parameter flag 1:插行/删除行；2：插列/删除列
    Private Sub ProcTriggerObjsOnDeleteRCAsync(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Integer, ByVal delRngR2 As Integer)
        ' The closure captures the table and range, and the callback's state argument is unused.
        Dim cb As SendOrPostCallback = Sub(state As Object)
                                           ProcTriggerObjsOnDeleteRC(t, rcFlag, delRngR1, delRngR2)
                                       End Sub
        gModule.g_oOperator.Post(cb, Nothing, True)
    End Sub

    '20090302 修改,因为如果删行最后位置，不一定换行
    Private Sub ProcTriggerObjsOnDeleteRC(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Integer, ByVal delRngR2 As Integer)
        ' Invalid or non-positive bounds end the call quietly, because it runs later on the posted
        ' queue.
        If t Is Nothing Then Return
        If delRngR1 <= 0 Then Return
        If delRngR2 <= 0 Then Return
        Dim delRgn As XlRng
        Dim objDic,
            expOrgObjSet As Dictionary(Of String, String)
        Dim sExpOrgs,
            sCurrLocalName,
            pCellRngAddr As String
        Dim i As Integer
        Try

            delRgn = New XlRng

            sExpOrgs = ""

            '20130603,需要考虑表格行列调整
            pCellRngAddr = ""

            ' A row deletion covers rows delRngR1 to delRngR2 across the table's full width. A
            ' column deletion covers the table's full height. A cross table picks between the two
            ' by rcFlag.
            If t.Style = CESEnum_TabStyle.byRow OrElse (t.Style = CESEnum_TabStyle.cross AndAlso rcFlag = CESEnum_TabStyle.byRow) Then
                delRgn.SetRng(delRngR1, t.Rng.c1, delRngR2, t.Rng.c2, t.SheetId)

            ElseIf t.Style = CESEnum_TabStyle.byCol OrElse (t.Style = CESEnum_TabStyle.cross AndAlso rcFlag = CESEnum_TabStyle.byCol) Then
                delRgn.SetRng(t.Rng.r1, delRngR1, t.Rng.r2, delRngR2, t.SheetId)
            Else
                '跨行、跨列，未实现；
                Return
            End If

            objDic = New Dictionary(Of String, String)
            expOrgObjSet = New Dictionary(Of String, String)

            '按列表，调整依附于线性字段的单元自动计算公式及表样锁等
            sCurrLocalName = ""
            ' Field indices run from 1. Each field adds its trigger objects to the shared
            ' dictionaries and sExpOrgs, which CreTriggerObjs then rebuilds against delRgn.
            For i = 1 To t.FieldNum
                GetTriggerObjs(t.LocalName, t.Item(i), objDic, sExpOrgs, expOrgObjSet, sCurrLocalName, t.LocalName)
            Next


            CreTriggerObjs(objDic, sExpOrgs, expOrgObjSet, sCurrLocalName, True, delRgn)

        Catch ex As Exception
            ' Errors are reported and not rethrown, so a failure here cannot reach DeleteRC, which
            ' has already returned.
            ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        End Try
    End Sub

    Private Sub DeleteRc_updatePicLinkInLocalDB(ByVal rcFlag As CESEnum_TabStyle, ByVal sh As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal deletedRowNumber As Integer, ByVal bottomRC As Integer)
        Dim sKey As String
        Dim sSql As String
        Dim destR1 As Integer
        Dim sBook As String
        ' The key column holds the row or column position of the stored record, chosen by the
        ' deletion direction.
        sKey = CStr(IIf(rcFlag = CESEnum_TabStyle.byRow, "ci_n_r", "ci_n_c"))
        ' Single quotes in the book name are doubled so that it stays one SQL string literal.
        sBook = Replace(m_sKk, "'", "''")
        sSql = "delete from ci_md_Pic where bookname='" & sBook & "' and sheetid=" & sh & "and " & sKey & ">=" & r1 & " and " & sKey & "<=" & r2
        m_oDbaLocal.ExecSql(sSql)
        ' The same filter is reused on the lock table by swapping the table name, so both tables
        ' lose the records in r1 to r2.
        sSql = Replace(sSql, "ci_md_Pic", "de_md_locksheet")
        m_oDbaLocal.ExecSql(sSql)
        ' With no positive deleted count and records below r2, the records from r2 to bottomRC
        ' shift by the span size. For example, r1=4 and r2=6 shift them up by 3.
        If deletedRowNumber <= 0 AndAlso r2 < bottomRC Then
            '如果此时是同表撤消，可能需要重新解锁表头区域锁定;
            destR1 = r2 - r1 + 1
            sSql = "update ci_md_Pic set " & sKey & "=" & sKey & " -" & destR1 & " where bookname='" & sBook & "' and sheetid=" & sh & "and " & sKey & ">=" & r2 & " and " & sKey & "<=" & bottomRC
            m_oDbaLocal.ExecSql(sSql)
            sSql = Replace(sSql, "ci_md_Pic", "de_md_locksheet")
            m_oDbaLocal.ExecSql(sSql)
        Else
            ' Otherwise every record at or after r2 shifts up by the deleted count, with no upper
            ' bound.
            sSql = "update ci_md_Pic set " & sKey & "=" & sKey & " -" & deletedRowNumber & " where bookname='" & sBook & "' and sheetid=" & sh & "and " & sKey & ">=" & r2
            m_oDbaLocal.ExecSql(sSql)
            sSql = Replace(sSql, "ci_md_Pic", "de_md_locksheet")
            m_oDbaLocal.ExecSql(sSql)
        End If
    End Sub


End Class
