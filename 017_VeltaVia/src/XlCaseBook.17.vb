Option Compare Text

Imports System.Runtime.InteropServices
Imports CLDBCommon
Imports ESMbCore12
Imports ClESRule

Partial Class XlCaseBook
    Inherits XlBook

    '按chosenIds清除目标区域的内容，保留样式
    Private Sub Rule_clearDD(ByRef t As XlTable, ByVal clearFlds As String, _
        Optional ByVal hasMatchRng As Boolean = False, Optional ByRef rngLimit As XlRng = Nothing)

        Dim i1 As Integer, i2 As Integer, i3 As Integer, i4 As Integer
        Dim f As XlField

        f = t.Item(clearFlds)
        ' For simple tables, or without a match range, i1..i4 stay 0 and the whole field's rows
        ' are deleted. rngLimit must be set whenever hasMatchRng is True on a non-simple table.
        If t.Style <> CESEnum_TabStyle.simple And hasMatchRng Then
            If t.Style = CESEnum_TabStyle.byRow Then
                ' These are 1-based offsets inside the field. For example, field rows 10..20 and
                ' limit rows 12..30 give i3=3 and i4=11.
                i3 = Max(f.Rng.r1, rngLimit.r1) - f.Rng.r1 + 1
                i4 = Min(f.Rng.r2, rngLimit.r2) - f.Rng.r1 + 1

            ElseIf t.Style = CESEnum_TabStyle.byCol Then
                i1 = Max(f.Rng.c1, rngLimit.c1) - f.Rng.c1 + 1
                i2 = Min(f.Rng.c2, rngLimit.c2) - f.Rng.c1 + 1

            ElseIf t.Style = CESEnum_TabStyle.cross Then
                i3 = Max(f.Rng.r1, rngLimit.r1) - f.Rng.r1 + 1
                i4 = Min(f.Rng.r2, rngLimit.r2) - f.Rng.r1 + 1
                i1 = Max(f.Rng.c1, rngLimit.c1) - f.Rng.c1 + 1
                i2 = Min(f.Rng.c2, rngLimit.c2) - f.Rng.c1 + 1
            End If
        End If


        '清除匹配ddIds的DD记录
        Dim strSQL As String

        strSQL = "delete from XLC_DD_" & m_sKk & " where FldId=" & f.fldId


        ' A zero bound means no filter on that axis, so byRow filters only r and byCol filters
        ' only c.
        If i3 > 0 Then strSQL = strSQL & " and r between " & i3 & " and " & i4
        If i1 > 0 Then strSQL = strSQL & " and c between " & i1 & " and " & i2
        m_oDbaLocal.ExecSql(strSQL)

        ' Cleanup runs only if DD rows were actually removed.
        If m_oDbaLocal.affectedRows > 0 Then
            '清除隐藏域
            strSQL = "delete from XLC_ColNames_" & m_sKk & " where not exists" & _
                " (select 1 from XLC_DD_" & m_sKk & " b" & _
                " where rngRow = b.r and  rngCol = b.c and b.fldId > 0)"
            m_oDbaLocal.ExecSql(strSQL)

            ' Fields with no DD rows left get unlocked, but only after hidden-name rows were
            ' removed.
            If m_oDbaLocal.affectedRows > 0 Then
                '若区域内没有字段数据了，则将单元格locked置为0
                strSQL = "update XLC_Fields_" & m_sKk & _
                    " set locked=0 where fldId not in (select distinct fldId from XLC_DD_" & m_sKk & ")"
                m_oDbaLocal.ExecSql(strSQL)
            End If
        End If
    End Sub

    Private Sub Rule_clearRng(ByRef fillOp As Enum_RuleFillOp, ByRef xlRng As XlRng, _
            ByVal unlockRng As Boolean, ByVal isSingleCell As Boolean, ByVal clearPic As Boolean, _
            Optional ByVal withLink As Boolean = False, Optional ByVal withDD As Boolean = False, _
            Optional ByRef valChanged As Boolean = False)

        Dim sThisId As String
        Dim fldIds() As String
        Dim i As Integer, p As Integer
        Dim tempVals() As String

        ' Time formatting applies to byColumn fills, and to Clear only when withDD is set.
        Dim isTimeFmt As Boolean = (fillOp = Enum_RuleFillOp.rulefill_byColumn)
        If Not isTimeFmt Then isTimeFmt = (fillOp = Enum_RuleFillOp.rulefill_Clear And withDD)

        sThisId = ""

        Call m_oOperator.ClearRng_6(xlRng.sheetIdx, xlRng.r1, xlRng.r2, xlRng.c1, xlRng.c2, _
            unlockRng, isSingleCell, clearPic, sThisId, withLink, valChanged, isTimeFmt)

        If fillOp = Enum_RuleFillOp.rulefill_byColumn Then
            '需删除转置表的数据
            If clearPic And Len(sThisId) > 0 Then
                ' sThisId holds entries split by "@#@". Each entry is "row@$@col@$@attId".
                fldIds = Split(sThisId, "@#@")

                For i = 0 To UBound(fldIds)
                    tempVals = Split(fldIds(i), "@$@")
                    m_oDbaLocal.ExecSql("delete from XLC_Att_" & m_sKk & " where rngRow=" & tempVals(0) & _
                            " and rngCol=" & tempVals(1) & " and attID=" & tempVals(2))
                Next
            End If

        ElseIf fillOp = Enum_RuleFillOp.rulefill_Clear Or fillOp = Enum_RuleFillOp.rulefill_LineScan Then
            '清除内容时，需删除所删单元格中的照片和书写内容
            Call m_oOperator.CleanRngAttachments(xlRng.sheetIdx, xlRng.r1, xlRng.r2, xlRng.c1, xlRng.c2)
        End If

    End Sub

    Friend Function Rule_rngInDestTab_(ByRef rng As XlRng, ByRef t As XlTable) As Boolean
        Dim sInFldId As String = ""
        Dim i3 As Integer, i1 As Integer
        Dim iInFldId As Integer = 0

        '检查非simple表
        If t.Style <> CESEnum_TabStyle.simple Then
            ' A missing range, like a simple table, returns the default False.
            If rng Is Nothing Then Exit Function

            ' Only the top-left cell of rng is tested.
            If (CheckCellInFld(rng.sheetIdx, rng.r1, rng.c1, rng.r1, rng.c1, iInFldId, sInFldId)) Then
                ' Table fields are keyed as "$" plus the field id.
                If Not t.Item("$" & iInFldId) Is Nothing Then Return True
            End If
        End If

    End Function

    Private Sub Rule_getThisRC_(ByVal xlTab As XlTable, ByRef thisSheet As Integer, ByRef thisR1 As Integer, ByRef thisC1 As Integer, ByRef thisR2 As Integer, ByRef thisC2 As Integer)
        Dim sInFldId As String = ""
        Dim i3 As Integer, i1 As Integer
        Dim iInFldId As Integer = 0

        '检查非simple表
        If xlTab.Style = CESEnum_TabStyle.simple Then Exit Sub

        If ActiveRng Is Nothing Then Exit Sub
        If (CheckCellInFld(ActiveSheetId, ActiveRng.r1, ActiveRng.c1, i3, i1, iInFldId, sInFldId)) Then
            Dim xlFld As XlField = xlTab.Item("$" & iInFldId)
        End If
    End Sub

    '将Local DB的数据的Next_WftActoor 更新到 Transmit
    Public Function FldNextWftActorToLocalDB(ByVal wftId As Integer, ByVal rcId As String, ByVal kk As String) As Boolean
        Dim bInTrans As Boolean = False
        Try
            Dim sNextWftActors() As String
            Dim iWftId As Integer
            Dim oTab As XlTable
            Dim sgroup, sIds As String
            Dim i, j As Integer

            m_err.Reset()
            '====STEP 1:获取本XlTab中各RowId的各NextActorId，组合成"行号@$@:用户类型|用户id"
            bInTrans = m_oDbaLocal.inTrans

            sIds = ""
            If Not g_oEMnew.GetFldIdNextWftActor(wftId, sIds) Then
                Throw New Exception(g_oEMnew.ErrDescription)
            End If
            ' An empty id list returns before any transaction begins.
            If sIds = "" Then Return True
            If Not bInTrans Then Call m_oDbaLocal.BeginTrans()

            sNextWftActors = Split(sIds, vbTab)
            sgroup = ""
            For i = 1 To Me.m_oXlTabs.Count
                oTab = Me.m_oXlTabs.Item(i)
                ' The group is rebuilt for each table from the ids that table contains.
                sgroup = ""
                For j = 0 To UBound(sNextWftActors)
                    iWftId = CInt(sNextWftActors(j))
                    If oTab.Item("$" & iWftId) Is Nothing Then Continue For
                    AppItemToList("$" & iWftId, sgroup, "@#@")
                Next

                If sgroup <> "" Then
                    ' Simple tables are written whole, so sgroup is not passed.
                    If oTab.Style = CESEnum_TabStyle.simple Then
                        Call Xl_2_localDb_1(oTab, "")
                    Else
                        Call Xl_2_localDb_nx(oTab, sgroup, False, Nothing)
                    End If

                End If
            Next

            ' Any exception before this commit leaves the transaction open, and Finally rolls it
            ' back.
            If Not bInTrans Then
                If m_oDbaLocal.inTrans Then Call m_oDbaLocal.CommitTrans()
            End If

            Return True
        Catch ex As COMException
            ' COM errors keep their code. All other errors are raised as -1.
            Err.Raise(ex.ErrorCode, , ex.Message)
        Catch ex As Exception
            Err.Raise(-1, , ex.Message)
        Finally
            If Not bInTrans Then
                If m_oDbaLocal.inTrans Then Call m_oDbaLocal.RollbackTrans()
            End If
        End Try
    End Function

End Class
