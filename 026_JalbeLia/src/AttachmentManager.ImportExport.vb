' Moves case data between the per-case database tables and the workbook for the current case key
' held in _caseKey. WriteTableRows turns an array of values into rows of one table, and
' ImportTableData copies another case's kept fields, body rows, pictures, links and format records
' into the current case. LoadPictureCells and LoadLinkCells read stored picture and link records
' into _pendingUpdates as cell updates. FillTableRange saves a table and then writes it back to
' the sheet. The remaining helpers paste values, detect blocking rules, export generated Word
' files and load template permissions.
Imports System.Collections.Generic
Imports ESCore.DB
Imports ESCore.DB.EsSysDesign
Imports ESCore

Partial Friend Class AttachmentManager
    Inherits BookBase
    '----------------------------------------------------------------------------------------------------
#Region "自定义变量" ' =============================================================

    '  规则处理相关变量
    ''交换变量应用规则
    '流程查看时，单独填写附件，照片等,不允许删除你不是你添加的附件，照片

#End Region


    ' 作用：将数组元素写入数据库指定的数据库表中
    '      c()为要写入的字段名列表(要匹配b数组中的数据)
    '      d为要写入的数据,如果是从1开始的单列多行的，写入模式为左顶格；如果是单行多列的写入模式为上顶格。
    '          d多行多列时，d(0,0)开始的索引。
    '     非表头时，第一列为 rn，表头时，第一行为cn
    '    e g为 d的起始行 或起始列
    '    k：表示是表单标签操作(此时不删除当前表单的所有记录)
    Private Sub WriteTableRows(ByRef b As XlTable, ByRef c() As String, ByRef d As Object, ByVal e As Integer, Optional ByVal g As Integer = 0, _
                       Optional ByVal h As CesEnum_FillDirect = 0, Optional ByVal k As Boolean = False)
        ' The same parameter set l is filled for every row in fixed slots: 0 is kk, 1 is rn, 2 to
        ' v+2 are the fields in the order of c, and v+3 is cn. InsertTable is called only once,
        ' after the loop.
        Dim l As CLDBCommon.cESParams
        Dim m As XlField
        Dim n As Integer
        Dim o As Object
        Dim p As String
        Dim q As String
        Dim r As Integer
        Dim s As Integer
        Dim t As Integer
        Dim v As Integer

        Dim w As String
        Dim x As String
        Dim y As String
        Dim z As String

        Dim bp As String
        Dim bq As Integer
        Dim kk As String

        ' A start of 0 is treated as 1, so rn and cn numbering begins at 1 by default.
        If e = 0 Then e = 1
        If g = 0 Then g = 1
        ' v is the last field index, r is the rank of d, and s is the upper bound of its last
        ' dimension. For d(2,4) that gives five rows, and each row reads d(0..2, n). For a
        ' one-dimensional d, every field of row n gets the same value d(n).
        v = UBound(c)
        r = d.rank
        s = UBound(d, r)
        l = New CLDBCommon.cESParams

        z = b.LocalName
        ' When k is False, all rows of the current case are removed from the table before
        ' inserting. Label operations pass k=True and keep the existing rows.
        If k = False Then
            Dim bcx As CLDBCommon.cESParams = New CLDBCommon.cESParams
            bcx.SetText(0, "kk", _caseKey, False, False, Nothing)
            CaseDatabase.DeleteTable(z, bcx, Nothing, Nothing, Nothing)
        End If

        ' The case key is escaped here because the picture and link inserts below are built as
        ' literal SQL.
        kk = Replace(_caseKey, "'", "''")
        w = ""
        For n = 0 To s
            l.SetText(0, "kk", _caseKey, False, False, Nothing)
            ' With VERTICAL fill every row gets rn=e, otherwise rn runs e, e+1, and so on. For
            ' example, e=3 with three rows gives 3, 4, 5.
            l.SetInt(1, "rn", IIf(h = CesEnum_FillDirect.VERTICAL, e, e + n), False, Nothing)
            For t = 0 To v
                p = c(t)
                m = b.Item(p)
                ' A field name in c that the table does not have stops the whole write with an
                ' error. Rows are not inserted, but the delete above has already run.
                If m Is Nothing Then
                    Err.Raise(-1, , ResourceText.GetText(28611))
                End If
                If r = 1 Then
                    o = d(n)
                Else
                    o = d(t, n)
                End If

                ' Picture fields also get a case_pic record. w is the extension including the dot,
                ' for example q="a\b.png" gives 7-4+1=4 characters, ".png". If q has no dot,
                ' InStrRev returns 0 and Right returns the whole path.
                If m.BaseType = CESEnum_BaseType.ESPic Then
                    If Not String.IsNullOrEmpty(o) Then
                        q = AppState.SessionManager.picToLocal(o, 1)
                        w = ""
                        If q <> "" Then
                            w = Right(q, Len(q) - InStrRev(q, ".") + 1)
                        End If
                        y = "insert into case_pic(kk,no,state,name,type,path,RtfId,sh,r,c)"
                        y = y & " values ('" & kk & "','',1,'" _
                                & Replace(CStr(o), "'", "''") & "','" & Replace(w, "'", "''") & "','" & Replace(q, "'", "''") & "'," & m.fldId & "," & m.sheetId & ",0,0)"

                        CaseDatabase.ExecSql(y, Nothing, Nothing, False, Nothing)
                        ' The case_pic row is inserted even when no local path came back, but the
                        ' table cell then stores Nothing instead of the source value.
                        If q = "" Then o = Nothing
                    End If
                End If
                ' Link fields get a case_link record. bp starts as the part of q after the last
                ' backslash; with no backslash InStrRev is 0 and Mid(q,1) keeps the whole path.
                If m.BaseType = CESEnum_BaseType.ESLink Then
                    If Not String.IsNullOrEmpty(o) Then
                        q = AppState.SessionManager.picToLocal(o, 2)
                        x = ""
                        bp = q

                        bq = InStrRev(q, "\")
                        If bq >= 0 And bq < Len(q) Then
                            bp = Mid(q, bq + 1)
                        End If

                        ' SplitLinkPath fills w and x, which are stored as the type and fileName
                        ' columns of case_link.
                        Call SplitLinkPath(q, w, x)

                        ' When bp contains the source value o, the first Len(o)+1 characters are
                        ' cut off. For example, o="doc" and bp="doc_a.pdf" gives "a.pdf" as the
                        ' display text.
                        If InStrRev(bp, o) > 0 Then
                            bp = Mid(bp, Len(o) + 2)
                        End If

                        ' Links record the sheet of CalcEngine.activeSheetId, whereas pictures
                        ' record the field's own sheetId.
                        y = "insert into case_link(kk,state,name,type,rtfId,path,r,display,fileName,sh)"
                        y = y & " values ('" & kk & "',1,'" _
                                & Replace(CStr(o), "'", "''") & "','" & Replace(w, "'", "''") & "'," & m.fldId & ",'" & Replace(q, "'", "''") & "',0, '" & Replace(bp, "'", "''") & "','" & Replace(x, "'", "''") & "'," & CalcEngine.activeSheetId & ")"

                        CaseDatabase.ExecSql(y, Nothing, Nothing, False, Nothing)
                    End If
                End If
                ' The field value goes into slot t+2, right after kk and rn, converted from the
                ' field's base type.
                DBHelper.SetColObject(l, p, o, ToDataType(m.BaseType), False, Nothing, False, t + 2)

            Next t
            ' Only Tab_UL tables carry a cn column. It is g+n for VERTICAL fill and the constant g
            ' otherwise.
            If b.Style = CESEnum_TabStyle.Tab_UL Then
                ' 设置cn
                l.SetInt(v + 3, "cn", IIf(h = CesEnum_FillDirect.VERTICAL, g + n, g), False, Nothing)
            End If
        Next n
        CaseDatabase.InsertTable(z, l, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Copies case b's NoClear fields into the current case. Single-record tables get per-field
    ''' updates; body tables get new rows copied under the current key. Picture, link and format
    ''' records are copied by field id. The ByRef c is read and written back as
    ''' "table:field,field;table:..." pairs naming what must be recalculated. It returns False on
    ''' any error after rolling back its own transaction.
    ''' </summary>
    Public Function ImportTableData(ByRef b As AttachmentManager, ByRef c As String) As Boolean
        ' ====================================================================
        '作用:
        '      1.在一张表单里再添加一条新纪录
        '       2. 多用于流程判断分支
        ' ====================================================================
        Dim e() As String
        Dim h As CLDBCommon.IESRecordset = Nothing
        Dim ck As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim bq As String = ""
        Dim bu As String = ""
        Dim by As String = ""

        Dim i As Integer
        Dim p As Integer
        Dim l As XlTable
        Dim m As String
        Dim f As String
        Dim n As String
        Dim q As String
        Dim s As String
        Dim srcKey As String
        Dim dstKey As String
        Dim bw As Boolean

        Try
            If Len(c) > 0 Then
                ' Each entry must contain a colon. An entry without one, or a table named twice,
                ' throws, and the function returns False.
                e = Split(c, ";")
                For i = 0 To UBound(e)
                    ck.Add(Split(e(i), ":")(0), Split(e(i), ":")(1))
                Next i
            End If
            n = b.CaseKey
            srcKey = Replace(n, "'", "''")
            dstKey = Replace(_caseKey, "'", "''")

            ' A transaction is begun, committed or rolled back here only when the caller is not
            ' already inside one.
            bw = CaseDatabase.inTrans
            If bw = False Then CaseDatabase.BeginTrans()
            For Each l In b.Tables
                m = "" : f = ""
                p = l.FieldNum
                ' 处理字段。
                q = l.LocalName
                ' Fields are indexed from 1 to FieldNum, and only NoClear fields are carried over.
                For i = 1 To p
                    '作用：处理variable变更的同时，其值也变更的字段
                    Dim dd As XlField
                    dd = l.Item(i)
                    If dd.NoClear Then
                        ' For single-record tables, each plain field is copied only when the
                        ' source value is non-empty. The update only changes a destination row
                        ' that already exists.
                        If l.Style = CESEnum_TabStyle.Tab_Undefine And (dd.BaseType <> CESEnum_BaseType.ESLink And dd.BaseType <> CESEnum_BaseType.ESPic) Then
                            ' 复制
                            s = "select " & dd.LocalName & " from " & q & " where kk='" & srcKey & "'"
                            h = CaseDatabase.ExecQuery(s, Nothing, Nothing)
                            Using h
                                If CStr(h.Fields(0, "")) <> "" Then
                                    ' 更新该单个字段
                                    s = "update @t set @f=(select @f from @t where kk='@kk0') where kk='@kk1' "
                                    s = Replace(s, "@t", l.LocalName)
                                    s = Replace(s, "@f", dd.LocalName)
                                    s = Replace(s, "@kk0", srcKey)
                                    s = Replace(s, "@kk1", dstKey)
                                    CaseDatabase.ExecSql(s, Nothing, Nothing, False, Nothing)
                                End If
                            End Using
                        End If
                        ' Link and picture field ids are collected separately for the record
                        ' copies below. FldSpecial ids drive the case_Format copy. Other column
                        ' names go into m for the row copy, and f gets every NoClear field for
                        ' recalculation.
                        If dd.BaseType = CESEnum_BaseType.ESLink Then
                            PubFunc.AppItemToList(dd.fldId, bq, ",", False)
                        ElseIf dd.BaseType = CESEnum_BaseType.ESPic Then
                            PubFunc.AppItemToList(dd.fldId, bu, ",", False)
                        Else
                            If dd.FldSpecial = True Then
                                PubFunc.AppItemToList(dd.fldId, by, ",", False)
                            End If
                            PubFunc.AppItemToList(dd.LocalName, m, ",", False)
                        End If
                        PubFunc.AppItemToList(dd.LocalName, f, ",", False)
                    End If
                    dd = Nothing
                Next i

                ' Body tables copy every source row with its rn (and cn for Tab_UL) plus the kept
                ' columns, so existing destination rows are not merged but added to.
                If Not (l.Style = CESEnum_TabStyle.Tab_Undefine) And Len(m) > 0 Then

                    m = "rn" & "," & m
                    If l.Style = CESEnum_TabStyle.Tab_UL Then m = "cn" & "," & m
                    ' 复制表体其他行。
                    q = "insert into @t (kk,@f) select '@kk1',@f from @t where kk='@kk0' "
                    q = Replace(q, "@t", l.LocalName)
                    q = Replace(q, "@f", m)
                    q = Replace(q, "@kk0", srcKey)
                    q = Replace(q, "@kk1", dstKey)
                    CaseDatabase.ExecSql(q, Nothing, Nothing, False, Nothing)
                End If
                ' MergeSet combines the fields with any list the caller already gave for this
                ' table, so duplicates across calls collapse.
                If Len(f) > 0 Then
                    ' 保存需要重算的表名，重算字段列表
                    If ck.ContainsKey(l.LocalName) Then
                        q = ck(l.LocalName)
                        PubFunc.MergeSet(q, f, ",")
                        ck(l.LocalName) = q
                    Else
                        ck.Add(l.LocalName, f)
                    End If
                End If
            Next

            ' Copied picture records get r and c reset to 0, and only the field ids collected
            ' above are matched.
            If bu <> "" Then
                q = "insert into case_pic(kk,state,type,path,rtfId,sh,r,c) select '@kk0',1,type,path,rtfId,sh,0,0 from case_pic where kk = '@kk1' and rtfId in (@x)"
                q = Replace(q, "@kk0", dstKey)
                q = Replace(q, "@kk1", srcKey)
                q = Replace(q, "@x", bu)
                CaseDatabase.ExecSql(q, Nothing, Nothing, False, Nothing)
            End If

            If bq <> "" Then
                q = "insert into case_link(kk,state,type,path,rtfId,sh,display,filename,r,c) select '@kk0',1,type,path,rtfId,sh,display,filename,0,0 from case_link where kk = '@kk1' and rtfId in (@x)"
                q = Replace(q, "@kk0", dstKey)
                q = Replace(q, "@kk1", srcKey)
                q = Replace(q, "@x", bq)
                CaseDatabase.ExecSql(q, Nothing, Nothing, False, Nothing)
            End If
            If by <> "" Then
                q = "insert into case_Format(kk,rtfId,sh,data,r,c) select '@kk0',rtfId,sh,data,0,0 from case_Format where kk = '@kk1' and rtfId in (@x)"
                q = Replace(q, "@kk0", dstKey)
                q = Replace(q, "@kk1", srcKey)
                q = Replace(q, "@x", by)
                CaseDatabase.ExecSql(q, Nothing, Nothing, False, Nothing)
            End If
            ' The commit happens before c is rebuilt, so a failure in JoinDict still reaches the
            ' Catch. By then nothing is left to roll back.
            If bw = False AndAlso CaseDatabase.inTrans Then CaseDatabase.CommitTrans()
            '  ======保存需要重算的表的计算字段=========
            If ck.Count > 0 Then
                ' c is only rewritten when something was collected. It uses the same ";" and ":"
                ' separators it was parsed with.
                c = ArrayHelper.JoinDict(ck, ";", ":", True)
            End If

            ImportTableData = True
            Exit Function
        Catch ex As Exception
            If bw = False AndAlso CaseDatabase.inTrans Then CaseDatabase.RollbackTrans()
            ImportTableData = False
        Finally
            ' Disposes the last recordset if one was opened. A Nothing h is skipped by Using.
            Using h
            End Using
        End Try
    End Function

    ' 作用：创建临时表，并提取该表的数据到临时表中。
    Private Sub FillTableRange(ByVal b As String, ByVal c As String)
        ' b names a table in _tables, and c is passed through to WriteRows. The table is saved
        ' first, and a save failure raises the stored error.
        Dim e As Integer
        Dim g As Dictionary(Of String, Integer)
        Dim h As CellRange
        Dim m As CellRange
        Dim n As XlTable
        n = _tables.Item(b)
        m = Nothing
        If Not Me.SaveTableRows(n, "", False, m, False, False) Then Err.Raise(ErrorReporter.ErrNumber, , ErrorReporter.ErrDescription)
        If n.MaxRn = 0 Then
            '无记录，不处理
        Else
            Me.WriteRows(n, False, "", "", 1, "", e, c, False, False, False, False, False, False, False)
            Call SyncCaseLinks(False, False)
            g = New Dictionary(Of String, Integer)
            ' When the table has more rows than e, the remaining rows are filled from the first
            ' field's range shifted by e. For example, a row-style table with r1=5, e=3 and
            ' MaxRn=10 fills rows 8 to 18; column-style tables shift columns the same way.
            If n.MaxRn > e Then
                h = n.Item(1).Rng.Clone
                If n.Style = CESEnum_TabStyle.Tab_RL Then
                    h.r1 += e
                    h.r2 = h.r1 + n.MaxRn
                ElseIf n.Style = CESEnum_TabStyle.Tab_CL Then
                    h.c1 += e
                    h.c2 = h.c1 + n.MaxRn
                End If
                Me.FillFields(g, n, n.FldsList, Enum_RuleFillOp.RFO_Replace, True, h, 1, CESEnum_TabStyle.Tab_RL, False, "", False)
            End If

        End If
    End Sub

    ' 作用：是否存在同名过程和vba形式的规则
    Friend Function HasBlockingRule() As Boolean
        ' Returns True as soon as any query whose comma-separated Op list contains ESSub, or any
        ' rule whose list contains ESCustomSub, has AppVBA False. The added commas make "2" match
        ' only a whole item, not part of "12".
        Dim op As Boolean
        Dim ie As Integer
        Dim qr As cRuleBase
        Dim oCustomFuncRule As cRuleBase

        op = False
        For ie = 0 To Queries.Count - 1
            qr = Queries.Item(ie)
            If InStr(1, "," & qr.Op & ",", "," & RuleOpType.ESSub & ",") > 0 Then
                '原为了兼容老的vba程序，
                '对于新录入的，已取消，后续录入的内容不可以是sub形式的，只能是函数形式的
                If qr.AppVBA = False Then
                    op = True : Exit For
                End If
            End If
        Next
        For ie = 0 To Rules.Count - 1
            oCustomFuncRule = Rules.Item(ie)
            If InStr(1, "," & oCustomFuncRule.Op & ",", "," & RuleOpType.ESCustomSub & ",") > 0 Then
                '原为了兼容老的vba程序，
                '对于新录入的，已取消，后续录入的内容不可以是sub形式的，只能是函数形式的
                If oCustomFuncRule.AppVBA = False Then
                    op = True : Exit For
                End If
            End If
            oCustomFuncRule = Nothing
        Next
        HasBlockingRule = op
    End Function

    ' 作用：粘贴专用
    Friend Sub PasteValuesOnly()
        ' Returns at once if the active cell is locked or the embedded clipboard has no text.
        On Error GoTo L1
        '**由于paste方法的问题，不得不先拷贝，这样其他应用就不能把文件拷贝到剪切板
        '解决方式：在非同时允许重新粘的，不粘贴时，直接设剪贴板的值为现有的文本内容

        If CalcEngine.CellIsLocked Then Exit Sub
        Dim s As String
        Dim oldClipT As String
        Dim cRet As Boolean
        oldClipT = CesClipBoard.GetEmbedClipboardText()
        If Len(oldClipT) = 0 Then
            Exit Sub
        End If
        ' Unprotecting can change the clipboard text, so it is compared and, if changed, restored
        ' to what it held before.
        cRet = UnprotectWorkbook(False)
        If cRet Then
            s = CesClipBoard.GetEmbedClipboardText()
            ' 不管是否需要粘贴，都要检查clipboard是否有改变
            If s <> oldClipT And oldClipT <> "" Then
                CesClipBoard.SetEmbedClipboardText(oldClipT)
            End If
        End If

        ''处理wps粘贴
        CalcEngine.PasteVOnly()
' Protection is restored only if this call removed it, with errors ignored so it cannot loop back
' into L1.
L0:
        On Error Resume Next
        If cRet Then ProtectWorkbook(0)
        Exit Sub
' Any error is reported and then resumes at L0, so the workbook is protected again even after a
' failed paste.
L1:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "PasteVOnly", True, False)
        Resume L0
    End Sub

    ' 作用：处理图片，附件
    Private Sub LoadPictureCells(ByVal b As String)
        ' b is a single picture name or a comma-separated list. A list becomes a quoted IN list,
        ' for example a,b gives ('a','b'). A single name uses equality.
        Dim c As CLDBCommon.cESParams
        Dim e As String
        Dim g As CLDBCommon.IESRecordset
        Dim h As CellRange
        Dim m(,) As Object
        Dim n As System.Nullable(Of Boolean)


        c = New CLDBCommon.cESParams
        Call DBHelper.SetCol(c, "kk", _caseKey, CLDBCommon.ESDataTypes.DB_TEXT, False, Nothing, False, -1)
        If b.Contains(",") Then
            e = "('" & b.Replace("'", "''").Replace(",", "','") & "')"
            Call DBHelper.SetCol(c, "name", e, CLDBCommon.ESDataTypes.DB_TEXT, False, " in ", True, -1)
        Else
            Call DBHelper.SetCol(c, "name", b, CLDBCommon.ESDataTypes.DB_TEXT, False, Nothing, False, -1)
        End If


        g = CaseDatabase.SelectTable("case_pic", "no,rtfId,sh,r,c", c, Nothing, Nothing, Nothing, n)
        h = New CellRange
        Using g
            Do While Not g.eof
                h = New CellRange
                ' Missing r, c or sh values default to 1, so a record without a position targets
                ' the first cell of the first sheet.
                h.SetRng(g.fieldsInt("r", 1), g.fieldsInt("c", 1), -1, -1, g.fieldsInt("sh", 1))
                ReDim m(0, 0)
                m(0, 0) = g.fieldsText("no", "")
                ' Lock is 0 only when cell locks are honoured and the target cell is unlocked;
                ' otherwise it is 1. Each record gets its own one-by-one value array.
                Me._pendingUpdates.Add(New CellUpdate With {.Range = h, .BaseKind = CESEnum_BaseType.ESPic, .Val = m, .FieldId = g.fieldsInt("rtfId", 0), .Lock = If(Me.IgnoreCellLock = False AndAlso AppState.XlOperator.GetCellLock(h.sheetIdx, h.r1, h.c1) = False, 0, 1)})
                g.MoveNext()
            Loop
        End Using
    End Sub

    ' 作用：处理链接
    Private Sub LoadLinkCells(ByVal b As String)
        ' b is always treated as a comma list of keys matched against rtfId_Rn_Cn. For example,
        ' "12_3_1,12_4_1" selects links of field 12 in rows 3 and 4, column 1.
        Dim c As CLDBCommon.cESParams
        Dim e As CLDBCommon.IESRecordset
        Dim g As CellRange
        Dim h(,) As Object
        Dim i As System.Nullable(Of Boolean)

        Dim m As String


        c = New CLDBCommon.cESParams
        Call DBHelper.SetCol(c, "kk", _caseKey, CLDBCommon.ESDataTypes.DB_TEXT, False, Nothing, False, -1)
        m = "('" & b.Replace("'", "''").Replace(",", "','") & "')"
        Call DBHelper.SetCol(c, "[rtfId]||'_'||[Rn]||'_'||[Cn]", m, CLDBCommon.ESDataTypes.DB_TEXT, False, " in ", True, -1)

        e = CaseDatabase.SelectTable("case_link", "no,rtfId,sh,r,c", c, Nothing, Nothing, Nothing, i)
        g = New CellRange
        Using e
            Do While Not e.eof
                g = New CellRange
                g.SetRng(e.fieldsInt("r", 1), e.fieldsInt("c", 1), -1, -1, e.fieldsInt("sh", 1))

                ReDim h(0, 0)
                h(0, 0) = e.fieldsText("no", "")
                Me._pendingUpdates.Add(New CellUpdate With {.Range = g, .BaseKind = CESEnum_BaseType.ESLink, .Val = h, .FieldId = e.fieldsInt("rtfId", 0), .Lock = If(Me.IgnoreCellLock = False AndAlso AppState.XlOperator.GetCellLock(g.sheetIdx, g.r1, g.c1) = False, 0, 1)})

                e.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first table on sheet b with style c whose range covers position d. Row-style
    ''' tables test d against rows, and every other style tests it against columns. Nothing is
    ''' returned when no table matches.
    ''' </summary>
    Private Function FindTableAt(ByVal b As Integer, ByVal c As CESEnum_TabStyle, ByVal d As Integer) As XlTable
        Dim e As XlTable
        e = Nothing
        For Each e In _tables
            If e.Style = c And e.SheetId = b Then
                If c = CESEnum_TabStyle.Tab_RL Then
                    If e.Rng.r1 <= d And d <= e.Rng.r2 Then
                        Return e
                    End If
                ElseIf e.Rng.c1 <= d And d <= e.Rng.c2 Then
                    Return e
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies every file from the case's wordTmpFile folder into a folder the user chooses,
    ''' overwriting files there. It opens only those whose file names appear in the comma list b.
    ''' </summary>
    Private Sub ExportWordFiles(ByVal b As String)
        Dim c As String
        c = DBHelper.GetKKWkDir(AppState.ConnState, "") & "\" & "wordTmpFile"
        If Not System.IO.Directory.Exists(c) Then
            Exit Sub
        End If

        Try

            Dim d As String() = System.IO.Directory.GetFiles(c)
            ' Exit Sub inside Try still runs Finally, so an empty folder is deleted too.
            If d.Length = 0 Then Exit Sub
            Dim dlg As New Ocx11.ESFolderBrowserDialog
            dlg.Description = ResourceText.GetText("R28633", "word文件保存目录")
            Dim g As String


            If dlg.ShowDialog(Nothing) = DialogResult.OK Then
                g = dlg.DirectoryPath
                Dim h As String
                For Each h In d
                    System.IO.File.Copy(h, g & "\" & PubFunc.GetFileName(h), True)
                    If PubFunc.ItemExists(PubFunc.GetFileName(h), b, ",") Then
                        System.Diagnostics.Process.Start(g & "\" & PubFunc.GetFileName(h))
                    End If
                Next

            End If
        Catch ex As Exception
            ' Copy or open errors are re-raised with number -1 and the original message.
            Err.Raise(-1, , ex.Message)
            Exit Sub
        Finally
            ' The temporary folder is removed in every case, including when the user cancels the
            ' dialog, so its files are lost unless copied.
            System.IO.Directory.Delete(c, True)

        End Try

    End Sub


    ' 作用：读取当前用户对该模板的权限
    Friend Sub LoadUserPermissions()

        ' Reads the logged-in user's access rights for TemplateId and copies five of them into the
        ' class's permission flags. A failed lookup raises the access manager's error, and the
        ' flags keep their previous values.
        Dim c As cACMgr
        c = New cACMgr
        Call c.Connect(AppState.ConnState, "", "", "")
        Dim d As cUserTmpAcl
        If Not c.UserTmpAcl(AppState.ConnState.loginInfo.userId, TemplateId, d) Then
            Err.Raise(c.ErrNumber, , c.ErrDescription)
        End If
        _canExport = d.export
        _canPrint = d.print
        _canSaveLocal = d.saveLocal
        _canDeleteDetail = d.deleteDetail
        _canCreate = d.create
    End Sub

End Class
