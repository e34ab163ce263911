' Copies worksheet cell data into parameter sets for local database rows, and tidies the related
' database and grid state. The sheet grid (moArrV or ArrV) is a list of rows per sheet, and each
' row is a list of cell Hashtables holding "v", "txt", "bt" and merge keys. xl_2_localDb_n reads
' one record per row or column of a table, and xl_2_localDb_x reads one record per cell of a
' single field. Both pass each value through xl_getV to normalise it and decide whether it counts
' as empty, and both fill oCols keyed by thisBook.kk. xl_UnMerge rewrites merged spans in that
' same grid so that getValFmArrv's "mr"/"mc" back-references point to a per-row or per-column copy
' of the value.
Imports ESCal3.ESCalculator

Imports EsCalCln10
Imports ESWeb10.csEsweb10

Namespace ESWeb10.ESWeb10
Partial Public Class BaseBook

    ''' <summary>
    ''' Removes case_pic and case_link rows for this book's kk whose name no longer appears among
    ''' the field's non-null values in its table, one delete per matching field.
    ''' </summary>
    Private Sub case_clearObject()
        ' Single quotes in RtId are doubled before being placed in the SQL text. The query keeps
        ' only picture fields and esBase_温度 fields.
        Dim sSql As String = "select rtfid from es_v_rtfs where rtid='" & Replace(thisBook.RtId, "'", "''") & "' and (basetype=" & CESEnum_BaseType.esBase_Pic & " or baseType=" & CESEnum_BaseType.esBase_温度 & " )"
        Dim oCols As New CLDBCommon.cESParams
        Using oRecTmp As CLDBCommon.IESRecordset = m_oDba.ExecQuery(sSql, oCols, Nothing)
            If oRecTmp.eof Then Exit Sub
            Do While Not oRecTmp.eof
                Dim fldId As Integer = oRecTmp.fields(0)
                Dim f As xlField = m_oTabs.GetFld(fldId)
                Dim t As xlTable = f.Parent
                ' Picture fields clean case_pic, and every other matched field, which here means
                ' esBase_温度, cleans case_link.
                Dim tbName As String = IIf(f.BaseType = CESEnum_BaseType.esBase_Pic, "case_pic", "case_link")
                ' The subquery reads the field's own column from its table for the same kk, so any
                ' attachment name still referenced there survives the delete.
                sSql = "delete from " & tbName & " where kk='" & Replace(thisBook.kk, "'", "''") & "' and rtfId='" & f.fldId & "' and name not in (select " & f.LocalName & " from " & t.LocalName & " where kk='" & Replace(thisBook.kk, "'", "''") & "' and " & f.LocalName & " is not null) "
                m_oDba.ExecSql(sSql, oCols, Nothing, False, Nothing)
                oRecTmp.MoveNext()
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Returns a copy of the field's range, clamped to rngLimit only along the axes the table style
    ''' expands in. Without a match range the copy is returned unchanged, and an unhandled style
    ''' also leaves it unclamped.
    ''' </summary>
    Private Function getFinalRng(ByRef f As xlField, ByVal hasMatchRng As Boolean, ByRef rngLimit As xlRng) As xlRng
        Dim rng As xlRng = f.rng.clone
        Dim style As CESEnum_TabStyle = CInt(f.Parent.style)
        If Not hasMatchRng Then Return rng
        '对于匹配区域的表
        If style = CESEnum_TabStyle.esStyle_向下扩展 Then
            ' Example: a field spanning rows 5..20 with a limit of 8..15 becomes rows 8..15.
            ' Columns stay untouched for downward tables.
            rng.r1 = Math.Max(rng.r1, rngLimit.r1)
            rng.r2 = Math.Min(rng.r2, rngLimit.r2)
        ElseIf style = CESEnum_TabStyle.esStyle_向右扩展 Then
            rng.c1 = Math.Max(rng.c1, rngLimit.c1)
            rng.c2 = Math.Min(rng.c2, rngLimit.c2)
        ElseIf style = CESEnum_TabStyle.esStyle_横竖展开 Then
            rng.r1 = Math.Max(rng.r1, rngLimit.r1)
            rng.r2 = Math.Min(rng.r2, rngLimit.r2)
            rng.c1 = Math.Max(rng.c1, rngLimit.c1)
            rng.c2 = Math.Min(rng.c2, rngLimit.c2)
        End If
        Return rng
    End Function

    ''' <summary>
    ''' Fills oCols with one record per non-empty row (downward style) or column (any other style)
    ''' of table t, and reports the record count through recNum.
    ''' </summary>
    Private Sub xl_2_localDb_n(ByVal t As xlTable, ByVal fldIds As String,
                               ByRef oCols As CLDBCommon.cESParams,
                               ByRef recNum As Integer,
                               Optional ByVal hasMatchRng As Boolean = False,
                               Optional ByRef rngLimit As xlRng = Nothing, Optional ByVal ruleExecCon As Boolean = False)
        oCols = New CLDBCommon.cESParams

        ' Field 1's range, possibly clamped, fixes how many records are scanned. All fields are
        ' read in step with it.
        Dim f1 As xlField = t.fldById(1)
        Dim rng As xlRng = getFinalRng(f1, hasMatchRng, rngLimit)

        Dim m As Integer = t.fieldNum
        Dim ff() As String, i, rIdx As Integer
        ' An explicit fldIds list takes precedence over the table's full field list. m is then
        ' recomputed from the list, which overrides t.fieldNum.
        If Len(fldIds) > 0 Then
            ff = Split(fldIds, ",")
        Else
            ff = Split(t.fldsList, ",")
        End If
        m = UBound(ff) + 1
        Dim fldBts, fldBgRs, fldBgCs, fldNames, fldDataTypes As String
        fldBts = ""
        fldBgRs = ""
        fldBgCs = ""
        fldNames = ""
        fldDataTypes = ""
        ' Builds parallel comma-joined lists of base type, start row, start column, column name
        ' and db type. They are split back into index-aligned arrays below.
        For i = 0 To m - 1
            Dim fld As xlField = t.fldById(ff(i))
            If i > 0 Then
                fldBts = fldBts & ","
                fldBgRs = fldBgRs & ","
                fldBgCs = fldBgCs & ","
                fldNames = fldNames & ","
                fldDataTypes = fldDataTypes & ","
            End If
            fldBts = fldBts & fld.BaseType
            fldBgRs = fldBgRs & fld.rng.r1
            fldBgCs = fldBgCs & fld.rng.c1
            fldNames = fldNames & fld.LocalName
            fldDataTypes = fldDataTypes & CInt(dbType_(fld.BaseType))
        Next
        Dim pp1() As String = fldBts.Split(",")
        Dim pp_BgR() As String = fldBgRs.Split(",")
        Dim pp_BgC() As String = fldBgCs.Split(",")
        Dim pp_name() As String = fldNames.Split(",")
        Dim pp_dtyp() As String = fldDataTypes.Split(",")

        Dim f As xlField = t.fldById(1)
        Dim irngOffset As Integer
        If hasMatchRng Then
            ' Keeps rn relative to the field's unclamped start. For example, a field starting at
            ' row 5 clamped to row 8 gives an offset of 3, so the first emitted record has rn 4.
            irngOffset = IIf(t.Style = CESEnum_TabStyle.esStyle_向下扩展, rng.r1 - f.rng.r1, rng.c1 - f.rng.c1)
        Else
            irngOffset = 0
        End If
        ' Counts rows for downward tables and columns for every other style, including 横竖展开.
        Dim rowNum As Integer = IIf(t.Style = CESEnum_TabStyle.esStyle_向下扩展, rng.r2 - rng.r1 + 1, rng.c2 - rng.c1 + 1)
        Dim sheetIdx As Integer = t.SheetId - 1

        Dim sheetRows As ArrayList = moArrV(sheetIdx)
        Dim li_1 As ArrayList = Nothing
        Dim bt As CESEnum_BaseType
        Dim iTmp As Integer
        ' Starts one before the first index because the loop increments before use.
        Dim i_r As Integer = IIf(t.Style = CESEnum_TabStyle.esStyle_向下扩展, rng.r1, rng.c1) - 1
        Dim v1(m - 1) As Object
        Dim pos As Integer = 1
        Dim bIsNull As Boolean
        For i_ir = 1 To rowNum    '考虑效率，默认xl往下延拓时行是循环的外层
            bIsNull = True
            i_r = i_r + 1
            ' For downward tables the row is fixed per record and each field reads its own start
            ' column. For other styles the column is fixed and each field reads its own start row.
            If t.Style = CESEnum_TabStyle.esStyle_向下扩展 Then
                li_1 = sheetRows(i_r)
                iTmp = i_r
            Else
                rIdx = i_r
            End If
            For i_f = 1 To m
                bt = CInt(pp1(i_f - 1))
                If t.Style = CESEnum_TabStyle.esStyle_向下扩展 Then
                    rIdx = pp_BgC(i_f - 1)
                Else
                    iTmp = pp_BgR(i_f - 1)
                    li_1 = sheetRows(iTmp)
                End If
                Dim vv As Object = getValFmArrv(li_1, sheetRows, iTmp, rIdx)
                Dim fml_0 As Boolean = False
                ' A numeric zero in an Int field is checked for a formula. A zero produced by a
                ' formula is passed as zeroIsNull, so it counts as empty, while a typed zero
                ' counts as data.
                If Not IsNothing(vv) AndAlso bt = CESEnum_BaseType.esBase_Int AndAlso IsNumeric(vv) AndAlso vv = 0 Then
                    If moCalculator.cellHasFormula(t.SheetId, iTmp, rIdx) Then '如果有公式，发现值为0，则强行检查
                        fml_0 = True
                    End If
                End If
                ' bIsNull is shared across all fields of the record. Once any field is non-empty
                ' it stays False.
                xl_getV(vv, bt, bIsNull, fml_0)
                v1(i_f - 1) = vv
            Next
            ' A record is kept if at least one field is non-empty. Position 0 holds kk, position 1
            ' holds rn, and the fields follow.
            If Not bIsNull Then
                oCols.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                oCols.SetInt(1, "rn", irngOffset + i_ir, False, Nothing)
                For i_f = 1 To m
                    Dim v As Object = v1(i_f - 1)
                    ' Field values occupy positions 2 to m+1, which matches the 1 + i_f offset.
                    DBHelper.SetColObject(oCols, pp_name(i_f - 1), v, CInt(pp_dtyp(i_f - 1)), False, Nothing, False, 1 + i_f)
                Next
                pos = pos + 1
            End If
        Next
        ' When no record was kept and ruleExecCon is set, a record containing only kk is still
        ' produced and counted.
        If pos = 1 Then
            If ruleExecCon Then
                oCols.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                pos = pos + 1
            End If
        End If
        ' pos starts at 1, so pos - 1 is the number of records placed in oCols.
        recNum = pos - 1
    End Sub

    ''' <summary>
    ''' Reads the cell at (r, c) and follows the "mr"/"mc" offsets to the merge origin, because
    ''' merged cells store only a back-reference rather than their own value.
    ''' </summary>
    Private Function getValFmArrv(ByVal arrTr As ArrayList,
                         ByRef arrTab As ArrayList,
                         ByVal r As Integer,
                         ByVal c As Integer,
                         Optional ByRef txt As String = "") As Object
        Dim oCellF As Hashtable = arrTr(c)
        Dim bHaveMerge As Boolean = False

        ' "mr" is a row distance. For example, a cell at row 10 with mr 3 reads its value from row
        ' 7.
        If oCellF.ContainsKey("mr") Then
            bHaveMerge = True
            arrTr = arrTab(r - oCellF("mr"))
        End If
        If oCellF.ContainsKey("mc") Then
            bHaveMerge = True
            c = c - oCellF("mc")
        End If
        ' The cell is re-read only after both offsets are applied, so a cell carrying both keys
        ' resolves to the top-left origin.
        If bHaveMerge Then  '解决格子的最小化存储干扰问题
            oCellF = arrTr(c)
        End If
        Dim v As Object = oCellF("v")
        ' When the origin has bt 1, a trailing percent is turned into a fraction, so "12.5%"
        ' becomes 0.125.
        If Not String.IsNullOrEmpty(v) Then
            If oCellF.ContainsKey("bt") Then
                Dim nType As Integer = oCellF("bt")
                If nType = 1 Then
                    If v.ToString.EndsWith("%") Then
                        v = CDbl(v.ToString.Substring(0, v.ToString.Length - 1)) / 100
                    End If
                End If
            End If
        End If

        ' The display text is returned through txt, or an empty string when the cell has none.
        If oCellF.ContainsKey("txt") Then
            txt = oCellF("txt")
        Else
            txt = ""
        End If
        Return v
    End Function

    '主要是（文本、时间、日期）
    Private Sub xl_2_localDb_x(ByRef oCols As CLDBCommon.cESParams, ByRef f As xlField, ByRef recNum As Integer, Optional ByVal ruleExecCon As Boolean = False)
        '默认都是合并的，考虑到效率，竖向是循环的外层
        oCols = New CLDBCommon.cESParams

        ' Produces one record per non-empty cell of field f's whole range, numbering rows and
        ' columns from 1 within that range.
        Dim rng As xlRng = f.rng.clone
        Dim bt As CESEnum_BaseType = f.BaseType
        Dim dataType As CLDBCommon.ESDataTypes = dbType_(f.BaseType)

        Dim rowNum As Integer = rng.r2 - rng.r1 + 1
        Dim colNum As Integer = rng.c2 - rng.c1 + 1

        Dim i_r, i_c, i As Integer
        Dim bIsNull As Boolean
        Dim v1 As Object
        i = 1
        Dim sheetIdx As Integer = f.sheetId - 1
        ' This reads from ArrV and takes "v" directly, with no merge back-reference resolution.
        Dim sheetRows As ArrayList = ArrV(sheetIdx)
        Dim li_1 As ArrayList
        For i_r = 1 To rowNum
            li_1 = sheetRows(rng.r1 + i_r - 1)
            For i_c = 1 To colNum
                bIsNull = True
                v1 = li_1(rng.c1 + i_c - 1).Item("v")
                ' zeroIsNull is False, so a zero value still produces a record.
                xl_getV(v1, bt, bIsNull, False)
                If Not bIsNull Then
                    ' Positions are kk, rn, cn, and then the value at position 3.
                    oCols.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                    oCols.SetInt(1, "rn", i_r, False, Nothing)
                    oCols.SetInt(2, "cn", i_c, False, Nothing)
                    DBHelper.SetCol(oCols, f.LocalName, v1, dataType, False, Nothing, False, 3)
                    i = i + 1
                End If
            Next
        Next
        ' When no cell is non-empty and ruleExecCon is set, one record with kk and rn = cn = 1 is
        ' still counted.
        If i = 1 Then
            If ruleExecCon Then
                oCols.SetText(0, "kk", thisBook.kk, False, False, Nothing)
                oCols.SetInt(1, "rn", 1, False, Nothing)
                oCols.SetInt(2, "cn", 1, False, Nothing)
                i = i + 1
            End If
        End If
        recNum = i - 1
    End Sub

    ''' <summary>
    ''' Normalises v in place and can only switch bIsNull from True to False, apart from TimeS
    ''' values that are rejected and cleared.
    ''' </summary>
    Private Sub xl_getV(ByRef v As Object, ByVal bt As CESEnum_BaseType, Optional ByRef bIsNull As Boolean = False, Optional ByVal zeroIsNull As Boolean = True, Optional ByVal timeFmt As CESEnum_TimeFmt = 0)
        If IsError(v) Then v = ""
        Dim isValid As Boolean
        ' Any conversion error in this clean-up is swallowed, and v keeps whatever value it had
        ' reached.
        Try
            If v = Chr(9) Then
                v = ""
            End If
            If v = ChrW(&HA1A1) Then  '本组件不允许处理的字符
                v = ""
            End If
            ' For Int fields "50%" becomes 0.5. A non-numeric remainder is left as the stripped
            ' string.
            If bt = CESEnum_BaseType.esBase_Int AndAlso v IsNot Nothing AndAlso v.ToString.EndsWith("%") Then
                v = v.ToString.Replace("%", "")
                If IsNumeric(v) Then
                    v = v / 100.0
                End If
            End If
        Catch ex As Exception
        End Try

        ' Nothing happens when bIsNull is already False, which lets callers accumulate across
        ' several fields.
        If bIsNull And (Not IsNothing(v)) Then
            If bt = CESEnum_BaseType.esBase_Int Then
                If IsNumeric(v) Then
                    If v <> 0 Then
                        bIsNull = False
                    ElseIf Not zeroIsNull Then
                        bIsNull = False
                    End If
                End If
            ElseIf bt = CESEnum_BaseType.esBase_TimeS Then
                ' A blank value or the string "0" is treated as no time.
                If Trim(v) = "" Or v = "0" Then
                    isValid = False
                ElseIf IsDate(v) Then
                    ' Dates that convert to an OLE date of zero or less are rejected.
                    If CDate(v).ToOADate <= 0 Then
                        isValid = False
                    Else
                        isValid = True
                    End If
                    ' With the HHmmss format only the time of day is kept, anchored to 1899-12-30.
                    If isValid AndAlso timeFmt = CESEnum_TimeFmt.esTimeFmt_HHmmss Then v = "1899-12-30 " & String.Format("{0:HH:mm:ss}", Date.Parse(v))
                Else
                    If IsNumeric(v) Then
                        ' Numeric serial values are converted by F_NumToDate. The time counts only
                        ' if the result is a non-empty date.
                        v = F_NumToDate(v, 0, timeFmt)
                        If v IsNot Nothing AndAlso CStr(v).Length > 0 AndAlso IsDate(CDate(v)) Then
                            isValid = True
                        Else
                            isValid = False
                        End If
                    Else
                        isValid = False
                    End If
                End If
                If isValid Then
                    bIsNull = False
                Else
                    ' A rejected time is cleared so it is not written as data.
                    v = vbEmpty
                    bIsNull = True
                End If
            ElseIf Len(v) > 0 Then
                bIsNull = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Splits merged spans that start along the range's leading column (downward) or leading row
    ''' (rightward), and widens the range when a span runs past its end.
    ''' </summary>
    Private Sub xl_UnMerge(ByRef xlRng As xlRng, ByVal flag As CESEnum_TabStyle)
        ' Weixin and mobile logins return before any grid change.
        If thisConn.loginType = CESEnum_LoginType.esLgnTpWeixin Or thisConn.loginType = CESEnum_LoginType.esLgnTpMobiOnly Or thisConn.loginType = CESEnum_LoginType.esLgnTpMobi Then
            'Web端编辑时需要解除合并然后再进行其他操作，所以不应取消合并，手机端不应取消合并
            Exit Sub
        End If

        Dim i_S As Integer = xlRng.sheetIdx - 1
        Dim arrTable As ArrayList = moArrV(i_S)
        Dim e As Long, minR As Long, minC As Long, maxR As Long
        Dim maxI As Long
        Dim i As Long
        With xlRng
            ' Only minR, minC, maxR and the fourth output e are used afterwards.
            .getRngInfo(minR, minC, maxR, e, -1)
            If flag = CESEnum_TabStyle.esStyle_向下扩展 Then
                i = minR
                maxI = minR
                Dim li As Hashtable
                While i <= maxR
                    ' The scan stops at the end of the sheet data, even if maxR lies beyond it.
                    If i >= arrTable.Count Then Exit While
                    li = arrTable(i)(minC)
                    ' After a span is split, the scan jumps past its last row, so cells inside the
                    ' span are not examined again.
                    If li.ContainsKey("rowSpan") Then
                        maxI = i + li("rowSpan") - 1
                        xl_UnMerge_Cell(li, flag, i_S, i, minC, arrTable)
                        i = maxI + 1
                    Else
                        i = i + 1
                    End If
                End While
                ' Example: with range rows 3..10 and a rowSpan of 4 at row 9, maxI becomes 12 and
                ' r2 grows to 12.
                If maxI > maxR Then xlRng.r2 = maxI
            ElseIf flag = CESEnum_TabStyle.esStyle_向右扩展 Then
                i = minC
                maxI = minC
                While i <= e
                    If i >= arrTable(minR).Count Then Exit While
                    Dim li As Hashtable
                    li = arrTable(minR)(i)
                    If li.ContainsKey("colSpan") Then
                        maxI = i + li("colSpan") - 1
                        xl_UnMerge_Cell(li, flag, i_S, minR, i, arrTable)
                        i = maxI + 1
                    Else
                        i = i + 1
                    End If
                End While
                ' This is the same widening applied to columns for rightward tables.
                If maxI > e Then xlRng.c2 = maxI
            End If
        End With
    End Sub

    '将一个合并区域解除合并,扩张后第一个单元格的属性和格式与合并前一致，其他单元格的属性和格式与合并前第一个单元
    Private Sub xl_UnMerge_Cell(ByRef oCellTopLeft As Hashtable,
                       ByVal flag As CESEnum_TabStyle,
                       ByVal sh As Integer,
                       ByVal r1 As Integer,
                       ByVal c1 As Integer,
                       ByRef arrTab As ArrayList)
        ' Breaks a span only along the expansion direction. Each later row (downward) or column
        ' (rightward) receives a clone of the top-left cell, and the span along the other axis is
        ' kept.
        Dim newTds As Hashtable
        Dim oCellBefTable As Hashtable
        Dim i As Integer, j As Integer
        Dim arrRow As ArrayList
        Dim rS As Integer = getProp(oCellTopLeft, "rowSpan", 1)
        Dim cS As Integer = getProp(oCellTopLeft, "colSpan", 1)
        ' Only the span key along the expansion direction is removed, so the clones still carry
        ' the cross-axis span.
        oCellTopLeft.Remove(IIf(flag = CESEnum_TabStyle.esStyle_向下扩展, "rowSpan", "colSpan"))
        Dim v As String = getProp(oCellTopLeft, "v", "")
        Dim v1 As String = getProp(oCellTopLeft, "txt", "")
        Dim bs As String = getProp(oCellTopLeft, "s", "")
        Dim css As String = getProp(oCellTopLeft, "css", "")

        If Not mhResult Is Nothing Then
            ' When mhResult is set, the top-left cell is recorded with 0 for the split axis and -1
            ' for the other.
            pushMerge(mhResult, sh, r1, c1, v, v1, "", IIf(flag = CESEnum_TabStyle.esStyle_向下扩展, 0, -1), IIf(flag = CESEnum_TabStyle.esStyle_向右扩展, 0, -1), "")
        End If

        ' Downward skips the first row and rightward skips the first column, because the top-left
        ' cell already holds those positions.
        For i = 0 + IIf(flag = CESEnum_TabStyle.esStyle_向下扩展, 1, 0) To rS - 1
            arrRow = arrTab(r1 + i)
            For j = 0 + IIf(flag = CESEnum_TabStyle.esStyle_向右扩展, 1, 0) To cS - 1
                oCellBefTable = arrRow(c1 + j)
                If Not (i = 0 AndAlso j = 0) Then    '左上角单元格自动带边框，不继承
                    ' Only the leading cell of each new row or column is replaced, and the clone
                    ' is inserted at the same index that was vacated.
                    If (j = 0 AndAlso flag = CESEnum_TabStyle.esStyle_向下扩展) OrElse (i = 0 AndAlso flag = CESEnum_TabStyle.esStyle_向右扩展) Then
                        arrRow.Remove(oCellBefTable)
                        newTds = CloneObject(oCellTopLeft, 1)
                        arrRow.Insert(c1 + j, newTds)
                        If Not mhResult Is Nothing Then
                            pushMerge(mhResult, sh, r1 + i, c1 + j, v, v1, bs,
                                      IIf(flag = CESEnum_TabStyle.esStyle_向右扩展, rS, -1),
                                      IIf(flag = CESEnum_TabStyle.esStyle_向下扩展, cS, -1),
                                      css)
                        End If
                    End If
                End If
                ' Dropping "mr" (or "mc") leaves the remaining cells pointing only along the kept
                ' axis, toward their own row's or column's clone. getValFmArrv relies on this.
                removeProp(oCellBefTable, IIf(flag = CESEnum_TabStyle.esStyle_向下扩展, "mr", "mc"))
            Next
        Next
    End Sub

End Class
End Namespace
