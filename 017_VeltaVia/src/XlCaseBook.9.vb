Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Threading

Partial Friend Class XlCaseBook
    Inherits XlBook

    '功能：删除行;
    'rcFlag=1:按行删除;=2:按列删除
    '标记是否弹窗调用
    '@return True=删除成功False=删除失败  
    Friend Function DeleteRC(Optional ByVal rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.byRow, Optional ByVal base As Integer = 0, Optional ByVal delNum As Integer = 0, Optional ByVal t As XlTable = Nothing, Optional ByVal sheetId As Integer = 0, Optional ByVal manualOp As Boolean = False) As Boolean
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
        On Error GoTo L1
        ' The prior states are kept so that L0 can restore exactly what was changed.
        bDsp = DisableEvent()
        bFreezePN = DisableRefresh()
        bProtect = UnProtectBook(False)

        ' With base = 0 the spans come from the engine for the whole table. Otherwise delNum items
        ' are deleted from base.
        If base = 0 Then
            'rcFlag=1:按行删除;=2:按列删除
            If t Is Nothing Then
                t = m_oActT
            End If
            If t Is Nothing Then
                Call ErrorControl.RaiseError(28613)
            End If
            '支持连续删除
            succeed = m_oOperator.GetSkRcInfo2(rcFlag, t.Rng.r1, t.Rng.r2, t.Rng.c1, t.Rng.c2, c)
            '剔除要删除的公式及验证的点
            For i = c.Count To 1 Step -1
                t1 = CInt(Split(c(i), ".")(0))
                t2 = CInt(Split(c(i), ".")(1))
                CanDeleteRC(rcFlag, t.SheetId, t1, t2)

                cleanR1 = 0
                cleanR2 = 0
                Call RcInfo(rcFlag, t.SheetId, t1, cleanR1, cleanR2)
                ' The start must lie inside the span that RcInfo reports for it. Otherwise error
                ' 28622 is raised.
                If Not (t1 >= cleanR1 And t1 <= cleanR2) Then
                    '2012-11-13,现在修改情况按撤消后行列调整处理，这里面经常出问题
                    ErrorControl.RaiseError(28622)
                End If
            Next

            '2012-10-24,批注、备注等列宽调整问题，把界限放宽到表格首行，2012-10-30,底边界限也要放宽到表格末行
            avUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r1, t.Rng.c1))
            zUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2))

            '2.先 UNMERGE
            bUnMerge = UnMerge(t)

            ' Entries are handled last to first. Each is "start.count", split on the dot.
            For i = c.Count To 1 Step -1
                t1 = CInt(Split(c(i), ".")(0))
                t2 = CInt(Split(c(i), ".")(1))

                bRcDelUP = False
                bRcDelDOWN = False

                NewBase = t1
                '2.1.是否有区域进出上移
                NewBase = CInt(Max(NewBase, avUsedRng))
                '2.2.是否有区域进出下移
                continueR1 = t1
                ' The end is clamped to the table's last row or column. For example, t1=10, t2=5
                ' and zUsedRng=12 gives 12.
                continueR2 = CInt(Min(t1 + t2 - 1, zUsedRng))

                succeed = m_oOperator.DeleteRc(rcFlag, t.SheetId, NewBase, t2, avUsedRng, zUsedRng, bRcDelUP, bRcDelDOWN, nRet1, nRet2)

                '@purpose 	If updating a target Workbook metadata table, or user data table, the trigger should work finely;
                '@purpose 	If updating a local metadata table, the trigger does not work, 
                '@purpose and we need manually handle the local metadate according to user's local workbook context.
                Call DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, continueR1, continueR2, t2, zUsedRng)
                ' When an edge flag is set and NewBase sits on that edge, NewBase moves one step
                ' inward.
                If (bRcDelUP And NewBase = avUsedRng) Then NewBase = NewBase + 1
                If (bRcDelDOWN And NewBase = zUsedRng) Then NewBase = NewBase - 1

                ' The flags stay set once any entry raises them.
                If Not bAnyDelUP Then bAnyDelUP = bRcDelUP
                If Not bAnyDelDOWN Then bAnyDelDOWN = bRcDelDOWN

                If t2 > 0 Then
                    nRcNum = nRcNum + t2
                    ' The bottom bound shrinks by each count deleted, so later entries are clamped
                    ' against the already reduced table.
                    zUsedRng = zUsedRng - t2
                End If
                If NewBase > zUsedRng Then NewBase = zUsedRng
            Next
        Else
            nRcNum = delNum
            If t Is Nothing And sheetId > 0 Then
                t = GetTabForDelRow_(sheetId, rcFlag, base)
            End If
            If t Is Nothing Then
                Call ErrorControl.RaiseError(28614)
            End If

            '支持连续删除
            avUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r1, t.Rng.c1))
            zUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2))
            ' A base before the table start is raised to the table's first row or column.
            NewBase = CInt(Max(base, avUsedRng))

            CanDeleteRC(rcFlag, t.SheetId, NewBase, nRcNum)

            cleanR1 = 0
            cleanR2 = 0
            Call RcInfo(rcFlag, t.SheetId, NewBase, cleanR1, cleanR2)

            If Not (NewBase >= cleanR1 And NewBase <= cleanR2) Then
                '2012-11-13,现在修改情况按撤消后行列调整处理，这里面经常出问题
                ErrorControl.RaiseError(28622)
            End If
            bUnMerge = UnMerge(t)

            continueR1 = NewBase
            ' For example, NewBase=20, nRcNum=3 and zUsedRng=21 gives 21.
            continueR2 = CInt(Min(NewBase + nRcNum - 1, zUsedRng))

            succeed = m_oOperator.DeleteRc(rcFlag, t.SheetId, NewBase, nRcNum, avUsedRng, zUsedRng, bAnyDelUP, bAnyDelDOWN, nRet1, nRet2)

            Call DeleteRc_updatePicLinkInLocalDB(rcFlag, t.SheetId, continueR1, continueR2, nRcNum, zUsedRng)
            If (bAnyDelUP And NewBase = avUsedRng) Then NewBase = NewBase + 1
            If (bAnyDelDOWN And NewBase = zUsedRng) Then NewBase = NewBase - 1

        End If

        If nRcNum > 0 Then
            ' A negative count shrinks the stored table ranges.
            Call AdjustDtRng(rcFlag, t.SheetId, NewBase, nRcNum * -1, False)
        End If

        If bAnyDelUP Or bAnyDelDOWN Then    '20121030,批注 备注不能插行 操作过后不进行处理 插入行不是操作后删除里面的内容
            avUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r1, t.Rng.c1))
            zUsedRng = CInt(IIf(rcFlag = CESEnum_TabStyle.byRow, t.Rng.r2, t.Rng.c2))
            ' The count passed is 1 or 2, depending on which edge flags were set.
            AddLink_InsertRow(rcFlag, t.SheetId, CInt(IIf(bAnyDelUP, avUsedRng, zUsedRng)), CInt(IIf(bAnyDelUP, 1, 0) + IIf(bAnyDelDOWN, 1, 0)))
        End If

        ' In the loop path, succeed holds only the result of the last DeleteRc call.
        If succeed Then
            'bRcDelUP 和 bRcDelDOWN 在删除LocalName为空的对象时，永远为假，无论哪种情况，需要调用
            'ProcTriggerObjsOnDeleteRC，因为需要检查，光标是否位于应用了业务规则的单元格上。
            If manualOp Then
                ' This is done only for manual operations, and runs later through the posted
                ' callback.
                ProcTriggerObjsOnDeleteRCAsync(t, rcFlag, continueR1, continueR2)
            End If
            DeleteRC = True
        End If

' Cleanup runs after both success and error, through Resume L0. Each state is restored only if its
' matching disable call returned True.
L0:
        ' Errors are ignored here so that one failed restore does not skip the rest.
        On Error Resume Next
        If bUnMerge Then Call SetMerge(t)    '复位合并标记：MERGE
        If bFreezePN Then Call EnableRefresh()    '复位冻结标记：FreezePanes
        If bDsp Then Call EnableEvent()    '复位事件 DISP
        If bProtect Then Call ProtectBook(0) '复位保护
        c = Nothing
        Exit Function
L1:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, PROC_NAME, True)
        Resume L0
    End Function

    '@功能：本表发生行列位置调整时，处理监视位置、随机类系统函数表达处rng对象位置
    '@parameter flag 1:插行/删除行；2：插列/删除列
    Private Sub ProcTriggerObjsOnDeleteRCAsync(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Integer, ByVal delRngR2 As Integer)
        Dim cb As SendOrPostCallback = Sub(state As Object)
                                           ProcTriggerObjsOnDeleteRC(t, rcFlag, delRngR1, delRngR2)
                                       End Sub
        ' The lambda captures the arguments, so the callback works on the values from this call.
        gModule.g_oOperator.Post(cb, Nothing, True)
    End Sub

    '20090302 修改,因为如果删行最后位置，不一定换行
    Private Sub ProcTriggerObjsOnDeleteRC(ByVal t As XlTable, ByVal rcFlag As CESEnum_TabStyle, ByVal delRngR1 As Integer, ByVal delRngR2 As Integer)
        If t Is Nothing Then Return
        ' Non-positive bounds mean there is nothing to adjust.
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

            ' Cross tables take their orientation from rcFlag. Any other combination returns
            ' without changes.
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
            For i = 1 To t.FieldNum
                GetTriggerObjs(t.LocalName, t.Item(i), objDic, sExpOrgs, expOrgObjSet, sCurrLocalName, t.LocalName)
            Next


            CreTriggerObjs(objDic, sExpOrgs, expOrgObjSet, sCurrLocalName, True, delRgn)

        Catch ex As Exception
            ErrorControl.EchoError(ex, -3905, "", AppInstance.ExcelAppHwnd)
        End Try
    End Sub

    Private Sub DeleteRc_updatePicLinkInLocalDB(ByVal rcFlag As CESEnum_TabStyle, ByVal sh As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal deletedRowNumber As Integer, ByVal bottomRC As Integer)
        Dim sKey As String
        Dim sSql As String
        Dim destR1 As Integer
        Dim sBook As String
        sKey = CStr(IIf(rcFlag = CESEnum_TabStyle.byRow, "ci_n_r", "ci_n_c"))
        ' Single quotes are doubled so the book name stays inside the SQL literal.
        sBook = Replace(m_sKk, "'", "''")
        ' The same statement is reused for de_md_locksheet by swapping the table name, so both
        ' tables need the bookname, sheetid and ci_n_r or ci_n_c columns.
        sSql = "delete from ci_md_Pic where bookname='" & sBook & "' and sheetid=" & sh & "and " & sKey & ">=" & r1 & " and " & sKey & "<=" & r2
        m_oDbaLocal.ExecSql(sSql)
        sSql = Replace(sSql, "ci_md_Pic", "de_md_locksheet")
        m_oDbaLocal.ExecSql(sSql)
        ' With no count given, the shift equals the span. For example, r1=5 and r2=7 shifts
        ' records from 7 up to bottomRC by 3.
        If deletedRowNumber <= 0 AndAlso r2 < bottomRC Then
            '如果此时是同表撤消，可能需要重新解锁表头区域锁定;
            destR1 = r2 - r1 + 1
            sSql = "update ci_md_Pic set " & sKey & "=" & sKey & " -" & destR1 & " where bookname='" & sBook & "' and sheetid=" & sh & "and " & sKey & ">=" & r2 & " and " & sKey & "<=" & bottomRC
            m_oDbaLocal.ExecSql(sSql)
            sSql = Replace(sSql, "ci_md_Pic", "de_md_locksheet")
            m_oDbaLocal.ExecSql(sSql)
        Else
            ' Every record at or after r2 shifts back by the deleted count, with no upper bound.
            sSql = "update ci_md_Pic set " & sKey & "=" & sKey & " -" & deletedRowNumber & " where bookname='" & sBook & "' and sheetid=" & sh & "and " & sKey & ">=" & r2
            m_oDbaLocal.ExecSql(sSql)
            sSql = Replace(sSql, "ci_md_Pic", "de_md_locksheet")
            m_oDbaLocal.ExecSql(sSql)
        End If
    End Sub


End Class
