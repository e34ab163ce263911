' Moves case data between the local database and the workbook's field ranges, and keeps those
' ranges consistent when the sheet changes. ShowData_match fetches rows through ShowData_getRs,
' which puts the row number (and the column number for cross tables) first and orders by them. It
' then writes each field's column into its cell block through m_oOperator. AdjustDtRng and
' AdjustRng_ shift field and table bounds after rows or columns are inserted or removed, and for
' image and memo fields they also update stored records. CheckCellInFld maps a cell rectangle to
' its table and field, and the change, ignore-character and trigger helpers build on that lookup.
' Option Compare Text makes every "=" and "<>" on strings here case-insensitive.
Option Compare Text

Partial Friend Class XlCaseBook
    Inherits XlBook

#Region "私有变量"
#End Region

#Region "显示数据"
    ''' <summary>
    ''' 将数据填入指定的对象
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="flds">要显示的字段列表，多个字段以半角逗号分隔</param>
    ''' <remarks></remarks>
    Private Sub ShowData_match(ByRef t As XlTable, Optional ByVal callOnOpenCase As Boolean = False _
                               , Optional ByVal flds As String = "" _
                               , Optional ByVal withmark As Boolean = False _
                               , Optional ByVal formulaFlds As String = "" _
                               , Optional ByVal lockFlds As String = "" _
                               , Optional ByVal isCleared As Boolean = False _
                               , Optional ByVal isNullLock As Boolean = False _
                               , Optional ByVal isUnLock As Boolean = False)

        ' ShowData_getRs fills these only for a cross table that returns rows; otherwise they stay
        ' 0, so startC also stays 0.
        Dim minCn As Integer, maxCn As Integer
        ' Passing getRn=True puts fldRn in column 0, and fldCn in column 1 for cross tables; the
        ' field loop below relies on those positions.
        Dim rs As CLDBCommon.IESRecordset = ShowData_getRs(t, flds, withmark, True, minCn, maxCn)

        ' The Using block disposes the recordset on every exit, including the early return on an
        ' empty result.
        Using rs
            '如果记录集为空，则不是后续工作
            If rs.eof Then Exit Sub

            Dim startC As Integer '对于交叉表而言，列最小的标识
            Dim startR As Integer '输出值的起始行
            Dim stFld As Integer '字段起始列
            Dim rngC As Integer '实际占用的列数
            Dim rngR As Integer '要填的行数
            Dim recNum As Integer '记录集的行数
            Dim curR As Integer, curC As Integer '当前记录的行列号
            Dim i As Integer, c As Integer
            Dim lockFld As Boolean
            Dim inFormula As Boolean
            Dim fld As XlField
            Dim val As Object
            Dim oRng As XlRng
            Dim rows(,) As Object
            Dim useSpFnc As Boolean '是否有参数二维数组操作
            Dim newVal As String

            ' Index of the first real data column: 1 skips fldRn, and 2 skips fldRn and fldCn in a
            ' cross table.
            stFld = IIf(t.Style = CESEnum_TabStyle.cross, 2, 1)
            c = rs.fieldCount
            ' The array is indexed (column, record), so rows(0, j) is the row number of record j.
            rows = rs.GetRows()
            Dim style As CESEnum_TabStyle = t.Style
            recNum = rs.rowCount
            startR = rows(0, 0)
            If startR = 0 Then startR = 1
            ' The span runs from the first to the last row number and includes any gaps, which
            ' depends on the ORDER BY in ShowData_getRs; for example, rows 3 and 7 give rngR = 5.
            rngR = rows(0, recNum - 1) - rows(0, 0) + 1
            ' For a cross table the width comes from the column-number range; for example, minCn 2
            ' and maxCn 5 give rngC = 4.
            If style = CESEnum_TabStyle.cross Then
                startC = minCn
                rngC = maxCn - minCn + 1
            Else
                rngC = 1
            End If

            '单个输出时，只定位一次，否则数组数据可能会不匹配
            useSpFnc = (recNum = 1 OrElse rngR * rngC = 1)
            If Not useSpFnc Then
                ' The bulk FillData call below gets only the column index i and not the values, so
                ' the array must be handed over here before any filling.
                m_oOperator.Rng_Activate(rows)
            End If

            ' Columns with no matching field in t, or whose field Status is false, are skipped
            ' without being written.
            For i = stFld To c - 1

                Dim fldName As String = rs.fieldName(i)
                fld = t(fldName)
                If fld IsNot Nothing AndAlso fld.Status Then

                    Dim baseType As CESEnum_BaseType = fld.BaseType '列的数据类型
                    ' InList_ matches whole comma-separated names, ignoring case.
                    inFormula = InList_(fldName, formulaFlds)

                    lockFld = Len(lockFlds) > 0 AndAlso InList_(fldName, lockFlds)

                    '某些情况下，将忽略解锁时的非锁定字段 2011.02.18
                    Dim ignoreUnLockField As Boolean = isUnLock AndAlso Not lockFld

                    '备忘类型，修复以前存进去的在换行的时候加\r，不能取到值的情况
                    If baseType = CESEnum_BaseType.memo Or baseType = CESEnum_BaseType.image Or fld.FldSpecial Or fld.isUrl Then
                        Dim j As Integer
                        For j = 0 To recNum - 1
                            '重置当前行号，因为可能第一行被清除了，但是第二行不会被清除，
                            '而下面的新值是从记录集里面取，但是记录集的第一行在第一行没有被清除时候，值是不正确的
                            curR = CInt(rows(0, j))
                            If style = CESEnum_TabStyle.cross Then
                                ' curC changes only for cross tables; for other styles it keeps
                                ' its earlier value, which starts at 0.
                                curC = CInt(rows(1, j))
                            End If

                            Dim oRngTmp As XlRng
                            '第一行数据清除
                            If baseType = CESEnum_BaseType.memo AndAlso Not isCleared Then
                                ' Memo cells are cleared one record at a time unless the caller
                                ' reports the area as already cleared.
                                oRngTmp = GetXlRngOnFld_(fld, style, 1, curR, 1, curC)
                                Rule_clearRng(Nothing, oRngTmp, False, True, True)
                            End If

                            val = rows(i, j)
                            ' Reset for every record so a result from the previous record is not
                            ' carried over.
                            newVal = ""
                            '单元格的值中值中有换行符等其它的替换符或者是 只读的，在这里转换数据
                            Rule_refreshPicOrLink(t, fld, CStr(val), curR, curC, newVal)
                            ' Only memo values are replaced with the converted text; other types
                            ' write back the original value.
                            If baseType = CESEnum_BaseType.memo Then
                                rows(i, j) = m_oOperator.ConvertReadOnlyCellValue(newVal)
                            Else
                                rows(i, j) = val
                            End If
                        Next
                    End If

                    ' A block of rngR by rngC cells anchored at startR/startC in this field's
                    ' position.
                    oRng = GetXlRngOnFld_(fld, style, rngR, startR, rngC, startC)

                    ' Merging is removed before the write and restored by SetMerge afterwards.
                    If fld.isMerge Then
                        UnMerge(style, fld)
                    End If

                    ' Formulas are allowed only when opening a case without LockFormula, and
                    ' locking applies only to fields in lockFlds that are opened with the case or
                    ' have a fixed link type.
                    If useSpFnc Then
                        m_oOperator.FillData(rows(i, 0), _
                                         oRng.sheetIdx, _
                                         oRng.r1, _
                                         oRng.c1, _
                                         baseType, _
                                         callOnOpenCase And Not m_oTmpProp.LockFormula, _
                                         inFormula, _
                                         (callOnOpenCase Or fld.LinkType = Enum_LinkType.fix) And lockFld, _
                                         isNullLock, ignoreUnLockField)
                    Else
                        ' Bulk path: the operator fills the whole range from the activated array,
                        ' using column i and the startR/startC origin.
                        m_oOperator.FillData(oRng.sheetIdx, _
                                       oRng.r1, _
                                       oRng.c1, _
                                       oRng.r2, _
                                       oRng.c2, _
                                       i, _
                                       style, _
                                       baseType, _
                                       True, _
                                       fld.l, _
                                       callOnOpenCase And Not m_oTmpProp.LockFormula, _
                                       inFormula, _
                                       (callOnOpenCase Or fld.LinkType = Enum_LinkType.fix) And lockFld, _
                                       startR, startC, _
                                       Not fld.isLock, _
                                       isNullLock, ignoreUnLockField)
                    End If

                    If fld.isMerge Then
                        SetMerge(fld)
                    End If
                End If
            Next

            ' A single refresh after all columns are written.
            m_oOperator.Refresh()
        End Using
    End Sub

    ''' <summary>
    ''' 获取要显示的数据的记录集
    ''' </summary>
    ''' <param name="flds">要获取的字段列表</param>
    ''' <param name="withmark">是否将第一列的序号字段一起取出</param>
    ''' <param name="minCn">交叉表的时候，取得列最小的列号</param>
    ''' <param name="maxCn">交叉表的时候，取得列最大的列号</param>
    ''' <param name="orderBy">要排序的字段列表</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ShowData_getRs(ByRef t As XlTable, Optional ByVal flds As String = "" _
                          , Optional ByVal withmark As Boolean = False, Optional ByVal getRn As Boolean = False _
                          , Optional ByRef minCn As Integer = 0, Optional ByRef maxCn As Integer = 0, Optional ByVal orderBy As String = "") As CLDBCommon.IESRecordset

        '获取当前卡片的数据的总行数
        Dim dbp As New CLDBCommon.cESParams
        ' Rows are always filtered by the current card m_sKk; withmark adds a second parameter,
        ' which the cross-table query below also uses.
        dbp.SetText(0, "card", m_sKk)
        If withmark Then dbp.SetInt(1, "withmark", 1)

        Dim fc As Integer
        fc = t.FieldNum
        Dim fldList As String
        ' An empty flds selects every field listed by the table.
        If Len(flds) = 0 Then
            fldList = t.FldsList
        Else
            fldList = flds
        End If

        Dim rs As CLDBCommon.IESRecordset
        Dim orderbyStr As String
        ' Non-cross rows are ordered by floor(fldRn), so fractional row numbers sort with their
        ' whole row, while cross rows are ordered by row and then column.
        If t.Style <> CESEnum_TabStyle.cross Then
            If getRn Then
                fldList = "fldRn," & fldList
            End If
            orderbyStr = "floor(fldRn)"
        Else
            If getRn Then
                fldList = "fldRn,fldCn," & fldList
            End If
            orderbyStr = "fldRn,fldCn"
        End If
        ' A non-empty orderBy replaces the default ordering completely.
        If Len(orderBy) > 0 Then
            orderbyStr = orderBy
        End If

        rs = m_oDbaLocal.SelectTable(t.LocalName, fldList, dbp, orderbyStr)

        ' minCn and maxCn are set only when getRn is on, the table is cross and rows exist; in
        ' every other case the caller's values stay untouched.
        If getRn And t.Style = CESEnum_TabStyle.cross And Not rs.eof Then
            ' Only rows whose fldRn equals cNF_K_ are measured, not the whole table.
            Dim s As String = "select min(fldCn) as minCn,max(fldCn) as maxCn from " & t.LocalName & " where fldRn=" & cNF_K_ & " and card=@card"
            If withmark Then s = s & " and withmark=@withmark"
            Using rs1 As CLDBCommon.IESRecordset = m_oDbaLocal.ExecQuery(s, dbp)
                ' If that query returns nothing, minCn and maxCn keep their incoming values.
                If Not rs1.eof Then
                    minCn = CInt(rs1.fields(0, 0))
                    maxCn = CInt(rs1.fields(1, 0))
                End If
            End Using
        End If

        ' The caller owns the recordset and must dispose it, as ShowData_match does with Using.
        Return rs
    End Function
#End Region

#Region "一些公用函数"
    ''' <summary>
    ''' 查找指定的字段是否在规定的列表中
    ''' </summary>
    ''' <param name="itm">要查找的字段</param>
    ''' <param name="list">列表</param>
    ''' <param name="spliter">分隔符，默认为半角逗号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InList_(ByVal itm As String, ByVal list As String, Optional ByRef spliter As String = ",") As Boolean
        ' An empty item or an empty list never matches.
        If itm = "" Or list = "" Then Return False

        ' Wrapping both sides in the separator forces whole-token matches; for example, "a" in
        ' "ab,a" searches ",ab,a," for ",a," and finds it, while "b" finds no ",b,". Entries with
        ' spaces around them, as in "a, b", do not match "b".
        Dim sTmp As String = spliter & list & spliter

        Dim index As Integer = InStr(1, sTmp, spliter & itm & spliter, CompareMethod.Text)

        Return index > 0
    End Function

    ''' <summary>
    ''' 根据当前打开的表样的字段，设置传入参数的字段的行列号
    ''' </summary>
    ''' <param name="f">当前的字段【返回】</param>
    ''' <param name="style">当前表的打开的文件的方向</param>
    ''' <param name="rn">当前的行号</param>
    ''' <param name="r">返回当前的行号</param>
    ''' <param name="c">返回当前的列号</param>
    ''' <remarks></remarks>
    Private Sub GetCurrentRC_(ByRef f As XlField, ByVal style As CESEnum_TabStyle, ByVal rn As Integer, ByRef r As Integer, ByRef c As Integer)
        ' rn is a 1-based record offset: with byRow, r1 = 5 and rn = 3 give row 7, and byCol moves
        ' across columns instead; for cross tables r and c are left unchanged.
        If style = CESEnum_TabStyle.byRow Then
            r = f.Rng.r1 + rn - 1
            c = f.Rng.c1
        ElseIf style = CESEnum_TabStyle.byCol Then
            r = f.Rng.r1
            c = f.Rng.c1 + rn - 1
        Else
            '交叉表的行列号，在别的地方计算，此处忽略

        End If
    End Sub

    ''' <summary>
    ''' 根据方向修改字段区域范围
    ''' </summary>
    ''' <param name="rcFlag"></param>
    ''' <param name="base"></param>
    ''' <param name="num">需要增加或减少的数目</param>
    ''' <remarks></remarks>
    Private Sub AdjustDtRng(ByVal rcFlag As CESEnum_TabStyle, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer, ByVal callOnOpenCase As Boolean)
        ' The flag is set before any table is adjusted, even if no table is on that sheet.
        m_bExpended = True

        Dim i As Integer
        Dim c As Integer = m_oXlTabs.Count
        ' The collection is 1-based, and every table on the given sheet is adjusted.
        For i = 1 To c
            Dim t As XlTable = m_oXlTabs.Item(i)
            If t.SheetId = sheetId Then
                AdjustRng_(t, rcFlag, base, num, callOnOpenCase)
            End If
        Next
    End Sub
    ''' <summary>
    ''' 修改指定榜样的区域范围
    ''' </summary>
    ''' <param name="t"></param>
    ''' <param name="flag"></param>
    ''' <param name="startRc"></param>
    ''' <param name="shift">需要增加或减少的数目</param>
    ''' <remarks></remarks>
    Private Sub AdjustRng_(ByRef t As XlTable, ByVal flag As CESEnum_TabStyle, ByVal startRc As Integer, ByVal shift As Integer, ByVal callOnOpenCase As Boolean)
        Dim fc As Integer = t.FieldNum
        Dim re As String = ""
        Dim strFlds As String = ""
        Dim sSql As String = ""
        Dim r2am As Boolean '指到patch的行越界产生偏移
        Dim replaceFormula As Boolean
        Dim i As Integer


        replaceFormula = False
        ' Stored records are updated only when space grows (shift > 0) outside case opening.
        If Not callOnOpenCase AndAlso shift > 0 Then replaceFormula = True '不是onOpenCase的并且有增加行操作时将公式字段更新

        ' r2am records whether the change happens exactly at the table's last row or column.
        If flag = CESEnum_TabStyle.byRow Then
            r2am = t.Rng.r2 = startRc
        Else
            r2am = t.Rng.c2 = startRc
        End If

        '移动列
        Dim f As XlField
        For i = 1 To fc
            f = t.Field(i)
            If flag = CESEnum_TabStyle.byRow Then
                ' A start greater than startRc moves the field, and an end at or past startRc
                ' moves too, so a field containing startRc grows; for example, rows 3..5 with
                ' startRc 5 and shift 2 become 3..7.
                If f.Rng.r1 > startRc Then f.Rng.r1 = f.Rng.r1 + shift
                If f.Rng.r2 >= startRc Then f.Rng.r2 = f.Rng.r2 + shift
                ' The update fragments are built per field and used by the update below, so each
                ' image or memo field gets its own statement.
                If replaceFormula AndAlso (f.BaseType = CESEnum_BaseType.image OrElse f.BaseType = CESEnum_BaseType.memo) Then
                    strFlds = "setr2=" & shift
                    sSql = "setpos=" & f.fldId
                    sSql = sSql & "," & IIf(r2am, "r2am=1", "r2am=0") & startRc
                End If
            ElseIf flag = CESEnum_TabStyle.byCol Then
                If f.Rng.c1 > startRc Then f.Rng.c1 = f.Rng.c1 + shift
                If f.Rng.c2 >= startRc Then f.Rng.c2 = f.Rng.c2 + shift
                ' Unlike the row branch, the fragments here are built whatever replaceFormula is,
                ' but they are still executed only when it is set.
                If f.BaseType = CESEnum_BaseType.image Or f.BaseType = CESEnum_BaseType.memo Then
                    strFlds = "setr2=" & shift
                    sSql = "setpos=" & f.fldId
                    sSql = sSql & "," & IIf(r2am, "r2am=1", "r2am=0") & startRc
                End If
            End If
            If replaceFormula Then
                ' Memo fields update the "formula" table and image fields update the "list" table,
                ' always limited to the current card.
                If f.BaseType = CESEnum_BaseType.image OrElse f.BaseType = CESEnum_BaseType.memo Then
                    re = ""
                    If f.BaseType = CESEnum_BaseType.memo Then
                        re = "formula"
                    ElseIf f.BaseType = CESEnum_BaseType.image Then
                        re = "list"
                    End If
                    Dim dbp As New CLDBCommon.cESParams
                    dbp.SetText(0, "card", m_sKk)
                    re = re & " set " & strFlds & " where card=@card and " & sSql
                    m_oDbaLocal.ExecSql(re, dbp)
                End If
            End If
            f = Nothing
        Next

        '更新histab
        If flag = CESEnum_TabStyle.byRow And (t.Style = CESEnum_TabStyle.byRow Or t.Style = CESEnum_TabStyle.cross) Then
            t.Rng.r1 = t.Field(1).Rng.r1
            t.Rng.r2 = t.Field(1).Rng.r2
        ElseIf flag = CESEnum_TabStyle.byCol And (t.Style = CESEnum_TabStyle.byCol Or t.Style = CESEnum_TabStyle.cross) Then
            t.Rng.c1 = t.Field(1).Rng.c1
            t.Rng.c2 = t.Field(1).Rng.c2
        End If
        ' RecNum is the span along the table's direction; for example, rows 4..9 give 6. Cross
        ' tables keep their earlier RecNum.
        If t.Style = CESEnum_TabStyle.byRow Then
            t.RecNum = t.Rng.r2 - t.Rng.r1 + 1
        ElseIf t.Style = CESEnum_TabStyle.byCol Then
            t.RecNum = t.Rng.c2 - t.Rng.c1 + 1
        End If
    End Sub

    ''' <summary>
    ''' 根据单元格地址获取指定区域所在的字段
    ''' </summary>
    ''' <param name="r1">起始行</param>
    ''' <param name="c1">起始列</param>
    ''' <param name="r2">结束行</param>
    ''' <param name="c2">结束列</param>
    ''' <param name="style"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckCellInFld(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer,
                                   ByVal r2 As Integer, ByVal c2 As Integer,
                                   ByRef f As XlField, Optional ByRef style As CESEnum_TabStyle = Nothing,
                                   Optional ByRef t0 As XlTable = Nothing,
                                   Optional ByRef singleFld As Boolean = False,
                                   Optional ByRef hasMerge As Boolean = False,
                                   Optional ByRef mergeFlds As List(Of XlField) = Nothing) As Boolean
        ' The result is True when any field's range overlaps the rectangle; only the first hit
        ' sets f, style, t0 and singleFld.
        Dim rtn As Boolean = False
        ' Stays True when nothing overlaps.
        singleFld = True

        Dim fieldC As Integer
        Dim fi As Integer
        Dim ci As Integer
        Dim c As Integer
        Dim t As XlTable

        c = m_oXlTabs.Count
        For ci = 1 To c
            t = m_oXlTabs.Item(ci)
            ' A t0 passed in limits the search to the table with the same LocalName, compared
            ' without case.
            If t0 IsNot Nothing AndAlso t.LocalName <> t0.LocalName Then
                Continue For
            End If

            If t.SheetId = sheetId Then
                fieldC = t.FieldNum
                For fi = 1 To fieldC
                    With t(fi)
                        ' Standard rectangle overlap: for example, (2,2)-(4,4) overlaps a field at
                        ' (4,1)-(6,3) because the two share cell (4,2)-(4,3).
                        If r1 <= .Rng.r2 And c1 <= .Rng.c2 And r2 >= .Rng.r1 And c2 >= .Rng.c1 Then
                            If Not rtn Then
                                rtn = True
                                ' Inside a cross table, headMark 1 fields are treated as byRow,
                                ' headMark 2 fields as byCol, and all others as cross.
                                If t.Style = CESEnum_TabStyle.cross Then
                                    If .headMark = 1 Then
                                        style = CESEnum_TabStyle.byRow
                                    ElseIf .headMark = 2 Then
                                        style = CESEnum_TabStyle.byCol
                                    Else
                                        style = CESEnum_TabStyle.cross
                                    End If
                                Else
                                    style = t.Style
                                End If
                                f = t.Field(fi)
                                t0 = t
                                ' True only when the rectangle lies wholly inside the first field
                                ' it hit.
                                singleFld = r1 >= .Rng.r1 And c1 >= .Rng.c1 And r2 <= .Rng.r2 And c2 <= .Rng.c2
                            End If
                            ' After the first hit, further overlaps in the same table are checked
                            ' for merging; an overlap in another table ends that table's field
                            ' loop.
                            If t0.Equals(t) Then
                                If .isMerge Then
                                    hasMerge = True
                                    ' Without a list, the first merged field ends the scan of that
                                    ' table; with a list, every merged overlapping field is
                                    ' collected.
                                    If mergeFlds Is Nothing Then
                                        Exit For
                                    Else
                                        mergeFlds.Add(t.Field(fi))
                                    End If
                                End If
                            Else
                                Exit For
                            End If
                        End If
                    End With
                Next
            End If
        Next
        Return rtn
    End Function

#End Region

    Private Sub ProcFldChangeForShareDoc(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal oFld As XlField, _
                                        ByVal oTab As XlTable, ByRef hFlds As HashSet(Of Integer))
        'Share Doc
        If Not hFlds Is Nothing AndAlso hFlds.Contains(oFld.fldId) Then
            Exit Sub
        End If

        If Not hFlds Is Nothing Then
            hFlds.Add(oFld.fldId)
        End If

        Dim oRng As New XlRng()

        Dim curV As Object
        ' A single cell, or any Ver-style table, is read as one value wrapped in a 1x1 array.
        If (oTab.Style = CESEnum_TabStyle.ESTabStyle_Ver OrElse (r1 = r2 AndAlso c1 = c2)) Then
            oRng.SetRng(r1, c1, r2, c2, oTab.SheetId)


            Dim v(0, 0) As Object
            v(0, 0) = m_oOperator.getValue2(oRng.sheetIdx, oRng.r1, oRng.c1)
            curV = v

        ElseIf ((oTab.Style = CESEnum_TabStyle.ESTabStyle_Hor OrElse (oTab.Style = CESEnum_TabStyle.ESTabStyle_MultiHorVer AndAlso oFld.headMark = 1))) Then
            ' The rows r1..r2 are read across the field's columns, and the result is a 2 x n array
            ' of 1-based record index and value. For example, a field starting at row 10 changed
            ' at rows 12..13 gives indexes 3 and 4; only the first column of values is kept.
            oRng.SetRng(r1, oFld.Rng.c1, r2, oFld.Rng.c2, oTab.SheetId)

            Dim n As Integer
            Dim vData As Object = m_oOperator.getValue2(oRng.sheetIdx, oRng.r1, oRng.c1, oRng.r2, oRng.c2)
            n = vData.GetLength(0)

            Dim i As Integer
            Dim v(1, n - 1) As Object

            For i = 0 To n - 1
                v(0, i) = r1 - oFld.Rng.r1 + i + 1
                v(1, i) = vData(i + 1, 1)
            Next

            curV = v
        ElseIf ((oTab.Style = CESEnum_TabStyle.ESTabStyle_HorVer OrElse (oTab.Style = CESEnum_TabStyle.ESTabStyle_MultiHorVer AndAlso oFld.headMark = 2))) Then

            ' This is the column version: the columns c1..c2 are read across the field's rows, and
            ' the index is taken from the field's first column.
            oRng.SetRng(oFld.Rng.r1, c1, oFld.Rng.r2, c2, oTab.SheetId)

            Dim n As Object
            Dim vData As Object = m_oOperator.getValue2(oRng.sheetIdx, oRng.r1, oRng.c1, oRng.r2, oRng.c2)
            n = vData.GetLength(1)

            Dim i As Integer
            Dim v(1, n - 1) As Object

            For i = 0 To n - 1
                v(0, i) = c1 - oFld.Rng.c1 + i + 1
                v(1, i) = vData(1, i + 1)
            Next
            curV = v

        ElseIf oTab.Style = CESEnum_TabStyle.ESTabStyle_MultiHorVer Then
            ' The result is a 3 x n array of row offset, column offset and value, in row-major
            ' order; for example, a 2x3 block gives n = 6.
            oRng.SetRng(r1, c1, r2, c2, oTab.SheetId)

            Dim n As Integer
            Dim r, c As Integer
            Dim vData As Object = m_oOperator.getValue2(oRng.sheetIdx, oRng.r1, oRng.c1, oRng.r2, oRng.c2)
            r = vData.GetLength(0)
            c = vData.GetLength(1)
            n = r * c

            Dim j As Integer, i As Integer, k As Integer
            Dim v(2, n - 1) As Object

            k = 0
            For i = 0 To r - 1
                For j = 0 To c - 1
                    v(0, k) = r1 - oFld.Rng.r1 + i + 1
                    v(1, k) = c1 - oFld.Rng.c1 + j + 1
                    v(2, k) = vData(i + 1, j + 1)
                    k += 1
                Next
            Next

            curV = v

        End If

        Dim oUpd As New XlCaseBook.tUpdInfo()
        oUpd.UpdOp = EnumUpdOp.UpdVal
        oUpd.Rng = oRng
        oUpd.Val = curV
        oUpd.Bt = oFld.BaseType
        oUpd.tSty = oTab.Style
        oUpd.fId = oFld.fldId
        ' The update is locked when LockSyncData is set or the top-left cell is locked.
        oUpd.Lock = If(LockSyncData OrElse m_oOperator.GetCellLock(oRng.sheetIdx, oRng.r1, oRng.c1) = True, True, False)

        ' The change is only queued on m_oUpdStack here and is not applied.
        m_oUpdStack.Add(oUpd)

    End Sub

    Private Sub CheckIgnoreChar(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal isSingleCell As Boolean)
        ' Any exception is swallowed, so a failure just ends the processing without notice.
        Try
            Dim oTab As XlTable = Nothing, oFld As XlField = Nothing, tabSty As CESEnum_TabStyle = CESEnum_TabStyle.ESTabStyle_Ver
            ' The first lookup uses only the top-left cell, and it stores that cell's table in
            ' oTab.
            If Not CheckCellInFld(sheetId, r1, c1, r1, c1, oFld, tabSty, oTab) Then Exit Sub
            Dim bHasValAndDisabled As Boolean = If(oFld Is Nothing, False, oFld.Status)
            If Not bHasValAndDisabled Then Exit Sub
            If isSingleCell Then
                '获取文本的ignorechar值，然后设置cell的值
                IgnoreChar(oFld, sheetId, r1, c1)
            Else
                Dim nStartR As Integer, nEndR As Integer, nStartC As Integer, nEndC As Integer
                nStartR = r1
                nEndR = r2
                nStartC = c1
                nEndC = c2
                'foreach cell, get triggered
                Dim i As Integer, j As Integer
                ' Every cell, the top-left one included, is looked up again; because oTab now
                ' holds the first table, each lookup is limited to that table.
                For i = nStartR To nEndR
                    For j = nStartC To nEndC
                        If CheckCellInFld(sheetId, i, j, i, j, oFld, tabSty, oTab) Then
                            bHasValAndDisabled = If(oFld Is Nothing, False, oFld.Status)
                            If Not bHasValAndDisabled Then Continue For
                            '获取文本的ignorechar值，然后设置cell的值
                            IgnoreChar(oFld, sheetId, i, j)
                        End If
                    Next
                Next
            End If
        Catch

        End Try
    End Sub
    Private Sub IgnoreChar(ByVal fld As XlField, ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer)
        ' The setting is a comma list: CHAR(10) and CHAR(32), in any case, mean a line feed and a
        ' space, and any other token is removed literally. For example, "CHAR(32),-" turns "A - B"
        ' into "A-B" and then "AB".
        If String.IsNullOrEmpty(fld.IgnoreChar) Then Return
        Dim itemvalue As Object = m_oOperator.getValue2(sheetId, r1, c1)
        If itemvalue Is Nothing Then Return
        Dim oldvalue As Object = itemvalue
        Dim ss() As String = fld.IgnoreChar.Split(",")
        Dim s As String
        For Each s In ss
            If s = "" Then Continue For
            If s.ToUpper = "CHAR(10)" Then
                itemvalue = itemvalue.ToString.Replace(vbLf, "")
            ElseIf s.ToUpper = "CHAR(32)" Then
                itemvalue = itemvalue.ToString.Replace(" ", "")
            Else
                itemvalue = itemvalue.ToString.Replace(s, "")
            End If
        Next
        ' The cell is written back only when its text changed, and the comparison ignores case.
        If oldvalue <> itemvalue Then
            m_oOperator.setValue2(sheetId, r1, c1, itemvalue)
        End If
    End Sub

    Sub FldsChanged(ByVal xlFlds As List(Of XlField))
        Dim hTabs As New Dictionary(Of String, String), tabAutoId As String = ""
        Dim hBarcodeTabs As New Dictionary(Of String, String), tabBarcode As String = ""
        ' Trigger objects from every field are gathered first, and then a single CreTriggerObjs
        ' call creates them.
        For Each f As XlField In xlFlds
            Dim oTab As XlTable = f.Parent
            GetTriggerObjs(oTab.LocalName, f, hTabs, tabAutoId, hBarcodeTabs, tabBarcode)
        Next
        CreTriggerObjs(hTabs, tabAutoId, hBarcodeTabs, tabBarcode, False, Nothing, True)

    End Sub
End Class
