' Holds the worksheet-side helpers of BaseBook that work on the in-memory cell grid moArrV and on
' the database tables keyed by thisBook.kk. xl_setMerge merges runs of equal cell values in
' row-wise (DetailH) or column-wise (DetailV) tables. ValidNotNull_ walks every table and field
' and uses three query helpers to append one Hashtable per empty cell or empty required table to
' errSpec. ClearRngVal blanks the cells of a field range through ProcOneCell_ and deletes matching
' picture or attachment rows. Rule_clearFlds and Rule_clearDD use ClearRngVal and direct SQL to
' carry out rule-driven clearing, limited to a matched range when one is given.
Imports VB = Microsoft.VisualBasic
Imports ESCalCln10
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports NPOI.HSSF.UserModel
Imports CLDBCommon
Imports Spire.Xls

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

    ''' <summary>
    ''' Walks the first column nC1 down the rows (DetailH) or the first row nR1 across the columns
    ''' (DetailV) and merges each run of consecutive equal, non-empty values across the full width
    ''' or height of xlRng. With hasMergeDepend, a run also needs equal values in the column mc1 or
    ''' row mr1 of xlRngMerge, so a merge never crosses a change in that dependent field.
    ''' </summary>
    Friend Sub xl_setMerge(ByRef xlRng As xlRng, flag As CESEnum_TabStyle, Optional hasMergeDepend As Boolean = False, Optional xlRngMerge As xlRng = Nothing)
        ' WeChat, iOS and Android logins never merge.
        If thisConn.loginType = CESEnum_LoginType.logWx Or thisConn.loginType = CESEnum_LoginType.logIOS Or thisConn.loginType = CESEnum_LoginType.logAndroid Then
            Return
        End If
        Dim sVal As String = String.Empty
        ' moArrV is indexed by a zero-based sheet number, while xlRng.sheetIdx is one-based.
        Dim nSheetIdx As Integer = xlRng.sheetIdx - 1
        Dim arr As ArrayList = moArrV(nSheetIdx)
        Dim nC1 As Long, nC2 As Long, nR1 As Long, nR2 As Long
        xlRng.getRngInfo(nR1, nC1, nR2, nC2, -1)
        Dim s0 As String = String.Empty
        Dim mc1 As Integer, mc2 As Integer, mr1 As Integer, mr2 As Integer
        If xlRngMerge IsNot Nothing Then
            xlRngMerge.getRngInfo(mr1, mc1, mr2, mc2, -1)
        End If
        If flag = CESEnum_TabStyle.DetailH Then
            Dim nLastVal As String = "", nLastVal0 As String = "", stR1 As Long, stR2 As Long
            stR2 = nR1 : stR1 = nR1
            Dim r = nR1
            While r <= nR2
                ' Stops at the last row held in the grid so arr(r) never goes out of range.
                If r >= arr.Count Then Exit While
                ' A cell that carries an "mr" value keeps sVal from the previous row, so it
                ' extends the current run instead of breaking it.
                Dim nMergeR0 As Long = IIf(arr(r)(nC1)("mr") Is Nothing, -1, arr(r)(nC1)("mr"))
                If nMergeR0 < 0 Then
                    If arr(r)(nC1).ContainsKey("v") Then sVal = arr(r)(nC1)("v").ToString Else sVal = ""
                End If
                If hasMergeDepend Then
                    Dim nr_0 As Long
                    nr_0 = IIf(arr(r)(mc1)("mr") Is Nothing, -1, arr(r)(mc1)("mr"))
                    If nr_0 < 0 Then
                        s0 = Convert.ToString(arr(r)(mc1)("v"))
                    End If
                End If
                ' Example: values A, A, A, B in rows 5 to 8. Row 5 differs from the empty start
                ' value and opens a run; rows 6 and 7 extend it to stR1 = 7; row 8 closes it, rows
                ' 5 to 7 are merged, and a new run starts at 8.
                If String.Compare(sVal, nLastVal) = 0 AndAlso (Not hasMergeDepend OrElse (hasMergeDepend AndAlso String.Compare(s0, nLastVal0) = 0)) Then
                    stR1 = r
                Else
                    ' Runs of empty values are never merged, and a single row (stR2 = stR1) is
                    ' never merged.
                    If stR2 < stR1 AndAlso nLastVal.Length > 0 Then
                        setMergeCell(nSheetIdx, stR2, nC1, stR1, nC2)
                    End If
                    nLastVal = sVal
                    nLastVal0 = s0
                    stR2 = r : stR1 = r
                End If
                r += 1
            End While
            ' Closes the run still open when the loop ends, which the loop body only does when a
            ' value changes.
            If stR2 < stR1 AndAlso sVal.Length > 0 Then
                setMergeCell(nSheetIdx, stR2, nC1, stR1, nC2)
            End If
        ElseIf flag = CESEnum_TabStyle.DetailV Then
            Dim nLastVal As String = "", nLastVal0 As String = "", stC1 As Long, stC2 As Long
            stC2 = nC1 : stC1 = nC1
            Dim c = nC1
            While c <= nC2
                ' Same scheme turned sideways: the columns of row nR1 are compared, and each run
                ' is merged over all rows nR1 to nR2.
                If c >= arr(nR1).Count Then Exit While
                Dim nMergeC0 As Long = IIf(arr(nR1)(c)("mc") Is Nothing, -1, arr(nR1)(c)("mc"))
                If nMergeC0 < 0 Then
                    If arr(nR1)(c).ContainsKey("v") Then sVal = arr(nR1)(c)("v").ToString Else sVal = ""
                End If
                If hasMergeDepend Then
                    Dim nr_0 As Long
                    nr_0 = IIf(arr(mr1)(c)("mc") Is Nothing, -1, arr(mr1)(c)("mc"))
                    If nr_0 < 0 Then
                        s0 = Convert.ToString(arr(mr1)(c)("v"))
                    End If
                End If
                If String.Compare(sVal, nLastVal) = 0 AndAlso (Not hasMergeDepend OrElse (hasMergeDepend AndAlso String.Compare(s0, nLastVal0) = 0)) Then
                    stC1 = c
                Else
                    If stC2 < stC1 AndAlso nLastVal.Length > 0 Then
                        setMergeCell(nSheetIdx, nR1, stC2, nR2, stC1)
                    End If
                    nLastVal = sVal
                    nLastVal0 = s0
                    stC2 = c : stC1 = c
                End If
                c += 1
            End While
            If stC2 < stC1 AndAlso sVal.Length > 0 Then
                setMergeCell(nSheetIdx, nR1, stC2, nR2, stC1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 检查单元格是否有效（非空）
    ''' </summary>
    ''' <param name="bIsValid">是否有效</param><param name="SheetNo">无效单元格工作表下标（如果有效则为-1）</param><param name="errSpec">错误信息</param>
    Public Function ValidNotNull_(ByRef bIsValid As Boolean, ByRef SheetNo As Integer, ByRef errSpec As ArrayList) As Boolean
        Dim msg As String = ""

        ' Any runtime error jumps to eh, stores the error in m_err and returns False. A True
        ' result only means the check ran; the outcome is in bIsValid and errSpec.
        On Error GoTo eh
        SheetNo = -1
        bIsValid = True

        Dim nTabs As Integer = m_oTabs.Count
        ' m_oTabs is read with one-based indexes.
        For n As Integer = 1 To nTabs

            Dim t As xlTable = m_oTabs.item(n)
            Dim i As Integer = t.SheetId - 1
            ' A required table with no rows for this book gets a single table-level entry, and its
            ' field checks are skipped.
            If t.required AndAlso Not ValidNotNull_DetailTable_(t, thisBook.kk, errSpec) Then
                bIsValid = False
                SheetNo = i
                Continue For
            End If

            Dim nFlds As Integer = t.fieldNum
            For c = 1 To nFlds
                Dim fld As xlField = t.item(c)
                If fld.notNull Then
                    ' Non-text tables are checked per record so each empty cell gets its own
                    ' entry; text tables get one count-based check per field.
                    If t.Style <> CESEnum_TabStyle.text Then
                        ' The AndAlso bIsValid guard keeps SheetNo at the first sheet where a
                        ' field fails, while later failures still add entries to errSpec.
                        If Not ValidNotNull_n_(t, t.item(c), msg, errSpec) AndAlso bIsValid Then
                            SheetNo = i : bIsValid = False
                        End If
                    ElseIf t.Style = CESEnum_TabStyle.text Or Len(fld.notNullPrompt) > 0 Then
                        If Not ValidNotNull_1_(t, t.item(c), msg, errSpec) AndAlso bIsValid Then
                            SheetNo = i : bIsValid = False
                        End If
                    End If
                    ' msg is shared by reference across all fields and holds the field's
                    ' notNullPrompt once a failure is found. A failure with a non-empty prompt
                    ' ends the whole check early, and the remaining tables are not examined.
                    If Not bIsValid And Len(msg) > 0 Then
                        Return True
                    End If
                End If
                fld = Nothing
            Next
        Next
        Return True
eh:
        assignErr(m_err, Err.Number, Err.Description, "valid not null")
        Return False
    End Function

    ''' <summary>
    ''' Counts this book's rows where the field is null, empty or a single tab. Zero means valid;
    ''' otherwise one entry is added, anchored at the field's top-left cell.
    ''' </summary>
    Private Function ValidNotNull_1_(ByRef t As xlTable, ByRef fld As xlField, ByRef pp As String, ByRef errSpec As ArrayList) As Boolean
        Dim oPs As New CLDBCommon.cESParams
        ' Quotes in kk are doubled. The table and column names are pasted into the SQL text, and
        ' oPs stays empty.
        Dim str As String = "select count(*) from " & t.LocalName & " where kk='" & Replace(thisBook.kk, "'", "''") & "' and "
        str += " (@fld is null or @fld='' or @fld='" & vbTab & "') "
        str = Replace(str, "@fld", fld.LocalName)
        Dim rs As IESRecordset = m_oDba.ExecQuery(str, oPs, Nothing)
        Using rs
            If rs.fields(0) = 0 Then
                Return True
            End If
        End Using
        ' The entry carries the prompt under "pp" when the field has one, otherwise the field name
        ' under "f". "t" is the zero-based sheet index and "err" is always "*".
        pp = fld.notNullPrompt
        Dim nHash As New Hashtable
        nHash.Add("t", t.SheetId - 1)
        nHash.Add("tId", t.tabId)
        nHash.Add("fId", fld.fldId)
        nHash.Add("r", fld.rng.r1)
        nHash.Add("c", fld.rng.c1)
        nHash.Add("err", "*")
        If pp <> "" Then
            nHash.Add("pp", pp)
        Else
            nHash.Add("f", fld.FldName)
        End If
        errSpec.Add(nHash)
        Return False
    End Function

    ''' <summary>
    ''' Lists the rn (and cn for Matrix) of every record with an empty field value and adds one
    ''' entry per record at that record's cell.
    ''' </summary>
    Private Function ValidNotNull_n_(ByRef t As xlTable, ByRef fld As xlField, ByRef pp As String,
                                     ByRef errSpec As ArrayList) As Boolean
        Dim oPs As New CLDBCommon.cESParams
        Dim str As String
        If t.Style <> CESEnum_TabStyle.Matrix Then
            str = "select rn from " & t.LocalName & " where kk='" & Replace(thisBook.kk, "'", "''") & "' and "
            str += " (@fld is null or @fld='' or @fld='" & vbTab & "') order by rn "
        Else
            str = "select rn,cn from " & t.LocalName & " where kk='" & Replace(thisBook.kk, "'", "''") & "' and "
            str += " (@fld is null or @fld='' or @fld='" & vbTab & "') order by rn,cn "
        End If
        str = Replace(str, "@fld", fld.LocalName)
        Dim rs As IESRecordset = m_oDba.ExecQuery(str, oPs, Nothing)
        Using rs
            ' An empty result means the field is valid, and pp is left unchanged.
            If rs.rowCount = 0 Then Return True
            pp = fld.notNullPrompt
            Dim sheetNo As Integer = t.SheetId - 1
            Dim nR1 As Integer, nC1 As Integer, cn As Integer, rn As Integer
            nR1 = fld.rng.r1 : nC1 = fld.rng.c1
            Do While Not rs.eof
                ' rn and cn are one-based record numbers and are turned into zero-based offsets
                ' from the field's top-left cell.
                rn = rs.fields(0, 1) - 1
                If t.Style = CESEnum_TabStyle.Matrix Then cn = rs.fields(1, 1) - 1
                ' Example: a DetailH field starting at row 10 with an empty value in record rn = 3
                ' is reported at row 12, column c1. DetailV moves the column instead, and Matrix
                ' moves both.
                If t.Style = CESEnum_TabStyle.DetailH Then
                    nR1 = fld.rng.r1 + rn
                ElseIf t.Style = CESEnum_TabStyle.DetailV Then
                    nC1 = fld.rng.c1 + rn
                Else
                    nR1 = fld.rng.r1 + rn : nC1 = fld.rng.c1 + cn
                End If
                Dim nHash As New Hashtable
                nHash.Add("t", sheetNo)
                nHash.Add("tId", t.tabId)
                nHash.Add("fId", fld.fldId)
                nHash.Add("r", nR1) : nHash.Add("c", nC1)
                nHash.Add("err", "*")
                If pp <> "" Then
                    nHash.Add("pp", pp)
                Else
                    nHash.Add("f", fld.FldName)
                End If
                errSpec.Add(nHash)
                rs.MoveNext()
            Loop
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Fails when the table has no row for kk, either because there is no result row or because the
    ''' count is zero. The entry is marked trequired = 1, carries the table's range address and
    ''' points at the first field's top-left cell.
    ''' </summary>
    Private Function ValidNotNull_DetailTable_(t As xlTable, kk As String, ByRef errSpec As ArrayList) As Boolean
        Dim oPs As New CLDBCommon.cESParams
        oPs.SetText(0, "kk", kk, False, False, Nothing)
        Dim rs As IESRecordset = m_oDba.SelectTable(t.LocalName, "count(*)", oPs, Nothing, Nothing, Nothing)
        Using rs
            If rs.eof OrElse rs.fields(0) = 0 Then
                Dim nHash As New Hashtable
                nHash.Add("t", t.SheetId - 1)
                nHash.Add("tId", t.tabId) : nHash.Add("trequired", 1)
                nHash.Add("rng", t.rng.address(False)) : nHash.Add("r", t.item(1).rng.r1) : nHash.Add("c", t.item(1).rng.c1)
                nHash.Add("err", "*")
                errSpec.Add(nHash)
                Return False
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' AutoIncrement maps to numeric, DT8 to dateTime, and every other base type to varchar.
    ''' </summary>
    Private Function dbType_(ByVal bt As CESEnum_BaseType) As ESDataTypes
        If bt = CESEnum_BaseType.AutoIncrement Then
            Return ESDataTypes.numeric
        ElseIf bt = CESEnum_BaseType.DT8 Then
            Return ESDataTypes.dateTime
        Else
            Return ESDataTypes.varchar
        End If
    End Function

    ''' <summary>清除指定单元格范围的值</summary>
    Friend Sub ClearRngVal(ByRef f As xlField, ByRef xlRng As xlRng, Optional unlockRng As Boolean = False,
                           Optional ByRef valChanged As Boolean = False, Optional ByVal clearVal As Boolean = True,
                           Optional ByVal clearDD As Boolean = False)
        ' Visits every cell of xlRng in the sheet's grid, blanks the value when clearVal is set,
        ' and hands the cell to ProcOneCell_. Picture or attachment values removed along the way
        ' are collected and their rows deleted afterwards.
        Dim baseType As CESEnum_BaseType = f.BaseType
        valChanged = False
        Dim sIdPicSrc As String = ""
        Dim nSheetIdx As Integer = xlRng.sheetIdx - 1
        Dim arr As ArrayList = moArrV(nSheetIdx)
        For nRow = xlRng.r1 To xlRng.r2
            Dim arrRow As ArrayList = arr.Item(nRow)
            For nCell = xlRng.c1 To xlRng.c2
                Dim arrCol As Hashtable = arrRow.Item(nCell)
                ' Cells holding an "mr" or "mc" entry are skipped.
                If arrCol.ContainsKey("mr") OrElse arrCol.ContainsKey("mc") Then Continue For
                Dim val As String = Convert.ToString(arrCol("v"))
                ' A cell goes on only if it has a value to clear, or unlockRng is set, or clearDD
                ' is set. Every other cell is skipped by the final branch.
                If clearVal AndAlso val.ToString <> "" Then

                ElseIf unlockRng Then

                ElseIf clearDD Then
                ElseIf Not clearDD Then
                    Continue For
                End If
                If clearVal AndAlso val.ToString <> "" Then
                    valChanged = True
                    If baseType = CESEnum_BaseType.ImageFile OrElse
                    baseType = CESEnum_BaseType.Attachment Then
                        ' Collects "value:row:column" items in a comma-separated list for the
                        ' deletion that follows the loop.
                        pubfunc.f_appItemToList(val & ":" & nRow & ":" & nCell, sIdPicSrc, ",", True)
                    End If
                    val = ""
                    ' The "src" entry is emptied only when it already exists, so no key is added
                    ' to cells without one.
                    If arrCol("src") IsNot Nothing Then
                        arrCol("src") = ""
                    End If
                End If
                ' Called for every processed cell, including cells whose value is kept, so
                ' unlocking and clearDD still reach those cells.
                ProcOneCell_(arrCol, val, f, False, nSheetIdx, nRow, nCell, False, False, "", 0, unlockRng, clearDD, False, False, False, False)
            Next
        Next
        If baseType = CESEnum_BaseType.ImageFile OrElse baseType = CESEnum_BaseType.Attachment Then
            If Len(sIdPicSrc) > 0 Then
                ' Image files are stored in case_pic and attachments in case_link.
                Dim tabN As String = If(baseType = CESEnum_BaseType.ImageFile, "case_pic", "case_link")
                Dim pics() As String = Split(sIdPicSrc, ",")
                Dim ub As Integer = UBound(pics)
                Dim ps As New CLDBCommon.cESParams

                For i As Integer = 0 To ub
                    Dim pR() As String = Split(pics(i), ":")
                    ' Deletes the row matching the removed value by name, row and column. Val
                    ' turns the row and column text back into numbers.
                    m_oDba.ExecSql("delete from " & tabN & " where kk='" & Replace(thisBook.kk, "'", "''") & "' and name = '" & Replace(pR(0), "'", "''") & "' and r = " & Val(pR(1)) & " and c = " & Val(pR(2)),
                                   ps, Nothing, False, Nothing)
                Next
            End If
        End If
    End Sub

    ''' <summary>清除指定字段的值</summary>
    '''<param name="clearFlds">要清除的字段别名列表</param>
    '''<param name="fillOp">填值类别</param>
    '''<param name="hasMatchRng">是否有匹配范围(针对明细表,要重置范围)</param>
    '''<param name="rngLimit">限定的改变区域</param>
    '''<param name="withDD">是否不管数据区是否有DD</param>
    '''<param name="startRn">插行插列的时候的起始行列号</param>
    '''<param name="rcFlag">行列标志</param>
    Friend Sub Rule_clearFlds(ByRef hFldCleared As System.Collections.Generic.Dictionary(Of String, Integer), ByRef t As xlTable, clearFlds As String,
                              Optional ByVal fillOp As Enum_RuleFillOp = Enum_RuleFillOp.esFillOpSetVal, Optional ByVal hasMatchRng As Boolean = False,
                              Optional ByRef rngLimit As xlRng = Nothing,
                              Optional startRn As Integer = 1, Optional rcFlag As CESEnum_TabStyle = CESEnum_TabStyle.DetailH,
                              Optional withDD As Boolean = False, Optional lockFlds As String = "")
        ' An empty field list is a no-op. Otherwise the list is comma-separated field aliases.
        If Len(clearFlds) = 0 Then Return

        Dim afld = Split(clearFlds, ",")
        ' Values are actually cleared, and trigger rules queued, only for SetVal, or for
        ' DeleteValue when withDD is set. In every other case ClearRngVal only unlocks the range
        ' and handles clearDD.
        Dim onlydelV As Integer = If(fillOp = Enum_RuleFillOp.esFillOpSetVal OrElse (fillOp = Enum_RuleFillOp.DeleteValue AndAlso withDD), 1, 0)
        Dim valChgd As Boolean
        Dim shCalc As Boolean = onlydelV <> 0
        For i As Integer = 0 To UBound(afld)
            Dim fldN As String = afld(i)
            ' Fields already recorded in hFldCleared are skipped.
            If hFldCleared.ContainsKey(fldN) Then Continue For
            Dim fld As xlField = t.item(fldN)
            ' The range is cloned so narrowing it below never changes the field's own range.
            Dim xlRng As xlRng = fld.rng.clone
            If t.Style <> CESEnum_TabStyle.text Then
                ' Intersects the field range with rngLimit: rows for DetailH, columns for DetailV,
                ' both for Matrix. Example: field rows 5 to 20 with limit rows 8 to 12 become rows
                ' 8 to 12.
                If hasMatchRng Then
                    If t.Style = CESEnum_TabStyle.DetailH Then
                        xlRng.r1 = Math.Max(xlRng.r1, rngLimit.r1) : xlRng.r2 = Math.Min(xlRng.r2, rngLimit.r2)
                    ElseIf t.Style = CESEnum_TabStyle.DetailV Then
                        xlRng.c1 = Math.Max(xlRng.c1, rngLimit.c1) : xlRng.c2 = Math.Min(xlRng.c2, rngLimit.c2)
                    ElseIf t.Style = CESEnum_TabStyle.Matrix Then
                        xlRng.r1 = Math.Max(xlRng.r1, rngLimit.r1) : xlRng.r2 = Math.Min(xlRng.r2, rngLimit.r2)
                        xlRng.c1 = Math.Max(xlRng.c1, rngLimit.c1) : xlRng.c2 = Math.Min(xlRng.c2, rngLimit.c2)
                    End If
                ElseIf startRn > 1 AndAlso Not fillOp = Enum_RuleFillOp.DeleteValue And Not fillOp = Enum_RuleFillOp.ClearFields Then
                    If t.Style = CESEnum_TabStyle.DetailH Or t.Style = CESEnum_TabStyle.Matrix And rcFlag = CESEnum_TabStyle.DetailH Then
                        xlRng.r1 += startRn - 1
                    ElseIf t.Style = CESEnum_TabStyle.DetailV Or t.Style = CESEnum_TabStyle.Matrix And rcFlag = CESEnum_TabStyle.DetailV Then
                        xlRng.c1 += startRn - 1
                    End If
                End If
            End If
            ' unlockRng is always True here, and shCalc decides whether values are actually
            ' blanked.
            ClearRngVal(fld, xlRng, True, valChgd, shCalc, withDD)
            If valChgd AndAlso Len(fld.triggerRule) > 0 Then
                ' Rules are appended only when a value really changed, so untouched fields trigger
                ' nothing.
                If shCalc Then
                    m_oRuleAgent.AppendRules(fld.triggerRule, False, False, 0)
                End If
            End If
        Next
        If IsArray(afld) Then afld = Nothing
    End Sub

    ''' <summary>
    ''' clearFlds is used as a single field name. Deletes this field's dropdown references,
    ''' optionally limited to the matched records, then removes dropdown definitions and values that
    ''' are no longer referenced.
    ''' </summary>
    Friend Sub Rule_clearDD(ByRef t As xlTable, clearFlds As String, Optional ByVal hasMatchRng As Boolean = False,
                              Optional ByRef rngLimit As xlRng = Nothing)
        Dim fld As xlField = t.item(clearFlds)
        Dim c1, c2, r1, r2 As Integer
        If t.Style <> CESEnum_TabStyle.text And hasMatchRng Then
            If t.Style = CESEnum_TabStyle.DetailH Then
                ' Converts sheet rows into one-based record numbers within the field. Example:
                ' field rows 10 to 30 with limit rows 15 to 18 give rn 6 to 9.
                r1 = Math.Max(fld.rng.r1, rngLimit.r1) - fld.rng.r1 + 1 : r2 = Math.Min(fld.rng.r2, rngLimit.r2) - fld.rng.r1 + 1
            ElseIf t.Style = CESEnum_TabStyle.DetailV Then
                c1 = Math.Max(fld.rng.c1, rngLimit.c1) - fld.rng.c1 + 1 : c2 = Math.Min(fld.rng.c2, rngLimit.c2) - fld.rng.c1 + 1
            ElseIf t.Style = CESEnum_TabStyle.Matrix Then
                r1 = Math.Max(fld.rng.r1, rngLimit.r1) - fld.rng.r1 + 1 : r2 = Math.Min(fld.rng.r2, rngLimit.r2) - fld.rng.r1 + 1
                c1 = Math.Max(fld.rng.c1, rngLimit.c1) - fld.rng.c1 + 1 : c2 = Math.Min(fld.rng.c2, rngLimit.c2) - fld.rng.c1 + 1
            End If
        End If

        Dim sSQL As String = "delete from case_dd_rf where kk='" & Replace(thisBook.kk, "'", "''") & "' and rtfId=" & fld.fldId
        ' r1 and c1 stay 0 for text tables or when hasMatchRng is off, so every reference of the
        ' field is deleted.
        If r1 > 0 Then sSQL += " and (rn>=" & r1 & " and rn<=" & r2 & ")"
        If c1 > 0 Then sSQL += " and (cn>=" & c1 & " and cn<=" & c2 & ")"
        Dim ps As New CLDBCommon.cESParams
        m_oDba.ExecSql(sSQL, ps, Nothing, False, Nothing)

        ' Cascades only when references were removed: first case_dd rows for this book whose
        ' cboName no longer has a reference, then case_dd_v rows whose case_dd row is gone.
        If m_oDba.affectedRows > 0 Then
            sSQL = "delete from case_dd where kk='" & Replace(thisBook.kk, "'", "''") & "' and not exists (select * from case_dd_rf f where case_dd.kk=f.kk and case_dd.cboName=f.cboName) "
            m_oDba.ExecSql(sSQL, ps, Nothing, False, Nothing)
            If m_oDba.affectedRows > 0 Then
                sSQL = "delete from case_dd_v where kk='" & Replace(thisBook.kk, "'", "''") & "' and not exists (select * from case_dd d where d.kk=case_dd_v.kk and d.cboName=case_dd_v.cboName) "
                m_oDba.ExecSql(sSQL, ps, Nothing, False, Nothing)
            End If
        End If
    End Sub

End Class
End Namespace
