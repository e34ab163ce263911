' Keeps a case book's cells, attachment records and local database tables in step. Rule_clearDD
' and Rule_clearRng clear a field's stored records or a sheet range, then remove the rows that
' depended on them. FldNextWftActorToLocalDB writes the workflow's next-actor fields from every
' table to the local database in one transaction. GetFilePath finds or downloads an attachment's
' local file, and AddFileWatch watches that file so RaiseFileChange can report edits. ComputeMd5
' hashes files, and FileDelete blanks bound property cells and fires triggers. Option Compare Text
' makes the string comparisons below, such as those in FileDelete, case-insensitive.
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

        ' i1..i4 stay 0 unless the table is not simple and hasMatchRng is set, and 0 keeps the
        ' row/column filters out of the SQL. In that case rngLimit must be supplied.
        Dim i1 As Integer, i2 As Integer, i3 As Integer, i4 As Integer
        Dim f As XlField

        f = t.Item(clearFlds)
        If t.Style <> CESEnum_TabStyle.simple And hasMatchRng Then
            If t.Style = CESEnum_TabStyle.byRow Then
                ' Clips the field's rows to rngLimit as 1-based offsets from the field's first
                ' row. Example: field rows 10-20 and limit rows 15-30 give i3=15-10+1=6 and
                ' i4=min(20,30)-10+1=11.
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


        ' Only the row or column filter built above narrows the delete; with neither, every record
        ' of the field goes.
        If i3 > 0 Then strSQL = strSQL & " and r between " & i3 & " and " & i4
        If i1 > 0 Then strSQL = strSQL & " and c between " & i1 & " and " & i2
        m_oDbaLocal.ExecSql(strSQL)

        ' The follow-up cleanup runs only when the delete removed something.
        If m_oDbaLocal.affectedRows > 0 Then
            '清除隐藏域
            strSQL = "delete from XLC_ColNames_" & m_sKk & " where not exists" & _
                " (select 1 from XLC_DD_" & m_sKk & " b" & _
                " where rngRow = b.r and  rngCol = b.c and b.fldId > 0)"
            ' Drops hidden-name rows whose cell no longer has any record with a positive field id,
            ' from any field.
            m_oDbaLocal.ExecSql(strSQL)

            ' The unlock step is reached only when hidden rows were actually removed.
            If m_oDbaLocal.affectedRows > 0 Then
                '若区域内没有字段数据了，则将单元格locked置为0
                strSQL = "update XLC_Fields_" & m_sKk & _
                    " set locked=0 where fldId not in (select distinct fldId from XLC_DD_" & m_sKk & ")"
                ' Unlocks every field left without records, not just the cleared one.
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

        ' Time formatting is requested for column fills, and for clears only when withDD is set.
        Dim isTimeFmt As Boolean = (fillOp = Enum_RuleFillOp.rulefill_byColumn)
        If Not isTimeFmt Then isTimeFmt = (fillOp = Enum_RuleFillOp.rulefill_Clear And withDD)

        sThisId = ""

        ' sThisId starts empty so the split below runs only when ClearRng_6 reports removed items.
        Call m_oOperator.ClearRng_6(xlRng.sheetIdx, xlRng.r1, xlRng.r2, xlRng.c1, xlRng.c2, _
            unlockRng, isSingleCell, clearPic, sThisId, withLink, valChanged, isTimeFmt)

        If fillOp = Enum_RuleFillOp.rulefill_byColumn Then
            '需删除转置表的数据
            If clearPic And Len(sThisId) > 0 Then
                ' Each "@#@" item is split on "@$@" into row, column and attachment id. Those
                ' three parts key the attachment rows deleted below.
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
            If rng Is Nothing Then Exit Function

            ' Only the top-left cell of rng is checked. The function returns False, its default,
            ' for simple tables, a missing range or a cell outside this table's fields.
            If (CheckCellInFld(rng.sheetIdx, rng.r1, rng.c1, rng.r1, rng.c1, iInFldId, sInFldId)) Then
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
            ' sIds comes back as field ids separated by tabs. An empty result ends the call before
            ' any transaction starts.
            If Not g_oEMnew.GetFldIdNextWftActor(wftId, sIds) Then
                Throw New Exception(g_oEMnew.ErrDescription)
            End If
            If sIds = "" Then Return True
            ' A transaction is opened only when none is running. The commit and the rollback in
            ' Finally act only in that case, so an outer transaction stays with its owner.
            If Not bInTrans Then Call m_oDbaLocal.BeginTrans()

            sNextWftActors = Split(sIds, vbTab)
            sgroup = ""
            For i = 1 To Me.m_oXlTabs.Count
                oTab = Me.m_oXlTabs.Item(i)
                ' The group is rebuilt for each table from the fields that table actually holds.
                ' Example: ids "12<tab>15" with only $12 present give a group of just "$12".
                sgroup = ""
                For j = 0 To UBound(sNextWftActors)
                    ' A token that is not numeric makes CInt throw, and the Catch blocks below
                    ' re-raise it with code -1.
                    iWftId = CInt(sNextWftActors(j))
                    If oTab.Item("$" & iWftId) Is Nothing Then Continue For
                    AppItemToList("$" & iWftId, sgroup, "@#@")
                Next

                If sgroup <> "" Then
                    If oTab.Style = CESEnum_TabStyle.simple Then
                        ' Simple tables are written in full, while other styles write only the
                        ' collected fields.
                        Call Xl_2_localDb_1(oTab, "")
                    Else
                        If Not Xl_2_localDb_nx(oTab, sgroup, False, Nothing) Then Err.Raise(m_err.ErrNumber, , m_err.ErrDescription)
                    End If

                End If
            Next

            If Not bInTrans Then
                ' After a commit inTrans is false, so the Finally rollback does nothing on
                ' success.
                If m_oDbaLocal.inTrans Then Call m_oDbaLocal.CommitTrans()
            End If

            Return True
        Catch ex As COMException
            ' COM errors keep their own code when re-raised; all other exceptions are raised as
            ' -1.
            Err.Raise(ex.ErrorCode, , ex.Message)
        Catch ex As Exception
            Err.Raise(-1, , ex.Message)
        Finally
            If Not bInTrans Then
                If m_oDbaLocal.inTrans Then Call m_oDbaLocal.RollbackTrans()
            End If
        End Try
    End Function

    Friend Function GetFilePath(ByVal kk As String, ByVal fId As Integer, ByVal r As Integer, ByVal c As Integer, _
                                ByVal type As CESEnum_PicOrLink) As String
        Dim es2 As CLDBCommon.cESParams
        Dim temp = ""
        ' The PIC enum selects case_pic; every other value selects case_link.
        Dim fileTable As String = IIf(type = CESEnum_PicOrLink.ESCASEPICORLINK_PIC,
                 "case_pic", "case_link")
        Dim sqlStr As String = "select no,path,fromNo from " & fileTable & " where kk=? and rtfId=? and r = ? and c = ?"
        es2 = New CLDBCommon.cESParams
        es2.SetText(0, "kk", kk)
        es2.SetInt(1, "rtfId", fId)
        es2.SetInt(2, "r", r)
        es2.SetInt(3, "c", c)
        Dim rs2 = m_oDbaLocal.ExecQuery(sqlStr, es2)
        Using (rs2)
            ' Only the first matching row is used. With no row the result stays "".
            If Not (rs2.eof) Then
                temp = rs2(1) '先看是否已有本地路径.
                If temp = "" Then
                    ' The file number to download is fromNo when set, otherwise the row's own no.
                    Dim strNo As String = rs2(2, "")
                    If String.IsNullOrEmpty(strNo) Then
                        strNo = rs2(0)
                    End If
                    '到附件库下载文件
                    Dim esFile As New ESCasePic
                    esFile.Connect(g_newConnState)
                    If type = CESEnum_PicOrLink.ESCASEPICORLINK_PIC Then
                        ' The download returns a dictionary keyed by file number. If it lacks
                        ' strNo, the result stays "".
                        Dim dictPaths = esFile.GetPicsToLocal(strNo, DBHelper.GetKKWkDir(g_newConnState, ""))
                        If dictPaths.ContainsKey(strNo) Then
                            temp = dictPaths(strNo)
                        End If
                    Else
                        Dim dictPaths = esFile.GetLinksToLocal(strNo, DBHelper.GetKKWkDir(g_newConnState, ""))
                        If dictPaths.ContainsKey(strNo) Then
                            temp = dictPaths(strNo)
                        End If
                    End If
                End If
            End If
        End Using
        Return temp
    End Function

    Private Sub AddFileWatch(ByVal fld As XlField, ByVal path As String)
        If String.IsNullOrEmpty(path) Then Exit Sub
        ' Watching is set up only for fields with an MD5, content or size binding, since those are
        ' the values a file change can alter.
        If fld.PropBinds Is Nothing OrElse fld.PropBinds.Count = 0 Then Exit Sub
        Dim hasEvent = False
        For Each b As ESRtFldPropBind In fld.PropBinds
            If b.Type = FldPropType.FIELDPROP_MD5 OrElse b.Type = FldPropType.FIELDPROP_CONTENT _
                OrElse b.Type = FldPropType.FIELDPROP_SIZE Then
                hasEvent = True
                Exit For
            End If
        Next
        If Not hasEvent Then Exit Sub
        ' The watcher covers the file's directory filtered to its file name, so only that file
        ' raises events.
        Dim fileWatch As New System.IO.FileSystemWatcher(System.IO.Path.GetDirectoryName(path), System.IO.Path.GetFileName(path))
        ' FileSystemWatcher raises Changed on a thread-pool thread, and the lambda keeps fld for
        ' RaiseFileChange.
        AddHandler fileWatch.Changed, Sub(sender As Object, e As System.IO.FileSystemEventArgs) RaiseFileChange(fld, e.FullPath)
        fileWatch.EnableRaisingEvents = True
    End Sub
    ''' <summary>
    ''' 参数改变时，触发script
    ''' </summary>
    Private Sub RaiseFileChange(ByVal fld As XlField, ByVal path As String)
        Dim es2 As CLDBCommon.cESParams
        Dim col, row As Integer
        ' The link base type maps to case_link; any other type maps to case_pic.
        Dim fileTable As String = IIf(fld.BaseType = CESEnum_BaseType.ESTypeLink,
                 "case_link", "case_pic")
        Dim sqlStr As String = "select r,c  from  " & fileTable & " where kk=? and rtfId=? and path=? "
        es2 = New CLDBCommon.cESParams
        es2.SetText(0, "kk", m_sKk)
        es2.SetInt(1, "rtfId", fld.fldId)
        es2.SetText(2, "path", path)
        Dim rs2 = m_oDbaLocal.ExecQuery(sqlStr, es2)
        Using rs2
            ' One path can be stored at several cells, and FileChange is called once for each
            ' matching row.
            Do While Not rs2.eof
                row = rs2(0)
                col = rs2(1)
                Me.FileChange(fld, fld.sheetId, row, col, path, "")
                rs2.MoveNext()
            Loop
        End Using
    End Sub
    ''' <summary>
    ''' 获取一个文件的MD5值
    ''' </summary>
    ''' <param name="isMulti">是文件集合。文件集合如果zip，可以传true</param>
    Public Function ComputeMd5(ByVal path As String, Optional ByVal isMulti As Boolean = False) As String
        If String.IsNullOrEmpty(path) Then Return ""
        ' Static keeps one MD5 instance per XlCaseBook, reused by every call.
        Static md5Val As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        Dim b As Byte()
        If isMulti Then
            '个别的xls，加载zip.getInputStream就会 假死。所以改用ms处理
            Dim zf As New ICSharpCode.SharpZipLib.Zip.ZipFile(path)
            Dim ms As New System.IO.MemoryStream
            ' The uncompressed bytes of all file entries are concatenated in entry order and
            ' hashed as one stream. A zip with no file entries hashes the empty stream.
            For Each z As ICSharpCode.SharpZipLib.Zip.ZipEntry In zf
                If z.IsFile Then
                    ' buf(12040) holds 12041 bytes.
                    Dim buf(12040) As Byte
                    Dim s = zf.GetInputStream(z)
                    Dim size As Integer = s.Read(buf, 0, buf.Length)
                    While (size > 0)
                        ms.Write(buf, 0, size)
                        size = s.Read(buf, 0, buf.Length)
                    End While
                    s.Close()
                End If
            Next
            ' The stream is rewound because ComputeHash reads from the current position.
            ms.Position = 0
            b = md5Val.ComputeHash(ms)
            ms.Close()
            zf.Close()
        Else
            Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                ' An empty single file yields "", just as an empty path does.
                If fs.Length = 0 Then
                    Return ""
                End If
                b = md5Val.ComputeHash(fs)
                fs.Close()
            End Using
        End If

        Dim sb As New System.Text.StringBuilder()
        For Each bItem As Byte In b
            ' Each byte becomes two lowercase hex digits, so 0x0A,0xFF gives "0aff" and a full MD5
            ' gives 32 characters.
            sb.Append(bItem.ToString("x2"))
        Next
        Return sb.ToString()
    End Function
    Private Sub FileDelete(ByVal fld As XlField, ByVal sh As Integer, ByVal r As Integer, ByVal c As Integer)
        Dim fSh, fr, fc As Integer
        Dim fld1 As XlField
        Dim stackPotValue As Object
        Dim rc As XlRng
        Dim s1, s2 As String
        Dim v2 As Object
        ' With no bindings the method also skips firing triggers.
        If fld.PropBinds Is Nothing OrElse fld.PropBinds.Count = 0 Then
            Exit Sub
        End If
        Dim dictBrcdVals As New Dictionary(Of String, String)
        Dim dictVals As New Dictionary(Of String, String)

        s1 = ""
        s2 = ""
        For Each b As ESRtFldPropBind In fld.PropBinds
            For i As Integer = 1 To m_oXlTabs.Count

                Dim fTa As XlTable = m_oXlTabs.Item(i)
                ' For each binding only the first table holding that field is used, because of the
                ' Exit For statements below.
                fld1 = fTa.Item("F" & b.BindRtfId)
                If fld1 Is Nothing Then
                    Continue For
                End If
                v2 = ""
                fSh = fld1.sheetId
                ' Row tables use the deleted cell's row and column tables its column. Other styles
                ' use the bound field's first cell.
                fr = IIf(fTa.Style = CESEnum_TabStyle.CESRowTab, r, fld1.Rng.r1)
                fc = IIf(fTa.Style = CESEnum_TabStyle.CESColTab, c, fld1.Rng.c1)
                stackPotValue = g_oOperator.getValue2(fSh, fr, fc)
                If b.Type = FldPropType.FIELDPROP_CONTENT AndAlso IsNumeric(stackPotValue) Then
                    ' Numeric content values are read as OLE dates before being compared.
                    stackPotValue = Date.FromOADate(stackPotValue)
                End If
                If Not stackPotValue Is Nothing Then
                    ' A cell that already holds "" is left alone and gathers no trigger objects.
                    If CStr(stackPotValue) = CStr(v2) Then
                        Exit For
                    End If
                End If
                g_oOperator.setValue2(fSh, fr, fc, v2)
                ' The trigger data from every cleared binding is collected here and fired once
                ' below.
                GetTriggerObjs(fTa.LocalName, fld1, dictBrcdVals, s1, dictVals, s2, "")
                Exit For
            Next
        Next
        ' The triggers are fired for the single deleted cell (sh, r, c).
        rc = New XlRng
        With rc
            .sheetIdx = sh
            .r1 = r
            .r2 = r
            .c1 = c
            .c2 = c
        End With
        CreTriggerObjs(dictBrcdVals, s1, dictVals, s2, True, rc, True)
    End Sub
End Class
